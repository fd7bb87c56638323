/*
 * Frames bridge messages as JSON envelopes preceded by a 4-byte big-endian length. Encode wraps a
 * payload with protocol version, a new message ID, correlation and session IDs, a sequence number
 * and a send time, serializes it to UTF-8 and adds the prefix. On the receiving side,
 * BridgeFrameDecoder gathers stream bytes into complete bodies without prefixes, and Decode turns
 * each body into a BridgeWireMessage through the Required and Optional field readers. Those
 * readers, which other code can also use on payloads, throw InvalidDataException for missing or
 * malformed fields.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Web.Script.Serialization;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// Holds one decoded envelope, with the payload left as the deserialized dictionary.
    /// </summary>
    internal sealed class BridgeWireMessage
    {
        public int ProtocolMajor { get; set; }
        public int ProtocolMinor { get; set; }
        public Guid MessageId { get; set; }
        public Guid? CorrelationId { get; set; }
        public Guid? SessionId { get; set; }
        public long Sequence { get; set; }
        public DateTime SentAtUtc { get; set; }
        public string Kind { get; set; }
        public Dictionary<string, object> Payload { get; set; }
    }

    internal static class BridgeWireProtocol
    {
        public const int ProtocolMajor = 1;
        public const int ProtocolMinor = 0;
        /// <summary>
        /// Caps the JSON body, not counting the 4-byte prefix, at 1 MiB. The same number is used as
        /// the serializer's MaxJsonLength, which counts characters, so the separate byte checks
        /// catch multi-byte text that fits in characters but not in bytes.
        /// </summary>
        public const int MaximumFrameBytes = 1048576;
        private static readonly JavaScriptSerializer Serializer = CreateSerializer();
        private static JavaScriptSerializer CreateSerializer()
        {
            // RecursionLimit bounds how deeply nested the JSON may be before the serializer gives
            // up.
            return new JavaScriptSerializer { MaxJsonLength = MaximumFrameBytes, RecursionLimit = 128 };
        }

        /// <summary>
        /// Each call creates a new messageID and send time, so re-encoding the same payload gives a
        /// different envelope; the sequence is taken from the caller unchanged.
        /// </summary>
        public static byte[] Encode(string kind, Dictionary<string, object> payload, long sequence, Guid? correlationId, Guid? sessionId)
        {
            var envelope = new Dictionary<string, object>
            {
                { "protocolVersion", new Dictionary<string, object> { { "major", ProtocolMajor }, { "minor", ProtocolMinor } } },
                { "messageID", Guid.NewGuid().ToString("D").ToLowerInvariant() },
                { "correlationID", correlationId.HasValue ? correlationId.Value.ToString("D").ToLowerInvariant() : null },
                { "sessionID", sessionId.HasValue ? sessionId.Value.ToString("D").ToLowerInvariant() : null },
                { "sequence", sequence },
                { "sentAt", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture) },
                { "kind", kind },
                { "payload", payload ?? new Dictionary<string, object>() }
            };
            var body = Encoding.UTF8.GetBytes(Serializer.Serialize(envelope));
            if (body.Length == 0) throw new InvalidDataException("A bridge frame cannot be empty.");
            if (body.Length > MaximumFrameBytes) throw new InvalidDataException("The bridge frame exceeds 1,048,576 bytes.");
            // The prefix holds the body length big-endian, so a 300-byte body is preceded by 00 00
            // 01 2C.
            var frame = new byte[body.Length + 4];
            frame[0] = (byte)((body.Length >> 24) & 255);
            frame[1] = (byte)((body.Length >> 16) & 255);
            frame[2] = (byte)((body.Length >> 8) & 255);
            frame[3] = (byte)(body.Length & 255);
            Buffer.BlockCopy(body, 0, frame, 4, body.Length);
            return frame;
        }

        /// <summary>
        /// Expects a body with the length prefix already removed, as returned by
        /// BridgeFrameDecoder.Append. Valid JSON that is not an object, such as an array, is
        /// rejected.
        /// </summary>
        public static BridgeWireMessage Decode(byte[] body)
        {
            if (body == null || body.Length == 0) throw new InvalidDataException("A bridge frame cannot be empty.");
            if (body.Length > MaximumFrameBytes) throw new InvalidDataException("The bridge frame exceeds 1,048,576 bytes.");
            var top = Serializer.DeserializeObject(Encoding.UTF8.GetString(body)) as Dictionary<string, object>;
            if (top == null) throw new InvalidDataException("The bridge envelope must be a JSON object.");
            var protocol = RequiredDictionary(top, "protocolVersion");
            DateTime sentAt;
            // A sentAt without an offset is taken as UTC.
            if (!DateTime.TryParse(RequiredString(top, "sentAt"), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out sentAt))
                throw new InvalidDataException("The bridge envelope sentAt value is invalid.");
            return new BridgeWireMessage
            {
                ProtocolMajor = RequiredInt(protocol, "major"),
                ProtocolMinor = RequiredInt(protocol, "minor"),
                MessageId = RequiredGuid(top, "messageID"),
                CorrelationId = OptionalGuid(top, "correlationID"),
                SessionId = OptionalGuid(top, "sessionID"),
                Sequence = RequiredLong(top, "sequence"),
                SentAtUtc = sentAt.ToUniversalTime(),
                Kind = RequiredString(top, "kind"),
                Payload = RequiredDictionary(top, "payload")
            };
        }

        /// <summary>
        /// Whitespace-only values count as missing. Non-string values are converted with the
        /// invariant culture, so a JSON number 42 becomes "42", and the result is not trimmed.
        /// </summary>
        public static string RequiredString(Dictionary<string, object> values, string key)
        {
            object value;
            if (!values.TryGetValue(key, out value) || value == null || string.IsNullOrWhiteSpace(Convert.ToString(value, CultureInfo.InvariantCulture)))
                throw new InvalidDataException("Missing required field: " + key + ".");
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Returns null only for an absent or null field; an empty string is returned as it is.
        /// </summary>
        public static string OptionalString(Dictionary<string, object> values, string key)
        {
            object value;
            if (!values.TryGetValue(key, out value) || value == null) return null;
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Only a JSON true or false is accepted; the string "true" is rejected.
        /// </summary>
        public static bool RequiredBoolean(Dictionary<string, object> values, string key)
        {
            object value;
            if (!values.TryGetValue(key, out value) || !(value is bool))
                throw new InvalidDataException("Missing required Boolean field: " + key + ".");
            return (bool)value;
        }

        public static Guid RequiredGuid(Dictionary<string, object> values, string key)
        {
            Guid result;
            if (!Guid.TryParse(RequiredString(values, key), out result))
                throw new InvalidDataException("Invalid UUID field: " + key + ".");
            return result;
        }

        /// <summary>
        /// An absent, null or blank field gives null, but a present value that is not a GUID still
        /// throws.
        /// </summary>
        public static Guid? OptionalGuid(Dictionary<string, object> values, string key)
        {
            var raw = OptionalString(values, key);
            if (string.IsNullOrWhiteSpace(raw)) return null;
            Guid result;
            if (!Guid.TryParse(raw, out result)) throw new InvalidDataException("Invalid UUID field: " + key + ".");
            return result;
        }

        /// <summary>
        /// Values outside the 32-bit range, such as 3000000000, are rejected rather than wrapped.
        /// </summary>
        public static int RequiredInt(Dictionary<string, object> values, string key)
        {
            var number = RequiredLong(values, key);
            if (number < int.MinValue || number > int.MaxValue) throw new InvalidDataException("Integer field is out of range: " + key + ".");
            return (int)number;
        }

        /// <summary>
        /// Convert.ToInt64 accepts numeric strings and rounds fractional numbers to the nearest
        /// even integer, so 2.5 gives 2 and 3.5 gives 4; anything it cannot convert becomes an
        /// InvalidDataException.
        /// </summary>
        public static long RequiredLong(Dictionary<string, object> values, string key)
        {
            object value;
            if (!values.TryGetValue(key, out value) || value == null) throw new InvalidDataException("Missing required integer field: " + key + ".");
            try { return Convert.ToInt64(value, CultureInfo.InvariantCulture); }
            catch (Exception) { throw new InvalidDataException("Invalid integer field: " + key + "."); }
        }

        public static DateTime RequiredDate(Dictionary<string, object> values, string key)
        {
            DateTime result;
            if (!DateTime.TryParse(RequiredString(values, key), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out result))
                throw new InvalidDataException("Invalid date field: " + key + ".");
            return result.ToUniversalTime();
        }

        /// <summary>
        /// A null value, or any value that is not a JSON object, counts as missing.
        /// </summary>
        public static Dictionary<string, object> RequiredDictionary(Dictionary<string, object> values, string key)
        {
            object value;
            Dictionary<string, object> dictionary;
            if (!values.TryGetValue(key, out value) || (dictionary = value as Dictionary<string, object>) == null)
                throw new InvalidDataException("Missing required object field: " + key + ".");
            return dictionary;
        }

        /// <summary>
        /// An absent, null or non-array value gives an empty array instead of an error, and both
        /// object[] and ArrayList forms are accepted.
        /// </summary>
        public static object[] OptionalArray(Dictionary<string, object> values, string key)
        {
            object value;
            if (!values.TryGetValue(key, out value) || value == null) return new object[0];
            var array = value as object[];
            if (array != null) return array;
            var list = value as ArrayList;
            return list == null ? new object[0] : list.ToArray();
        }
    }

    /// <summary>
    /// Keeps unconsumed bytes between Append calls, so one instance must serve exactly one byte
    /// stream.
    /// </summary>
    internal sealed class BridgeFrameDecoder
    {
        private readonly List<byte> _buffer = new List<byte>();
        public List<byte[]> Append(byte[] bytes)
        {
            // Null or empty input adds nothing but still returns any complete frames already
            // buffered.
            if (bytes != null && bytes.Length > 0) _buffer.AddRange(bytes);
            var frames = new List<byte[]>();
            while (_buffer.Count >= 4)
            {
                // Reads the big-endian length; a first byte of 0x80 or above makes the int
                // negative, which the next check rejects.
                var length = (_buffer[0] << 24) | (_buffer[1] << 16) | (_buffer[2] << 8) | _buffer[3];
                if (length <= 0) throw new InvalidDataException("A bridge frame cannot be empty.");
                if (length > BridgeWireProtocol.MaximumFrameBytes) throw new InvalidDataException("The bridge frame exceeds 1,048,576 bytes.");
                // A partial frame stays buffered until a later call supplies the rest of its
                // bytes.
                if (_buffer.Count < length + 4) break;
                frames.Add(_buffer.GetRange(4, length).ToArray());
                // Removing the consumed frame lets the loop return several frames that arrived in
                // one chunk.
                _buffer.RemoveRange(0, length + 4);
            }
            return frames;
        }
    }
}
