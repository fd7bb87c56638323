/*
 * Exercises the meter path end to end: each case writes a meter file with Meter, then drives
 * MeterCoordinator or MeterEngine against the runtime folder and asserts on the preflight codes,
 * measurement results and SDK call log that come back. Cases() hands the four cases to TestRunner
 * by name. Meter sets a process-wide environment variable that points at one shared temp file, so
 * every case rewrites that file before it connects, and the cases run one after another. The
 * helpers Preflight and TestClassification each use a fresh log directory and delete it
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using ElbeRa.C7000.Proof;
using static ElbeRa.C7000.Companion.Tests.TestRunner;

namespace ElbeRa.C7000.Companion.Tests
{
    internal static class MeterPathTests
    {
        /// <summary>
        /// Each entry pairs the name printed on the pass or FAIL line with the method to run, and
        /// the order here is the order of the run.
        /// </summary>
        public static IEnumerable<KeyValuePair<string, Action>> Cases()
        {
            yield return Case("meter path: connect, test measurement and ready through the SDK", MeasurementReachesTheSdk);
            yield return Case("meter path: ring, firmware and low light from the meter file", MeterFileBlockers);
            yield return Case("meter path: USB probe turns a missing meter into driver or recovery guidance", UsbProbeGuidance);
            yield return Case("meter path: a meter that went away is put into remote mode again on reconnect", ReconnectRemoteMode);
        }

        private static void MeasurementReachesTheSdk()
        {
            // The later asserts compare against these values as strings, so x, y and lux must
            // match this text exactly.
            Meter("x=0.4476", "y=0.4074", "lux=812", "cct=2856", "duv=0.0001", "measuring_ms=300");
            string logDirectory = TemporaryDirectory("MeterPath");
            LocalLogStore logs = new LocalLogStore(logDirectory);
            try
            {
                using (MeterCoordinator coordinator = new MeterCoordinator(logs))
                {
                    // The first connect is expected to stop at firmwareVerificationRequired while
                    // still allowing a test, so a test measurement has to come before the meter
                    // counts as ready.
                    PreflightResult first = coordinator.ConnectAsync(RuntimeDirectory).GetAwaiter().GetResult();
                    Assert(first.Code == "firmwareVerificationRequired" && first.CanTest, "first preflight waits for a test measurement");
                    Assert(first.Configuration.Description == "Ambient, 2-degree field of view, automatic exposure, single measurement",
                        "the configuration read back is described");
                    Assert(first.SdkAssemblyVersion.StartsWith("2.", StringComparison.Ordinal), "the SDK's version is read from the loaded assembly");

                    TestMeasurementResult test = coordinator.TestAsync(CancellationToken.None).GetAwaiter().GetResult();
                    CompleteMeasurement result = test.Attempt.Result;
                    Assert(test.Attempt.Success && test.Attempt.Classification == "valid", "the test measurement is valid");
                    Assert(result.Cie1931.X == "0.4476" && result.Cie1931.Y == "0.4074" && result.Illuminance.Lux == "812",
                        "x, y and lux are those of the meter file");
                    // The assert requires 401 values in the 1 nm spectrum and 81 in the 5 nm
                    // spectrum.
                    Assert(result.Spectrum1Nanometer.Values.Count == 401 && result.Spectrum5Nanometer.Values.Count == 81,
                        "both spectra are complete");
                    Assert(test.Attempt.DeviceTransitions.Any(transition => transition.StatusName == "measuring"),
                        "the measuring state is recorded while the meter works");

                    // After a valid test measurement, a refresh must report ready; connect, then
                    // test, then refresh is the order that takes the coordinator from waiting to
                    // ready.
                    PreflightResult next = coordinator.RefreshAsync().GetAwaiter().GetResult();
                    Assert(next.Code == "ready" && next.IsReady, "the next preflight is ready");
                }
                // The call log is read only after the using block has ended, so the SK_Disconnect
                // made on disposal is already recorded and is expected as the last entry.
                List<SdkCallRecord> calls = logs.SnapshotSdkCalls();
                Assert(calls.Any(call => call.Name == "SK_Connect" && call.RawStatusHex == "0x00000000" && call.StatusName == "SUCCESS"),
                    "SDK calls reach the log store with their status");
                Assert(calls.Any(call => call.Name == "SK_GetMeasuringResult" && call.AttemptNumber == 1),
                    "the result call carries its attempt number");
                Assert(calls.Last().Name == "SK_Disconnect", "closing the coordinator disconnects the SDK");
            }
            finally
            {
                // Cleanup runs even when an assert throws, and the log store is cleared before its
                // directory is removed.
                logs.ClearLocalLogs();
                Directory.Delete(logDirectory, true);
            }
        }

        private static void MeterFileBlockers()
        {
            // Each Meter call replaces the whole file, so keys set for one check do not carry into
            // the next, and each helper call opens and disposes its own coordinator.
            Meter("ring=high");
            Assert(Preflight().Code == "wrongRingPosition", "a HIGH ring blocks the preflight");
            Meter("firmware=24", "measuring_ms=200");
            Assert(TestClassification() == "unsupportedFirmware", "firmware 24 gives N/A TM-30 and is refused");
            Meter("lux=0.5", "measuring_ms=200");
            Assert(TestClassification() == "lowLight", "0.5 lx is Under and explained as low light");
            Meter("model=C-800");
            Assert(Preflight().Code == "disconnected", "another model is not taken for a C-7000");
        }

        private static void UsbProbeGuidance()
        {
            // With connected=0 in each file, the expected outcome follows the usb key: missing
            // gives driverMissing with problem code 28, ready gives disconnected with recovery
            // guidance, and absent gives NotDetected.
            Meter("connected=0", "usb=missing");
            PreflightResult missing = Preflight();
            Assert(missing.Code == "driverMissing" && missing.UsbProblemCode == 28, "a code-28 C-7000 asks for the driver");
            Meter("connected=0", "usb=ready");
            PreflightResult stale = Preflight();
            Assert(stale.Code == "disconnected" && C7000UsbRecovery.IsExactC7000InstanceId(stale.UsbDeviceInstanceId)
                   && stale.Guidance.Contains("Recover C-7000 USB"), "a driver-ready meter without a session offers USB recovery");
            Meter("connected=0", "usb=absent");
            Assert(Preflight().UsbDriverState == "NotDetected", "no C-7000 on USB is reported as not detected");
        }

        private static void ReconnectRemoteMode()
        {
            // An empty meter file is expected to give a meter that connects, as the assert below
            // requires.
            Meter();
            // The engine is used directly with an SDK whose call callback discards every record,
            // so this case needs no log store.
            using (MeterEngine engine = new MeterEngine(new TorvonexMeterSdk(RuntimeDirectory, call => { })))
            {
                Assert(engine.ConnectAndPreflight().CanTest, "the meter connects in remote mode");
                Meter("connected=0", "usb=absent");
                Assert(engine.RefreshPreflight().Code == "disconnected", "the recheck sees the meter gone");
                Meter();
                // Connecting again after the meter was gone is expected to land at
                // firmwareVerificationRequired, the same code as a first connect in
                // MeasurementReachesTheSdk.
                Assert(engine.ConnectAndPreflight().Code == "firmwareVerificationRequired", "the reconnected meter enters remote mode again");
            }
        }

        /// <summary>
        /// Connects a new coordinator once against the current meter file and returns its
        /// preflight; the coordinator is disposed and the log directory deleted before the caller
        /// sees the result.
        /// </summary>
        private static PreflightResult Preflight()
        {
            string logDirectory = TemporaryDirectory("Preflight");
            try
            {
                using (MeterCoordinator coordinator = new MeterCoordinator(new LocalLogStore(logDirectory)))
                    return coordinator.ConnectAsync(RuntimeDirectory).GetAwaiter().GetResult();
            }
            finally { Directory.Delete(logDirectory, true); }
        }

        /// <summary>
        /// Connects and then runs one test measurement, returning only its classification; the
        /// connect result is not checked here.
        /// </summary>
        private static string TestClassification()
        {
            string logDirectory = TemporaryDirectory("Classification");
            try
            {
                using (MeterCoordinator coordinator = new MeterCoordinator(new LocalLogStore(logDirectory)))
                {
                    coordinator.ConnectAsync(RuntimeDirectory).GetAwaiter().GetResult();
                    return coordinator.TestAsync(CancellationToken.None).GetAwaiter().GetResult().Attempt.Classification;
                }
            }
            finally { Directory.Delete(logDirectory, true); }
        }
    }
}
