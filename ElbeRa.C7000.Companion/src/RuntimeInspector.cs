/*
 * Checks whether a chosen folder holds the two external runtime libraries, C7000_SDK.dll and
 * SkCommIo.dll, and returns a RuntimeInspection with a code and guidance text. The checks run in
 * order and stop at the first problem. The folder must exist, must not lie inside a git working
 * tree that contains the running application, and must contain both files.
 */
using System;
using System.IO;

namespace ElbeRa.C7000.Companion
{
    internal static class RuntimeInspector
    {
        public static RuntimeInspection Inspect(string directory)
        {
            RuntimeInspection result = new RuntimeInspection();
            if (string.IsNullOrWhiteSpace(directory) || !Directory.Exists(directory))
            {
                result.Code = "missingRuntime";
                result.Guidance = "Choose the external folder that contains the official C7000_SDK.dll and SkCommIo.dll. Install them from Torvonex; ElbeRa does not download or redistribute them.";
                return result;
            }

            // Applies only when the application itself runs from within a git working tree;
            // otherwise the root is null and the check is skipped.
            string repositoryRoot = FindRepositoryRoot(AppDomain.CurrentDomain.BaseDirectory);
            if (repositoryRoot != null && IsPathWithin(directory, repositoryRoot))
            {
                result.DirectoryExists = true;
                result.Code = "runtimeInsideRepository";
                result.Guidance = "The Torvonex runtime must remain outside the ElbeRa repository. Move the official runtime files to a separate local folder and select that folder instead.";
                return result;
            }

            result.DirectoryExists = true;
            // Only presence is checked; the files are not opened or loaded here.
            result.HasSdkAssembly = File.Exists(Path.Combine(directory, "C7000_SDK.dll"));
            result.HasCommunicationLibrary = File.Exists(Path.Combine(directory, "SkCommIo.dll"));
            if (!result.HasSdkAssembly || !result.HasCommunicationLibrary)
            {
                result.Code = "missingRuntime";
                // Names whichever files are absent, one or both.
                result.Guidance = "This folder is missing " +
                    (!result.HasSdkAssembly && !result.HasCommunicationLibrary ? "C7000_SDK.dll and SkCommIo.dll" : !result.HasSdkAssembly ? "C7000_SDK.dll" : "SkCommIo.dll") +
                    ". Select the extracted official Torvonex SDK/runtime folder.";
                return result;
            }

            result.Code = "runtimeDetected";
            result.Guidance = "The required external Torvonex runtime files were detected. They will be loaded in place and never copied by ElbeRa.";
            return result;
        }

        private static string FindRepositoryRoot(string startDirectory)
        {
            DirectoryInfo directory = new DirectoryInfo(Path.GetFullPath(startDirectory));
            while (directory != null)
            {
                // A .git file counts as well as a .git folder; the walk stops at the first match
                // going upward and returns null past the drive root.
                if (Directory.Exists(Path.Combine(directory.FullName, ".git")) ||
                    File.Exists(Path.Combine(directory.FullName, ".git")))
                {
                    return directory.FullName;
                }
                directory = directory.Parent;
            }
            return null;
        }

        private static bool IsPathWithin(string candidate, string parent)
        {
            // The trailing separator keeps "C:\repo2" from counting as inside "C:\repo"; the
            // comparison ignores case, and a folder equal to the parent counts as inside.
            string fullCandidate = Path.GetFullPath(candidate).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullParent = Path.GetFullPath(parent).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return fullCandidate.StartsWith(fullParent, StringComparison.OrdinalIgnoreCase);
        }
    }
}
