/*
 * Coordinates one meter session by queuing every connect, refresh, test and disconnect on a worker
 * as a delegate that builds, uses or disposes a MeterEngine. _engine and _runtimeDirectory are
 * read and written only inside those queued delegates. Connect and refresh each allow one bounded
 * session reset: when the result code is disconnected, timeout or remoteModeFailed, the engine and
 * its SDK object are disposed and a fresh pair tries once more. The stopwatch clock given to each
 * engine and the adapter that exposes the external SDK through IMeterSdk live here as well.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
    internal sealed class MeterCoordinator : IDisposable
    {
        private readonly LocalLogStore _log;
        private readonly Func<string, IMeterSdk> _sdkFactory;
        private readonly IC7000DeviceProbe _deviceProbe;
        private readonly SerialStaWorker _worker = new SerialStaWorker();

        private MeterEngine _engine;
        private string _runtimeDirectory;
        private bool _disposed;

        /// <summary>
        /// The production constructor uses the Windows device probe. It passes RecordSdkCall to
        /// each SDK it creates, so that SDK's call records reach the log store.
        /// </summary>
        public MeterCoordinator(LocalLogStore log)
        {
            _log = log;
            _deviceProbe = new WindowsC7000DeviceProbe();
            _sdkFactory = runtimeDirectory => new TorvonexMeterSdk(runtimeDirectory, RecordSdkCall);
        }

        /// <summary>
        /// Unlike the public constructor, this one rejects a null log or factory. A null probe
        /// falls back to the Windows probe.
        /// </summary>
        internal MeterCoordinator(
            LocalLogStore log,
            Func<string, IMeterSdk> sdkFactory,
            IC7000DeviceProbe deviceProbe = null)
        {
            if (log == null) throw new ArgumentNullException("log");
            if (sdkFactory == null) throw new ArgumentNullException("sdkFactory");
            _log = log;
            _sdkFactory = sdkFactory;
            _deviceProbe = deviceProbe ?? new WindowsC7000DeviceProbe();
        }

        /// <summary>
        /// Makes at most two connection attempts. Any engine from an earlier connect is disposed
        /// first. When the first result needs a session reset, the engine is replaced after a 250
        /// ms pause and the second result is returned whatever it is. That engine stays in place
        /// even when it failed, so a later RefreshAsync can use it.
        /// </summary>
        public Task<PreflightResult> ConnectAsync(string runtimeDirectory)
        {
            ThrowIfDisposed();
            return _worker.Enqueue(delegate
            {
                DisposeEngine();
                _runtimeDirectory = runtimeDirectory;
                _engine = CreateEngine();
                // One busy Torvonex session can make the first connection attempt return a
                // generic UsbCommunication/RemoteModeFailed result even after Windows sees
                // the USB device. Retry once with a fresh SDK object before telling the
                // photographer that the SDK is unusable.
                PreflightResult firstAttempt = _engine.ConnectAndPreflight();
                if (!RequiresSessionReset(firstAttempt))
                {
                    return firstAttempt;
                }

                _log.Warning(
                    "meter.initialSessionResetStarted",
                    "The first C-7000 SDK connection did not open (" + firstAttempt.Code + "). A single clean SDK reconnect started.");
                DisposeEngine();
                Thread.Sleep(250);
                _engine = CreateEngine();
                PreflightResult secondAttempt = _engine.ConnectAndPreflight();
                if (secondAttempt.IsConnected)
                {
                    _log.Info("meter.initialSessionResetCompleted", "The C-7000 connected after one clean SDK-session reset.");
                }
                else if (RequiresSessionReset(secondAttempt) &&
                         !string.IsNullOrWhiteSpace(secondAttempt.UsbDeviceInstanceId))
                {
                    secondAttempt.Headline = "Windows sees the C-7000, but the SDK session is stuck";
                    secondAttempt.Guidance =
                        "The companion rebuilt the SDK session once and Windows still sees the meter. " +
                        "Select Recover C-7000 USB to restart only this meter device; you should not need to restart the computer.";
                }

                return secondAttempt;
            });
        }

        /// <summary>
        /// With no engine, it returns a newly built disconnected result and touches no SDK.
        /// Otherwise it refreshes the existing session; if the code needs a reset and a runtime
        /// directory is known, it rebuilds the engine once, with no pause, and reconnects.
        /// </summary>
        public Task<PreflightResult> RefreshAsync()
        {
            ThrowIfDisposed();
            return _worker.Enqueue(delegate
            {
                if (_engine == null)
                {
                    return new PreflightResult
                    {
                        Code = "disconnected",
                        Headline = "C-7000 is disconnected",
                        Guidance = "Select the external runtime folder and connect one C-7000 by USB."
                    };
                }

                PreflightResult result = _engine.RefreshPreflight();
                // A meter can miss the short per-command SDK deadline when the companion
                // tries to use a session that was opened too early. Keep the app runtime
                // loaded, dispose only the stale Torvonex object, and retry once. This is a
                // bounded single session reset rather than an unbounded probing loop.
                if (!RequiresSessionReset(result) || String.IsNullOrWhiteSpace(_runtimeDirectory))
                {
                    return result;
                }

                _log.Warning(
                    "meter.sessionResetStarted",
                    "The existing C-7000 SDK session became unusable during preflight (" + result.Code + "). A single automatic session reset started.");
                DisposeEngine();
                _engine = CreateEngine();
                PreflightResult recovered = _engine.ConnectAndPreflight();
                if (recovered.IsConnected)
                {
                    _log.Info("meter.sessionResetCompleted", "The C-7000 reconnected without restarting Windows.");
                }
                else
                {
                    _log.Warning("meter.sessionResetFailed", "The bounded C-7000 session reset did not reconnect the meter (" + recovered.Code + ").");
                    // The text is rewritten only for another reset code; any other failure code
                    // keeps the engine's own headline and guidance.
                    if (RequiresSessionReset(recovered))
                    {
                        recovered.Headline = "The C-7000 session did not reconnect";
                        recovered.Guidance =
                            "The companion reset the stale SDK session once, but USB communication is still unavailable. " +
                            "Unplug and reconnect the C-7000 USB cable or power-cycle the meter, then run preflight again. You should not need to restart Windows.";
                    }
                }

                return recovered;
            });
        }

        /// <summary>
        /// The missing-engine check runs inside the queued delegate, so it reflects the engine
        /// state when the delegate runs, not when TestAsync is called.
        /// </summary>
        public Task<TestMeasurementResult> TestAsync(CancellationToken cancellationToken)
        {
            ThrowIfDisposed();
            return _worker.Enqueue(delegate
            {
                if (_engine == null) throw new InvalidOperationException("Connect and complete preflight before testing a measurement.");
                return _engine.RunTestMeasurement(cancellationToken);
            });
        }

        /// <summary>
        /// After disposal this returns a completed task instead of throwing, so Dispose and
        /// repeated calls do nothing further.
        /// </summary>
        public Task DisconnectAsync()
        {
            if (_disposed) return Task.FromResult<object>(null);
            return _worker.Enqueue(delegate
            {
                DisposeEngine();
            });
        }

        private void RecordSdkCall(SdkCallRecord call)
        {
            _log.RecordSdkCall(call);
        }

        /// <summary>
        /// Each engine gets a new SDK object from the factory for the current runtime directory,
        /// plus a clock factory that starts one stopwatch per measurement.
        /// </summary>
        private MeterEngine CreateEngine()
        {
            return new MeterEngine(
                _sdkFactory(_runtimeDirectory),
                new StopwatchMeasurementClockFactory(),
                // Twenty seconds gives a meter that is still running its OEM boot/status
                // handshake time to answer while preserving a visible failure for genuine hangs.
                CompanionConstants.MeasurementTimeoutMilliseconds,
                CompanionConstants.PollIntervalMilliseconds,
                _deviceProbe);
        }

        /// <summary>
        /// Matches only the three exact, case-sensitive codes. Null or any other code, such as
        /// "ok", means no reset.
        /// </summary>
        internal static bool RequiresSessionReset(PreflightResult result)
        {
            if (result == null) return false;
            return String.Equals(result.Code, "disconnected", StringComparison.Ordinal)
                || String.Equals(result.Code, "timeout", StringComparison.Ordinal)
                || String.Equals(result.Code, "remoteModeFailed", StringComparison.Ordinal);
        }

        /// <summary>
        /// Clearing the field keeps a later call from disposing the same engine twice.
        /// </summary>
        private void DisposeEngine()
        {
            if (_engine == null) return;
            _engine.Dispose();
            _engine = null;
        }

        private void ThrowIfDisposed()
        {
            if (_disposed) throw new ObjectDisposedException("MeterCoordinator");
        }

        /// <summary>
        /// Blocks until the queued disconnect has run, then marks the coordinator disposed and
        /// disposes the worker even if the disconnect threw. _disposed is set afterwards because
        /// DisconnectAsync returns early once it is true.
        /// </summary>
        public void Dispose()
        {
            if (_disposed) return;
            try { DisconnectAsync().GetAwaiter().GetResult(); }
            finally
            {
                _disposed = true;
                _worker.Dispose();
            }
        }
    }

    /// <summary>
    /// Each Start returns a new clock whose stopwatch begins at that call.
    /// </summary>
    internal sealed class StopwatchMeasurementClockFactory : IMeasurementClockFactory
    {
        public IMeasurementClock Start()
        {
            return new StopwatchMeasurementClock();
        }
    }

    internal sealed class StopwatchMeasurementClock : IMeasurementClock
    {
        private readonly Stopwatch _stopwatch = Stopwatch.StartNew();

        public double ElapsedMilliseconds
        {
            get { return _stopwatch.Elapsed.TotalMilliseconds; }
        }

        /// <summary>
        /// Blocks the calling thread for the given time.
        /// </summary>
        public void Sleep(int milliseconds)
        {
            Thread.Sleep(milliseconds);
        }
    }

    /// <summary>
    /// Forwards each IMeterSdk member, and Dispose, to one external SDK wrapper built for the given
    /// runtime directory, passing the call recorder through.
    /// </summary>
    internal sealed class TorvonexMeterSdk : IMeterSdk, IDisposable
    {
        private readonly ExternalTorvonexSdk _sdk;

        public TorvonexMeterSdk(string runtimeDirectory, Action<SdkCallRecord> callRecorder)
        {
            _sdk = new ExternalTorvonexSdk(runtimeDirectory, callRecorder);
        }

        public string SdkAssemblyVersion { get { return _sdk.SdkAssemblyVersion; } }
        public string SdkProcessorArchitecture { get { return _sdk.SdkProcessorArchitecture; } }
        public int? CurrentAttemptNumber { get { return _sdk.CurrentAttemptNumber; } set { _sdk.CurrentAttemptNumber = value; } }
        public void Connect() { _sdk.Connect(); }
        public void Disconnect() { _sdk.Disconnect(); }
        public void SetRemoteMode(bool enabled) { _sdk.SetRemoteMode(enabled); }
        public DeviceSnapshot GetDeviceInfo() { return _sdk.GetDeviceInfo(); }
        public MeasurementConfiguration ConfigureAmbientSingle() { return _sdk.ConfigureAmbientSingle(); }
        public void StartMeasuring() { _sdk.StartMeasuring(); }
        public CompleteMeasurement GetMeasuringResult() { return _sdk.GetMeasuringResult(); }
        public void Dispose() { _sdk.Dispose(); }
    }
}
