/*
 * Downloads a fixed vendor ZIP package over HTTPS into a new temporary folder and reports
 * percentage progress as it goes. It checks the archive's SHA-256 against a pinned value before
 * opening it, extracts one driver installer entry, and checks that file's pinned hash too. It then
 * runs the installer elevated through the shell, waits for it to exit, and returns its exit code
 * together with the package version string. The temporary folder is removed in a finally block on
 * every outcome. Failures surface as exceptions, and a declined elevation prompt is turned into
 * OperationCanceledException.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Threading.Tasks;

namespace ElbeRa.C7000.Companion
{
    internal static class C7000DriverInstaller
    {
        internal const string OfficialDownloadUrl = "https://torvonex.com/content/Files/C700C7000_utility_win_ja_v3_01_00A.zip";
        internal const string OfficialPageUrl = "https://torvonex.com/torvonex-spectrometer-c-7000/";
        internal const string PackageVersion = "Torvonex C-700/7000 Utility 3.01.00A / USB Driver 1.2.0.0A";
        /// <summary>
        /// Both pinned hashes go through RequireHash, which compares them case-insensitively; the
        /// package hash is checked before extraction and the installer hash after it.
        /// </summary>
        internal const string PackageSha256 = "14f5558990f8e6ade682f97c24a33657b9e7d16f3b05e589956176c12f56605d";
        internal const string InstallerSha256 = "d9e01f43435dd54fbe6d8a1e7fa4b824e95d9944c8ac626b8df7a1e767d2594c";
        private const string DriverInstallerName = "SPECTROMETER_DriverInstaller_V1.2.0.0A.exe";

        public static async Task<C7000DriverInstallResult> DownloadAndRunAsync(IProgress<int> progress)
        {
            // The "N" format gives 32 hex digits with no hyphens, so each call gets its own
            // folder; FileMode.CreateNew below relies on the archive path not existing yet.
            string root = Path.Combine(Path.GetTempPath(), "ElbeRa-C7000-Driver-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            string archivePath = Path.Combine(root, "Torvonex-C7000-Official.zip");
            string installerPath = Path.Combine(root, DriverInstallerName);
            try
            {
                // The |= adds TLS 1.2 to the process-wide protocol set without removing protocols
                // already enabled, so it affects every ServicePointManager user in the process.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
                using (var handler = new HttpClientHandler { AllowAutoRedirect = true })
                using (var client = new HttpClient(handler) { Timeout = TimeSpan.FromMinutes(15) })
                using (HttpResponseMessage response = await client.GetAsync(OfficialDownloadUrl, HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(false))
                {
                    response.EnsureSuccessStatusCode();
                    // With AllowAutoRedirect, RequestUri holds the address after redirects were
                    // followed, so the host check tests where the bytes actually came from.
                    var final = response.RequestMessage.RequestUri;
                    // Accepts only HTTPS on torvonex.com or a true subdomain; the leading dot stops
                    // hosts such as "eviltorvonex.com" from matching.
                    if (final == null || !string.Equals(final.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)
                        || (!string.Equals(final.Host, "torvonex.com", StringComparison.OrdinalIgnoreCase) && !final.Host.EndsWith(".torvonex.com", StringComparison.OrdinalIgnoreCase)))
                    {
                        throw new InvalidDataException("Torvonex's official download redirected outside the approved HTTPS domain.");
                    }

                    // ContentLength is null when the server sends no length, and in that case no
                    // progress is reported at all.
                    long? total = response.Content.Headers.ContentLength;
                    long received = 0;
                    byte[] buffer = new byte[81920];
                    using (var input = await response.Content.ReadAsStreamAsync().ConfigureAwait(false))
                    using (var output = new FileStream(archivePath, FileMode.CreateNew, FileAccess.Write, FileShare.None, buffer.Length, true))
                    {
                        int count;
                        while ((count = await input.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(false)) > 0)
                        {
                            await output.WriteAsync(buffer, 0, count).ConfigureAwait(false);
                            received += count;
                            if (progress != null && total.HasValue && total.Value > 0)
                            {
                                // Multiplying before dividing keeps integer precision, and long
                                // arithmetic avoids overflow: 40,960 of 81,920 bytes gives 50. Min
                                // caps the value at 100 if more bytes arrive than the header
                                // claimed.
                                progress.Report((int)Math.Min(100, received * 100 / total.Value));
                            }
                        }
                    }
                }

                // The archive is hashed before ZipFile parses it, so an unverified download is
                // never opened as a ZIP.
                RequireHash(archivePath, PackageSha256, "official Torvonex package");
                using (var archive = ZipFile.OpenRead(archivePath))
                {
                    // The match needs the entry to sit inside a "USB Driver" folder at any depth.
                    // SingleOrDefault throws InvalidOperationException if more than one entry
                    // matches, so duplicates abort the install.
                    var entry = archive.Entries.SingleOrDefault(value => value.FullName.EndsWith("/USB Driver/" + DriverInstallerName, StringComparison.OrdinalIgnoreCase));
                    if (entry == null)
                    {
                        throw new InvalidDataException("The verified Torvonex package did not contain its expected USB driver installer.");
                    }
                    // Overwrite is false, which is fine because the folder is new and holds only
                    // the archive.
                    entry.ExtractToFile(installerPath, false);
                }
                RequireHash(installerPath, InstallerSha256, "official Torvonex USB driver installer");

                // Task.Run keeps the blocking WaitForExit off the caller's thread.
                int exitCode = await Task.Run(() =>
                {
                    var info = new ProcessStartInfo
                    {
                        FileName = installerPath,
                        WorkingDirectory = root,
                        UseShellExecute = true,
                        Verb = "runas",
                        WindowStyle = ProcessWindowStyle.Normal
                    };
                    try
                    {
                        using (Process process = Process.Start(info))
                        {
                            if (process == null)
                            {
                                throw new InvalidOperationException("Windows did not start the official Torvonex driver installer.");
                            }
                            process.WaitForExit();
                            return process.ExitCode;
                        }
                    }
                    catch (System.ComponentModel.Win32Exception exception)
                    {
                        // Native error 1223 is the one the code treats as the administrator prompt
                        // being declined; any other Win32 error is rethrown unchanged.
                        if (exception.NativeErrorCode == 1223)
                        {
                            throw new OperationCanceledException("The Torvonex driver installation was cancelled before the administrator prompt was approved.", exception);
                        }
                        throw;
                    }
                }).ConfigureAwait(false);
                // The exit code is passed back as-is; deciding what counts as success is left to
                // the caller.
                return new C7000DriverInstallResult { ExitCode = exitCode, PackageVersion = PackageVersion };
            }
            finally
            {
                // Deletion runs only after the installer has exited. Errors are swallowed so that
                // a failed cleanup cannot replace the result or the original exception.
                try { if (Directory.Exists(root)) Directory.Delete(root, true); }
                catch { }
            }
        }

        /// <summary>
        /// Hashes the whole file, formats the digest as hex, and throws InvalidDataException on a
        /// mismatch, so callers continue only after a match.
        /// </summary>
        private static void RequireHash(string path, string expected, string label)
        {
            string actual;
            using (var stream = File.OpenRead(path))
            using (SHA256 sha = SHA256.Create())
            {
                // BitConverter yields "AB-CD-…"; removing the hyphens and lowercasing gives the
                // same 64-character form as the pinned constants.
                actual = BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", string.Empty).ToLowerInvariant();
            }
            if (!string.Equals(actual, expected, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidDataException("The " + label + " failed its pinned SHA-256 check. ElbeRa did not run it.");
            }
        }
    }
}
