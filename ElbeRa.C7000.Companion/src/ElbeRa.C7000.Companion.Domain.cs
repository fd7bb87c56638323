/*
 * Plain data types for the companion: a network adapter entry for display, the outcome of
 * inspecting the runtime files, preflight and test-measurement results, and a diagnostic report
 * built from several nested sections. Only the report and its section classes carry DataContract
 * and DataMember attributes, and their explicit Order values fix the element sequence a
 * DataContractSerializer writes. Apart from two computed properties and the report's list
 * initialisation, the types only hold values that other code sets and reads.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
    internal sealed class NetworkAdapterChoice
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string InterfaceType { get; set; }
        public string OperationalStatus { get; set; }
        public string IPv4Address { get; set; }
        /// <summary>
        /// Built on every read by concatenation, where a null part becomes empty text. With Name
        /// "LAN", a null IPv4Address, InterfaceType "Ethernet" and OperationalStatus "Up", the
        /// result is "LAN —  (Ethernet, Up)", with two spaces where the address would be.
        /// </summary>
        public string DisplayText { get { return Name + " — " + IPv4Address + " (" + InterfaceType + ", " + OperationalStatus + ")"; } }
        /// <summary>
        /// Returning DisplayText means anything that renders this object through ToString shows the
        /// same combined text.
        /// </summary>
        public override string ToString() { return DisplayText; }
    }

    internal sealed class RuntimeInspection
    {
        public bool DirectoryExists { get; set; }
        public bool HasSdkAssembly { get; set; }
        public bool HasCommunicationLibrary { get; set; }
        /// <summary>
        /// Derived on each read and never stored, so it stays in step with the three flags and is
        /// true only when all three are true.
        /// </summary>
        public bool IsComplete { get { return DirectoryExists && HasSdkAssembly && HasCommunicationLibrary; } }
        public string Code { get; set; }
        public string Guidance { get; set; }
    }

    internal sealed class PreflightResult
    {
        public bool IsConnected { get; set; }
        public bool CanTest { get; set; }
        public bool IsReady { get; set; }
        public string Code { get; set; }
        public string Headline { get; set; }
        public string Guidance { get; set; }
        public string SdkAssemblyVersion { get; set; }
        public string SdkProcessorArchitecture { get; set; }
        public string FirmwareStatus { get; set; }
        public DeviceSnapshot Device { get; set; }
        public MeasurementConfiguration Configuration { get; set; }
        public string UsbDriverState { get; set; }
        public string UsbDeviceInstanceId { get; set; }
        /// <summary>
        /// Nullable, so "no problem code reported" stays distinct from a code of 0.
        /// </summary>
        public int? UsbProblemCode { get; set; }
    }

    internal sealed class TestMeasurementResult
    {
        public MeasurementAttempt Attempt { get; set; }
        public PreflightResult Preflight { get; set; }
    }

    [DataContract]
    internal sealed class CompanionDiagnosticReport
    {
        /// <summary>
        /// Starting both lists empty lets callers add entries without null checks.
        /// DataContractSerializer does not run this constructor when it deserializes, so a
        /// deserialized report whose data lacks these members keeps them null.
        /// </summary>
        public CompanionDiagnosticReport()
        {
            Events = new List<CompanionLogEntry>();
            SdkCalls = new List<SdkCallRecord>();
        }

        [DataMember(Order = 1)] public string SchemaVersion { get; set; }
        /// <summary>
        /// Held as a string rather than a DateTime, so the text format is whatever the code that
        /// fills the report chooses.
        /// </summary>
        [DataMember(Order = 2)] public string CreatedAtUtc { get; set; }
        [DataMember(Order = 3)] public string CompanionVersion { get; set; }
        [DataMember(Order = 4)] public string ProtocolVersion { get; set; }
        [DataMember(Order = 5)] public string WindowsVersion { get; set; }
        [DataMember(Order = 6)] public string ProcessArchitecture { get; set; }
        [DataMember(Order = 7)] public DiagnosticAdapter Adapter { get; set; }
        [DataMember(Order = 8)] public DiagnosticRuntime Runtime { get; set; }
        [DataMember(Order = 9)] public DiagnosticPreflight Preflight { get; set; }
        [DataMember(Order = 10)] public List<CompanionLogEntry> Events { get; set; }
        [DataMember(Order = 11)] public List<SdkCallRecord> SdkCalls { get; set; }
        /// <summary>
        /// EmitDefaultValue=false leaves this member out of the output when it is null. Every other
        /// member is written even when it is null or empty.
        /// </summary>
        [DataMember(Order = 12, EmitDefaultValue = false)] public MeasurementAttempt LastTestMeasurement { get; set; }
        [DataMember(Order = 13)] public string EvidenceSource { get; set; }
        [DataMember(Order = 14)] public string Exclusions { get; set; }
        [DataMember(Order = 15)] public DiagnosticLanBridge LanBridge { get; set; }
    }

    [DataContract]
    internal sealed class DiagnosticAdapter
    {
        [DataMember(Order = 1)] public string Name { get; set; }
        [DataMember(Order = 2)] public string InterfaceType { get; set; }
        [DataMember(Order = 3)] public string OperationalStatus { get; set; }
        [DataMember(Order = 4)] public string IPv4Address { get; set; }
    }

    [DataContract]
    internal sealed class DiagnosticRuntime
    {
        /// <summary>
        /// Only a yes or no on the runtime files; the individual flags of RuntimeInspection are not
        /// carried into the report.
        /// </summary>
        [DataMember(Order = 1)] public bool RequiredFilesDetected { get; set; }
        [DataMember(Order = 2)] public string SdkAssemblyVersion { get; set; }
        [DataMember(Order = 3)] public string SdkProcessorArchitecture { get; set; }
        [DataMember(Order = 4)] public string Note { get; set; }
    }

    [DataContract]
    internal sealed class DiagnosticLanBridge
    {
        [DataMember(Order = 1)] public bool IsListening { get; set; }
        [DataMember(Order = 2)] public bool DiscoveryReady { get; set; }
        [DataMember(Order = 3)] public string Endpoint { get; set; }
        [DataMember(Order = 4)] public bool ControllerConnected { get; set; }
        [DataMember(Order = 5)] public string LastError { get; set; }
    }

    [DataContract]
    internal sealed class DiagnosticPreflight
    {
        [DataMember(Order = 1)] public string Code { get; set; }
        [DataMember(Order = 2)] public string Headline { get; set; }
        [DataMember(Order = 3)] public string Guidance { get; set; }
        [DataMember(Order = 4)] public string MeterModel { get; set; }
        [DataMember(Order = 5)] public string FirmwareStatus { get; set; }
        [DataMember(Order = 6)] public string DeviceStatus { get; set; }
        [DataMember(Order = 7)] public string Ring { get; set; }
        /// <summary>
        /// A string here, unlike the MeasurementConfiguration object in PreflightResult, so the
        /// configuration is turned into text before it enters the report.
        /// </summary>
        [DataMember(Order = 8)] public string MeasurementConfiguration { get; set; }
        [DataMember(Order = 9)] public string UsbDriverState { get; set; }
        /// <summary>
        /// Nullable for the same reason as in PreflightResult, so a missing code is not written as
        /// 0.
        /// </summary>
        [DataMember(Order = 10)] public int? UsbProblemCode { get; set; }
    }

    [DataContract]
    internal sealed class CompanionLogEntry
    {
        /// <summary>
        /// Kept as text, so the entries stay in whatever order they were added to the list and are
        /// not sorted by time.
        /// </summary>
        [DataMember(Order = 1)] public string TimestampUtc { get; set; }
        [DataMember(Order = 2)] public string Level { get; set; }
        [DataMember(Order = 3)] public string Event { get; set; }
        [DataMember(Order = 4)] public string Detail { get; set; }
    }
}
