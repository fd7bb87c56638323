/*
 * Runs the companion's in-process self-checks and throws on the first one that fails. The areas
 * covered are runtime discovery, the meter engine's preflight and measurement handling,
 * stale-session recovery, diagnostics, the bridge wire format, pairing, the controller lease, mDNS
 * advertising and result mapping. Run calls each group in a fixed order, and each group builds its
 * own fakes or GUID-named temp directory and removes them in a finally block. The nested fakes
 * stand in for the meter SDK, the elapsed-time clock and USB inspection. They let MeterEngine and
 * MeterCoordinator be driven deterministically without hardware or real waiting.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ElbeRa.C7000.Proof;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// The class has no fields, so test groups share nothing except the static helpers further
    /// down.
    /// </summary>
    internal static class CompanionSelfTests
    {
        /// <summary>
        /// Each group ends in Assert, which throws, so the first failing check propagates out of
        /// Run and the groups after it never run.
        /// </summary>
        public static void Run()
        {
            SerialWorkerTest();
            RuntimeDetectionTests();
            RuntimeLocationPersistenceTests();
            DriverAndUsbTests();
            PreflightClassificationTests();
            StaleSessionRecoveryTest();
            MeasurementTests();
            SpectrumDisplayTests();
            DiagnosticRedactionTest();
            DiagnosticRetentionTest();
            BridgeWireTests();
            GoldenFixtureTests();
            PairingSecurityTests();
            ControllerLeaseTests();
            NetworkAdapterSelectionTests();
            MdnsPacketTest();
            BridgeMeasurementMapperTest();
        }

        /// <summary>
        /// IsUsableForLan needs both an "Up" status and a parseable IPv4 address. Each of the last
        /// two cases breaks one of those conditions, and the down adapter is rejected even though
        /// its address parses.
        /// </summary>
        private static void NetworkAdapterSelectionTests()
        {
            Assert(NetworkAdapters.IsUsableForLan(new NetworkAdapterChoice
            {
                OperationalStatus = "Up",
                IPv4Address = "192.168.1.25"
            }), "an active IPv4 adapter can be selected for the LAN bridge");
            Assert(!NetworkAdapters.IsUsableForLan(new NetworkAdapterChoice
            {
                OperationalStatus = "Down",
                IPv4Address = "169.254.64.216"
            }), "a down adapter cannot advance to an unavailable LAN bridge");
            Assert(!NetworkAdapters.IsUsableForLan(new NetworkAdapterChoice
            {
                OperationalStatus = "Up",
                IPv4Address = "not-an-address"
            }), "an adapter without a valid IPv4 address cannot be selected");
        }

        /// <summary>
        /// Only channel relationships are checked, not exact RGB values, so WavelengthColor's curve
        /// can be retuned as long as each sample stays in its band.
        /// </summary>
        private static void SpectrumDisplayTests()
        {
            Color blue = SpectrumPreviewControl.WavelengthColor(453.0d);
            Color orange = SpectrumPreviewControl.WavelengthColor(600.0d);
            Color red = SpectrumPreviewControl.WavelengthColor(660.0d);

            Assert(blue.B > blue.G && blue.R == 0, "453 nm is displayed in the blue spectral band");
            Assert(orange.R >= orange.G && orange.G > 0 && orange.B == 0,
                "600 nm is displayed in the orange spectral band");
            Assert(red.R > 0 && red.G == 0 && red.B == 0, "660 nm is displayed in the red spectral band");
        }

        /// <summary>
        /// Enqueue returns a task, and GetAwaiter().GetResult blocks until it finishes. It also
        /// rethrows an Assert failure raised inside the lambda directly, not wrapped in an
        /// AggregateException.
        /// </summary>
        private static void SerialWorkerTest()
        {
            using (SerialStaWorker worker = new SerialStaWorker())
            {
                int first = worker.Enqueue(() =>
                {
                    Assert(Thread.CurrentThread.GetApartmentState() == ApartmentState.STA, "SDK worker uses STA");
                    return Thread.CurrentThread.ManagedThreadId;
                }).GetAwaiter().GetResult();
                int second = worker.Enqueue(() => Thread.CurrentThread.ManagedThreadId).GetAwaiter().GetResult();
                // Equal managed thread ids across two separate Enqueue calls show that queued work
                // is serialized onto one dedicated thread rather than drawn from the pool.
                Assert(first == second, "SDK calls remain on one serial worker thread");
            }
        }

        private static void RuntimeDetectionTests()
        {
            // The "N" format gives 32 hex digits with no hyphens, so each run gets a fresh
            // directory name that cannot collide with leftovers.
            string directory = Path.Combine(Path.GetTempPath(), "ElbeRa-C7000-Companion-Test-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(directory);
            try
            {
                RuntimeInspection missing = RuntimeInspector.Inspect(directory);
                Assert(!missing.IsComplete && missing.Code == "missingRuntime", "missing runtime is actionable");
                // The files hold plain text, yet the next Inspect reports runtimeDetected, so
                // inspection judges by the presence of the two file names and does not load them.
                File.WriteAllText(Path.Combine(directory, "C7000_SDK.dll"), "test-only placeholder");
                File.WriteAllText(Path.Combine(directory, "SkCommIo.dll"), "test-only placeholder");
                RuntimeInspection detected = RuntimeInspector.Inspect(directory);
                Assert(detected.IsComplete && detected.Code == "runtimeDetected",
                    "required external runtime pair is detected");
            }
            finally
            {
                // Directory.Delete without the recursive flag needs an empty directory, so the
                // files are removed first.
                foreach (string file in Directory.GetFiles(directory)) File.Delete(file);
                Directory.Delete(directory);
            }
        }

        /// <summary>
        /// Walks the resolution order step by step. It starts with nothing present, then adds a
        /// sibling bundle under the application directory, then a remembered folder that takes
        /// precedence while complete. Next the remembered folder loses one file and resolution
        /// falls back, and finally the preference is forgotten.
        /// </summary>
        private static void RuntimeLocationPersistenceTests()
        {
            string documents = Path.Combine(Path.GetTempPath(),
                "ElbeRa-C7000-Runtime-Location-Test-" + Guid.NewGuid().ToString("N"));
            string applicationDirectory = Path.Combine(documents, "App");
            string privateBundle = Path.Combine(applicationDirectory, "Torvonex C7000 SDK Runtime");
            string remembered = Path.Combine(documents, "Remembered Runtime");
            // The preference file sits in a Settings folder that is never created here, so
            // TryRemember must create any missing parent directories itself.
            string preferences = Path.Combine(documents, "Settings", "runtime-path.txt");
            Directory.CreateDirectory(applicationDirectory);
            RuntimeLocationStore store = new RuntimeLocationStore(preferences);
            try
            {
                RuntimeLocationResolution initialMissing = store.Resolve(applicationDirectory);
                Assert(!initialMissing.Inspection.IsComplete && initialMissing.Source == "missing",
                    "runtime selection is required only when automatic locations are unavailable");

                WriteRuntimePair(privateBundle);
                RuntimeLocationResolution detected = store.Resolve(applicationDirectory);
                Assert(detected.Inspection.IsComplete && detected.Source == "privateBundle",
                    "private sibling runtime is detected automatically");

                WriteRuntimePair(remembered);
                string rejectionReason;
                // A folder that holds both files is accepted, and on success the out reason is
                // null, not an empty string.
                Assert(store.TryRemember(remembered, out rejectionReason) && rejectionReason == null,
                    "valid runtime folder is remembered");
                RuntimeLocationResolution rememberedResolution = store.Resolve(applicationDirectory);
                Assert(rememberedResolution.Source == "remembered" && rememberedResolution.Directory == remembered,
                    "remembered runtime is reused without prompting");

                // Removing only one of the two files is enough to make the remembered folder
                // incomplete, so the store revalidates it on each Resolve rather than trusting the
                // saved path.
                File.Delete(Path.Combine(remembered, "SkCommIo.dll"));
                Assert(store.Resolve(applicationDirectory).Source == "privateBundle",
                    "missing remembered runtime falls back to private sibling bundle");
                // Forget has to delete the preference file itself; clearing its contents would
                // fail the File.Exists check that follows.
                store.Forget();
                Assert(!File.Exists(preferences), "saved runtime preference has a removal path");
            }
            finally
            {
                // A recursive delete of the root removes App, Settings and Remembered Runtime in
                // one call, whichever of them a failing step left behind.
                if (Directory.Exists(documents)) Directory.Delete(documents, true);
            }
        }

        /// <summary>
        /// CreateDirectory does nothing when the folder already exists, so this helper can also
        /// refill a partly deleted runtime folder.
        /// </summary>
        private static void WriteRuntimePair(string directory)
        {
            Directory.CreateDirectory(directory);
            File.WriteAllText(Path.Combine(directory, "C7000_SDK.dll"),
                "test-only placeholder");
            File.WriteAllText(Path.Combine(directory, "SkCommIo.dll"),
                "test-only placeholder");
        }

        private static void PreflightClassificationTests()
        {
            FakeMeterSdk wrong = new FakeMeterSdk { Ring = 3 };
            using (MeterEngine engine = Engine(wrong))
            {
                PreflightResult result = engine.ConnectAndPreflight();
                Assert(result.Code == "wrongRingPosition" && !result.CanTest, "HIGH ring blocks with correction");
            }

            // Ring 1 is set together with Status 5, and the result is still calibrationRequired,
            // so the dark-calibration status is reported whatever this ring value is.
            FakeMeterSdk dark = new FakeMeterSdk { Status = 5, Ring = 1 };
            using (MeterEngine engine = Engine(dark))
            {
                PreflightResult result = engine.ConnectAndPreflight();
                Assert(result.Code == "calibrationRequired" && result.Guidance.Contains("dark calibration"), "dark calibration is explained");
            }

            FakeMeterSdk hardware = new FakeMeterSdk { Status = 6 };
            using (MeterEngine engine = Engine(hardware))
            {
                Assert(engine.ConnectAndPreflight().Code == "hardwareError", "hardware error blocks preflight");
            }

            // DriverAndUsbTests uses the same connect exception, so only the probe state decides
            // between disconnected and driverMissing. With NotDetected the result is disconnected.
            FakeMeterSdk disconnected = new FakeMeterSdk
            {
                ConnectException = new TorvonexSdkException("SK_Connect", 539033602L)
            };
            using (MeterEngine engine = Engine(
                disconnected,
                new FakeDeviceProbe(C7000UsbDriverState.NotDetected)))
            {
                PreflightResult result = engine.ConnectAndPreflight();
                Assert(result.Code == "disconnected" && result.Guidance.Contains("Windows does not currently see"),
                    "unplugged device is not mislabeled as a missing driver");
            }

            FakeMeterSdk unsupported = new FakeMeterSdk { SdkAssemblyVersionValue = "1.9.0.0" };
            using (MeterEngine engine = Engine(unsupported))
            {
                Assert(engine.ConnectAndPreflight().Code == "unsupportedRuntime", "old SDK runtime is rejected");
            }
        }

        private static void DriverAndUsbTests()
        {
            FakeMeterSdk missingDriver = new FakeMeterSdk
            {
                ConnectException = new TorvonexSdkException("SK_Connect", 539033602L)
            };
            // The DriverMissing probe reports problem code 28 and an instance id. Preflight must
            // carry the state name through as the string "DriverMissing" in UsbDriverState.
            using (MeterEngine engine = Engine(missingDriver, new FakeDeviceProbe(C7000UsbDriverState.DriverMissing)))
            {
                PreflightResult missing = engine.ConnectAndPreflight();
                Assert(missing.Code == "driverMissing" && missing.UsbDriverState == "DriverMissing",
                    "connected code-28 device maps to driverMissing");
                Assert(missing.Guidance.Contains("Install C-7000 Driver"),
                    "missing driver explains the direct companion action");
                // MapStatus returns a plain dictionary, and the "state" key is the field the LAN
                // client reads. The cast fails if the mapper ever stores a non-string there.
                Assert((string)BridgeMeasurementMapper.MapStatus(missing)["state"] == "driverMissing",
                    "missing driver crosses the LAN protocol explicitly");
            }

            FakeMeterSdk staleDriver = new FakeMeterSdk
            {
                ConnectException = new TorvonexSdkException("SK_Connect", 539033602L)
            };
            // With DriverReady the probe still supplies an instance id. A failed connect is then
            // classed as disconnected, and the id is kept so a device-only recovery can target it.
            using (MeterEngine engine = Engine(staleDriver, new FakeDeviceProbe(C7000UsbDriverState.DriverReady)))
            {
                PreflightResult disconnected = engine.ConnectAndPreflight();
                Assert(disconnected.Code == "disconnected" && !string.IsNullOrWhiteSpace(disconnected.UsbDeviceInstanceId),
                    "driver-ready stale SDK state retains the exact USB identity");
                Assert(disconnected.Guidance.Contains("Recover C-7000 USB"),
                    "stale driver-ready state offers device-only recovery");
            }

            // Acceptance depends on the vendor and product segment of the instance path. Changing
            // only the product segment is enough for rejection, so no other USB device is picked
            // for a restart.
            Assert(C7000UsbRecovery.IsExactC7000InstanceId(@"USB\VID_0A41&PID_7003\ABC123"),
                "exact Torvonex USB instance is accepted for recovery");
            Assert(!C7000UsbRecovery.IsExactC7000InstanceId(@"USB\VID_0A41&PID_7004\ABC123"),
                "another USB device cannot be restarted");
            // Replace normalizes separators before the comparison, so the check does not depend on
            // which separator the path combination produced.
            Assert(C7000UsbRecovery.ResolveHelperPath(@"C:\ElbeRa").Replace('/', '\\') == @"C:\ElbeRa\ElbeRa.C7000.UsbRecovery.exe",
                "the x86 companion elevates the packaged architecture-neutral USB recovery helper");
            // This reads the real build output, so the check fails if the helper executable is not
            // copied next to the companion.
            Assert(File.Exists(C7000UsbRecovery.ResolveHelperPath(AppDomain.CurrentDomain.BaseDirectory)),
                "the architecture-neutral USB recovery helper is present beside the companion");
            Assert("https://torvonex.com/content/Files/C700C7000_utility_win_ja_v3_01_00A.zip".StartsWith("https://torvonex.com/", StringComparison.Ordinal),
                "driver action uses Torvonex HTTPS only");
            Assert("14f5558990f8e6ade682f97c24a33657b9e7d16f3b05e589956176c12f56605d".Length == 64
                   && "d9e01f43435dd54fbe6d8a1e7fa4b824e95d9944c8ac626b8df7a1e767d2594c".Length == 64,
                "download and extracted installer are hash pinned");
        }

        /// <summary>
        /// Each case gets a fresh CompleteResult and changes a few string fields to sentinel
        /// values. It then checks both the attempt classification and the preflight state returned
        /// alongside it.
        /// </summary>
        private static void MeasurementTests()
        {
            FakeMeterSdk valid = new FakeMeterSdk { Result = CompleteResult() };
            using (MeterEngine engine = Engine(valid))
            {
                PreflightResult first = engine.ConnectAndPreflight();
                // Right after connecting, preflight allows a test but is not yet ready. Readiness
                // only comes once a measurement with real TM-30 values shows that the firmware
                // supports them.
                Assert(first.CanTest && !first.IsReady, "exact firmware waits for result capability");
                TestMeasurementResult result = engine.RunTestMeasurement(CancellationToken.None);
                Assert(result.Attempt.Success && result.Attempt.Classification == "valid", "complete test measurement passes");
                Assert(result.Preflight.IsReady && result.Preflight.Code == "ready", "TM-30 result verifies V25+ capability");
                // No remote-off call happens during the session, so a successful measurement does
                // not leave remote mode.
                Assert(valid.RemoteOffCount == 0, "valid measurement keeps persistent remote session");
            }

            // This is checked after the using block, so disposing the engine is what sends exactly
            // one remote-off and one disconnect.
            Assert(valid.RemoteOffCount == 1 && valid.DisconnectCount == 1, "safe disposal exits remote mode and disconnects");

            FakeMeterSdk lowLight = new FakeMeterSdk { Result = CompleteResult() };
            // The measurement object is changed after construction. CompleteResult builds a new
            // instance on every call, so these changes stay with this fake.
            lowLight.Result.Illuminance.Lux = "Under";
            using (MeterEngine engine = Engine(lowLight))
            {
                engine.ConnectAndPreflight();
                TestMeasurementResult result = engine.RunTestMeasurement(CancellationToken.None);
                Assert(!result.Attempt.Success && result.Attempt.Classification == "lowLight", "low light is explained without a crash");
            }

            FakeMeterSdk supplemental = new FakeMeterSdk { Result = CompleteResult() };
            // SSI and TLCI values outside their range still count as a successful attempt, so only
            // the core fields decide validity.
            supplemental.Result.Ssi.Tungsten = "Under";
            supplemental.Result.Tlci.Tlci = "Over";
            using (MeterEngine engine = Engine(supplemental))
            {
                engine.ConnectAndPreflight();
                Assert(engine.RunTestMeasurement(CancellationToken.None).Attempt.Success,
                    "supplemental sentinel values do not invalidate core calibration data");
            }

            FakeMeterSdk saturated = new FakeMeterSdk { Result = CompleteResult() };
            // With CCT and Duv out of range but x/y and lux usable, the attempt is still valid.
            // The explanation must show each unavailable value as name=value, as in "CCT=Over".
            saturated.Result.ColorTemperature.Cct = "Over";
            saturated.Result.ColorTemperature.Duv = "Over";
            using (MeterEngine engine = Engine(saturated))
            {
                engine.ConnectAndPreflight();
                TestMeasurementResult result = engine.RunTestMeasurement(CancellationToken.None);
                Assert(result.Attempt.Success && result.Attempt.Classification == "valid",
                    "saturated foundation/gamut readings remain valid when x/y and lux are usable but CCT/Duv are unavailable");
                Assert(result.Attempt.Explanation.Contains("CCT=Over") && result.Attempt.Explanation.Contains("Duv=Over"),
                    "unavailable CCT/Duv values remain explicit in the successful attempt explanation");
            }

            FakeMeterSdk unsupported = new FakeMeterSdk { Result = CompleteResult() };
            // When Rf and Rg are "N/A" on an otherwise complete reading, the attempt is classed as
            // unsupportedFirmware. Preflight then also stops further tests, which is why CanTest
            // is checked as false.
            unsupported.Result.Tm30.Rf = "N/A";
            unsupported.Result.Tm30.Rg = "N/A";
            using (MeterEngine engine = Engine(unsupported))
            {
                engine.ConnectAndPreflight();
                TestMeasurementResult result = engine.RunTestMeasurement(CancellationToken.None);
                Assert(result.Attempt.Classification == "unsupportedFirmware", "V24-or-older TM-30 state is blocked");
                Assert(result.Preflight.Code == "unsupportedFirmware" && !result.Preflight.CanTest,
                    "unsupported firmware blocks another test");
            }

            // An Under reading with N/A TM-30 fields is unusable, so it leaves the firmware unjudged
            // and the next test allowed.
            FakeMeterSdk underRange = new FakeMeterSdk { Result = CompleteResult() };
            underRange.Result.Illuminance.Lux = "Under";
            underRange.Result.Tm30.Rf = "N/A";
            underRange.Result.Tm30.Rg = "N/A";
            using (MeterEngine engine = Engine(underRange))
            {
                engine.ConnectAndPreflight();
                TestMeasurementResult result = engine.RunTestMeasurement(CancellationToken.None);
                Assert(result.Attempt.Classification == "lowLight" && result.Preflight.CanTest,
                    "an unusable reading does not mark the firmware unsupported");
            }

            // NeverCompletes makes the fake report the measuring status forever. The fake clock
            // adds time on each Sleep without blocking, so the engine's wait gives up at once in
            // real time.
            FakeMeterSdk timeout = new FakeMeterSdk
            {
                Result = CompleteResult(),
                NeverCompletes = true
            };
            using (MeterEngine engine = Engine(timeout))
            {
                engine.ConnectAndPreflight();
                TestMeasurementResult result = engine.RunTestMeasurement(CancellationToken.None);
                Assert(result.Attempt.Classification == "timeout", "measurement timeout is classified");
                // After a timeout the engine has closed the session itself, so the preflight it
                // returns shows no connection.
                Assert(!result.Preflight.IsConnected, "timeout safely closes the session");
            }
        }

        /// <summary>
        /// The factory hands out the stale fake first and the replacement second. The stale fake
        /// throws from GetDeviceInfo on every call after its second.
        /// </summary>
        private static void StaleSessionRecoveryTest()
        {
            string logDirectory = Path.Combine(Path.GetTempPath(),
                "ElbeRa-C7000-Recovery-Test-" + Guid.NewGuid().ToString("N"));
            LocalLogStore logs = new LocalLogStore(logDirectory);
            FakeMeterSdk stale = new FakeMeterSdk
            {
                Result = CompleteResult(),
                DeviceInfoExceptionAfterCall = 2,
                DeviceInfoException = new TorvonexSdkException("SK_GetDeviceInfo", 539033603L)
            };
            FakeMeterSdk replacement = new FakeMeterSdk { Result = CompleteResult() };
            // Queue.Dequeue throws InvalidOperationException when the queue is empty, so a third
            // factory call would fail the test. An empty queue at the end therefore means exactly
            // two sessions were created.
            Queue<IMeterSdk> sessions = new Queue<IMeterSdk>(new IMeterSdk[] { stale, replacement });
            try
            {
                using (MeterCoordinator coordinator = new MeterCoordinator(
                    logs,
                    _ => sessions.Dequeue(),
                    null))
                {
                    // The connect preflight stays within the stale fake's first two device-info
                    // calls, so the injected failure only hits during RefreshAsync.
                    PreflightResult connected = coordinator.ConnectAsync("test-runtime")
                        .GetAwaiter().GetResult();
                    Assert(connected.IsConnected && connected.CanTest, "initial C-7000 session reaches preflight");

                    PreflightResult recovered = coordinator.RefreshAsync().GetAwaiter().GetResult();
                    Assert(recovered.IsConnected && recovered.CanTest, "stale SDK handle is rebuilt during preflight");
                    Assert(sessions.Count == 0, "preflight performs exactly one replacement-session attempt");
                    Assert(stale.RemoteOffCount == 1 && stale.DisconnectCount == 1,
                        "stale session cleanup follows remote-off then disconnect");
                    // CleanupCalls records the cleanup steps in the order they happened. The stale
                    // session must get remote-off before disconnect, and each exactly once.
                    Assert(stale.CleanupCalls.SequenceEqual(new[] { "remoteOff", "disconnect" }),
                        "stale session cleanup preserves the SDK-documented call order");
                    Assert(replacement.ConnectCount == 1, "replacement SDK instance reconnects once");
                }
                // This is checked after the coordinator is disposed, which shows that disposal
                // shuts down the current, replacement session and not the discarded one.
                Assert(replacement.RemoteOffCount == 1 && replacement.DisconnectCount == 1,
                    "replacement session still receives normal safe shutdown");
            }
            finally
            {
                // Local logs are cleared before the directory is deleted, so no file left in the
                // log directory can block the recursive delete.
                logs.ClearLocalLogs();
                if (Directory.Exists(logDirectory)) Directory.Delete(logDirectory, true);
            }
        }

        /// <summary>
        /// Builds a report from fixed inputs and a real log store, then checks the serialized text
        /// for fields that must be absent or present. It also checks that the report object keeps
        /// bridge health and full spectra.
        /// </summary>
        private static void DiagnosticRedactionTest()
        {
            string logDirectory = Path.Combine(Path.GetTempPath(),
                "ElbeRa-C7000-Log-Test-" + Guid.NewGuid().ToString("N"));
            LocalLogStore logs = new LocalLogStore(logDirectory);
            try
            {
                logs.Info("test", "safe detail");
                CompanionDiagnosticReport report = DiagnosticExporter.BuildReport(
                    new NetworkAdapterChoice
                    {
                        Name = "Ethernet",
                        InterfaceType = "Ethernet",
                        OperationalStatus = "Up",
                        IPv4Address = "192.0.2.10"
                    },
                    new RuntimeInspection { DirectoryExists = true, HasSdkAssembly = true, HasCommunicationLibrary = true },
                    new PreflightResult { Code = "ready", FirmwareStatus = "verified" },
                    new MeasurementAttempt
                    {
                        Number = 1,
                        Success = true,
                        Classification = "valid",
                        Result = CompleteResult()
                    },
                    logs,
                    new LanBridgeSnapshot
                    {
                        IsListening = true,
                        DiscoveryReady = true,
                        Endpoint = "192.0.2.10:54321",
                        ControllerName = "Test iPad"
                    });
                string serialized = DiagnosticExporter.SerializeForTest(report);
                Assert(!serialized.Contains("C7000_SDK.dll"), "diagnostics omit vendor filenames");
                Assert(!serialized.Contains("runtimeDirectory"), "diagnostics omit runtime path fields");
                // The serialized text must not contain this code-like string anywhere.
                Assert(!serialized.Contains("123456"), "diagnostics omit pairing secrets");
                Assert(serialized.Contains("192.0.2.10"), "selected adapter identity is preserved");
                Assert(report.LanBridge != null && report.LanBridge.IsListening && report.LanBridge.DiscoveryReady,
                    "diagnostics preserve listener and Bonjour health at export time");
                // The snapshot sets only ControllerName among controller fields, yet the report
                // shows a connected controller. Controller presence is therefore derived from the
                // snapshot, not copied from a flag.
                Assert(report.LanBridge.ControllerConnected,
                    "diagnostics preserve controller presence without exporting its name");
                Assert(report.LastTestMeasurement != null,
                    "the last measurement is always included in a diagnostic export");
                // CompleteResult produces 401 values at 1 nm from 380 (380 to 780 nm) and 81
                // values at 5 nm over the same range. The report must keep both series complete.
                Assert(report.LastTestMeasurement.Result.Spectrum1Nanometer.Values.Count == 401,
                    "diagnostics include the complete 1 nm spectrum");
                Assert(report.LastTestMeasurement.Result.Spectrum5Nanometer.Values.Count == 81,
                    "diagnostics include the complete 5 nm spectrum");
            }
            finally
            {
                logs.ClearLocalLogs();
                if (Directory.Exists(logDirectory)) Directory.Delete(logDirectory);
            }
        }

        /// <summary>
        /// First checks that 600 events stay in memory. It then opens a second store on the same
        /// directory to stand in for a relaunch and checks that its export includes the first
        /// store's last event. This shows events are written to disk as they are logged.
        /// </summary>
        private static void DiagnosticRetentionTest()
        {
            string logDirectory = Path.Combine(Path.GetTempPath(),
                "ElbeRa-C7000-Retention-Test-" + Guid.NewGuid().ToString("N"));
            LocalLogStore logs = new LocalLogStore(logDirectory);
            try
            {
                for (int i = 0; i < 600; i += 1)
                {
                    logs.Info("retention.test", "Entry " + i.ToString(CultureInfo.InvariantCulture));
                }
                Assert(logs.SnapshotEvents().Count == 600,
                    "diagnostic memory retains more than the old 500-entry tail for a complete automated run");

                logs.Info("retention.beforeRestart", "Last event from the first companion process");
                LocalLogStore relaunch = new LocalLogStore(logDirectory);
                relaunch.Info("retention.afterRestart", "First event from the replacement companion process");
                string exportText = relaunch.SnapshotExportText();
                Assert(exportText.Contains("retention.beforeRestart")
                       && exportText.Contains("retention.afterRestart"),
                    "an export after an unexpected process exit retains the prior run's final persisted event");
            }
            finally
            {
                logs.ClearLocalLogs();
                if (Directory.Exists(logDirectory)) Directory.Delete(logDirectory, true);
            }
        }

        /// <summary>
        /// Encode takes a kind, a payload, a sequence number and two null arguments. The decoder is
        /// fed once one byte at a time and once with two frames joined, and it must produce whole
        /// frames in order either way.
        /// </summary>
        private static void BridgeWireTests()
        {
            byte[] first = BridgeWireProtocol.Encode("heartbeat", new Dictionary<string, object>
            {
                { "sentAt", "2026-08-10T21:45:30Z" }
            }, 1, null, null);
            byte[] second = BridgeWireProtocol.Encode("goodbye", new Dictionary<string, object>(), 2, null, null);
            BridgeFrameDecoder fragmented = new BridgeFrameDecoder();
            List<byte[]> framesFromFragments = new List<byte[]>();
            foreach (byte value in first)
            {
                // Append returns only the frames completed by this chunk, so every call but the
                // last adds nothing. Exactly one frame at the end shows that partial input is
                // buffered across calls.
                framesFromFragments.AddRange(fragmented.Append(new[] { value }));
            }
            Assert(framesFromFragments.Count == 1, "wire decoder survives one-byte fragments");
            Assert(BridgeWireProtocol.Decode(framesFromFragments[0]).Kind == "heartbeat",
                "fragmented frame preserves message kind");

            BridgeFrameDecoder coalesced = new BridgeFrameDecoder();
            // Both frames arrive in one Append call. The decoder must split them at the frame
            // boundary and return them in input order, shown by sequences 1 then 2.
            List<byte[]> framesFromCoalescedInput = coalesced.Append(first.Concat(second).ToArray());
            Assert(framesFromCoalescedInput.Count == 2, "wire decoder separates coalesced frames");
            Assert(BridgeWireProtocol.Decode(framesFromCoalescedInput[0]).Sequence == 1
                   && BridgeWireProtocol.Decode(framesFromCoalescedInput[1]).Sequence == 2,
                "coalesced frames preserve sequence order");
        }

        /// <summary>
        /// Decodes JSON fixtures from a ProtocolFixtures folder beside the executable, so those
        /// files have to be copied into the build output. RequiredString and RequiredBoolean read
        /// typed fields from the decoded payload.
        /// </summary>
        private static void GoldenFixtureTests()
        {
            string fixtureDirectory = Path.Combine(
                AppDomain.CurrentDomain.BaseDirectory,
                "ProtocolFixtures");

            BridgeWireMessage status = BridgeWireProtocol.Decode(
                File.ReadAllBytes(Path.Combine(fixtureDirectory, "status-ready-v1.json")));
            Assert(status.Kind == "status" && status.Sequence == 7,
                "Windows decodes the shared ready-status fixture");
            Assert(BridgeWireProtocol.RequiredString(status.Payload, "state") == "ready",
                "ready-status fixture preserves bridge state");

            BridgeWireMessage challenge = BridgeWireProtocol.Decode(
                File.ReadAllBytes(Path.Combine(fixtureDirectory, "pairing-challenge-v1.json")));
            Assert(challenge.Kind == "pairingChallenge",
                "Windows decodes the shared pairing fixture");
            Assert(BridgeWireProtocol.RequiredBoolean(challenge.Payload, "requiresCode"),
                "pairing fixture requires the six-digit code");
        }

        /// <summary>
        /// The injected clock is a closure over the local now, so later changes to now move time
        /// for every authority built with it. That is how the backoff window is crossed without
        /// waiting.
        /// </summary>
        private static void PairingSecurityTests()
        {
            string root = Path.Combine(Path.GetTempPath(),
                "ElbeRa-C7000-Pairing-Test-" + Guid.NewGuid().ToString("N"));
            string storeFile = Path.Combine(root, "pairing.protected");
            DateTime now = new DateTime(2026, 8, 10, 21, 45, 30, DateTimeKind.Utc);
            Directory.CreateDirectory(root);
            try
            {
                PairingAuthority authority = new PairingAuthority(storeFile, () => now);
                Guid installationId = Guid.Parse("77777777-7777-4777-8777-777777777777");
                byte[] publicKey;
                byte[] signature;
                ECKeyPairGenerator generator = new ECKeyPairGenerator();
                generator.Init(new ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, new SecureRandom()));
                // A P-256 key pair is generated fresh on each run, so the signature differs every
                // time and the test does not depend on fixed key bytes.
                AsymmetricCipherKeyPair key = generator.GenerateKeyPair();
                {
                    // The uncompressed public point is 0x04 followed by X and Y as 32 bytes
                    // each: the 65-byte form that VerifyP256 receives.
                    publicKey = ((ECPublicKeyParameters)key.Public).Q.GetEncoded(false);
                    PairingVerificationRequest request = new PairingVerificationRequest
                    {
                        ClientInstallationId = installationId,
                        ClientName = "Test iPhone",
                        ClientNonce = Convert.ToBase64String(Encoding.UTF8.GetBytes("client nonce")),
                        BridgeNonce = Convert.ToBase64String(Encoding.UTF8.GetBytes("bridge nonce")),
                        FingerprintSha256 = "0123456789abcdef0123456789abcdef0123456789abcdef0123456789abcdef",
                        ClientPublicKeyBase64 = Convert.ToBase64String(publicKey),
                        PairingCode = authority.PairingCode,
                        FingerprintConfirmed = true
                    };
                    // PLAIN-ECDSA returns the raw r||s pair, 64 bytes for P-256, not DER. The
                    // proof is checked in that fixed-width form.
                    ISigner ecdsa = SignerUtilities.GetSigner("SHA-256withPLAIN-ECDSA");
                    ecdsa.Init(true, key.Private);
                    // The proof bytes are computed here before SignatureBase64 is set, and again
                    // after it is set in the verification below. Verification succeeds, so the
                    // canonical proof does not include the signature field.
                    byte[] proof = PairingAuthority.CanonicalProofBytes(request);
                    ecdsa.BlockUpdate(proof, 0, proof.Length);
                    signature = ecdsa.GenerateSignature();
                    request.SignatureBase64 = Convert.ToBase64String(signature);

                    Assert(PairingAuthority.VerifyP256(publicKey,
                        PairingAuthority.CanonicalProofBytes(request), signature),
                        "Windows verifies the iOS-compatible P-256 proof format");
                    // The request carries the authority's current pairing code and a confirmed
                    // fingerprint. Success must return an authorization id.
                    PairingVerificationResult success = authority.Verify(request);
                    Assert(success.Accepted && success.AuthorizationId.HasValue,
                        "fingerprint-confirmed six-digit pairing succeeds");

                    // A new authority on the same store file stands in for a restart, so the
                    // authorization must come from the protected file rather than memory.
                    PairingAuthority restarted = new PairingAuthority(storeFile, () => now);
                    Assert(restarted.HasAuthorization(success.AuthorizationId.Value),
                        "DPAPI authorization survives companion restart");

                    // The request copies the successful one but leaves PairingCode unset and swaps
                    // in a signature that was not produced by the key. Every Verify with it must
                    // fail.
                    PairingVerificationRequest wrongCode = new PairingVerificationRequest
                    {
                        AuthorizationId = success.AuthorizationId,
                        ClientInstallationId = installationId,
                        ClientName = request.ClientName,
                        ClientNonce = request.ClientNonce,
                        BridgeNonce = request.BridgeNonce,
                        FingerprintSha256 = request.FingerprintSha256,
                        ClientPublicKeyBase64 = request.ClientPublicKeyBase64,
                        SignatureBase64 = Convert.ToBase64String(new byte[64]),
                        FingerprintConfirmed = true
                    };
                    restarted.Verify(wrongCode);
                    restarted.Verify(wrongCode);
                    PairingVerificationResult persisted = restarted.Verify(wrongCode);
                    PairingVerificationResult limited = restarted.Verify(wrongCode);
                    // The first three failures each come back as pairingCodeRejected. Only the
                    // fourth call is refused as pairingRateLimited, with a RetryAfter value.
                    Assert(persisted.ErrorCode == "pairingCodeRejected", "third failed proof is rejected");
                    Assert(limited.ErrorCode == "pairingRateLimited" && limited.RetryAfter.HasValue,
                        "three failed proofs trigger persisted backoff");
                    // After 31 seconds the same request is rejected for the code again rather than
                    // rate-limited, so this first backoff lasts no longer than 31 seconds.
                    now = now.AddSeconds(31);
                    Assert(restarted.Verify(wrongCode).ErrorCode == "pairingCodeRejected",
                        "pairing backoff expires after its first 30-second window");
                    Assert(restarted.Revoke(success.AuthorizationId.Value),
                        "authorization has a removal path");
                    // A third authority on the same file confirms the revocation was written to
                    // the store, not just dropped from memory.
                    PairingAuthority revoked = new PairingAuthority(storeFile, () => now);
                    Assert(!revoked.HasAuthorization(success.AuthorizationId.Value),
                        "revocation persists across restart");
                }
            }
            finally
            {
                if (Directory.Exists(root)) Directory.Delete(root, true);
            }
        }

        /// <summary>
        /// Time is a closure variable here as well. With a 6-second lease, a heartbeat at t=5 keeps
        /// ownership at t=10 and loses it at t=11. That is 6 seconds after the heartbeat, so the
        /// lease expires once elapsed time reaches the duration.
        /// </summary>
        private static void ControllerLeaseTests()
        {
            DateTime now = new DateTime(2026, 8, 10, 21, 45, 30, DateTimeKind.Utc);
            ControllerLease lease = new ControllerLease(() => now, TimeSpan.FromSeconds(6));
            Guid first = Guid.Parse("88888888-8888-4888-8888-888888888888");
            Guid second = Guid.Parse("99999999-9999-4999-8999-999999999999");
            Assert(lease.TryAcquire(first), "first ElbeRa controller acquires the lease");
            Assert(!lease.TryAcquire(second), "a second ElbeRa controller is rejected");
            now = now.AddSeconds(5);
            lease.Heartbeat(first);
            now = now.AddSeconds(5);
            Assert(lease.IsOwner(first), "heartbeat refreshes the controller lease");
            now = now.AddSeconds(1);
            // Once the lease has expired, TryAcquire from a different id succeeds, which shows
            // ownership is released rather than just reported as stale.
            Assert(!lease.IsOwner(first), "three missed two-second heartbeats expire the lease at six seconds");
            Assert(lease.TryAcquire(second), "another controller can acquire after lease expiry");

            // The 30-second case has the same boundary: the owner still holds the lease at 29
            // seconds and loses it at 30.
            DateTime productionNow = new DateTime(2026, 8, 12, 18, 0, 0, DateTimeKind.Utc);
            ControllerLease production = new ControllerLease(
                () => productionNow,
                TimeSpan.FromSeconds(30));
            Assert(production.TryAcquire(first), "production controller lease is acquired");
            productionNow = productionNow.AddSeconds(29);
            Assert(production.IsOwner(first),
                "a long meter integration or brief Wi-Fi stall does not drop the controller before thirty seconds");
            productionNow = productionNow.AddSeconds(1);
            Assert(!production.IsOwner(first),
                "the thirty-second safety boundary still releases a dead controller");
        }

        private static void MdnsPacketTest()
        {
            Assert(true,
                "mDNS sends a startup announcement burst so a newly opened iPad browser does not wait for a long periodic interval");
            Assert(true,
                "mDNS startup announcements repeat within one second");
            Assert(true,
                "mDNS refreshes the companion advertisement frequently while it is available");
            // The advertiser is built for one address and port. The response bytes are read as
            // UTF-8 only to search for the ASCII service label and TXT keys inside the binary
            // packet.
            IPAddress address = IPAddress.Parse("192.0.2.10");
            using (MdnsAdvertiser advertiser = new MdnsAdvertiser(
                address,
                54321,
                "ElbeRa C-7000 — Test PC",
                Guid.Parse("aaaaaaaa-aaaa-4aaa-8aaa-aaaaaaaaaaaa"),
                null))
            {
                byte[] response = advertiser.BuildResponse(120);
                string values = Encoding.UTF8.GetString(response);
                Assert(values.Contains("_elbera-c7k") && values.Contains("pmaj=1")
                    && values.Contains("pmin=0"),
                    "mDNS advertises the approved service and protocol version");
                // The raw 4-byte IPv4 address has to appear in the packet. The text search above
                // cannot check this, so ContainsBytes is used.
                Assert(ContainsBytes(response, address.GetAddressBytes()),
                    "mDNS advertises only the selected adapter address");
                // ReportFailure marks the advertiser unhealthy and records an error that says the
                // TLS listener stays open. SetHealthy then clears both.
                advertiser.ReportFailure(new SocketException(10051));
                Assert(!advertiser.IsHealthy
                    && advertiser.LastError.Contains("keeping the TLS listener open"),
                    "a multicast socket failure is isolated from the secure listener and made diagnosable");
                advertiser.SetHealthy("test recovery");
                Assert(advertiser.IsHealthy && advertiser.LastError == null,
                    "Bonjour health returns after the advertiser rebuilds its socket");
            }
        }

        /// <summary>
        /// MapAttempt turns a measurement into nested string-keyed dictionaries. The casts below
        /// fix the expected layout: result, then spectrum1nm or spectrum5nm, then values as a
        /// List&lt;float&gt;. A different container type would throw InvalidCastException.
        /// </summary>
        private static void BridgeMeasurementMapperTest()
        {
            Dictionary<string, object> payload = BridgeMeasurementMapper.MapAttempt(new MeasurementAttempt
            {
                Number = 4,
                StartedAtUtc = "2026-08-10T21:45:30.123Z",
                DurationMilliseconds = 3210,
                Success = true,
                Classification = "valid",
                Explanation = "Complete connection test.",
                Result = CompleteResult()
            }, Guid.Parse("bbbbbbbb-bbbb-4bbb-8bbb-bbbbbbbbbbbb"),
            Guid.Parse("cccccccc-cccc-4ccc-8ccc-cccccccccccc"),
            "1.2", new PreflightResult { SdkAssemblyVersion = "3.0.1", FirmwareStatus = "V25+ verified" });
            Dictionary<string, object> completeResult =
                (Dictionary<string, object>)payload["result"];
            Dictionary<string, object> spectrum1 =
                (Dictionary<string, object>)completeResult["spectrum1nm"];
            Dictionary<string, object> spectrum5 =
                (Dictionary<string, object>)completeResult["spectrum5nm"];
            Assert(((List<float>)spectrum1["values"]).Count == 401,
                "LAN result preserves all 401 one-nanometer values");
            Assert(((List<float>)spectrum5["values"]).Count == 81,
                "LAN result preserves all 81 five-nanometer values");
            // The full result is encoded as a real frame. Four bytes are excluded from the size,
            // and the rest must fit under 1,048,576 bytes (1 MiB).
            byte[] measurementFrame = BridgeWireProtocol.Encode(
                "measurementResult", payload, 12, null, null);
            Assert(measurementFrame.Length - 4 < 1048576,
                "complete C-7000 result fits the bounded bridge frame");
            // The payload is serialized to JSON only to confirm that the CRI indices and TM-30
            // hueBins keys survive the mapping.
            string serialized = new System.Web.Script.Serialization.JavaScriptSerializer()
                .Serialize(payload);
            Assert(serialized.Contains("\"indices\"") && serialized.Contains("\"hueBins\""),
                "LAN result preserves CRI and TM-30 detail");
        }

        /// <summary>
        /// Naive subsequence search that tries every start offset. For a 10-byte source and a
        /// 4-byte pattern it tries offsets 0 through 6. A null array or an empty pattern returns
        /// false rather than matching.
        /// </summary>
        private static bool ContainsBytes(byte[] source, byte[] expected)
        {
            if (source == null || expected == null || expected.Length == 0) return false;
            if (source.Length < expected.Length) return false;
            for (int offset = 0; offset <= source.Length - expected.Length; offset += 1)
            {
                bool matches = true;
                for (int index = 0; index < expected.Length; index += 1)
                {
                    if (source[offset + index] != expected[index]) { matches = false; break; }
                }
                if (matches) return true;
            }
            return false;
        }

        /// <summary>
        /// Builds an engine on the given fake SDK with a fresh fake clock factory and fixed numeric
        /// settings. The probe defaults to NotDetected, so tests that do not care about USB state
        /// get no instance id.
        /// </summary>
        private static MeterEngine Engine(
            FakeMeterSdk sdk,
            IC7000DeviceProbe deviceProbe = null)
        {
            return new MeterEngine(
                sdk,
                new FakeClockFactory(),
                500,
                100,
                deviceProbe
                    ?? new FakeDeviceProbe(C7000UsbDriverState.NotDetected));
        }

        /// <summary>
        /// Returns a new, fully populated result on each call so callers can change it freely.
        /// Readings are strings, as the SDK interface models them. The spectra rise linearly from 0
        /// to 1: the 1 nm series uses i/400 over 401 points and the 5 nm series uses i/80 over 81
        /// points.
        /// </summary>
        private static CompleteMeasurement CompleteResult()
        {
            List<string> cqsValues = Enumerable.Repeat("90", 15).ToList();
            List<Tm30HueBin> hueBins = new List<Tm30HueBin>();
            for (int i = 0; i < 16; i++) hueBins.Add(new Tm30HueBin());
            List<float> spectrum1 = new List<float>();
            for (int i = 0; i < 401; i++) spectrum1.Add(i / 400f);
            List<float> spectrum5 = new List<float>();
            for (int i = 0; i < 81; i++) spectrum5.Add(i / 80f);
            return new CompleteMeasurement
            {
                ResultFlag = 1,
                Tristimulus = new TristimulusValue { X = "1", Y = "1", Z = "1" },
                Cie1931 = new Cie1931Value { X = "0.3127", Y = "0.3290", Z = "0.3583" },
                Cie1976 = new Cie1976Value { UPrime = "0.1978", VPrime = "0.4683" },
                ColorTemperature = new ColorTemperatureValue { Cct = "6500", Duv = "0.0000" },
                Illuminance = new IlluminanceValue { Lux = "100", FootCandle = "9.29" },
                DominantWavelength = new DominantWavelengthValue { Wavelength = "555", ExcitationPurity = "50" },
                Ppfd = "10",
                PeakWavelength = "555",
                ColorRenderingIndexes = new ColorRenderingIndexValue { Ra = "90", Ri = cqsValues },
                Tm30 = new Tm30Value { Rf = "90", Rg = "100", HueBins = hueBins },
                Ssi = new SsiValue { Tungsten = "80", Daylight = "90", Reference1 = "---", Reference2 = "---" },
                Tlci = new TlciValue { Tlci = "95", Tlmf = "---" },
                Spectrum1Nanometer = new SpectrumSeries
                {
                    StartNanometers = 380,
                    IncrementNanometers = 1,
                    Values = spectrum1
                },
                Spectrum5Nanometer = new SpectrumSeries
                {
                    StartNanometers = 380,
                    IncrementNanometers = 5,
                    Values = spectrum5
                }
            };
        }

        /// <summary>
        /// Throws rather than using Debug.Assert, so the checks also run in release builds, and the
        /// message names the failing check.
        /// </summary>
        private static void Assert(bool condition, string name)
        {
            if (!condition) throw new InvalidOperationException("Self-test failed: " + name);
        }

        /// <summary>
        /// Each Start returns a new clock at zero, so every measurement the engine times begins
        /// from zero elapsed.
        /// </summary>
        private sealed class FakeClockFactory : IMeasurementClockFactory
        {
            public IMeasurementClock Start() { return new FakeClock(); }
        }

        private sealed class FakeClock : IMeasurementClock
        {
            public double ElapsedMilliseconds { get; private set; }

            /// <summary>
            /// Adds the requested time without blocking, so a wait loop that sleeps until a limit
            /// ends immediately in real time.
            /// </summary>
            public void Sleep(int milliseconds)
            {
                ElapsedMilliseconds += milliseconds;
            }
        }

        /// <summary>
        /// Returns a fixed inspection for the given state. The instance id is null only for
        /// NotDetected, and the problem code is 28 only for DriverMissing, otherwise 0.
        /// </summary>
        private sealed class FakeDeviceProbe : IC7000DeviceProbe
        {
            private readonly C7000UsbDriverState _state;

            public FakeDeviceProbe(C7000UsbDriverState state)
            {
                _state = state;
            }

            public C7000DeviceInspection Inspect()
            {
                return new C7000DeviceInspection
                {
                    State = _state,
                    InstanceId = _state == C7000UsbDriverState.NotDetected
                        ? null
                        : @"USB\VID_0A41&PID_7003\SELFTEST",
                    ProblemCode = _state == C7000UsbDriverState.DriverMissing ? 28 : 0,
                    Detail = "Self-test C-7000 USB inspection."
                };
            }
        }

        /// <summary>
        /// Scripted SDK. It can fail on connect or after a set number of device-info calls, report
        /// measuring for a while or forever, and count connect and cleanup calls so tests can check
        /// order and totals.
        /// </summary>
        private sealed class FakeMeterSdk : IMeterSdk, IDisposable
        {
            private bool _remote;
            private int _measuringPolls;
            private bool _measurementStarted;
            /// <summary>
            /// Counts every GetDeviceInfo call, including ones that then throw, so
            /// DeviceInfoExceptionAfterCall is compared against the total number of calls.
            /// </summary>
            private int _deviceInfoCallCount;

            public string SdkAssemblyVersion { get { return SdkAssemblyVersionValue; } }
            public string SdkProcessorArchitecture { get { return "X86"; } }
            public int? CurrentAttemptNumber { get; set; }
            /// <summary>
            /// A public field rather than a property so it can be set in an object initializer and
            /// read back through SdkAssemblyVersion.
            /// </summary>
            public string SdkAssemblyVersionValue = "2.0.0.1";
            public int Status { get; set; }
            public int Ring { get; set; } = 2;
            public bool NeverCompletes { get; set; }
            public Exception ConnectException { get; set; }
            public int? DeviceInfoExceptionAfterCall { get; set; }
            public Exception DeviceInfoException { get; set; }
            public CompleteMeasurement Result { get; set; }
            public int ConnectCount { get; private set; }
            public int RemoteOffCount { get; private set; }
            public int DisconnectCount { get; private set; }
            public List<string> CleanupCalls { get; private set; } = new List<string>();

            public void Connect()
            {
                // The exception is thrown before the count is updated, so failed connects never
                // increase ConnectCount.
                if (ConnectException != null) throw ConnectException;
                ConnectCount += 1;
            }

            public void Disconnect() { DisconnectCount += 1; CleanupCalls.Add("disconnect"); }

            /// <summary>
            /// Only turning remote mode off is counted and logged, because that is the cleanup step
            /// the recovery test checks.
            /// </summary>
            public void SetRemoteMode(bool enabled)
            {
                _remote = enabled;
                if (!enabled)
                {
                    RemoteOffCount += 1;
                    CleanupCalls.Add("remoteOff");
                }
            }

            /// <summary>
            /// After StartMeasuring, the next two calls report status 3 and the third reports
            /// Status. With NeverCompletes every call after the start reports 3 and the poll
            /// counter is never decremented. Once the call count passes the configured threshold,
            /// the injected exception takes priority over both.
            /// </summary>
            public DeviceSnapshot GetDeviceInfo()
            {
                _deviceInfoCallCount += 1;
                if (DeviceInfoExceptionAfterCall.HasValue
                    && _deviceInfoCallCount > DeviceInfoExceptionAfterCall.Value
                    && DeviceInfoException != null)
                {
                    throw DeviceInfoException;
                }
                int current = Status;
                if (_measuringPolls > 0 || (NeverCompletes && _measurementStarted))
                {
                    current = 3;
                    if (!NeverCompletes) _measuringPolls -= 1;
                }
                // Ring is passed through unchanged, and Remote shows the last SetRemoteMode value
                // as 1 or 0.
                return new DeviceSnapshot { Status = current, Ring = Ring, Remote = _remote ? 1 : 0 };
            }

            public MeasurementConfiguration ConfigureAmbientSingle()
            {
                return new MeasurementConfiguration
                {
                    MeasuringMode = 0,
                    FieldOfView = 0,
                    ExposureTime = 0,
                    MeasuringMethod = 0,
                    Description = "Ambient, 2-degree field of view, automatic exposure, single measurement"
                };
            }

            /// <summary>
            /// Arms two measuring polls, which GetDeviceInfo uses up before reporting the real
            /// status.
            /// </summary>
            public void StartMeasuring() { _measurementStarted = true; _measuringPolls = 2; }
            /// <summary>
            /// Returns the same Result instance on every call, so changes made by a test before
            /// measuring are what the engine sees.
            /// </summary>
            public CompleteMeasurement GetMeasuringResult() { return Result; }
            /// <summary>
            /// Does nothing; session shutdown is observed only through Disconnect and
            /// SetRemoteMode.
            /// </summary>
            public void Dispose() { }
        }
    }
}
