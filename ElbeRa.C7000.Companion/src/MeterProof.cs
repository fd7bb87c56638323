/*
 * Describes one meter measurement attempt and its outcome as plain data, plus the exception raised
 * when an SDK call returns a bad status. A MeasurementAttempt owns a list of DeviceTransition
 * records and an optional CompleteMeasurement, which in turn groups smaller value classes by
 * colour metric. The [DataContract] types fix their serialized member order with Order, so the
 * exported layout follows those numbers rather than declaration order. Most measured values are
 * strings so that the SDK's out-of-range markers survive. Spectra and TM-30 hue bins are the
 * exception and hold floats. DeviceSnapshot and MeasurementConfiguration carry no contract
 * attributes and hold only integer codes and a description.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.Serialization;

namespace ElbeRa.C7000.Proof
{
    /// <summary>
    /// One SK_GetDeviceInfo reading as plain integers: SKF_STATUS_DEVICE, SKF_REMOTE,
    /// SKF_STATUS_BUTTON and SKF_STATUS_RING.
    /// </summary>
    internal sealed class DeviceSnapshot
    {
        public int Status { get; set; }
        public int Remote { get; set; }
        public int Button { get; set; }
        public int Ring { get; set; }
    }

    /// <summary>
    /// Holds four integer setting codes and a free-text description; nothing here checks their
    /// ranges or combinations.
    /// </summary>
    internal sealed class MeasurementConfiguration
    {
        public int MeasuringMode { get; set; }
        public int FieldOfView { get; set; }
        public int ExposureTime { get; set; }
        public int MeasuringMethod { get; set; }
        public string Description { get; set; }
    }

    /// <summary>
    /// Records the timing and outcome of one SDK call; DataMember Order keeps the serialized fields
    /// in the listed sequence even if properties are reordered.
    /// </summary>
    [DataContract]
    internal sealed class SdkCallRecord
    {
        /// <summary>
        /// Nullable, so a call can be recorded without any attempt number attached.
        /// </summary>
        [DataMember(Order = 1)] public int? AttemptNumber { get; set; }
        [DataMember(Order = 2)] public string Name { get; set; }
        /// <summary>
        /// Kept as text, so its format is whatever the code filling it writes; nothing here parses
        /// or checks it.
        /// </summary>
        [DataMember(Order = 3)] public string StartedAtUtc { get; set; }
        [DataMember(Order = 4)] public double DurationMilliseconds { get; set; }
        /// <summary>
        /// The raw status is kept as hex text next to its resolved name, so an unrecognised code
        /// can still be reported.
        /// </summary>
        [DataMember(Order = 5)] public string RawStatusHex { get; set; }
        [DataMember(Order = 6)] public string StatusName { get; set; }
        /// <summary>
        /// The exception is stored as text rather than as an object, which keeps the record
        /// serializable.
        /// </summary>
        [DataMember(Order = 7)] public string Exception { get; set; }
    }

    [DataContract]
    internal sealed class MeasurementAttempt
    {
        /// <summary>
        /// DataContractSerializer does not run constructors when it deserializes, so this list is
        /// only guaranteed non-null for attempts created in code; read-back attempts get whatever
        /// the data held.
        /// </summary>
        public MeasurementAttempt()
        {
            DeviceTransitions = new List<DeviceTransition>();
        }

        [DataMember(Order = 1)] public int Number { get; set; }
        [DataMember(Order = 2)] public string LightLevelLabel { get; set; }
        [DataMember(Order = 3)] public string StartedAtUtc { get; set; }
        [DataMember(Order = 4)] public double DurationMilliseconds { get; set; }
        /// <summary>
        /// Success, Classification and Explanation are set independently; nothing in this type
        /// keeps them consistent with each other or with Result.
        /// </summary>
        [DataMember(Order = 5)] public bool Success { get; set; }
        [DataMember(Order = 6)] public string Classification { get; set; }
        [DataMember(Order = 7)] public string Explanation { get; set; }
        /// <summary>
        /// Each entry repeats DeviceSnapshot's four codes and adds resolved names for the status
        /// and ring codes, stamped with an elapsed time in milliseconds.
        /// </summary>
        [DataMember(Order = 8)] public List<DeviceTransition> DeviceTransitions { get; set; }
        [DataMember(Order = 9)] public CompleteMeasurement Result { get; set; }
    }

    [DataContract]
    internal sealed class DeviceTransition
    {
        [DataMember(Order = 1)] public double ElapsedMilliseconds { get; set; }
        [DataMember(Order = 2)] public int StatusCode { get; set; }
        [DataMember(Order = 3)] public string StatusName { get; set; }
        [DataMember(Order = 4)] public int RemoteCode { get; set; }
        [DataMember(Order = 5)] public int ButtonCode { get; set; }
        [DataMember(Order = 6)] public int RingCode { get; set; }
        [DataMember(Order = 7)] public string RingName { get; set; }
    }

    /// <summary>
    /// Every value is kept as the SDK's text: a number or one of "Under", "Over", "N/A", "---".
    /// </summary>
    [DataContract]
    internal sealed class CompleteMeasurement
    {
        /// <summary>
        /// The only integer among the top-level results; every other scalar value below is SDK
        /// text.
        /// </summary>
        [DataMember(Order = 1)] public int ResultFlag { get; set; }
        [DataMember(Order = 2)] public TristimulusValue Tristimulus { get; set; }
        [DataMember(Order = 3)] public Cie1931Value Cie1931 { get; set; }
        [DataMember(Order = 4)] public Cie1976Value Cie1976 { get; set; }
        [DataMember(Order = 5)] public ColorTemperatureValue ColorTemperature { get; set; }
        [DataMember(Order = 6)] public ColorRenderingIndexValue ColorRenderingIndexes { get; set; }
        [DataMember(Order = 7)] public Tm30Value Tm30 { get; set; }
        [DataMember(Order = 8)] public SsiValue Ssi { get; set; }
        [DataMember(Order = 9)] public TlciValue Tlci { get; set; }
        [DataMember(Order = 10)] public IlluminanceValue Illuminance { get; set; }
        [DataMember(Order = 11)] public DominantWavelengthValue DominantWavelength { get; set; }
        [DataMember(Order = 12)] public string Ppfd { get; set; }
        [DataMember(Order = 13)] public string PeakWavelength { get; set; }
        [DataMember(Order = 14)] public SpectrumSeries Spectrum1Nanometer { get; set; }
        [DataMember(Order = 15)] public SpectrumSeries Spectrum5Nanometer { get; set; }
    }

    [DataContract]
    internal sealed class TristimulusValue
    {
        [DataMember(Order = 1)] public string X { get; set; }
        [DataMember(Order = 2)] public string Y { get; set; }
        [DataMember(Order = 3)] public string Z { get; set; }
    }

    [DataContract]
    internal sealed class Cie1931Value
    {
        [DataMember(Order = 1)] public string X { get; set; }
        [DataMember(Order = 2)] public string Y { get; set; }
        [DataMember(Order = 3)] public string Z { get; set; }
    }

    [DataContract]
    internal sealed class Cie1976Value
    {
        [DataMember(Order = 1)] public string UPrime { get; set; }
        [DataMember(Order = 2)] public string VPrime { get; set; }
    }

    [DataContract]
    internal sealed class ColorTemperatureValue
    {
        [DataMember(Order = 1)] public string Cct { get; set; }
        [DataMember(Order = 2)] public string Duv { get; set; }
    }

    [DataContract]
    internal sealed class IlluminanceValue
    {
        [DataMember(Order = 1)] public string Lux { get; set; }
        [DataMember(Order = 2)] public string FootCandle { get; set; }
    }

    [DataContract]
    internal sealed class DominantWavelengthValue
    {
        [DataMember(Order = 1)] public string Wavelength { get; set; }
        [DataMember(Order = 2)] public string ExcitationPurity { get; set; }
    }

    [DataContract]
    internal sealed class ColorRenderingIndexValue
    {
        [DataMember(Order = 1)] public string Ra { get; set; }
        /// <summary>
        /// Individual indexes are a list of strings, so each can carry a marker instead of a
        /// number, just like Ra.
        /// </summary>
        [DataMember(Order = 2)] public List<string> Ri { get; set; }
    }

    [DataContract]
    internal sealed class Tm30Value
    {
        [DataMember(Order = 1)] public string Rf { get; set; }
        [DataMember(Order = 2)] public string Rg { get; set; }
        /// <summary>
        /// Hue bins hold float coordinates, unlike Rf and Rg, so they cannot carry the SDK's text
        /// markers.
        /// </summary>
        [DataMember(Order = 3)] public List<Tm30HueBin> HueBins { get; set; }
    }

    [DataContract]
    internal sealed class Tm30HueBin
    {
        [DataMember(Order = 1)] public float TestX { get; set; }
        [DataMember(Order = 2)] public float TestY { get; set; }
        [DataMember(Order = 3)] public float ReferenceX { get; set; }
        [DataMember(Order = 4)] public float ReferenceY { get; set; }
    }

    [DataContract]
    internal sealed class SsiValue
    {
        [DataMember(Order = 1)] public string Tungsten { get; set; }
        [DataMember(Order = 2)] public string Daylight { get; set; }
        [DataMember(Order = 3)] public string Reference1 { get; set; }
        [DataMember(Order = 4)] public string Reference2 { get; set; }
    }

    [DataContract]
    internal sealed class TlciValue
    {
        [DataMember(Order = 1)] public string Tlci { get; set; }
        [DataMember(Order = 2)] public string Tlmf { get; set; }
    }

    /// <summary>
    /// Start and increment are whole nanometres while the samples are floats; the two resolutions
    /// in CompleteMeasurement use this same shape.
    /// </summary>
    [DataContract]
    internal sealed class SpectrumSeries
    {
        [DataMember(Order = 1)] public int StartNanometers { get; set; }
        [DataMember(Order = 2)] public int IncrementNanometers { get; set; }
        [DataMember(Order = 3)] public List<float> Values { get; set; }
    }

    /// <summary>
    /// StatusCode is the SDK's SKF_STATUS_COM value, which MeterEngine.ClassifySdkError reads.
    /// </summary>
    internal sealed class TorvonexSdkException : Exception
    {
        /// <summary>
        /// The message shows the status as upper-case hex padded to at least eight digits with the
        /// invariant culture; 31 gives "0x0000001F", and because the value is a long, -1 prints
        /// sixteen F digits.
        /// </summary>
        public TorvonexSdkException(string call, long statusCode)
            : base(call + " returned status 0x" + statusCode.ToString("X8", CultureInfo.InvariantCulture) + ".")
        {
            StatusCode = statusCode;
        }

        /// <summary>
        /// Kept as a long rather than narrowed, so the full value reaches the error classifier
        /// unchanged.
        /// </summary>
        public long StatusCode { get; private set; }
    }
}
