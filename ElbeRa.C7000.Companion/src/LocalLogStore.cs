/*
 * Keeps a capped in-memory history of companion log events and SDK call records, and appends each
 * event as one tab-separated line to a log file named for the current UTC day. A single lock
 * guards both lists and every file write, read and delete, so the level methods, the SDK-call
 * recorder, snapshots, export and clearing can be called from different threads. Snapshots hand
 * out copies. Export prefers today's file and falls back to the in-memory events when that file is
 * absent or unreadable.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
    internal sealed class LocalLogStore
    {
        /// <summary>
        /// Both caps count items, not bytes. When an Add brings a list to 10001 items, Trim removes
        /// the single oldest one so the newest 10000 remain.
        /// </summary>
        private const int InMemoryEntryLimit = 10000;
        private const int InMemorySdkCallLimit = 10000;

        /// <summary>
        /// One lock covers both lists and the files, so two events recorded at once cannot
        /// interleave their lines within this instance.
        /// </summary>
        private readonly object _gate = new object();
        private readonly List<CompanionLogEntry> _events = new List<CompanionLogEntry>();
        private readonly List<SdkCallRecord> _sdkCalls = new List<SdkCallRecord>();
        public LocalLogStore()
            : this(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "ElbeRa",
                "C7000 Companion",
                "Logs"))
        {
        }

        /// <summary>
        /// GetFullPath resolves a relative directory against the working directory once, here, so
        /// later working-directory changes do not move where logs are written or deleted.
        /// </summary>
        internal LocalLogStore(string logDirectory)
        {
            LogDirectory = Path.GetFullPath(logDirectory);
        }

        public string LogDirectory { get; private set; }

        public void Info(string eventName, string detail)
        {
            Record("info", eventName, detail);
        }

        public void Warning(string eventName, string detail)
        {
            Record("warning", eventName, detail);
        }

        public void Error(string eventName, string detail)
        {
            Record("error", eventName, detail);
        }

        /// <summary>
        /// The entry is added to memory before the file write, so snapshots still see it when the
        /// directory cannot be created or the append fails. Timestamps use the round-trip "o"
        /// format in UTC. Sanitize turns CR, LF and tab in the name and detail into spaces, so each
        /// entry stays one line of four tab-separated fields.
        /// </summary>
        private void Record(string level, string eventName, string detail)
        {
            var entry = new CompanionLogEntry
            {
                TimestampUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture),
                Level = level,
                Event = Sanitize(eventName),
                Detail = Sanitize(detail)
            };

            lock (_gate)
            {
                _events.Add(entry);
                Trim(_events, InMemoryEntryLimit);
                try
                {
                    Directory.CreateDirectory(LogDirectory);
                    string path = Path.Combine(
                        LogDirectory,
                        "companion-" + DateTime.UtcNow.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + ".log");
                    // UTF8Encoding(false) writes no byte-order mark, so a new day's file starts
                    // directly with the first entry's text.
                    File.AppendAllText(
                        path,
                        entry.TimestampUtc + "\t" + entry.Level + "\t" + entry.Event + "\t" + entry.Detail + Environment.NewLine,
                        new UTF8Encoding(false));
                }
                catch
                {
                    // Logging must never take down the bridge.
                }
            }
        }

        /// <summary>
        /// Null records are dropped. The record is stored as given and then logged as an info event
        /// after the lock is released; a record with no RawStatusHex is described as "exception".
        /// For example, Name "Connect" with no status and 12.34 ms gives event "sdk.Connect" with
        /// detail "exception in 12.3 ms".
        /// </summary>
        public void RecordSdkCall(SdkCallRecord call)
        {
            if (call == null)
            {
                return;
            }

            lock (_gate)
            {
                _sdkCalls.Add(call);
                Trim(_sdkCalls, InMemorySdkCallLimit);
            }

            string status = call.RawStatusHex ?? "exception";
            Info("sdk." + (call.Name ?? "unknown"), status + " in " + call.DurationMilliseconds.ToString("0.0", CultureInfo.InvariantCulture) + " ms");
        }

        /// <summary>
        /// Returns copies taken under the lock, so callers can enumerate or change them while other
        /// threads keep logging.
        /// </summary>
        public List<CompanionLogEntry> SnapshotEvents()
        {
            lock (_gate)
            {
                return _events.Select(Clone).ToList();
            }
        }

        public List<SdkCallRecord> SnapshotSdkCalls()
        {
            lock (_gate)
            {
                return _sdkCalls.Select(Clone).ToList();
            }
        }

        public string SnapshotText()
        {
            var builder = new StringBuilder();
            foreach (CompanionLogEntry entry in SnapshotEvents())
            {
                builder.Append(entry.TimestampUtc).Append('\t')
                    .Append(entry.Level).Append('\t')
                    .Append(entry.Event).Append('\t')
                    .Append(entry.Detail)
                    .AppendLine();
            }

            return builder.ToString();
        }

        /// <summary>
        /// Reads only the file for the current UTC day. That file can hold more than the in-memory
        /// cap, including entries from before the process started, but it holds nothing from
        /// earlier days. If the file is missing or reading it throws, the in-memory events are
        /// formatted in the same line layout as the file.
        /// </summary>
        public string SnapshotExportText()
        {
            lock (_gate)
            {
                try
                {
                    string path = Path.Combine(
                        LogDirectory,
                        "companion-" + DateTime.UtcNow.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + ".log");
                    if (File.Exists(path))
                    {
                        return File.ReadAllText(path, Encoding.UTF8);
                    }
                }
                catch
                {
                    // Fall back to the bounded in-memory snapshot.
                }

                var builder = new StringBuilder();
                foreach (CompanionLogEntry entry in _events)
                {
                    builder.Append(entry.TimestampUtc).Append('\t')
                        .Append(entry.Level).Append('\t')
                        .Append(entry.Event).Append('\t')
                        .Append(entry.Detail)
                        .AppendLine();
                }

                return builder.ToString();
            }
        }

        /// <summary>
        /// Both lists are emptied even when the directory does not exist. Only top-level files
        /// matching the day-file pattern are then deleted; other files in the directory are left
        /// alone.
        /// </summary>
        public void ClearLocalLogs()
        {
            lock (_gate)
            {
                _events.Clear();
                _sdkCalls.Clear();
                if (!Directory.Exists(LogDirectory))
                {
                    return;
                }

                foreach (string file in Directory.GetFiles(LogDirectory, "companion-*.log", SearchOption.TopDirectoryOnly))
                {
                    File.Delete(file);
                }
            }
        }

        private static void Trim<T>(List<T> values, int limit)
        {
            if (values.Count <= limit)
            {
                return;
            }

            values.RemoveRange(0, values.Count - limit);
        }

        private static CompanionLogEntry Clone(CompanionLogEntry value)
        {
            return new CompanionLogEntry
            {
                TimestampUtc = value.TimestampUtc,
                Level = value.Level,
                Event = value.Event,
                Detail = value.Detail
            };
        }

        /// <summary>
        /// Exception text is sanitized on the copy only; the stored record keeps it as recorded.
        /// </summary>
        private static SdkCallRecord Clone(SdkCallRecord value)
        {
            return new SdkCallRecord
            {
                AttemptNumber = value.AttemptNumber,
                Name = value.Name,
                StartedAtUtc = value.StartedAtUtc,
                DurationMilliseconds = value.DurationMilliseconds,
                RawStatusHex = value.RawStatusHex,
                StatusName = value.StatusName,
                Exception = Sanitize(value.Exception)
            };
        }

        /// <summary>
        /// Null and empty strings pass through unchanged; for example, "a\r\nb\tc" becomes "a  b
        /// c".
        /// </summary>
        private static string Sanitize(string value)
        {
            return string.IsNullOrEmpty(value)
                ? value
                : value.Replace("\r", " ").Replace("\n", " ").Replace("\t", " ");
        }
    }
}
