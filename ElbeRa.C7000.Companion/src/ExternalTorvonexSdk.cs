/*
 * Loads the meter SDK assembly from a runtime folder at run time and exposes a few of its SK_
 * functions as typed methods. Each method builds the SDK's own nested structures by reflection and
 * passes them to Call, which invokes the function by name, records its timing and status, and
 * throws on any non-zero status. Call returns the argument array so by-reference structures can be
 * read back, and the results are copied into plain snapshot and measurement objects with their
 * values kept as the SDK's strings. Dispose drops the SDK instance, after which every call throws
 * ObjectDisposedException.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;

namespace ElbeRa.C7000.Proof
{
    /// <summary>
    /// Loads C7000_SDK.dll in place from the external runtime folder and drives C7000.SDK by
    /// reflection, so the companion never references or copies the vendor runtime. Every SK_ call
    /// is handed to the call recorder.
    /// </summary>
    internal sealed class ExternalTorvonexSdk : IDisposable
    {
        private const string SdkFileName = "C7000_SDK.dll";
        private const string SdkTypeName = "C7000.SDK";
        private readonly Assembly _assembly;
        private readonly Type _sdkType;
        private readonly Action<SdkCallRecord> _callRecorder;
        /// <summary>
        /// Null after Dispose; Call checks this before every invocation.
        /// </summary>
        private object _sdk;

        public ExternalTorvonexSdk(string runtimeDirectory, Action<SdkCallRecord> callRecorder)
        {
            if (string.IsNullOrWhiteSpace(runtimeDirectory)) throw new ArgumentException("The external runtime folder is required.", "runtimeDirectory");
            _callRecorder = callRecorder;
            // The path is made absolute first, so a relative folder is resolved against the
            // current directory.
            _assembly = Assembly.LoadFrom(Path.Combine(Path.GetFullPath(runtimeDirectory), SdkFileName));
            // Passing true makes a missing SDK type throw here, so a constructed object always has
            // a usable type.
            _sdkType = _assembly.GetType(SdkTypeName, true);
            _sdk = Activator.CreateInstance(_sdkType);
        }

        public string SdkAssemblyVersion { get { return _assembly.GetName().Version.ToString(); } }
        public string SdkProcessorArchitecture { get { return _assembly.GetName().ProcessorArchitecture.ToString(); } }
        /// <summary>
        /// Stamped onto every call record until changed, which groups the SK_ calls of one attempt.
        /// </summary>
        public int? CurrentAttemptNumber { get; set; }

        public void Connect() { Call("SK_Connect"); }
        public void Disconnect() { Call("SK_Disconnect"); }
        public void StartMeasuring() { Call("SK_StartMeasuring"); }

        public void SetRemoteMode(bool enabled)
        {
            // 1 or 0 is converted to the SDK's SKF_REMOTE enum because the method expects that
            // type, not a bool.
            Call("SK_SetRemoteMode", Enum.ToObject(Nested("SKF_REMOTE"), enabled ? 1 : 0));
        }

        public DeviceSnapshot GetDeviceInfo()
        {
            object info = Activator.CreateInstance(Nested("SKS_DEVICE_INFO"));
            // Reflection writes by-reference results back into the argument array, so the filled
            // structure is taken from element 0 and not from the local.
            info = Call("SK_GetDeviceInfo", info)[0];
            return new DeviceSnapshot
            {
                Status = Convert.ToInt32(Field(info, "Status")),
                Remote = Convert.ToInt32(Field(info, "Remote")),
                Button = Convert.ToInt32(Field(info, "Button")),
                Ring = Convert.ToInt32(Field(info, "Ring"))
            };
        }

        /// <summary>
        /// Writes ambient, 2 degrees, automatic exposure and single mode (every value 0), then
        /// reports what the meter reads back.
        /// </summary>
        public MeasurementConfiguration ConfigureAmbientSingle()
        {
            Type configType = Nested("SKS_MEAS_CONFIG");
            // The default-created structure is written, then a second fresh one is filled by the
            // read, so the returned values are the meter's and not ours.
            Call("SK_SetMeasConfig", Activator.CreateInstance(configType));
            object read = Call("SK_GetMeasConfig", Activator.CreateInstance(configType))[0];
            int mode = Convert.ToInt32(Field(read, "MeasuringMode"));
            int fieldOfView = Convert.ToInt32(Field(read, "FieldOfView"));
            int exposure = Convert.ToInt32(Field(read, "ExposureTime"));
            int method = Convert.ToInt32(Field(read, "MeasuringMethod"));
            return new MeasurementConfiguration
            {
                MeasuringMode = mode,
                FieldOfView = fieldOfView,
                ExposureTime = exposure,
                MeasuringMethod = method,
                Description = string.Join(", ",
                    Word(mode, "Ambient", "Cordless flash", "Cord flash"),
                    Word(fieldOfView, "2-degree field of view", "10-degree field of view"),
                    Word(exposure, "automatic exposure", "100 ms exposure", "1 s exposure"),
                    Word(method, "single measurement", "continuous measurement"))
            };
        }

        public CompleteMeasurement GetMeasuringResult()
        {
            object result = Activator.CreateInstance(Nested("SKS_MEAS_RESULT"));
            Type binType = Nested("SKS_TM30_HUE_BIN_VECTOR");
            // The SDK writes into these arrays and never allocates them.
            SetNested(result, "ColorRenditionIndexes", "Ri", new string[15]);
            SetNested(result, "TM30", "HueBins", Array.CreateInstance(binType, 16));
            SetField(result, "SpectralData_1nm", new float[401]);
            SetField(result, "SpectralData_5nm", new float[81]);
            // The filled copy from the argument array replaces the local before any field is read.
            result = Call("SK_GetMeasuringResult", result)[0];

            object cri = Field(result, "ColorRenditionIndexes");
            object tm30 = Field(result, "TM30");
            object ssi = Field(result, "SSI");
            object tlci = Field(result, "TLCI");
            return new CompleteMeasurement
            {
                ResultFlag = Convert.ToInt32(Field(result, "ResultFlag")),
                Tristimulus = new TristimulusValue { X = Text(result, "Tristimulus", "X_Value"), Y = Text(result, "Tristimulus", "Y_Value"), Z = Text(result, "Tristimulus", "Z_Value") },
                Cie1931 = new Cie1931Value { X = Text(result, "CIE1931", "x_Value"), Y = Text(result, "CIE1931", "y_Value"), Z = Text(result, "CIE1931", "z_Value") },
                Cie1976 = new Cie1976Value { UPrime = Text(result, "CIE1976", "ud_Value"), VPrime = Text(result, "CIE1976", "vd_Value") },
                ColorTemperature = new ColorTemperatureValue { Cct = Text(result, "ColorTemperature", "Tcp"), Duv = Text(result, "ColorTemperature", "Delta_uv") },
                Illuminance = new IlluminanceValue { Lux = Text(result, "Illuminance", "LUX"), FootCandle = Text(result, "Illuminance", "FOOT_CANDLE") },
                DominantWavelength = new DominantWavelengthValue { Wavelength = Text(result, "DWL", "WAVELENGTH"), ExcitationPurity = Text(result, "DWL", "EXCITATION_PURITY") },
                Ppfd = (string)Field(result, "PPFD"),
                PeakWavelength = (string)Field(result, "PeakWavelength"),
                ColorRenderingIndexes = new ColorRenderingIndexValue { Ra = (string)Field(cri, "Ra"), Ri = ((string[])Field(cri, "Ri")).ToList() },
                Tm30 = new Tm30Value
                {
                    Rf = (string)Field(tm30, "Rf"),
                    Rg = (string)Field(tm30, "Rg"),
                    HueBins = ((Array)Field(tm30, "HueBins")).Cast<object>().Select(bin => new Tm30HueBin
                    {
                        TestX = (float)Field(bin, "Test_X"),
                        TestY = (float)Field(bin, "Test_Y"),
                        ReferenceX = (float)Field(bin, "Refer_X"),
                        ReferenceY = (float)Field(bin, "Refer_Y")
                    }).ToList()
                },
                Ssi = new SsiValue { Tungsten = (string)Field(ssi, "SSIt"), Daylight = (string)Field(ssi, "SSId"), Reference1 = (string)Field(ssi, "SSI1"), Reference2 = (string)Field(ssi, "SSI2") },
                Tlci = new TlciValue { Tlci = (string)Field(tlci, "TLCI"), Tlmf = (string)Field(tlci, "TLMF") },
                Spectrum1Nanometer = new SpectrumSeries { StartNanometers = 380, IncrementNanometers = 1, Values = ((float[])Field(result, "SpectralData_1nm")).ToList() },
                Spectrum5Nanometer = new SpectrumSeries { StartNanometers = 380, IncrementNanometers = 5, Values = ((float[])Field(result, "SpectralData_5nm")).ToList() }
            };
        }

        /// <summary>
        /// Invokes one SK_ function and returns its arguments as the SDK left them, so ByRef
        /// structures come back filled. A status other than SUCCESS throws TorvonexSdkException.
        /// </summary>
        private object[] Call(string name, params object[] arguments)
        {
            if (_sdk == null) throw new ObjectDisposedException("ExternalTorvonexSdk");
            SdkCallRecord record = new SdkCallRecord
            {
                AttemptNumber = CurrentAttemptNumber,
                Name = name,
                StartedAtUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
            };
            Stopwatch clock = Stopwatch.StartNew();
            long status;
            try
            {
                // Any failure here, including a name that matches no method, is recorded and
                // rethrown before a status exists.
                status = Convert.ToInt64(_sdkType.GetMethod(name).Invoke(_sdk, arguments), CultureInfo.InvariantCulture);
            }
            catch (Exception error)
            {
                // Reflection wraps the SDK's own exception in TargetInvocationException; the inner
                // one is what gets recorded and thrown.
                Exception inner = error is TargetInvocationException && error.InnerException != null ? error.InnerException : error;
                record.DurationMilliseconds = clock.Elapsed.TotalMilliseconds;
                record.Exception = inner.GetType().FullName + ": " + inner.Message;
                Record(record);
                throw inner;
            }
            record.DurationMilliseconds = clock.Elapsed.TotalMilliseconds;
            // Formatted as eight hex digits, so a status of 1 is recorded as "0x00000001".
            record.RawStatusHex = "0x" + status.ToString("X8", CultureInfo.InvariantCulture);
            // A status the enum does not define is shown as its number.
            record.StatusName = Enum.ToObject(Nested("SKF_STATUS_COM"), status).ToString();
            Record(record);
            // The record is written first, so failed calls appear in the log as well as in the
            // exception.
            if (status != 0) throw new TorvonexSdkException(name, status);
            return arguments;
        }

        private void Record(SdkCallRecord record)
        {
            if (_callRecorder != null) _callRecorder(record);
        }

        private Type Nested(string name)
        {
            // Only public nested types are found; a missing name gives null.
            return _sdkType.GetNestedType(name, BindingFlags.Public);
        }

        private static object Field(object value, string name)
        {
            // Reads a public field; for a structure this returns a boxed copy.
            return value.GetType().GetField(name).GetValue(value);
        }

        private static void SetField(object boxed, string name, object value)
        {
            // On a boxed structure this changes the box itself, which is the object later passed
            // to the SDK.
            boxed.GetType().GetField(name).SetValue(boxed, value);
        }

        private static void SetNested(object boxed, string group, string name, object value)
        {
            // The nested structure comes back as a copy, so it is changed and then written back
            // into its parent; setting it without the write-back would be lost.
            object inner = Field(boxed, group);
            SetField(inner, name, value);
            SetField(boxed, group, inner);
        }

        private static string Text(object result, string group, string name)
        {
            // Reads a string field inside a nested group.
            return (string)Field(Field(result, group), name);
        }

        private static string Word(int value, params string[] words)
        {
            // Values outside the list, including negatives, become "unknown(n)" instead of
            // throwing.
            return value >= 0 && value < words.Length ? words[value] : "unknown(" + value.ToString(CultureInfo.InvariantCulture) + ")";
        }

        public void Dispose()
        {
            // Only the reference is dropped; no SK_ function runs here, so disconnecting is left
            // to the caller.
            _sdk = null;
        }
    }
}
