/*
 * Restarts one USB device through the system pnputil tool, accepting only a single instance ID for
 * vendor 0A41, product 7003. Main validates the argument, builds the pnputil path from the Windows
 * folder, checks that the file exists, runs it without a window and returns pnputil's own exit
 * code. Failures before that point map to the fixed codes 100–104. A --self-test argument runs the
 * same checks without starting any process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;

namespace ElbeRa.C7000.UsbRecovery
{
    internal static class Program
    {
        /// <summary>
        /// Anchored at both ends and case-insensitive, so
        /// "usb\vid_0a41&amp;pid_7003\5&amp;1A&amp;0&amp;2" matches while PID_7004 or trailing text
        /// fails. The suffix class admits no quotes or spaces, which keeps the ID inside the one
        /// quoted pnputil argument.
        /// </summary>
        private static readonly Regex ExactInstanceId = new Regex(
            @"^USB\\VID_0A41&PID_7003\\[A-Z0-9&_.-]+$",
            RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

        private const int InvalidRequestExitCode = 100;
        private const int SystemDirectoryUnavailableExitCode = 101;
        private const int PnPUtilMissingExitCode = 102;
        private const int PnPUtilStartFailedExitCode = 103;
        private const int UnexpectedFailureExitCode = 104;

        private static int Main(string[] args)
        {
            // Checked before validation, since "--self-test" could never match the instance-ID
            // pattern.
            if (args != null && args.Length == 1 &&
                string.Equals(args[0], "--self-test", StringComparison.Ordinal))
            {
                return RunSelfTest();
            }

            if (args == null || args.Length != 1 || !IsExactC7000InstanceId(args[0]))
            {
                return InvalidRequestExitCode;
            }

            try
            {
                // GetFolderPath gives an empty string when the Windows folder is unknown, which
                // becomes null here and is reported as 101.
                string pnpUtilPath = ResolvePnPUtilPath(
                    Environment.GetFolderPath(Environment.SpecialFolder.Windows));
                if (string.IsNullOrWhiteSpace(pnpUtilPath))
                {
                    return SystemDirectoryUnavailableExitCode;
                }

                if (!File.Exists(pnpUtilPath))
                {
                    return PnPUtilMissingExitCode;
                }

                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = pnpUtilPath;
                startInfo.Arguments = "/restart-device \"" + args[0] + "\"";
                startInfo.UseShellExecute = false;
                startInfo.CreateNoWindow = true;
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;

                using (Process process = Process.Start(startInfo))
                {
                    // A null process is reported as 103 rather than dereferenced.
                    if (process == null)
                    {
                        return PnPUtilStartFailedExitCode;
                    }

                    // Waiting is required before reading ExitCode, which throws while the process
                    // is still running.
                    process.WaitForExit();
                    return process.ExitCode;
                }
            }
            catch
            {
                // Any exception, such as a launch failure from Process.Start, ends here as 104.
                return UnexpectedFailureExitCode;
            }
        }

        /// <summary>
        /// Confirms the pattern accepts a PID_7003 ID and rejects PID_7004, then that pnputil
        /// exists; returns 0 on success without restarting anything.
        /// </summary>
        private static int RunSelfTest()
        {
            if (!IsExactC7000InstanceId("USB\\VID_0A41&PID_7003\\SELFTEST"))
            {
                return InvalidRequestExitCode;
            }

            if (IsExactC7000InstanceId("USB\\VID_0A41&PID_7004\\SELFTEST"))
            {
                return InvalidRequestExitCode;
            }

            string pnpUtilPath = ResolvePnPUtilPath(
                Environment.GetFolderPath(Environment.SpecialFolder.Windows));
            if (string.IsNullOrWhiteSpace(pnpUtilPath))
            {
                return SystemDirectoryUnavailableExitCode;
            }

            if (!File.Exists(pnpUtilPath))
            {
                return PnPUtilMissingExitCode;
            }

            return 0;
        }

        private static bool IsExactC7000InstanceId(string instanceId)
        {
            return !string.IsNullOrWhiteSpace(instanceId) &&
                ExactInstanceId.IsMatch(instanceId);
        }

        /// <summary>
        /// For "C:\Windows" this gives "C:\Windows\System32\pnputil.exe"; null or blank input
        /// returns null.
        /// </summary>
        private static string ResolvePnPUtilPath(string windowsDirectory)
        {
            if (string.IsNullOrWhiteSpace(windowsDirectory))
            {
                return null;
            }

            return Path.Combine(windowsDirectory, "System32", "pnputil.exe");
        }
    }
}
