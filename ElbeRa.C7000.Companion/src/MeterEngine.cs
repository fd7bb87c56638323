/*
 * Runs a meter through connect, preflight and single test readings over an SDK session, and turns
 * device states, SDK errors and result data into PreflightResult and MeasurementAttempt values.
 * ConnectAndPreflight opens the session and calls EvaluateAndConfigure, which waits for a settled
 * status, checks status and ring, enables remote mode, confirms it and configures ambient single
 * mode. RefreshPreflight repeats that evaluation on an open session. RunTestMeasurement refreshes
 * preflight, starts measuring, polls until idle or the time limit, then shape-checks and
 * classifies the result and records a firmware verdict that later preflights read. The fields
 * _connected, _sessionOpened, _remote, _configuration, _lastDevice and that verdict are shared by
 * all of these; SafeDisconnect clears the session flags and configuration, and Dispose ends the
 * engine.
 */
using ElbeRa.C7000.Proof;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// Keeps session flags and the firmware verdict between calls, so the outcome of one test
    /// reading changes what later preflights report.
    /// </summary>
    internal sealed class MeterEngine : IDisposable
    {
        private readonly IMeterSdk _sdk;
        private readonly IMeasurementClockFactory _clockFactory;
        private readonly IC7000DeviceProbe _deviceProbe;
        /// <summary>
        /// Hard limit in milliseconds for the preflight settle wait and for a whole test reading;
        /// the constructor rejects zero or negative values.
        /// </summary>
        private readonly int _timeoutMilliseconds;
        /// <summary>
        /// Delay between GetDeviceInfo polls; the constructor requires it to be positive.
        /// </summary>
        private readonly int _pollMilliseconds;
        /// <summary>
        /// Set after a successful Connect. SafeDisconnect clears it, and so does FromException when
        /// the error maps to disconnected, driverMissing or usbDeviceProblem. RefreshPreflight
        /// refuses to run while it is false.
        /// </summary>
        private bool _connected;
        /// <summary>
        /// Set together with _connected on Connect and cleared only by SafeDisconnect, so
        /// SafeDisconnect still calls Disconnect after FromException has cleared _connected.
        /// </summary>
        private bool _sessionOpened;
        /// <summary>
        /// Records whether SetRemoteMode(true) was sent in this session, so EvaluateAndConfigure
        /// sends it once and SafeDisconnect knows to switch it off.
        /// </summary>
        private bool _remote;
        private bool _disposed;
        /// <summary>
        /// Three-state verdict: null until a test result decides it, true once a result carries
        /// usable TM-30 Rf and Rg, false once a successful reading lacks them. Nothing here resets
        /// it, not even SafeDisconnect, so it outlives reconnects.
        /// </summary>
        private bool? _firmwareSupported;
        /// <summary>
        /// Last value returned by ConfigureAmbientSingle; copied into every PreflightResult and set
        /// to null by SafeDisconnect.
        /// </summary>
        private MeasurementConfiguration _configuration;
        /// <summary>
        /// Most recent snapshot seen; results built from exceptions report it because they have no
        /// fresh snapshot of their own.
        /// </summary>
        private DeviceSnapshot _lastDevice;
        /// <summary>
        /// Counts test readings that got past preflight; blocked attempts don't advance it and
        /// carry number 0.
        /// </summary>
        private int _attemptNumber;

        /// <summary>
        /// Validates arguments eagerly, so the polling loops never run with a zero or negative
        /// interval or limit. A null probe falls back to WindowsC7000DeviceProbe.
        /// </summary>
        public MeterEngine(IMeterSdk sdk, IMeasurementClockFactory clockFactory, int timeoutMilliseconds, int pollMilliseconds, IC7000DeviceProbe deviceProbe = null)
        {
            if (sdk == null) throw new ArgumentNullException("sdk");
            if (clockFactory == null) throw new ArgumentNullException("clockFactory");
            if (timeoutMilliseconds <= 0) throw new ArgumentOutOfRangeException("timeoutMilliseconds");
            if (pollMilliseconds <= 0) throw new ArgumentOutOfRangeException("pollMilliseconds");
            _sdk = sdk;
            _clockFactory = clockFactory;
            _deviceProbe = deviceProbe ?? new WindowsC7000DeviceProbe();
            _timeoutMilliseconds = timeoutMilliseconds;
            _pollMilliseconds = pollMilliseconds;
        }

        /// <summary>
        /// Uses a stopwatch clock, the constant timeout and poll interval, and the default device
        /// probe.
        /// </summary>
        public MeterEngine(IMeterSdk sdk) : this(sdk, new StopwatchMeasurementClockFactory(), CompanionConstants.MeasurementTimeoutMilliseconds, CompanionConstants.PollIntervalMilliseconds, null)
        {
        }

        /// <summary>
        /// Opens the session if needed and runs the full preflight. Exceptions inside the try
        /// become a blocked result through FromException; only a disposed engine throws to the
        /// caller.
        /// </summary>
        public PreflightResult ConnectAndPreflight()
        {
            ThrowIfDisposed();
            try
            {
                Version version;
                if (!Version.TryParse(_sdk.SdkAssemblyVersion, out version) || version.Major < 2)
                    return Blocked("unsupportedRuntime", "The Torvonex runtime is too old", "Install the official C-7000 SDK/runtime version 2.0 or newer, then select that external folder.", null);
                // A second call while connected skips Connect and only re-evaluates the device.
                if (!_connected)
                {
                    _sdk.Connect();
                    // The flags are set only after Connect returns, so a throwing Connect leaves
                    // the engine disconnected and lets FromException choose the code.
                    _connected = true;
                    _sessionOpened = true;
                    // A new session starts out of remote mode, so it is requested again below.
                    _remote = false;
                }
                return EvaluateAndConfigure();
            }
            catch (Exception exception)
            {
                return FromException(exception);
            }
        }

        /// <summary>
        /// Re-evaluates an open session without connecting. When not connected, it returns a
        /// disconnected block at once without touching the SDK.
        /// </summary>
        public PreflightResult RefreshPreflight()
        {
            ThrowIfDisposed();
            if (!_connected) return Blocked("disconnected", "C-7000 is disconnected", "Connect one C-7000 by USB, leave only that meter attached, then select Connect.", null);
            try
            {
                return EvaluateAndConfigure();
            }
            catch (Exception exception)
            {
                return FromException(exception);
            }
        }

        /// <summary>
        /// Performs one ambient reading. Failures raised inside the measuring block become a
        /// classification on the returned attempt rather than an exception.
        /// </summary>
        public TestMeasurementResult RunTestMeasurement(CancellationToken cancellationToken)
        {
            ThrowIfDisposed();
            // A blocked preflight yields an attempt numbered 0 whose classification and
            // explanation are the preflight code and guidance, and no measuring starts.
            var preflight = RefreshPreflight();
            if (!preflight.CanTest)
                return new TestMeasurementResult { Attempt = FailedAttempt(preflight.Code, preflight.Guidance), Preflight = preflight };

            // The SDK is told the attempt number only for the duration of the attempt; the finally
            // block clears it again.
            _attemptNumber++;
            _sdk.CurrentAttemptNumber = _attemptNumber;
            var attempt = new MeasurementAttempt
            {
                Number = _attemptNumber,
                LightLevelLabel = "test",
                StartedAtUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture),
                Classification = "unknown"
            };
            // One clock covers the whole attempt, including the first snapshot and the result
            // fetch, and its elapsed time becomes the attempt duration.
            var clock = _clockFactory.Start();
            try
            {
                // The first snapshot is logged before the ring and state checks, so a rejected
                // attempt still shows what the meter reported.
                var initial = _sdk.GetDeviceInfo();
                AddTransition(attempt, clock, initial);
                RequireLowRing(initial);
                RequireMeasurableDevice(initial);
                _sdk.StartMeasuring();
                clock.Sleep(_pollMilliseconds);

                // Transitions are logged only when the status changes, and the first poll is
                // always logged because lastStatus starts null. Example: an initial status 0
                // followed by polls 3, 3, 0 gives transitions 0, 3, 0.
                int? lastStatus = null;
                DeviceSnapshot completed = null;
                while (clock.ElapsedMilliseconds < _timeoutMilliseconds)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    var snapshot = _sdk.GetDeviceInfo();
                    _lastDevice = snapshot;
                    if (!lastStatus.HasValue || lastStatus.Value != snapshot.Status)
                    {
                        AddTransition(attempt, clock, snapshot);
                        lastStatus = snapshot.Status;
                    }
                    // The ring and blocker checks repeat on every poll, so leaving LOW or entering
                    // dark calibration mid-reading aborts the attempt.
                    RequireLowRing(snapshot);
                    RequireNoSessionBlocker(snapshot);
                    // Status 0 (idle) or 1 (idle, out of range) ends the reading; status 1 is kept
                    // so ClassifyResult can report it as out of range.
                    if (snapshot.Status == 0 || snapshot.Status == 1)
                    {
                        completed = snapshot;
                        break;
                    }
                    clock.Sleep(_pollMilliseconds);
                }
                // Leaving the loop without a completed snapshot means the limit ran out; the
                // timeout handler below then disconnects.
                if (completed == null) throw new TimeoutException("This reading exceeded the 20-second hard limit. Reconnect the meter before another test.");

                attempt.Result = _sdk.GetMeasuringResult();
                // The limit is checked again after the fetch, so a fetch that crosses the limit
                // still counts as a timeout although the device had finished.
                if (clock.ElapsedMilliseconds > _timeoutMilliseconds)
                    throw new TimeoutException("This reading exceeded the 20-second hard limit while retrieving its result. Reconnect before another test.");
                // Shape validation throws InvalidDataException, which the generic handler records
                // as sdkError; the firmware verdict below is then left untouched.
                ValidateResultShape(attempt.Result);
                ClassifyResult(attempt, completed);
                // The firmware verdict comes only from a full, shape-checked result, so it is set
                // only when no exception was thrown above. A reading that ClassifyResult marked
                // unusable may confirm the capability but never denies it.
                if (HasFullFirmwareCapability(attempt.Result)) _firmwareSupported = true;
                else if (attempt.Success) _firmwareSupported = false;
                // A false verdict overrides a "valid" reading. The N/A TM-30 fields mean the whole
                // result is treated as unsupported.
                if (_firmwareSupported == false)
                {
                    attempt.Success = false;
                    attempt.Classification = "unsupportedFirmware";
                    attempt.Explanation = "TM-30 returned N/A. The reviewed Torvonex manual associates this with C-7000 firmware V24 or older. Update the meter to supported V25-or-newer firmware before calibration.";
                }
            }
            catch (OperationCanceledException exception)
            {
                // Cancellation keeps the session open; only timeouts and SDK errors classed as
                // disconnected or hardwareError call SafeDisconnect.
                attempt.Success = false;
                attempt.Classification = "cancelled";
                attempt.Explanation = exception.Message;
            }
            catch (TimeoutException exception)
            {
                attempt.Success = false;
                attempt.Classification = "timeout";
                attempt.Explanation = exception.Message;
                // In line with the message's reconnect guidance, the session is torn down here, so
                // CurrentPreflightAfterAttempt then reports disconnected.
                SafeDisconnect();
            }
            catch (WrongRingException exception)
            {
                attempt.Success = false;
                attempt.Classification = "wrongRingPosition";
                attempt.Explanation = exception.Message;
            }
            catch (HardwareStateException exception)
            {
                attempt.Success = false;
                // The exception carries its own classification, such as meterBusy,
                // calibrationRequired or hardwareError.
                attempt.Classification = exception.Code;
                attempt.Explanation = exception.Message;
            }
            catch (TorvonexSdkException exception)
            {
                attempt.Success = false;
                attempt.Classification = ClassifySdkError(exception);
                attempt.Explanation = ExplainSdkError(exception);
                // Only SDK errors classified as disconnected or hardwareError end the session; the
                // others leave it open for another attempt.
                if (attempt.Classification == "disconnected" || attempt.Classification == "hardwareError") SafeDisconnect();
            }
            catch (Exception exception)
            {
                attempt.Success = false;
                // Any other failure, including InvalidDataException from ValidateResultShape, is
                // reported as sdkError with its raw message.
                attempt.Classification = "sdkError";
                attempt.Explanation = exception.Message;
            }
            finally
            {
                // Duration is recorded on every path, failures included, and the attempt number is
                // cleared so later SDK calls are not tagged with it.
                attempt.DurationMilliseconds = clock.ElapsedMilliseconds;
                _sdk.CurrentAttemptNumber = null;
            }
            // The follow-up preflight comes from the attempt and engine state, with no further SDK
            // call.
            return new TestMeasurementResult { Attempt = attempt, Preflight = CurrentPreflightAfterAttempt(attempt) };
        }

        /// <summary>
        /// Checks a settled snapshot in order: calibration, hardware error, ring, flash standby,
        /// then idle. It then enables remote mode, reconfirms, configures ambient single mode and
        /// applies the firmware verdict. The first failing check wins; for example, a meter in dark
        /// calibration with the ring at CAL reports calibrationRequired, not wrongRingPosition.
        /// </summary>
        private PreflightResult EvaluateAndConfigure()
        {
            var settled = WaitForSettledDevice();
            _lastDevice = settled;
            if (settled.Status == 5) return Blocked("calibrationRequired", "Dark calibration is required", "Complete dark calibration on the meter. When it finishes, move the measuring ring to LOW and select Recheck.", settled);
            if (settled.Status == 6) return Blocked("hardwareError", "The C-7000 reports a hardware error", "Restart the meter and inspect its display. Do not continue until the hardware error clears.", settled);
            if (settled.Ring != 2) return Blocked("wrongRingPosition", "Move the measuring ring to LOW", RingCorrection(settled.Ring) + " Select Recheck after the ring is at LOW.", settled);
            if (settled.Status == 2) return Blocked("incorrectMeasurementMode", "Flash standby is not supported", "Set the meter to ambient measurement. The companion supports ambient single readings only.", settled);
            if (settled.Status != 0 && settled.Status != 1) return Blocked("meterBusy", "The C-7000 is not ready", "Wait for the meter to become idle, then select Recheck. Current state: " + DeviceStatusName(settled.Status) + ".", settled);

            // Remote mode is requested once per connection. _remote is reset by SafeDisconnect
            // and by a new connect, so a later refresh reuses the existing mode.
            if (!_remote)
            {
                _sdk.SetRemoteMode(true);
                _remote = true;
            }
            // A fresh snapshot after enabling remote mode must read Remote 1, and the ring is
            // checked again on this newer snapshot.
            var confirmation = _sdk.GetDeviceInfo();
            _lastDevice = confirmation;
            if (confirmation.Remote != 1) return Blocked("remoteModeFailed", "The meter did not enter remote mode", "Disconnect and reconnect the meter. If this repeats, restart the meter and the companion.", confirmation);
            if (confirmation.Ring != 2) return Blocked("wrongRingPosition", "Move the measuring ring to LOW", RingCorrection(confirmation.Ring) + " Select Recheck after the ring is at LOW.", confirmation);

            // Configuration happens before the verdict check, so a meter already known to be
            // unsupported is still configured, and its blocked result carries that configuration.
            _configuration = _sdk.ConfigureAmbientSingle();
            if (_firmwareSupported == false)
                return Blocked("unsupportedFirmware", "The C-7000 firmware is not supported", "Update the meter to firmware V25 or newer, restart it, then reconnect.", confirmation);
            // Without a verdict the meter can be tested but is not marked ready; only a result
            // with usable TM-30 data turns preflight to ready.
            if (_firmwareSupported.GetValueOrDefault())
                return Result(true, true, "ready", "C-7000 is ready", "Ambient single mode, LOW ring, remote mode, and V25+ result capability are verified.", confirmation, "V25+ result capability verified by TM-30 data");
            return Result(true, false, "firmwareVerificationRequired", "Meter connected — run Test Measurement", "The SDK does not expose the exact firmware number. A complete test result will verify the V25+ TM-30 capability.", confirmation, "Exact version unavailable from SDK; awaiting test measurement");
        }

        /// <summary>
        /// Polls until the status is neither 3 (measuring) nor 4 (initializing) and returns the
        /// first such snapshot. Any other status, errors included, counts as settled and is judged
        /// by the caller. When the limit passes it throws TimeoutException, which FromException
        /// turns into a timeout block.
        /// </summary>
        private DeviceSnapshot WaitForSettledDevice()
        {
            var clock = _clockFactory.Start();
            while (clock.ElapsedMilliseconds < _timeoutMilliseconds)
            {
                var snapshot = _sdk.GetDeviceInfo();
                if (snapshot.Status != 3 && snapshot.Status != 4) return snapshot;
                clock.Sleep(_pollMilliseconds);
            }
            throw new TimeoutException("The C-7000 did not become idle within 20 seconds during preflight.");
        }

        /// <summary>
        /// Builds the post-attempt status from engine state. A lost connection comes first, then
        /// ring and attention-needing classifications, then the firmware verdict. With verified
        /// firmware the meter stays ready even when this reading failed, and only the headline
        /// tells the two cases apart.
        /// </summary>
        private PreflightResult CurrentPreflightAfterAttempt(MeasurementAttempt attempt)
        {
            if (!_connected) return Blocked("disconnected", "C-7000 is disconnected", "Reconnect the meter and rerun preflight before another test.", _lastDevice);
            if (attempt.Classification == "wrongRingPosition") return Blocked("wrongRingPosition", "Move the measuring ring to LOW", attempt.Explanation, _lastDevice);
            if (attempt.Classification == "calibrationRequired" || attempt.Classification == "hardwareError")
                return Blocked(attempt.Classification, "The meter needs attention", attempt.Explanation, _lastDevice);
            if (_firmwareSupported == false) return Blocked("unsupportedFirmware", "The C-7000 firmware is not supported", "Update the meter to firmware V25 or newer, restart it, then reconnect.", _lastDevice);
            if (_firmwareSupported.GetValueOrDefault()) return Result(true, true, "ready", attempt.Success ? "Test measurement complete — C-7000 is ready" : "Meter is ready; this test reading needs attention", attempt.Explanation, _lastDevice, "V25+ result capability verified by TM-30 data");
            return Result(true, false, "firmwareVerificationRequired", "Run a complete test measurement", attempt.Explanation, _lastDevice, "Exact version unavailable from SDK; awaiting complete TM-30 result");
        }

        /// <summary>
        /// For an SDK error classified as disconnected, the USB probe refines the code to
        /// driverMissing or usbDeviceProblem. All three codes clear _connected, so RefreshPreflight
        /// stays blocked until a reconnect.
        /// </summary>
        private PreflightResult FromException(Exception exception)
        {
            var sdk = exception as TorvonexSdkException;
            if (sdk != null) {
                var code = ClassifySdkError(sdk);
                C7000DeviceInspection usb = null;
                if (code == "disconnected") {
                    // The probe runs only for disconnected codes; other SDK errors leave usb null,
                    // and the result's USB fields stay unset.
                    usb = _deviceProbe.Inspect();
                    if (usb.State == C7000UsbDriverState.DriverMissing) code = "driverMissing";
                    else if (usb.State == C7000UsbDriverState.DeviceProblem) code = "usbDeviceProblem";
                }
                if (code == "disconnected") _connected = false;
                // _sessionOpened stays set here, so a later SafeDisconnect still closes the SDK
                // session.
                if (code == "driverMissing" || code == "usbDeviceProblem") _connected = false;
                var driverResult = Blocked(code, HeadlineForCode(code), ExplainSdkError(sdk, code, usb), _lastDevice);
                ApplyUsbInspection(driverResult, usb);
                return driverResult;
            }
            var timeout = exception as TimeoutException;
            if (timeout != null) return Blocked("timeout", "The meter did not become ready", timeout.Message, _lastDevice);
            return Blocked("sdkError", "The Torvonex runtime reported an error", exception.Message + " Restart the companion and meter if the condition repeats.", _lastDevice);
        }

        /// <summary>
        /// A blocked result can be neither tested nor ready, and its firmware text comes from the
        /// current verdict.
        /// </summary>
        private PreflightResult Blocked(string code, string headline, string guidance, DeviceSnapshot device)
        {
            return Result(false, false, code, headline, guidance, device, FirmwareStatusText());
        }

        /// <summary>
        /// Reads _connected, the SDK version and architecture, and the configuration at the moment
        /// of the call, so changes made earlier in the same call, as in FromException, are
        /// reflected.
        /// </summary>
        private PreflightResult Result(bool canTest, bool ready, string code, string headline, string guidance, DeviceSnapshot device, string firmwareStatus)
        {
            return new PreflightResult
            {
                IsConnected = _connected,
                CanTest = canTest,
                IsReady = ready,
                Code = code,
                Headline = headline,
                Guidance = guidance,
                SdkAssemblyVersion = _sdk.SdkAssemblyVersion,
                SdkProcessorArchitecture = _sdk.SdkProcessorArchitecture,
                FirmwareStatus = firmwareStatus,
                Device = device,
                Configuration = _configuration
            };
        }

        /// <summary>
        /// Maps the verdict to text: true, false and null each get their own wording.
        /// </summary>
        private string FirmwareStatusText()
        {
            if (_firmwareSupported.GetValueOrDefault()) return "V25+ result capability verified by TM-30 data";
            if (_firmwareSupported == false) return "Unsupported: TM-30 indicates V24 or older";
            return "Exact version unavailable from SDK; awaiting test measurement";
        }

        /// <summary>
        /// Number 0 marks that no measurement started and that the attempt counter was not
        /// advanced.
        /// </summary>
        private static MeasurementAttempt FailedAttempt(string classification, string explanation)
        {
            return new MeasurementAttempt
            {
                Number = 0,
                LightLevelLabel = "test",
                StartedAtUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture),
                Success = false,
                Classification = classification,
                Explanation = explanation
            };
        }

        /// <summary>
        /// Checks in order: device status 1, the SDK result flag, the illuminance Under and Over
        /// markers, any marker in x, y or lux, then numeric parsing. The first failing check sets
        /// the classification and returns. Only when every check passes is the attempt valid; CCT
        /// and Duv are then only reported and never fail it.
        /// </summary>
        internal static void ClassifyResult(MeasurementAttempt attempt, DeviceSnapshot completedState)
        {
            var result = attempt.Result;
            if (completedState.Status == 1)
            {
                attempt.Success = false;
                attempt.Classification = "outOfMeasurementRange";
                attempt.Explanation = "The meter reported out of measurement range. Adjust the source level and repeat.";
                return;
            }
            // ResultFlag must be exactly 1; any other value, 0 included, means no value.
            if (result.ResultFlag != 1)
            {
                attempt.Success = false;
                attempt.Classification = "noMeasurementValue";
                attempt.Explanation = "The SDK returned no measurement value. Recheck the meter and source, then repeat.";
                return;
            }
            // Under and Over on illuminance get their own guidance before the general marker
            // check, so lux "Over" yields overRange rather than outOfMeasurementRange.
            if (IsSentinel(result.Illuminance.Lux, "Under"))
            {
                attempt.Success = false;
                attempt.Classification = "lowLight";
                attempt.Explanation = "Light at the meter is too low. Increase fixture output or move the meter closer while preserving even emitter mixing.";
                return;
            }
            if (IsSentinel(result.Illuminance.Lux, "Over"))
            {
                attempt.Success = false;
                attempt.Classification = "overRange";
                attempt.Explanation = "Light at the meter is over range. Back the meter away from the source or reduce output, then repeat.";
                return;
            }

            // x, y and lux are the values calibration depends on; each must be present and
            // numeric.
            var nominalFields = new List<KeyValuePair<string, string>>
            {
                new KeyValuePair<string, string>("CIE1931.x", result.Cie1931.X),
                new KeyValuePair<string, string>("CIE1931.y", result.Cie1931.Y),
                new KeyValuePair<string, string>("Illuminance.Lux", result.Illuminance.Lux)
            };
            // Markers are reported with their field names; for example, x of "N/A" and lux of
            // "---" give "CIE1931.x=N/A, Illuminance.Lux=---".
            var sentinels = nominalFields.Where(field => IsKnownSentinel(field.Value)).Select(field => field.Key + "=" + field.Value).ToList();
            if (sentinels.Count > 0)
            {
                attempt.Success = false;
                attempt.Classification = "outOfMeasurementRange";
                attempt.Explanation = "Required calibration values are out of range: " + string.Join(", ", sentinels) + ".";
                return;
            }
            // Null, empty or text such as "12,5" fails invariant parsing, as do NaN and infinity,
            // and is reported here.
            var invalid = nominalFields.Where(field => !IsFiniteNumber(field.Value)).Select(field => field.Key).ToList();
            if (invalid.Count > 0)
            {
                attempt.Success = false;
                attempt.Classification = "invalidNumeric";
                attempt.Explanation = "The meter returned invalid required values: " + string.Join(", ", invalid) + ".";
                return;
            }
            attempt.Success = true;
            attempt.Classification = "valid";
            // A null ColorTemperature makes both CCT and Duv missing. The deferred query runs
            // once, when ToList is called below.
            var optional = new[]
            {
                new KeyValuePair<string, string>("CCT", result.ColorTemperature == null ? null : result.ColorTemperature.Cct),
                new KeyValuePair<string, string>("Duv", result.ColorTemperature == null ? null : result.ColorTemperature.Duv)
            }.Where(field => !IsFiniteNumber(field.Value));
            // Missing values read as "missing" and others keep their reported text; for example, a
            // null ColorTemperature gives "CCT=missing, Duv=missing".
            var incomplete = optional.Select(field => field.Key + "=" + (field.Value ?? "missing")).ToList();
            attempt.Explanation = incomplete.Count == 0
                ? "Complete x/y, CCT, Duv, illuminance, color-quality, CRI, TM-30, 1 nm spectrum, and 5 nm spectrum data captured."
                : "Usable x/y and illuminance plus the complete meter result were captured. The meter reported " + string.Join(", ", incomplete) + ". Those values were preserved as reported and do not invalidate a foundation or gamut reading.";
        }

        /// <summary>
        /// Requires fixed sizes: 401 one-nanometer values, 81 five-nanometer values, 15 CRI Ri
        /// entries and 16 TM-30 hue bins. Contents are not checked, and the first mismatch throws.
        /// RunTestMeasurement calls it before ClassifyResult.
        /// </summary>
        internal static void ValidateResultShape(CompleteMeasurement result)
        {
            if (result == null) throw new InvalidDataException("The SDK returned no measurement result.");
            if (result.Spectrum1Nanometer == null || result.Spectrum1Nanometer.Values == null || result.Spectrum1Nanometer.Values.Count != 401)
                throw new InvalidDataException("The SDK result did not contain 401 one-nanometer spectrum values.");
            if (result.Spectrum5Nanometer == null || result.Spectrum5Nanometer.Values == null || result.Spectrum5Nanometer.Values.Count != 81)
                throw new InvalidDataException("The SDK result did not contain 81 five-nanometer spectrum values.");
            if (result.ColorRenderingIndexes == null || result.ColorRenderingIndexes.Ri == null || result.ColorRenderingIndexes.Ri.Count != 15)
                throw new InvalidDataException("The SDK result did not contain CRI R1-R15.");
            if (result.Tm30 == null || result.Tm30.HueBins == null || result.Tm30.HueBins.Count != 16)
                throw new InvalidDataException("The SDK result did not contain 16 TM-30 hue bins.");
        }

        /// <summary>
        /// True only when TM-30 Rf and Rg are both non-blank and neither equals N/A in any casing;
        /// for example, Rf "92" with Rg "n/a" counts as lacking capability.
        /// </summary>
        internal static bool HasFullFirmwareCapability(CompleteMeasurement result)
        {
            return result != null && result.Tm30 != null
                && !string.IsNullOrWhiteSpace(result.Tm30.Rf)
                && !string.IsNullOrWhiteSpace(result.Tm30.Rg)
                && !IsSentinel(result.Tm30.Rf, "N/A") && !IsSentinel(result.Tm30.Rg, "N/A");
        }

        /// <summary>
        /// Records the status, remote, button and ring codes, readable names and the clock's
        /// elapsed time, building a timeline of the attempt.
        /// </summary>
        private static void AddTransition(MeasurementAttempt attempt, IMeasurementClock clock, DeviceSnapshot snapshot)
        {
            attempt.DeviceTransitions.Add(new DeviceTransition
            {
                ElapsedMilliseconds = clock.ElapsedMilliseconds,
                StatusCode = snapshot.Status,
                StatusName = DeviceStatusName(snapshot.Status),
                RemoteCode = snapshot.Remote,
                ButtonCode = snapshot.Button,
                RingCode = snapshot.Ring,
                RingName = RingName(snapshot.Ring)
            });
        }

        /// <summary>
        /// Used on the first snapshot only. Besides the blockers it rejects any state other than 0
        /// or 1, such as flash standby, with meterBusy; during polling only the blockers are
        /// checked, because measuring states occur there.
        /// </summary>
        private static void RequireMeasurableDevice(DeviceSnapshot device)
        {
            RequireNoSessionBlocker(device);
            if (device.Status != 0 && device.Status != 1)
                throw new HardwareStateException("meterBusy", "The C-7000 is not idle: " + DeviceStatusName(device.Status) + ".");
        }

        private static void RequireNoSessionBlocker(DeviceSnapshot device)
        {
            if (device.Status == 5) throw new HardwareStateException("calibrationRequired", "Dark calibration is required. Complete it on the meter, then return the ring to LOW.");
            if (device.Status == 6) throw new HardwareStateException("hardwareError", "The C-7000 reports a hardware error. Restart and inspect the meter before continuing.");
        }

        /// <summary>
        /// Ring 2 (LOW) is the only position accepted. The message joins the ring name and its
        /// correction; for example, ring 3 is named high and gets the HIGH guidance.
        /// </summary>
        private static void RequireLowRing(DeviceSnapshot device)
        {
            if (device.Ring != 2) throw new WrongRingException("C-7000 ring is " + RingName(device.Ring) + ". " + RingCorrection(device.Ring));
        }

        /// <summary>
        /// Unknown codes keep their number, for example 9 becomes "unknown(9)", so logs still show
        /// the raw value.
        /// </summary>
        internal static string DeviceStatusName(int status)
        {
            switch (status)
            {
                case 0: return "idle";
                case 1: return "idleOutOfMeasurementRange";
                case 2: return "flashStandby";
                case 3: return "measuring";
                case 4: return "initializing";
                case 5: return "darkCalibration";
                case 6: return "hardwareError";
                default: return "unknown(" + status.ToString(CultureInfo.InvariantCulture) + ")";
            }
        }

        internal static string RingName(int ring)
        {
            switch (ring)
            {
                case 0: return "unpositioned";
                case 1: return "cal";
                case 2: return "low";
                case 3: return "high";
                default: return "unknown(" + ring.ToString(CultureInfo.InvariantCulture) + ")";
            }
        }

        /// <summary>
        /// Ring 2 falls to the default text; callers here only ask when the ring is not at LOW.
        /// </summary>
        internal static string RingCorrection(int ring)
        {
            switch (ring)
            {
                case 0: return "Seat the measuring ring in a defined position, then select LOW.";
                case 1: return "Complete dark calibration, then return the measuring ring to LOW.";
                case 3: return "HIGH is not valid for this ambient workflow. Move the measuring ring to LOW.";
                default: return "Move the measuring ring to LOW.";
            }
        }

        /// <summary>
        /// The status code is reinterpreted as unsigned, so constants above int.MaxValue compare
        /// directly; codes not listed become sdkError.
        /// </summary>
        internal static string ClassifySdkError(TorvonexSdkException exception)
        {
            uint code = unchecked((uint)exception.StatusCode);
            if (code == 0x20210002 || code == 0x20210003) return "disconnected";
            if (code == 0x80000003 || code == 0x80000004) return "unsupportedMeter";
            if (code == 0x2021000f) return "timeout";
            return "sdkError";
        }

        /// <summary>
        /// Overload for callers without a USB inspection; it classifies the error itself.
        /// </summary>
        internal static string ExplainSdkError(TorvonexSdkException exception)
        {
            return ExplainSdkError(exception, ClassifySdkError(exception), null);
        }

        /// <summary>
        /// The code may be one refined by FromException, so it can differ from the exception's own
        /// classification. The disconnected text depends on whether the probe found the driver
        /// ready.
        /// </summary>
        private static string ExplainSdkError(TorvonexSdkException exception, string code, C7000DeviceInspection usb)
        {
            if (code == "driverMissing") return "Windows sees the connected C-7000, but its official Torvonex USB driver is missing. Select Install C-7000 Driver in the companion, approve the Torvonex installer, then run preflight again.";
            if (code == "usbDeviceProblem") return (usb == null ? "Windows reports a problem with the connected C-7000 USB device." : usb.Detail) + " Select Recover C-7000 USB to restart only this meter device, then rerun preflight.";
            if (code == "disconnected") {
                if (usb != null && usb.State == C7000UsbDriverState.DriverReady)
                    return "Windows sees the C-7000 and its driver, but the Torvonex SDK session did not open. The companion will reset the SDK session once. If it still fails, select Recover C-7000 USB; a Windows restart should not normally be required.";
                return "Windows does not currently see a usable C-7000 USB device. Connect and power on one meter, then run preflight again. If Windows detects it without a driver, the companion will offer Install C-7000 Driver.";
            }
            if (code == "unsupportedMeter") return "The official runtime rejected the connected device or command. This build supports one C-7000 only; C-700, C-700R, and C-800 are not supported.";
            if (code == "timeout") return "The Torvonex SDK timed out. Reconnect the meter and repeat the preflight.";
            return exception.Message + " Restart the companion and meter if the condition repeats.";
        }

        /// <summary>
        /// Codes not listed, such as sdkError, share the generic headline.
        /// </summary>
        private static string HeadlineForCode(string code) {
            if (code == "driverMissing") return "C-7000 USB driver is not installed";
            if (code == "usbDeviceProblem") return "Windows reports a C-7000 USB problem";
            if (code == "disconnected") return "No C-7000 connection found";
            if (code == "unsupportedMeter") return "Unsupported meter or command";
            if (code == "timeout") return "The Torvonex SDK timed out";
            return "The Torvonex runtime reported an error";
        }

        /// <summary>
        /// Copies probe details onto the result; a null inspection, as for errors other than
        /// disconnects, leaves those fields untouched.
        /// </summary>
        private static void ApplyUsbInspection(PreflightResult result, C7000DeviceInspection inspection) {
            if (result == null || inspection == null) return;
            result.UsbDriverState = inspection.State.ToString();
            result.UsbDeviceInstanceId = inspection.InstanceId;
            result.UsbProblemCode = inspection.ProblemCode;
        }

        /// <summary>
        /// The four marker strings treated as non-numbers for x, y and lux.
        /// </summary>
        private static bool IsKnownSentinel(string value)
        {
            return IsSentinel(value, "Under") || IsSentinel(value, "Over") || IsSentinel(value, "N/A") || IsSentinel(value, "---");
        }

        /// <summary>
        /// Ordinal, case-insensitive equality; a null value matches no marker.
        /// </summary>
        private static bool IsSentinel(string value, string sentinel)
        {
            return string.Equals(value, sentinel, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Parsing uses the invariant culture, so a comma decimal separator is rejected. NaN and
        /// infinity are excluded separately because text such as "NaN" parses successfully.
        /// </summary>
        private static bool IsFiniteNumber(string value)
        {
            double parsed;
            return double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out parsed) && !double.IsNaN(parsed) && !double.IsInfinity(parsed);
        }

        /// <summary>
        /// Best-effort teardown: switches remote mode off if it was on, then disconnects if any
        /// session flag was set. Each SDK error is swallowed, so teardown continues past it. The
        /// firmware verdict and attempt counter are kept.
        /// </summary>
        public void SafeDisconnect()
        {
            if (_disposed) return;
            // Captured before _remote is cleared, so a session known only through remote mode is
            // still disconnected.
            bool shouldDisconnect = _sessionOpened || _connected || _remote;
            if (_remote)
            {
                try { _sdk.SetRemoteMode(false); } catch { }
                _remote = false;
            }
            if (shouldDisconnect)
            {
                try { _sdk.Disconnect(); } catch { }
            }
            _connected = false;
            _sessionOpened = false;
            _configuration = null;
        }

        private void ThrowIfDisposed()
        {
            if (_disposed) throw new ObjectDisposedException("MeterEngine");
        }

        /// <summary>
        /// Disconnects before disposing the SDK and marks the engine disposed last, because
        /// SafeDisconnect does nothing once _disposed is set; repeat calls do nothing.
        /// </summary>
        public void Dispose()
        {
            if (_disposed) return;
            SafeDisconnect();
            _sdk.Dispose();
            _disposed = true;
        }
    }

    /// <summary>
    /// RunTestMeasurement maps this to wrongRingPosition, which CurrentPreflightAfterAttempt then
    /// reports as a blocked preflight.
    /// </summary>
    internal sealed class WrongRingException : Exception
    {
        public WrongRingException(string message) : base(message) { }
    }

    /// <summary>
    /// Carries a classification code with the message; RunTestMeasurement copies Code straight into
    /// the attempt.
    /// </summary>
    internal sealed class HardwareStateException : Exception
    {
        public HardwareStateException(string code, string message) : base(message) { Code = code; }
        public string Code { get; private set; }
    }
}
