/*
 * Entry point. With --self-test it runs the self-tests and returns 0 or 1 without showing any
 * windows. Otherwise, on Windows it refuses to start unless the process is 32-bit. It then allows
 * only one instance, using a session-local named mutex and a scan by process name, logs unhandled
 * exceptions, asks for an adapter and runs the main form with that adapter. Exit codes are 0 for a
 * normal end or a cancelled selection, 1 for a wrong architecture and 2 when another copy is
 * running.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace ElbeRa.C7000.Companion
{
    internal static class Program
    {
        [STAThread]
        private static int Main(string[] args)
        {
            // The flag may appear anywhere in the arguments, in any case, and it is checked before
            // the architecture test, so self-tests run in any bitness.
            if (args.Any(argument => string.Equals(argument, "--self-test", StringComparison.OrdinalIgnoreCase)))
            {
                try
                {
                    CompanionSelfTests.Run();
                    Console.WriteLine("Companion self-test passed.");
                    return 0;
                }
                catch (Exception error)
                {
                    Console.Error.WriteLine("Companion self-test failed: " + error);
                    return 1;
                }
            }

            // On Windows only a 4-byte pointer size is accepted, so the process must run as 32-bit
            // before the vendor's 32-bit runtime loads; elsewhere the runtime is built for the
            // process.
            if (IntPtr.Size != 4 && Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                MessageBox.Show(
                    "ElbeRa C-7000 Companion must run as an x86/32-bit process. Rebuild Release|x86 before connecting the meter.",
                    "Incorrect build architecture",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                return 1;
            }

            bool createdNew;
            // The Local\ prefix limits the mutex to the current session, and the thread takes
            // ownership at creation when the mutex is new.
            using (Mutex singleInstance = new Mutex(true, @"Local\LANDELIX.ElbeRa.C7000.Companion", out createdNew))
            {
                if (!createdNew)
                {
                    MessageBox.Show(
                        "Another ElbeRa C-7000 Companion is already running, possibly in the Windows notification area. Exit that copy before starting this build.",
                        "Companion already running",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);
                    return 2;
                }

                // Matching by process name also finds same-named copies that never took this
                // mutex.
                if (AnotherCompanionProcessIsRunning())
                {
                    MessageBox.Show(
                        "Another ElbeRa C-7000 Companion is already running, possibly an older copy hidden in the Windows notification area. Exit that copy before starting this build.",
                        "Companion already running",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);
                    // This thread owns the mutex here, so it releases it before leaving early.
                    singleInstance.ReleaseMutex();
                    return 2;
                }

                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                LocalLogStore fatalLogs = new LocalLogStore();
                // Only the exception type and message are logged, not the stack trace.
                AppDomain.CurrentDomain.UnhandledException += delegate(object sender, UnhandledExceptionEventArgs eventArguments)
                {
                    Exception error = eventArguments.ExceptionObject as Exception;
                    fatalLogs.Error(
                        "companion.unhandled",
                        error == null ? "An unknown background exception terminated the companion." : error.GetType().FullName + ": " + error.Message);
                };

                using (AdapterSelectionForm selection = new AdapterSelectionForm())
                {
                    // Cancelling the dialog, or confirming without an adapter, exits with code 0
                    // without opening the main form.
                    if (selection.ShowDialog() != DialogResult.OK || selection.SelectedAdapter == null)
                        return 0;

                    Application.Run(new CompanionForm(selection.SelectedAdapter));
                }
                singleInstance.ReleaseMutex();
            }
            return 0;
        }

        private static bool AnotherCompanionProcessIsRunning()
        {
            using (Process current = Process.GetCurrentProcess())
            {
                Process[] processes = Process.GetProcessesByName(current.ProcessName);
                try
                {
                    // The current process always appears in the list, so it is excluded by its ID.
                    return processes.Any(candidate => candidate.Id != current.Id);
                }
                finally
                {
                    // Every Process object returned holds a handle, so each one is disposed even
                    // if the check throws.
                    foreach (Process process in processes) process.Dispose();
                }
            }
        }
    }
}
