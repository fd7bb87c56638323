/*
 * Advertises one DNS-SD service by multicast DNS on a single IPv4 adapter. Start opens a UDP
 * socket on port 5353 and starts a background thread that sends an unsolicited four-record
 * response on a schedule and answers any query mentioning the service label. When the socket
 * fails, the thread reports the failure, drops the socket and builds a new one after 500 ms.
 * _socketGate guards the current socket, which the thread and Dispose both touch, and _healthGate
 * guards the fields behind IsHealthy and LastError. Dispose sends a zero-TTL goodbye, closes the
 * socket to unblock the waiting receive and joins the thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
#pragma warning disable CA1416

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// Publishes only the fixed ElbeRa C-7000 service name on the selected IPv4
    /// adapter. It deliberately avoids a full Bonjour SDK dependency and never writes
    /// firewall rules on the photographer's computer.
    /// </summary>
    internal sealed class MdnsAdvertiser : IDisposable
    {
        /// <summary>
        /// Owner name of the PTR record and suffix of the instance name; its first label is the
        /// text searched for in incoming queries.
        /// </summary>
        private const string ServiceType = "_elbera-c7k._tcp.local";
        /// <summary>
        /// The IPv4 multicast DNS group. Group membership and every send use it, always with port
        /// 5353.
        /// </summary>
        private static readonly IPAddress MulticastAddress = IPAddress.Parse("224.0.0.251");

        /// <summary>
        /// With these values a socket announces at 0, 1, 2 and 3 seconds, then every 5 seconds: the
        /// count reaches 4 after the fourth send, which switches to the steady interval. Receive
        /// can block for up to one second, so each send may come up to that much late.
        /// </summary>
        internal const int StartupAnnouncementCount = 4;
        internal const int StartupAnnouncementIntervalSeconds = 1;
        internal const int SteadyAnnouncementIntervalSeconds = 5;

        private readonly IPAddress _adapterAddress;
        private readonly int _port;
        private readonly string _bridgeName;
        private readonly Guid _bridgeId;
        /// <summary>
        /// Both derived names use the first 8 hex digits of the bridge id. An id starting 3f2a9c1d
        /// gives an instance name ending in " 3f2a9c1d" and a host name ending in
        /// "-3f2a9c1d.local".
        /// </summary>
        private readonly string _instanceName;
        private readonly string _hostName;
        private readonly LocalLogStore _logs;
        private readonly object _socketGate = new object();
        private readonly object _healthGate = new object();
        private UdpClient _udp;
        private Thread _thread;
        /// <summary>
        /// Written by Start and Dispose on the caller's thread and read by the background loop on
        /// every pass, hence volatile.
        /// </summary>
        private volatile bool _stopping;
        private bool _isHealthy;
        /// <summary>
        /// Set by the first failure and never cleared, so SetHealthy logs a recovery only after a
        /// failure, not on the first successful send after Start.
        /// </summary>
        private bool _hasObservedFailure;
        private string _lastError;
        /// <summary>
        /// Time of the last logged failure; ReportFailure uses it to log at most once every five
        /// seconds.
        /// </summary>
        private DateTime _lastFailureLogUtc = DateTime.MinValue;

        /// <summary>
        /// Handlers invoked by the background loop run on that thread. An exception they throw is
        /// logged rather than passed on.
        /// </summary>
        public event Action StateChanged;

        public bool IsHealthy
        {
            get { lock (_healthGate) { return _isHealthy; } }
        }

        public string LastError
        {
            get { lock (_healthGate) { return _lastError; } }
        }

        /// <summary>
        /// Only IPv4 is accepted because the socket joins an IPv4 group and the A record carries
        /// four address bytes. The port is not range-checked here; BuildResponse casts it to 16
        /// bits.
        /// </summary>
        public MdnsAdvertiser(IPAddress adapterAddress, int port, string bridgeName, Guid bridgeId, LocalLogStore logs = null)
        {
            if (adapterAddress == null) throw new ArgumentNullException("adapterAddress");
            if (adapterAddress.AddressFamily != AddressFamily.InterNetwork)
            {
                throw new ArgumentException("mDNS requires the selected IPv4 adapter.", "adapterAddress");
            }

            _adapterAddress = adapterAddress;
            _port = port;
            _bridgeName = bridgeName;
            _bridgeId = bridgeId;
            _logs = logs;
            _instanceName = "ElbeRa C-7000 " + bridgeId.ToString("N").Substring(0, 8);
            _hostName = "elbera-c7000-" + bridgeId.ToString("N").Substring(0, 8) + ".local";
        }

        /// <summary>
        /// A second call while a thread exists does nothing. The first socket is made on the
        /// caller's thread, so a bind or group-join failure throws from Start and no thread is
        /// started.
        /// </summary>
        public void Start()
        {
            if (_thread != null) return;
            _stopping = false;
            ReplaceSocket(CreateSocket());
            _thread = new Thread(Run) { IsBackground = true, Name = "ElbeRa C-7000 mDNS" };
            _thread.Start();
        }

        /// <summary>
        /// Each pass reuses the current socket, or builds and publishes a new one, then stays in
        /// RunSocket until that throws or stopping is set.
        /// </summary>
        private void Run()
        {
            while (!_stopping)
            {
                UdpClient socket = null;
                try
                {
                    socket = CurrentSocket();
                    if (socket == null)
                    {
                        socket = CreateSocket();
                        ReplaceSocket(socket);
                        // Dispose may have run while the socket was being created or published and
                        // found none to close. Closing it here keeps no socket open after shutdown.
                        if (_stopping)
                        {
                            RemoveAndCloseSocket(socket);
                            break;
                        }
                    }

                    RunSocket(socket);
                }
                catch (Exception exception)
                {
                    // Dispose closes the socket to wake a blocked Receive. The exception that
                    // follows must end the loop rather than be reported as a discovery failure.
                    if (_stopping) break;
                    ReportFailure(exception);
                    RemoveAndCloseSocket(socket);

                    // The pause keeps a missing adapter from turning this loop into a tight retry.
                    // Combined with the five-second log throttle, failures repeating every half
                    // second are logged about once per ten attempts.
                    Thread.Sleep(500);
                }
            }
        }

        /// <summary>
        /// nextAnnouncement starts at MinValue so the first pass sends at once. The counter is
        /// local, so every rebuilt socket repeats the one-second startup burst.
        /// </summary>
        private void RunSocket(UdpClient socket)
        {
            DateTime nextAnnouncement = DateTime.MinValue;
            int successfulAnnouncements = 0;
            var multicastEndpoint = new IPEndPoint(MulticastAddress, 5353);
            while (!_stopping)
            {
                if (DateTime.UtcNow >= nextAnnouncement)
                {
                    byte[] response = BuildResponse(120);
                    socket.Send(response, response.Length, multicastEndpoint);
                    // Health is set only on the transition to healthy, so StateChanged is not
                    // raised for every announcement.
                    if (!IsHealthy) SetHealthy(null);
                    successfulAnnouncements++;
                    int nextInterval = successfulAnnouncements < StartupAnnouncementCount
                        ? StartupAnnouncementIntervalSeconds
                        : SteadyAnnouncementIntervalSeconds;
                    nextAnnouncement = DateTime.UtcNow.AddSeconds(nextInterval);
                }

                try
                {
                    IPEndPoint remote = null;
                    // Waits at most the one-second receive timeout, after which the announcement
                    // schedule and the stop flag are checked again.
                    byte[] request = socket.Receive(ref remote);
                    // Any query whose ASCII text contains the service label gets a full multicast
                    // response; a response, this bridge's own or another's, never does. The packet
                    // is not parsed as a DNS question.
                    if (ContainsAsciiIgnoringCase(request, "_elbera-c7k") && (request[2] & 0x80) == 0)
                    {
                        byte[] response = BuildResponse(120);
                        socket.Send(response, response.Length, multicastEndpoint);
                    }
                }
                catch (SocketException exception)
                {
                    // Only the receive timeout is expected here. Any other socket error, and any
                    // failure from Send, leaves RunSocket and makes Run rebuild the socket.
                    if (exception.SocketErrorCode != SocketError.TimedOut) throw;
                }
            }
        }

        private UdpClient CreateSocket()
        {
            var socket = new UdpClient(AddressFamily.InterNetwork);
            try
            {
                // ReuseAddress has to be set before Bind so this socket can share port 5353 with
                // other multicast DNS responders on the computer.
                socket.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                socket.Client.Bind(new IPEndPoint(IPAddress.Any, 5353));
                // Group membership and outgoing multicast are both tied to the chosen adapter
                // address, not to whatever interface the system would pick.
                socket.JoinMulticastGroup(MulticastAddress, _adapterAddress);
                socket.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, _adapterAddress.GetAddressBytes());
                // Without loopback, this socket does not receive its own announcements back.
                socket.MulticastLoopback = false;
                // Keep the owning thread reachable for Stop even if the group is quiet.
                socket.Client.ReceiveTimeout = 1000;
                return socket;
            }
            catch
            {
                // Closes the half-configured socket before rethrowing, so a failed attempt keeps
                // no port or group membership open.
                socket.Close();
                throw;
            }
        }

        private UdpClient CurrentSocket()
        {
            lock (_socketGate) return _udp;
        }

        /// <summary>
        /// The swap happens under the lock, and the old socket is closed after the lock is
        /// released. Passing the socket that is already current closes nothing.
        /// </summary>
        private void ReplaceSocket(UdpClient replacement)
        {
            UdpClient previous;
            lock (_socketGate)
            {
                previous = _udp;
                _udp = replacement;
            }

            if (previous != null && !ReferenceEquals(previous, replacement))
            {
                try { previous.Close(); } catch { }
            }
        }

        /// <summary>
        /// Clears the field only when it still holds the expected socket, so a failing pass cannot
        /// close a newer socket installed meanwhile. A null argument closes whatever is current.
        /// </summary>
        private void RemoveAndCloseSocket(UdpClient expected)
        {
            UdpClient socket = null;
            lock (_socketGate)
            {
                if (expected == null || ReferenceEquals(_udp, expected))
                {
                    socket = _udp;
                    _udp = null;
                }
            }

            try { if (socket != null) socket.Close(); } catch { }
        }

        /// <summary>
        /// Health is always marked failed and StateChanged is always raised. The warning, however,
        /// is logged only if five seconds have passed since the last logged one. Both the log call
        /// and the event run outside the lock.
        /// </summary>
        internal void ReportFailure(Exception exception)
        {
            string error = "Bonjour advertisement failed on the selected adapter ("
                + exception.GetType().Name + ": " + exception.Message
                + "). The companion is keeping the TLS listener open and rebuilding discovery automatically.";
            bool log;
            lock (_healthGate)
            {
                _isHealthy = false;
                _hasObservedFailure = true;
                _lastError = error;
                log = DateTime.UtcNow - _lastFailureLogUtc >= TimeSpan.FromSeconds(5);
                if (log) _lastFailureLogUtc = DateTime.UtcNow;
            }

            if (log && _logs != null) _logs.Warning("lan.discoveryFailed", error);
            RaiseStateChanged();
        }

        /// <summary>
        /// Logs a recovery only when a failure had been seen and the state was not already healthy.
        /// The detail, or a default sentence when it is null, becomes the log text.
        /// </summary>
        internal void SetHealthy(string detail)
        {
            bool recovered;
            lock (_healthGate)
            {
                recovered = _hasObservedFailure && !_isHealthy;
                _isHealthy = true;
                _lastError = null;
            }

            if (recovered && _logs != null)
            {
                _logs.Info("lan.discoveryRecovered", detail ?? "Bonjour discovery recovered on the selected adapter without stopping the secure listener.");
            }
            RaiseStateChanged();
        }

        /// <summary>
        /// Copying the delegate first keeps a handler removed on another thread from turning the
        /// invocation into a null call. A handler exception is logged instead of thrown, which
        /// keeps it from reaching Run's catch and being treated as a socket failure.
        /// </summary>
        private void RaiseStateChanged()
        {
            Action handler = StateChanged;
            if (handler == null) return;
            try { handler(); }
            catch (Exception exception)
            {
                if (_logs != null) _logs.Warning("lan.discoveryObserverFailed", "Bonjour health changed, but its UI notification failed: " + exception.Message);
            }
        }

        /// <summary>
        /// Builds a complete response with ID 0, no questions and four answers in the order PTR,
        /// SRV, TXT, A, with every name written in full and no compression. All four records get
        /// the same TTL: 120 seconds for announcements and 0 for the goodbye in Dispose, which
        /// tells listeners to drop them.
        /// </summary>
        internal byte[] BuildResponse(uint ttl)
        {
            using (var stream = new MemoryStream())
            using (var writer = new BinaryWriter(stream, Encoding.UTF8, true))
            {
                WriteUInt16(writer, 0);
                WriteUInt16(writer, 0x8400); // authoritative mDNS response
                WriteUInt16(writer, 0);      // questions
                WriteUInt16(writer, 4);      // answers
                WriteUInt16(writer, 0);      // name servers
                WriteUInt16(writer, 0);      // additional records

                string instanceFqdn = _instanceName + "." + ServiceType;
                // Type 12 is a PTR from the service type to the instance. It keeps class 1 without
                // the cache-flush bit because many instances share that owner name, while the
                // other three records use 0x8001, whose top bit marks them as unique to this host.
                WriteRecord(writer, ServiceType, 12, 1, ttl, EncodeName(instanceFqdn));

                byte[] srv;
                using (var srvStream = new MemoryStream())
                using (var srvWriter = new BinaryWriter(srvStream, Encoding.UTF8, true))
                {
                    // SRV data is priority 0, weight 0, the listener port and the target host
                    // name.
                    WriteUInt16(srvWriter, 0); // priority
                    WriteUInt16(srvWriter, 0); // weight
                    WriteUInt16(srvWriter, (ushort)_port);
                    srvWriter.Write(EncodeName(_hostName));
                    srv = srvStream.ToArray();
                }
                WriteRecord(writer, instanceFqdn, 33, 0x8001, ttl, srv);

                var txtEntries = new List<string>();
                // Each TXT string is one length byte followed by up to 255 bytes. The bridge name
                // is cut to 64 UTF-8 bytes first, so the name entry is at most 69 bytes.
                txtEntries.Add("name=" + TruncateUtf8(_bridgeName, 64));
                txtEntries.Add("pmaj=1");
                txtEntries.Add("pmin=0");
                txtEntries.Add("bid=" + _bridgeId.ToString("D").ToLowerInvariant());
                byte[] txt;
                using (var txtStream = new MemoryStream())
                {
                    foreach (var entry in txtEntries)
                    {
                        byte[] bytes = Encoding.UTF8.GetBytes(entry);
                        txtStream.WriteByte((byte)Math.Min(255, bytes.Length));
                        txtStream.Write(bytes, 0, Math.Min(255, bytes.Length));
                    }
                    txt = txtStream.ToArray();
                }
                WriteRecord(writer, instanceFqdn, 16, 0x8001, ttl, txt);

                // Type 1 is the A record, giving the adapter's four IPv4 bytes for the host name.
                WriteRecord(writer, _hostName, 1, 0x8001, ttl, _adapterAddress.GetAddressBytes());
                return stream.ToArray();
            }
        }

        private static void WriteRecord(BinaryWriter writer, string name, ushort type, ushort recordClass, uint ttl, byte[] value)
        {
            writer.Write(EncodeName(name));
            WriteUInt16(writer, type);
            WriteUInt16(writer, recordClass);
            WriteUInt32(writer, ttl);
            // RDLENGTH is the value's byte count as 16 bits.
            WriteUInt16(writer, (ushort)value.Length);
            writer.Write(value);
        }

        /// <summary>
        /// Splits on dots and writes each label as a length byte followed by its UTF-8 bytes, then
        /// a zero byte; "_tcp.local" becomes 4 "_tcp" 5 "local" 0. A trailing dot is ignored. An
        /// empty label, as in "a..b", or a label over 63 bytes throws InvalidDataException.
        /// </summary>
        private static byte[] EncodeName(string name)
        {
            using (var stream = new MemoryStream())
            {
                foreach (var label in name.TrimEnd('.').Split('.'))
                {
                    byte[] bytes = Encoding.UTF8.GetBytes(label);
                    if (bytes.Length == 0 || bytes.Length > 63) throw new InvalidDataException("An mDNS label is invalid.");
                    stream.WriteByte((byte)bytes.Length);
                    stream.Write(bytes, 0, bytes.Length);
                }
                stream.WriteByte(0);
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Writes the high byte first, since DNS fields are big-endian while BinaryWriter writes
        /// integers little-endian; 0x8400 becomes 0x84 then 0x00.
        /// </summary>
        private static void WriteUInt16(BinaryWriter writer, ushort value)
        {
            writer.Write((byte)((value >> 8) & 0xff));
            writer.Write((byte)(value & 0xff));
        }

        private static void WriteUInt32(BinaryWriter writer, uint value)
        {
            writer.Write((byte)((value >> 24) & 0xff));
            writer.Write((byte)((value >> 16) & 0xff));
            writer.Write((byte)((value >> 8) & 0xff));
            writer.Write((byte)(value & 0xff));
        }

        /// <summary>
        /// Non-ASCII bytes decode to a substitute character, which cannot match the ASCII label.
        /// Length bytes between labels do not get in the way, because the searched text is a single
        /// label.
        /// </summary>
        private static bool ContainsAsciiIgnoringCase(byte[] source, string value)
        {
            if (source == null || source.Length == 0) return false;
            string decoded = Encoding.ASCII.GetString(source);
            return decoded.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Removes one UTF-16 character at a time from the end until the UTF-8 byte count fits.
        /// Null becomes empty, and a 70-byte ASCII name loses its last 6 characters.
        /// </summary>
        private static string TruncateUtf8(string value, int maximumBytes)
        {
            string result = value ?? String.Empty;
            while (Encoding.UTF8.GetByteCount(result) > maximumBytes && result.Length > 0)
            {
                result = result.Substring(0, result.Length - 1);
            }

            return result;
        }

        /// <summary>
        /// A second call returns at once because the stop flag is already set.
        /// </summary>
        public void Dispose()
        {
            if (_stopping) return;
            _stopping = true;
            UdpClient socket = CurrentSocket();
            try
            {
                if (socket != null)
                {
                    byte[] goodbye = BuildResponse(0);
                    socket.Send(goodbye, goodbye.Length, new IPEndPoint(MulticastAddress, 5353));
                }
            }
            catch { }
            RemoveAndCloseSocket(socket);
            // Waits up to two seconds for the loop to notice the stop flag or the closed socket.
            // The thread field is cleared either way.
            if (_thread != null) _thread.Join(2000);
            _thread = null;
            // Health is reset here without raising StateChanged.
            lock (_healthGate)
            {
                _isHealthy = false;
                _lastError = null;
            }
        }
    }
}
