/*
 * Finds the folder holding the external runtime libraries and remembers a user's choice as a plain
 * text file under local application data. Resolve tries the remembered folder first, then a
 * subfolder named BundledDirectoryName beside the application, then the application folder itself.
 * It inspects each with RuntimeInspector and returns the first complete one with a source label.
 * TryRemember stores a folder only after it inspects complete, and Forget deletes the stored file.
 */
using System;
using System.IO;
using System.Text;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// Source is "remembered", "privateBundle", "besideExecutable" or "missing"; Directory is null
    /// when nothing was remembered and nothing complete was found.
    /// </summary>
    internal sealed class RuntimeLocationResolution
    {
        public string Directory { get; set; }
        public string Source { get; set; }
        public RuntimeInspection Inspection { get; set; }
    }

    internal sealed class RuntimeLocationStore
    {
        public const string BundledDirectoryName = "Torvonex C7000 SDK Runtime";

        private readonly string _settingsPath;

        public RuntimeLocationStore()
            : this(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "ElbeRa", "C7000 Companion", "Settings", "runtime-path.txt"))
        {
        }

        internal RuntimeLocationStore(string settingsPath)
        {
            // A blank path is rejected; a relative one is made absolute against the current
            // directory.
            if (string.IsNullOrWhiteSpace(settingsPath))
                throw new ArgumentException("A settings path is required.", "settingsPath");
            _settingsPath = Path.GetFullPath(settingsPath);
        }

        /// <summary>
        /// Resolve the external Torvonex runtime without ever granting ElbeRa ownership of it.
        /// </summary>
        public RuntimeLocationResolution Resolve(string applicationDirectory)
        {
            // A remembered folder that has become incomplete is not cleared, so it is tried again
            // on each call.
            string remembered = LoadRememberedPath();
            RuntimeInspection rememberedInspection = null;
            if (!string.IsNullOrWhiteSpace(remembered))
            {
                rememberedInspection = RuntimeInspector.Inspect(remembered);
                if (rememberedInspection.IsComplete)
                    return Resolution(remembered, "remembered", rememberedInspection);
            }

            // With no directory given, the application's base directory is used.
            string appDirectory = Path.GetFullPath(string.IsNullOrWhiteSpace(applicationDirectory)
                ? AppDomain.CurrentDomain.BaseDirectory
                : applicationDirectory);

            string bundled = Path.Combine(appDirectory, BundledDirectoryName);
            RuntimeInspection bundledInspection = RuntimeInspector.Inspect(bundled);
            if (bundledInspection.IsComplete)
                return Resolution(bundled, "privateBundle", bundledInspection);

            RuntimeInspection besideExecutable = RuntimeInspector.Inspect(appDirectory);
            if (besideExecutable.IsComplete)
                return Resolution(appDirectory, "besideExecutable", besideExecutable);

            // When nothing is complete, the remembered folder's inspection is preferred over the
            // bundled one, and its code is forced to "missingRuntime" even if it was
            // "runtimeInsideRepository".
            RuntimeInspection missing = rememberedInspection ?? bundledInspection;
            missing.Code = "missingRuntime";
            missing.Guidance = "Choose the official Torvonex runtime folder once, or place C7000_SDK.dll and SkCommIo.dll in a '" +
                BundledDirectoryName + "' folder beside this private test app. The companion will detect it automatically on later launches.";
            return Resolution(remembered, "missing", missing);
        }

        public bool TryRemember(string directory, out string error)
        {
            RuntimeInspection inspection = RuntimeInspector.Inspect(directory);
            if (!inspection.IsComplete)
            {
                error = inspection.Guidance;
                return false;
            }

            try
            {
                string folder = Path.GetDirectoryName(_settingsPath);
                if (!string.IsNullOrWhiteSpace(folder))
                    Directory.CreateDirectory(folder);
                // Stores the absolute path as UTF-8 without a byte order mark; LoadRememberedPath
                // trims it on read.
                File.WriteAllText(_settingsPath, Path.GetFullPath(directory), new UTF8Encoding(false));
                error = null;
                return true;
            }
            catch (Exception exception)
            {
                // A false result here means the folder itself inspected complete and only saving
                // it failed.
                error = "The runtime works for this session, but Windows could not remember its folder: " + exception.Message;
                return false;
            }
        }

        public void Forget()
        {
            // Deletion errors are not caught and reach the caller.
            if (File.Exists(_settingsPath))
                File.Delete(_settingsPath);
        }

        private string LoadRememberedPath()
        {
            try
            {
                // Any read failure is treated as nothing remembered.
                if (!File.Exists(_settingsPath)) return null;
                string value = File.ReadAllText(_settingsPath).Trim();
                return string.IsNullOrWhiteSpace(value) ? null : value;
            }
            catch
            {
                return null;
            }
        }

        private static RuntimeLocationResolution Resolution(string directory, string source, RuntimeInspection inspection)
        {
            return new RuntimeLocationResolution
            {
                Directory = directory,
                Source = source,
                Inspection = inspection
            };
        }
    }
}
