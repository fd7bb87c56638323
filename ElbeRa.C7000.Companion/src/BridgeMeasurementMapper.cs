/*
 * Turns a measurement attempt and a preflight result into nested dictionaries, lists and primitive
 * values with camel-case keys that a JSON serializer can write. MapAttempt builds the attempt
 * record, calls MapError only when the attempt failed and calls MapResult only when a result
 * object exists. MapResult sends every meter reading string through Value, so each reported
 * quantity becomes a small status/raw/numeric object rather than a bare number. MapStatus reduces
 * a preflight code and device data to one connection state with its message. The class is static
 * with no shared state, and every call builds fresh dictionaries.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ElbeRa.C7000.Proof;
namespace ElbeRa.C7000.Companion {
    internal static class BridgeMeasurementMapper {
        public static Dictionary<string, object> MapAttempt(MeasurementAttempt attempt, Guid requestedAttemptId, Guid sessionId, string elbeRaVersion, PreflightResult preflight) {
            if (attempt == null) throw new ArgumentNullException("attempt");
            DateTime started;
            // A start time that does not parse falls back to the current time, and a string
            // without an offset is read as UTC, so requestedAt is always a valid timestamp.
            if (!DateTime.TryParse(attempt.StartedAtUtc, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out started)) started = DateTime.UtcNow;
            // A negative duration is clamped to zero, so completedAt never precedes requestedAt; a
            // duration of 1500.4 adds 1500.4 ms here and is reported below as 1500.
            var completed = started.ToUniversalTime().AddMilliseconds(Math.Max(0, attempt.DurationMilliseconds));
            // A successful attempt gets a null error even if it carries an explanation.
            var error = attempt.Success ? null : MapError(attempt.Classification, attempt.Explanation);
            // Identifiers are written as lower-case hyphenated GUIDs, and a new recipeID is
            // generated on every call. Sequence is at least 1, so attempt numbers of 0 or -3 both
            // become 1. The dmx and configuration blocks hold fixed values and are not read from
            // the attempt. resultValidity is "valid" on success, "incomplete" for a failure with
            // no result and "invalidReading" for a failure that still has one.
            return new Dictionary<string, object> { {"id", requestedAttemptId.ToString("D").ToLowerInvariant()}, {"sessionID", sessionId.ToString("D").ToLowerInvariant()}, {"recipeID", Guid.NewGuid().ToString("D").ToLowerInvariant()}, {"anchorID", null}, {"profileID", Guid.Empty.ToString("D")}, {"sequence", Math.Max(1, attempt.Number)}, {"requestedAction", "startMeasurement"}, {"requestedAt", started.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture)}, {"completedAt", completed.ToString("o", CultureInfo.InvariantCulture)}, {"durationMilliseconds", (int)Math.Round(Math.Max(0, attempt.DurationMilliseconds))}, {"versions", new Dictionary<string, object> { {"elbeRaVersion", elbeRaVersion ?? "unknown"}, {"bridgeVersion", CompanionConstants.AppVersion}, {"protocolVersion", new Dictionary<string, object> { {"major", BridgeWireProtocol.ProtocolMajor}, {"minor", BridgeWireProtocol.ProtocolMinor}} }, {"windowsVersion", Environment.OSVersion.VersionString}, {"sdkVersion", preflight == null ? null : preflight.SdkAssemblyVersion}, {"meterModel", "C-7000"}, {"meterFirmwareVersion", preflight == null ? "V25+ capability not yet verified" : preflight.FirmwareStatus}} }, {"dmx", new Dictionary<string, object> { {"protocolName", "none (Phase 3 connection test)"}, {"universe", 0}, {"startAddress", 0}, {"channelValues", new Dictionary<string, object>()}, {"fixedChannelValues", new Dictionary<string, object>()}, {"resolution", "none"}, {"byteOrder", "none"}} }, {"configuration", new Dictionary<string, object> { {"mode", "ambient"}, {"method", "single"}, {"exposureTime", "automatic"}, {"fieldOfView", "degrees2"}, {"ssiReference", null}, {"tlciReference", null}} }, {"settleDelayMilliseconds", 0}, {"fixtureWarmupSatisfied", false}, {"sdkStatus", 0}, {"sdkResultPresent", attempt.Result != null}, {"result", attempt.Result == null ? null : MapResult(attempt.Result)}, {"blackoutReferenceAttemptID", null}, {"contaminationStatus", "notChecked"}, {"resultValidity", attempt.Success ? "valid" : attempt.Result == null ? "incomplete" : "invalidReading"}, {"acceptance", attempt.Success ? "supportingOnly" : "failed"}, {"error", error}, {"explanation", attempt.Explanation}};
        }
        /// <summary>
        /// With a null preflight the state stays meterDisconnected and the message and corrective
        /// action fall back to fixed disconnected texts.
        /// </summary>
        public static Dictionary<string, object> MapStatus(PreflightResult preflight) {
            var state = "meterDisconnected";
            if (preflight != null) switch (preflight.Code) {
                case "ready": state = "ready"; break;
                case "firmwareVerificationRequired": state = "connecting"; break;
                case "unsupportedRuntime": state = "runtimeMissing"; break;
                case "driverMissing": state = "driverMissing"; break;
                case "usbDeviceProblem": state = "hardwareError"; break;
                case "disconnected": state = "meterDisconnected"; break;
                case "unsupportedMeter": state = "unsupportedMeter"; break;
                case "unsupportedFirmware": state = "unsupportedFirmware"; break;
                case "calibrationRequired": state = "darkCalibrationRequired"; break;
                case "hardwareError": state = "hardwareError"; break;
                // The ring value picks the state: a missing device or ring 0 gives
                // ringUnpositioned, 1 gives ringCalibrationPosition, and any other value, such as
                // 2 or -1, gives ringHighPosition.
                case "wrongRingPosition": state = preflight.Device == null || preflight.Device.Ring == 0 ? "ringUnpositioned" : preflight.Device.Ring == 1 ? "ringCalibrationPosition" : "ringHighPosition"; break;
                // Unrecognised codes, including a null code, map to connecting when the meter
                // reports a connection and to meterDisconnected otherwise.
                default: state = preflight.IsConnected ? "connecting" : "meterDisconnected"; break;
            }
            // sdkStatus is 0 only for a connected meter and null otherwise, and remote mode counts
            // as enabled only when Remote equals exactly 1.
            return new Dictionary<string, object> {
                {"state", state},
                {"sdkStatus", preflight != null && preflight.IsConnected ? (object)0 : null},
                {"sdkDeviceState", preflight == null || preflight.Device == null ? null : (object)preflight.Device.Status},
                {"ringPosition", preflight == null || preflight.Device == null ? null : (object)preflight.Device.Ring},
                {"isRemoteModeEnabled", preflight != null && preflight.Device != null && preflight.Device.Remote == 1},
                {"message", preflight == null ? "The C-7000 is disconnected." : preflight.Headline},
                {"correctiveAction", preflight == null ? "Connect one C-7000 by USB and run preflight in the companion." : preflight.Guidance}
            };
        }
        /// <summary>
        /// A missing section produces Value(null), which reports status "missing", so every key is
        /// present whichever sections the meter filled in.
        /// </summary>
        private static Dictionary<string, object> MapResult(CompleteMeasurement result) {
            return new Dictionary<string, object> {
                {"tristimulus", new Dictionary<string, object> { {"x", Value(result.Tristimulus == null ? null : result.Tristimulus.X)}, {"y", Value(result.Tristimulus == null ? null : result.Tristimulus.Y)}, {"z", Value(result.Tristimulus == null ? null : result.Tristimulus.Z)}} },
                {"cie1931", new Dictionary<string, object> { {"x", Value(result.Cie1931 == null ? null : result.Cie1931.X)}, {"y", Value(result.Cie1931 == null ? null : result.Cie1931.Y)}, {"z", Value(result.Cie1931 == null ? null : result.Cie1931.Z)}} },
                {"cie1976", new Dictionary<string, object> { {"uPrime", Value(result.Cie1976 == null ? null : result.Cie1976.UPrime)}, {"vPrime", Value(result.Cie1976 == null ? null : result.Cie1976.VPrime)}} },
                {"cctKelvin", Value(result.ColorTemperature == null ? null : result.ColorTemperature.Cct)}, {"duv", Value(result.ColorTemperature == null ? null : result.ColorTemperature.Duv)}, {"illuminanceLux", Value(result.Illuminance == null ? null : result.Illuminance.Lux)},
                {"cri", new Dictionary<string, object> { {"ra", Value(result.ColorRenderingIndexes == null ? null : result.ColorRenderingIndexes.Ra)}, {"indices", result.ColorRenderingIndexes == null || result.ColorRenderingIndexes.Ri == null ? new List<Dictionary<string, object>>() : result.ColorRenderingIndexes.Ri.Select(Value).ToList()} }},
                {"tm30", new Dictionary<string, object> { {"fidelityIndex", Value(result.Tm30 == null ? null : result.Tm30.Rf)}, {"gamutIndex", Value(result.Tm30 == null ? null : result.Tm30.Rg)}, {"hueBins", MapHueBins(result.Tm30 == null ? null : result.Tm30.HueBins)} }},
                {"ssi", new Dictionary<string, object> { {"target", Value(result.Ssi == null ? null : result.Ssi.Tungsten)}, {"daylight", Value(result.Ssi == null ? null : result.Ssi.Daylight)}, {"reference1", Value(result.Ssi == null ? null : result.Ssi.Reference1)}, {"reference2", Value(result.Ssi == null ? null : result.Ssi.Reference2)} }},
                {"tlci", Value(result.Tlci == null ? null : result.Tlci.Tlci)}, {"tlmf", Value(result.Tlci == null ? null : result.Tlci.Tlmf)}, {"dominantWavelengthNanometers", Value(result.DominantWavelength == null ? null : result.DominantWavelength.Wavelength)}, {"excitationPurityPercent", Value(result.DominantWavelength == null ? null : result.DominantWavelength.ExcitationPurity)}, {"ppfd", Value(result.Ppfd)}, {"peakWavelengthNanometers", Value(result.PeakWavelength)}, {"spectrum1nm", Spectrum(result.Spectrum1Nanometer, 1)}, {"spectrum5nm", Spectrum(result.Spectrum5Nanometer, 5)}
            };
        }
        /// <summary>
        /// Index is the 1-based position in the list, so the third bin gets index 3. A null list
        /// gives an empty list, and bin coordinates are copied without passing through Value.
        /// </summary>
        private static List<Dictionary<string, object>> MapHueBins(List<Tm30HueBin> bins) {
            var result = new List<Dictionary<string, object>>();
            if (bins == null) return result;
            for (var i = 0; i < bins.Count; i++) {
                var bin = bins[i];
                result.Add(new Dictionary<string, object> { {"index", i + 1}, {"testX", bin.TestX}, {"testY", bin.TestY}, {"referenceX", bin.ReferenceX}, {"referenceY", bin.ReferenceY} });
            }
            return result;
        }
        /// <summary>
        /// A null spectrum yields start 380, the interval passed in and no values. When a spectrum
        /// exists, its own increment is used and the interval argument is ignored.
        /// </summary>
        private static Dictionary<string, object> Spectrum(SpectrumSeries spectrum, int interval) {
            return new Dictionary<string, object> { {"startNanometers", spectrum == null ? 380 : spectrum.StartNanometers}, {"intervalNanometers", spectrum == null ? interval : spectrum.IncrementNanometers}, {"values", spectrum == null || spectrum.Values == null ? new List<float>() : spectrum.Values} };
        }
        /// <summary>
        /// Classifies one reading string after trimming, with case-insensitive keywords: " over "
        /// gives overRange, " 12.5 " gives value 12.5, and empty or whitespace gives missing. Text
        /// that parses to NaN or infinity, such as "NaN", is reported as malformed rather than as a
        /// value.
        /// </summary>
        private static Dictionary<string, object> Value(string raw) {
            var status = "missing"; double numeric = 0; double? number = null;
            if (raw != null) {
                var trimmed = raw.Trim();
                if (string.Equals(trimmed, "Under", StringComparison.OrdinalIgnoreCase)) status = "underRange";
                else if (string.Equals(trimmed, "Over", StringComparison.OrdinalIgnoreCase)) status = "overRange";
                else if (string.Equals(trimmed, "N/A", StringComparison.OrdinalIgnoreCase)) status = "notAvailable";
                else if (string.Equals(trimmed, "---", StringComparison.OrdinalIgnoreCase)) status = "notSelected";
                else if (trimmed.Length == 0) status = "missing";
                else if (double.TryParse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture, out numeric) && !double.IsNaN(numeric) && !double.IsInfinity(numeric)) { status = "value"; number = numeric; }
                else status = "malformed";
            }
            // raw keeps the original untrimmed string, and numeric stays null for every status
            // except "value".
            return new Dictionary<string, object> { {"status", status}, {"raw", raw}, {"numeric", number} };
        }
        /// <summary>
        /// Maps a failure classification to an error code, a scope, a disposition and whether other
        /// readings may continue. Only the reading-specific cases (low light, over-range and
        /// malformed values) allow continuing; session-wide cases pause and black out. Unknown or
        /// null classifications become a transient SDK failure with a single retry.
        /// </summary>
        private static Dictionary<string, object> MapError(string classification, string explanation) {
            string code, scope, disposition; bool continuable;
            switch (classification) {
                case "lowLight": code = "lowLight"; scope = "readingSpecific"; disposition = "continueToNextReading"; continuable = true; break;
                case "overRange": case "outOfMeasurementRange": code = "overRange"; scope = "readingSpecific"; disposition = "continueToNextReading"; continuable = true; break;
                case "timeout": code = "measurementTimedOut"; scope = "transient"; disposition = "retryOnce"; continuable = false; break;
                case "wrongRingPosition": code = "incorrectRingPosition"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "calibrationRequired": code = "darkCalibrationRequired"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "disconnected": code = "meterDisconnected"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "driverMissing": code = "driverMissing"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "usbDeviceProblem": code = "hardwareError"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "unsupportedMeter": code = "unsupportedMeter"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "unsupportedFirmware": code = "unsupportedFirmware"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "hardwareError": code = "hardwareError"; scope = "sessionWide"; disposition = "pauseAndBlackout"; continuable = false; break;
                case "invalidNumeric": case "noMeasurementValue": code = "malformedResult"; scope = "readingSpecific"; disposition = "continueToNextReading"; continuable = true; break;
                default: code = "transientSDKFailure"; scope = "transient"; disposition = "retryOnce"; continuable = false; break;
            }
            // The scope is stored under "classification". The message falls back to a generic text
            // when the explanation is null, while correctiveAction holds the explanation as given
            // and may be null.
            return new Dictionary<string, object> { {"code", code}, {"classification", scope}, {"disposition", disposition}, {"sdkStatus", 0}, {"message", explanation ?? "The C-7000 measurement needs attention."}, {"correctiveAction", explanation}, {"mayContinueOtherReadings", continuable} };
        }
    }
}
