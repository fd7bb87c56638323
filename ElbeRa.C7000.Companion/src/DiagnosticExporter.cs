/*
 * Assembles a diagnostics report from the companion's adapter, runtime, preflight, last
 * measurement, log and LAN bridge state, and writes it into a ZIP archive together with the event
 * log text. BuildReport maps each source into its own diagnostic type and copies only selected
 * fields. Every source except the log store may be null. ExportZip serializes the report as JSON
 * with DataContractJsonSerializer, the same serializer SerializeForTest uses to return the JSON as
 * a string.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Runtime.Serialization.Json;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
internal static class DiagnosticExporter
{
    public static CompanionDiagnosticReport BuildReport(NetworkAdapterChoice adapter, RuntimeInspection runtime, PreflightResult preflight, MeasurementAttempt lastMeasurement, LocalLogStore logs, LanBridgeSnapshot lanBridge = null)
    {
        // ProcessArchitecture only tells a 4-byte pointer apart, so a 64-bit process reports
        // not-x86. The LAN bridge section leaves out the pairing code, fingerprint and
        // authorization count, and treats a controller as connected when its name has
        // non-whitespace text. Events and SdkCalls are read from logs without a null check, so a
        // store must be passed.
        var report = new CompanionDiagnosticReport
        {
            SchemaVersion = "elbera.c7000.companion-diagnostics.v1",
            CreatedAtUtc = DateTime.UtcNow.ToString("o"),
            CompanionVersion = CompanionConstants.AppVersion,
            ProtocolVersion = CompanionConstants.ProtocolVersion,
            WindowsVersion = Environment.OSVersion.VersionString,
            ProcessArchitecture = IntPtr.Size == 4 ? "x86" : "not-x86",
            Adapter = adapter == null ? null : new DiagnosticAdapter { Name = adapter.Name, InterfaceType = adapter.InterfaceType, OperationalStatus = adapter.OperationalStatus, IPv4Address = adapter.IPv4Address },
            Runtime = new DiagnosticRuntime { RequiredFilesDetected = runtime != null && runtime.IsComplete, SdkAssemblyVersion = preflight == null ? null : preflight.SdkAssemblyVersion, SdkProcessorArchitecture = preflight == null ? null : preflight.SdkProcessorArchitecture, Note = "Vendor runtime directory and files are intentionally excluded." },
            Preflight = BuildPreflight(preflight),
            LanBridge = lanBridge == null ? null : new DiagnosticLanBridge { IsListening = lanBridge.IsListening, DiscoveryReady = lanBridge.DiscoveryReady, Endpoint = lanBridge.Endpoint, ControllerConnected = !string.IsNullOrWhiteSpace(lanBridge.ControllerName), LastError = lanBridge.LastError },
            EvidenceSource = "Windows companion; physical-meter status is included only when a physical meter was connected.",
            Exclusions = "No pairing codes, authorization tokens, runtime paths, Torvonex DLLs, drivers, SDK archives, samples, or unrelated network data are included.",
            Events = logs.SnapshotEvents(),
            SdkCalls = logs.SnapshotSdkCalls(),
            LastTestMeasurement = lastMeasurement,
        };
        return report;
    }

    public static void ExportZip(string destination, CompanionDiagnosticReport report, string logText)
    {
        if (string.IsNullOrWhiteSpace(destination)) throw new ArgumentException("Choose a diagnostic ZIP destination.", nameof(destination));
        // Resolves a relative destination against the current directory and creates the parent
        // folder, so a path into a new folder works.
        var fullDestination = Path.GetFullPath(destination);
        var parent = Path.GetDirectoryName(fullDestination);
        if (!string.IsNullOrWhiteSpace(parent)) Directory.CreateDirectory(parent);
        // FileMode.Create replaces an existing file at that path, and FileShare.None keeps other
        // handles off it while the entries are written.
        using (var file = new FileStream(fullDestination, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
        using (var archive = new ZipArchive(file, ZipArchiveMode.Create))
        {
            var diagnosticsEntry = archive.CreateEntry("companion-diagnostics.json", CompressionLevel.Optimal);
            using (var stream = diagnosticsEntry.Open())
            {
                // Each entry stream is disposed before the next entry is created, because
                // ZipArchive in Create mode allows only one open entry at a time.
                new DataContractJsonSerializer(typeof(CompanionDiagnosticReport)).WriteObject(stream, report);
            }
            var logsEntry = archive.CreateEntry("companion-events.log", CompressionLevel.Optimal);
            using (var stream = logsEntry.Open())
            using (var writer = new StreamWriter(stream, new UTF8Encoding(false)))
            {
                writer.Write(logText ?? string.Empty);
            }
        }
    }

    internal static string SerializeForTest(CompanionDiagnosticReport report)
    {
        using (var ms = new MemoryStream())
        {
            new DataContractJsonSerializer(typeof(CompanionDiagnosticReport)).WriteObject(ms, report);
            // DataContractJsonSerializer writes UTF-8 by default, so decoding the buffer as UTF-8
            // yields the same JSON that ExportZip stores.
            return Encoding.UTF8.GetString(ms.ToArray());
        }
    }

    private static DiagnosticPreflight BuildPreflight(PreflightResult preflight)
    {
        // A null preflight yields no preflight section. A null Device leaves DeviceStatus and Ring
        // null, and a null Configuration leaves the measurement description null.
        if (preflight == null) return null;
        return new DiagnosticPreflight { Code = preflight.Code, Headline = preflight.Headline, Guidance = preflight.Guidance, MeterModel = "C-7000 (SDK target; SDK does not expose a serial-selection API)", FirmwareStatus = preflight.FirmwareStatus, DeviceStatus = preflight.Device == null ? null : MeterEngine.DeviceStatusName(preflight.Device.Status), Ring = preflight.Device == null ? null : MeterEngine.RingName(preflight.Device.Ring), MeasurementConfiguration = preflight.Configuration == null ? null : preflight.Configuration.Description, UsbDriverState = preflight.UsbDriverState, UsbProblemCode = preflight.UsbProblemCode };
    }
}
}
