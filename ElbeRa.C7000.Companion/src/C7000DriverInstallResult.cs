namespace ElbeRa.C7000.Companion {
    /// <summary>
    /// Outcome of a driver package install.
    /// </summary>
    internal sealed class C7000DriverInstallResult { public int ExitCode { get; set; } public string PackageVersion { get; set; } }
}
