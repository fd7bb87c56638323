/*
 * Collects the cases of the three test classes into one list, runs each in turn, counts any
 * exception as a failure, and returns exit code 0 only when none failed. Assert throws to fail a
 * case, Meter and TemporaryDirectory give the cases their input file and scratch folders, and
 * RuntimeDirectory picks the runtime folder from the environment or the user profile.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace ElbeRa.C7000.Companion.Tests
{
    /// <summary>
    /// Runs every case against the stand-in runtime (stubs/build-runtime.sh) and prints one closing
    /// line "N passed, N failed". C7000_STANDIN_RUNTIME names the runtime folder.
    /// </summary>
    internal static class TestRunner
    {
        /// <summary>
        /// When the variable is unset, this falls back to a folder under the user profile; the
        /// value is read once, when the class is first used.
        /// </summary>
        internal static readonly string RuntimeDirectory =
            Environment.GetEnvironmentVariable("C7000_STANDIN_RUNTIME") ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "elbera-c7000-standin-runtime");

        private static int Main()
        {
            var cases = new List<KeyValuePair<string, Action>>();
            cases.AddRange(MeterPathTests.Cases());
            cases.AddRange(LanBridgeTests.Cases());
            cases.AddRange(CompanionPartsTests.Cases());
            int passed = 0, failed = 0;
            foreach (KeyValuePair<string, Action> test in cases)
            {
                try
                {
                    // A case passes only if it returns without throwing, and for a failure the
                    // exception's full text, stack trace included, goes on the FAIL line.
                    test.Value();
                    passed++;
                    Console.WriteLine("pass  " + test.Key);
                }
                catch (Exception error)
                {
                    failed++;
                    Console.WriteLine("FAIL  " + test.Key + ": " + error);
                }
            }
            Console.WriteLine(passed + " passed, " + failed + " failed");
            // The exit code alone tells whether every case passed.
            return failed == 0 ? 0 : 1;
        }

        internal static KeyValuePair<string, Action> Case(string name, Action test)
        {
            return new KeyValuePair<string, Action>(name, test);
        }

        internal static void Assert(bool condition, string name)
        {
            if (!condition) throw new InvalidOperationException("Test failed: " + name);
        }

        /// <summary>
        /// Points the stand-in meter at a fresh file with these key=value lines.
        /// </summary>
        internal static void Meter(params string[] lines)
        {
            // The path is fixed, so each call overwrites the previous file, and a call with no
            // lines leaves an empty file.
            string path = Path.Combine(Path.GetTempPath(), "elbera-c7000-test-meter.txt");
            File.WriteAllLines(path, lines);
            Environment.SetEnvironmentVariable("C7000_STANDIN_METER", path);
        }

        internal static string TemporaryDirectory(string name)
        {
            // The GUID in N form, 32 hex digits without hyphens, keeps each folder name distinct
            // from concurrent or leftover ones.
            string directory = Path.Combine(Path.GetTempPath(), "ElbeRa-C7000-" + name + "-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(directory);
            return directory;
        }
    }
}
