/*
 * Tests separate parts of the companion, each registered as a named case through the shared test
 * runner. They cover the adapter dialog, exporting and clearing diagnostics, refusing a runtime
 * folder inside the repository, the USB recovery helper and the driver download's hash check.
 * Cases that need files work in a temporary directory and delete it in a finally block, so a
 * failed assertion still cleans up. Several depend on their surroundings: a display for the
 * dialog, mono for the helper, and a download endpoint started by the test script.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows.Forms;
using ElbeRa.C7000.Proof;
using static ElbeRa.C7000.Companion.Tests.TestRunner;

namespace ElbeRa.C7000.Companion.Tests
{
    internal static class CompanionPartsTests
    {
        /// <summary>
        /// Cases are yielded lazily as name and action pairs, so the runner sees them in this order
        /// and nothing runs until it invokes an action.
        /// </summary>
        public static IEnumerable<KeyValuePair<string, Action>> Cases()
        {
            yield return Case("start: the adapter dialog offers no loopback, and Cancel leaves no adapter", AdapterDialogCancel);
            yield return Case("diagnostics: the exported ZIP holds the report and the events", ExportDiagnostics);
            yield return Case("runtime folder: one inside the repository is refused", RuntimeInsideRepository);
            yield return Case("USB recovery: the helper's exit code comes back, another device is refused", UsbRecovery);
            yield return Case("driver install: a download that fails its pinned SHA-256 is never run", DriverDownload);
        }

        /// <summary>
        /// Needs a display; test.sh runs these tests under Xvfb.
        /// </summary>
        private static void AdapterDialogCancel()
        {
            using (AdapterSelectionForm dialog = new AdapterSelectionForm())
            {
                // Single throws if the dialog holds no list box or more than one anywhere in its
                // control tree, so adding another list box breaks this test before any assertion.
                ListBox adapters = Descendants(dialog).OfType<ListBox>().Single();
                // The cast throws if the list holds anything other than NetworkAdapterChoice
                // items.
                Assert(adapters.Items.Cast<NetworkAdapterChoice>().All(choice => choice.IPv4Address != "127.0.0.1"), "loopback is not offered");
                // Clicking Cancel from Shown happens once the modal loop is running; without it
                // ShowDialog would block forever, and the cast fails if CancelButton is not a
                // Button.
                dialog.Shown += delegate { ((Button)dialog.CancelButton).PerformClick(); };
                Assert(dialog.ShowDialog() == DialogResult.Cancel && dialog.SelectedAdapter == null, "Cancel returns without an adapter");
            }
        }

        /// <summary>
        /// Walks the tree depth-first, yielding each child and then all of its descendants before
        /// moving to the next child; the parent itself is not included.
        /// </summary>
        private static IEnumerable<Control> Descendants(Control parent)
        {
            foreach (Control child in parent.Controls)
            {
                yield return child;
                foreach (Control descendant in Descendants(child)) yield return descendant;
            }
        }

        private static void ExportDiagnostics()
        {
            string directory = TemporaryDirectory("Export");
            try
            {
                // The log store is rooted under the temporary directory, so the test neither reads
                // nor leaves behind any other log files.
                LocalLogStore logs = new LocalLogStore(Path.Combine(directory, "Logs"));
                logs.Info("test.exported", "an event for the export");
                NetworkAdapterChoice adapter = new NetworkAdapterChoice { Name = "elbera0", InterfaceType = "Ethernet", OperationalStatus = "Up", IPv4Address = "198.51.100.1" };
                // Only the adapter is filled in; the other inputs are near-empty objects, so the
                // report must build when they carry default values.
                CompanionDiagnosticReport report = DiagnosticExporter.BuildReport(adapter, new RuntimeInspection(), new PreflightResult { Code = "ready" }, new MeasurementAttempt { Number = 1 }, logs, new LanBridgeSnapshot());
                string zip = Path.Combine(directory, "diagnostics.zip");
                DiagnosticExporter.ExportZip(zip, report, logs.SnapshotExportText());
                using (ZipArchive archive = ZipFile.OpenRead(zip))
                {
                    // GetEntry returns null for a missing entry, so renaming either file makes
                    // this line throw instead of failing an assertion.
                    string json = new StreamReader(archive.GetEntry("companion-diagnostics.json").Open()).ReadToEnd();
                    string events = new StreamReader(archive.GetEntry("companion-events.log").Open()).ReadToEnd();
                    // Matching the literal "Name":"elbera0" with no spaces relies on the
                    // serializer writing compact JSON.
                    Assert(json.Contains("\"Name\":\"elbera0\"") && json.Contains("198.51.100.1"), "the report names the adapter");
                    Assert(events.Contains("test.exported"), "the events log holds the logged event");
                }
                logs.ClearLocalLogs();
                // After clearing, the plain snapshot must be empty, while the export text only has
                // to drop the event and may still contain other text.
                Assert(logs.SnapshotText().Length == 0 && !logs.SnapshotExportText().Contains("test.exported"), "Clear Local Logs empties the events");
            }
            finally { Directory.Delete(directory, true); }
        }

        private static void RuntimeInsideRepository()
        {
            // Any folder under the test's base directory counts as inside the repository here.
            string inside = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "runtime-inside-repository");
            Directory.CreateDirectory(inside);
            try
            {
                // The two files exist only by name with text content, so the expected refusal has
                // to come from where the folder is, not from what the files hold.
                File.WriteAllText(Path.Combine(inside, "C7000_SDK.dll"), "placeholder");
                File.WriteAllText(Path.Combine(inside, "SkCommIo.dll"), "placeholder");
                RuntimeInspection inspection = RuntimeInspector.Inspect(inside);
                string error;
                Assert(inspection.Code == "runtimeInsideRepository" && !inspection.IsComplete, "a runtime inside the repository is not used");
                // Remembering the same folder fails too, and its error must be exactly the
                // inspection's guidance text.
                Assert(!new RuntimeLocationStore(Path.Combine(inside, "runtime-path.txt")).TryRemember(inside, out error) && error == inspection.Guidance,
                    "it is not remembered either");
                Assert(RuntimeInspector.Inspect(RuntimeDirectory).Code == "runtimeDetected", "the stand-in runtime outside it is detected");
            }
            finally { Directory.Delete(inside, true); }
        }

        private static void UsbRecovery()
        {
            // GetAwaiter().GetResult() blocks and rethrows the original exception rather than an
            // AggregateException.
            Assert(C7000UsbRecovery.RestartAsync(@"USB\VID_0A41&PID_7003\STANDIN0001").GetAwaiter().GetResult() == 101,
                "off Windows the helper has no pnputil and returns 101");
            bool refused = false;
            // The refusal must be thrown synchronously by RestartAsync itself; the returned task
            // is never awaited, so an exception stored inside it would go unseen and the assertion
            // would fail.
            try { C7000UsbRecovery.RestartAsync(@"USB\VID_0A41&PID_7004\STANDIN0001"); }
            catch (InvalidOperationException) { refused = true; }
            Assert(refused, "another USB device is never restarted");
            // Runs the helper process directly, bypassing RestartAsync, to check its own exit
            // codes: 100 for the rejected id and 101 for a self-test that finds no pnputil.
            Assert(Helper(@"USB\VID_0A41&PID_7004\STANDIN0001") == 100 && Helper("--self-test") == 101,
                "the helper itself refuses a bad id, and its self-test finds no pnputil off Windows");
        }

        /// <summary>
        /// Runs against stubs/driver-download-standin.sh, which test.sh starts.
        /// </summary>
        private static void DriverDownload()
        {
            // Starting at -1 makes the progress assertion fail if Report is never called.
            int reported = -1;
            string refusal = null;
            // A synchronous IProgress is used because Progress<T> posts each report to a captured
            // context or the thread pool, so the final 100 might not be stored before the
            // assertion reads it.
            try { C7000DriverInstaller.DownloadAndRunAsync(new SynchronousProgress(percent => reported = percent)).GetAwaiter().GetResult(); }
            catch (InvalidDataException error) { refusal = error.Message; }
            Assert(reported == 100, "the download's progress is reported");
            Assert(refusal != null && refusal.Contains("failed its pinned SHA-256 check"), "the stand-in package is refused by its hash");
        }

        private sealed class SynchronousProgress : IProgress<int>
        {
            private readonly Action<int> _report;
            public SynchronousProgress(Action<int> report) { _report = report; }
            public void Report(int value) { _report(value); }
        }

        private static int Helper(string argument)
        {
            // The helper path and argument are each wrapped in quotes so spaces survive, and
            // UseShellExecute is off so mono starts directly.
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + C7000UsbRecovery.ResolveHelperPath(AppDomain.CurrentDomain.BaseDirectory) + "\" \"" + argument + "\"") { UseShellExecute = false };
            using (Process helper = Process.Start(start))
            {
                // There is no timeout, so a helper that never exits hangs the test run.
                helper.WaitForExit();
                return helper.ExitCode;
            }
        }
    }
}
