/*
 * Checks that an exact device instance ID was given, then runs a separate recovery helper from the
 * application's base directory, elevated, with that ID as its single argument, and returns the
 * helper's exit code. The ID check and the helper-existence check throw synchronously from
 * RestartAsync, before any task is created. A declined elevation prompt surfaces from the returned
 * task as OperationCanceledException.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace ElbeRa.C7000.Companion
{
    internal static class C7000UsbRecovery
    {
        /// <summary>
        /// Anchored at both ends, and the suffix allows no backslash, whitespace or quote, so a
        /// deeper path or an injected argument fails to match.
        /// </summary>
        private static readonly Regex ExactInstanceId = new Regex(@"^USB\\VID_0A41&PID_7003\\[A-Z0-9&_.-]+$", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

        public static Task<int> RestartAsync(string instanceId)
        {
            if (!IsExactC7000InstanceId(instanceId))
            {
                throw new InvalidOperationException("ElbeRa did not receive an exact C-7000 USB device identity, so it will not restart another USB device.");
            }

            string helperPath = ResolveHelperPath(AppDomain.CurrentDomain.BaseDirectory);
            if (!File.Exists(helperPath))
            {
                throw new InvalidOperationException("The ElbeRa C-7000 USB recovery helper is missing from the companion folder.");
            }

            return Task.Run(() =>
            {
                var info = new ProcessStartInfo
                {
                    FileName = helperPath,
                    Arguments = "\"" + instanceId + "\"",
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
                            throw new InvalidOperationException("Windows did not start USB recovery.");
                        }
                        process.WaitForExit();
                        return process.ExitCode;
                    }
                }
                catch (System.ComponentModel.Win32Exception exception)
                {
                    // Error 1223 is handled as the declined administrator prompt, as in the driver
                    // installer; other errors are rethrown.
                    if (exception.NativeErrorCode == 1223)
                    {
                        throw new OperationCanceledException("Windows USB recovery was cancelled before the administrator prompt was approved.", exception);
                    }
                    throw;
                }
            });
        }

        internal static bool IsExactC7000InstanceId(string instanceId)
        {
            // The null check runs first because Regex.IsMatch throws on a null input.
            return !string.IsNullOrWhiteSpace(instanceId) && ExactInstanceId.IsMatch(instanceId);
        }

        internal static string ResolveHelperPath(string companionDirectory)
        {
            if (string.IsNullOrWhiteSpace(companionDirectory))
            {
                throw new InvalidOperationException("ElbeRa could not resolve the companion folder for C-7000 USB recovery.");
            }
            // The helper name is fixed, so only the directory varies.
            return Path.Combine(companionDirectory, "ElbeRa.C7000.UsbRecovery.exe");
        }
    }
}
