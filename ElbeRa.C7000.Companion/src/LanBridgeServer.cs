/*
 * Runs a TLS-protected TCP bridge on one chosen IPv4 adapter and advertises it over mDNS, so
 * paired clients can drive a single C-7000 meter. Start opens the listener and the accept loop,
 * and each accepted socket gets its own read loop. That loop reads length-prefixed frames,
 * enforces rising sequence numbers and sends each message through HandleAsync to one handler per
 * message kind. Peers must send hello, then pair or prove a saved authorization, then acquire the
 * single controller lease before status, configure or measurement requests are served. A
 * one-second timer expires the lease, and every change of state is pushed to SnapshotChanged
 * subscribers as a fresh LanBridgeSnapshot.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Threading;
using System.Threading.Tasks;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
    internal sealed class LanBridgeServer : IDisposable
    {
        /// <summary>
        /// Adapter chosen for this launch; Start binds only to its IPv4 address and refuses to run
        /// if that address no longer parses as IPv4.
        /// </summary>
        private readonly NetworkAdapterChoice _adapter;
        /// <summary>
        /// Source of meter preflight refreshes and test measurements; its results are passed to the
        /// two observers before they are sent to the client.
        /// </summary>
        private readonly MeterCoordinator _coordinator;
        /// <summary>
        /// Gives the latest preflight without refreshing the meter; used where a status is needed
        /// quickly, as on release and at measurement start.
        /// </summary>
        private readonly Func<PreflightResult> _preflightProvider;
        private readonly Action<PreflightResult> _preflightObserver;
        private readonly Action<MeasurementAttempt> _measurementObserver;
        private readonly LocalLogStore _logs;
        private readonly BridgeTlsIdentity _identity;
        /// <summary>
        /// Holds the pairing code, nonces and remembered authorizations; RequireAuthorized checks
        /// it again on every guarded request, so a revoke or forget takes effect at once.
        /// </summary>
        private readonly PairingAuthority _pairing;
        /// <summary>
        /// Single-controller lease keyed by peer id; every received frame refreshes it, and
        /// CheckLease expires it.
        /// </summary>
        private readonly ControllerLease _lease;
        /// <summary>
        /// Every accepted connection by peer id, added before the TLS handshake so shutdown and
        /// forget-all can also close half-open sockets; ClosePeer is the only place entries are
        /// removed.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, BridgePeer> _peers = new ConcurrentDictionary<Guid, BridgePeer>();
        /// <summary>
        /// Server-wide token: it stops the accept loop and is linked into each measurement token,
        /// so Dispose also aborts running measurements.
        /// </summary>
        private readonly CancellationTokenSource _cancellation = new CancellationTokenSource();
        /// <summary>
        /// Guards the controller name and id fields against the lease timer, peer tasks and
        /// snapshot reads running at the same time.
        /// </summary>
        private readonly object _snapshotGate = new object();
        private TcpListener _listener;
        private MdnsAdvertiser _advertiser;
        private Task _acceptLoop;
        private Timer _leaseTimer;
        private string _endpoint;
        private string _controllerName;
        /// <summary>
        /// Id of the peer holding the lease, kept so that ClosePeer clears the controller name only
        /// when that peer closes, not when some other peer does.
        /// </summary>
        private Guid? _controllerPeerId;
        private string _lastError;
        private bool _disposed;

        public event Action<LanBridgeSnapshot> SnapshotChanged;

        public LanBridgeServer(
            NetworkAdapterChoice adapter,
            MeterCoordinator coordinator,
            Func<PreflightResult> preflightProvider,
            Action<PreflightResult> preflightObserver,
            Action<MeasurementAttempt> measurementObserver,
            LocalLogStore logs,
            BridgeTlsIdentity identity,
            PairingAuthority pairing,
            ControllerLease lease = null)
        {
            _adapter = adapter ?? throw new ArgumentNullException("adapter");
            _coordinator = coordinator ?? throw new ArgumentNullException("coordinator");
            _preflightProvider = preflightProvider ?? throw new ArgumentNullException("preflightProvider");
            _preflightObserver = preflightObserver ?? throw new ArgumentNullException("preflightObserver");
            _measurementObserver = measurementObserver ?? throw new ArgumentNullException("measurementObserver");
            _logs = logs ?? throw new ArgumentNullException("logs");
            _identity = identity ?? throw new ArgumentNullException("identity");
            _pairing = pairing ?? throw new ArgumentNullException("pairing");
            _lease = lease ?? new ControllerLease();
        }

        /// <summary>
        /// Builds a new snapshot on each read, so callers get a stable copy rather than live
        /// fields.
        /// </summary>
        public LanBridgeSnapshot Snapshot
        {
            get
            {
                lock (_snapshotGate)
                {
                    // IsListening follows the listener field, which Start sets only after
                    // everything started and Dispose clears. LastError falls back to the
                    // advertiser's error when no bridge error is stored.
                    return new LanBridgeSnapshot
                    {
                        IsListening = _listener != null,
                        DiscoveryReady = _advertiser != null && _advertiser.IsHealthy,
                        Endpoint = _endpoint,
                        PairingCode = _pairing.PairingCode,
                        PairingCodeExpiresAtUtc = _pairing.PairingCodeExpiresAtUtc,
                        ShortFingerprint = _identity.ShortFingerprint,
                        AuthorizationCount = _pairing.AuthorizationCount,
                        ControllerName = _controllerName,
                        LastError = _lastError ?? (_advertiser == null ? null : _advertiser.LastError)
                    };
                }
            }
        }

        /// <summary>
        /// Opens the listener on an OS-chosen port and starts discovery, the accept loop and the
        /// lease timer. A second call while listening does nothing.
        /// </summary>
        public void Start()
        {
            ThrowIfDisposed();
            if (_listener != null) return;
            IPAddress address;
            if (!IPAddress.TryParse(_adapter.IPv4Address, out address) || address.AddressFamily != AddressFamily.InterNetwork)
                throw new InvalidOperationException("The selected adapter no longer has its expected IPv4 address. Restart the companion and choose the adapter again.");

            // Port 0 lets the OS choose a free port; the real port is read back from LocalEndpoint
            // once the listener has started.
            TcpListener listener = new TcpListener(address, 0);
            MdnsAdvertiser advertiser = null;
            try
            {
                // Backlog of 4 pending connections.
                listener.Start(4);
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                advertiser = new MdnsAdvertiser(address, port, _identity.BridgeName, _identity.BridgeId, _logs);
                advertiser.StateChanged += HandleDiscoveryStateChanged;
                advertiser.Start();
                // Fields are assigned only after the listener and advertiser both started, so a
                // failure leaves the server not listening and Start can be called again.
                _listener = listener;
                _advertiser = advertiser;
                _endpoint = address + ":" + port.ToString(CultureInfo.InvariantCulture);
                _lastError = null;
                _acceptLoop = AcceptLoopAsync();
                // Lease check runs every second, starting one second after start.
                _leaseTimer = new Timer(CheckLease, null, 1000, 1000);
                _logs.Info("lan.started", "Secure C-7000 bridge listening on the adapter selected for this launch.");
                PublishSnapshot();
            }
            catch
            {
                // On failure, unhook and dispose the advertiser and stop the listener before
                // rethrowing, so neither the port nor the mDNS advertisement outlives the failed
                // start.
                if (advertiser != null)
                {
                    advertiser.StateChanged -= HandleDiscoveryStateChanged;
                    advertiser.Dispose();
                }
                try { listener.Stop(); } catch { }
                throw;
            }
        }

        private void HandleDiscoveryStateChanged()
        {
            PublishSnapshot();
        }

        public void RegeneratePairingCode()
        {
            _pairing.RegeneratePairingCode();
            PublishSnapshot();
        }

        /// <summary>
        /// Drops every stored authorization and closes every connection, so no peer keeps acting on
        /// an authorization that no longer exists; the controller fields are cleared as well.
        /// </summary>
        public void ForgetAllAuthorizations()
        {
            _pairing.ForgetAll();
            foreach (BridgePeer peer in _peers.Values) ClosePeer(peer);
            lock (_snapshotGate)
            {
                _controllerName = null;
                _controllerPeerId = null;
            }
            _logs.Info("pairing.forgotten", "All remembered ElbeRa authorizations were removed by the user.");
            PublishSnapshot();
        }

        /// <summary>
        /// Accepts connections until shutdown. Stopping the listener makes the pending accept throw
        /// ObjectDisposedException, which ends the loop; a SocketException ends it only after
        /// cancellation and is otherwise skipped.
        /// </summary>
        private async Task AcceptLoopAsync()
        {
            while (!_cancellation.IsCancellationRequested)
            {
                TcpClient client;
                try { client = await _listener.AcceptTcpClientAsync().ConfigureAwait(false); }
                catch (ObjectDisposedException) { break; }
                catch (SocketException) { if (_cancellation.IsCancellationRequested) break; continue; }

                // Nagle is turned off so small reply frames go out at once.
                client.NoDelay = true;
                BridgePeer peer = new BridgePeer(client);
                _peers[peer.Id] = peer;
                _logs.Info("lan.peerAccepted", "A ElbeRa client reached the selected-adapter TCP listener; TLS authentication started.");
                // Not awaited: each peer runs its own read loop, so one slow or stalled client
                // does not hold up accepting the next.
                RunPeerAsync(peer);
            }
        }

        /// <summary>
        /// Owns one connection from handshake to close: TLS first, then a loop of framed messages.
        /// Any exit path, whether clean close, bad frame or exception, reaches the finally block
        /// that closes the peer.
        /// </summary>
        private async Task RunPeerAsync(BridgePeer peer)
        {
            Stopwatch tlsClock = Stopwatch.StartNew();
            try
            {
                // Server-side TLS 1.2 only, with no client certificate requested and no revocation
                // check; clients are authenticated later by pairing, not by certificate.
                await peer.Stream.AuthenticateAsServerAsync(
                    _identity.Certificate,
                    false,
                    SslProtocols.Tls12,
                    false).ConfigureAwait(false);
                // Takes the fingerprint of the certificate this socket actually presented. That
                // value, not the loaded identity, goes into the pairing challenge and is checked
                // in the proof.
                peer.TlsFingerprintSha256 = BridgeIdentityStore.FingerprintSha256(peer.Stream.LocalCertificate.GetRawCertData());
                string presentedFingerprint = BridgeIdentityStore.ShortFingerprint(peer.TlsFingerprintSha256);
                if (!string.Equals(peer.TlsFingerprintSha256, _identity.FingerprintSha256, StringComparison.OrdinalIgnoreCase))
                {
                    _logs.Error("lan.identityMismatch", "The certificate actually presented on this TLS socket (" + presentedFingerprint + ") did not match the loaded bridge identity (" + _identity.ShortFingerprint + "). The socket-specific certificate will remain authoritative for this session.");
                }
                _logs.Info("lan.tlsReady", "TLS 1.2 authentication completed in " + tlsClock.ElapsedMilliseconds.ToString(CultureInfo.InvariantCulture) + " ms with certificate " + presentedFingerprint + "; waiting for the protocol hello.");

                while (!peer.Cancellation.IsCancellationRequested)
                {
                    byte[] lengthBytes = await ReadExactAsync(peer.Stream, 4, peer.Cancellation.Token).ConfigureAwait(false);
                    if (lengthBytes == null)
                    {
                        _logs.Info("lan.peerClosed", "The secure ElbeRa client closed its TCP session cleanly.");
                        return;
                    }
                    // Four-byte big-endian length prefix. Example: bytes 00 00 01 2C give 0x12C =
                    // 300, so the next 300 bytes are read as one frame.
                    int length = (lengthBytes[0] << 24) | (lengthBytes[1] << 16) | (lengthBytes[2] << 8) | lengthBytes[3];
                    // A zero, negative or oversized length leaves the loop without a reply; the
                    // finally block then closes the connection.
                    if (length <= 0 || length > BridgeWireProtocol.MaximumFrameBytes) break;
                    byte[] bytes = await ReadExactAsync(peer.Stream, length, peer.Cancellation.Token).ConfigureAwait(false);
                    if (bytes == null)
                    {
                        _logs.Info("lan.peerClosed", "The secure ElbeRa client closed while a framed request was arriving.");
                        return;
                    }
                    BridgeWireMessage message = BridgeWireProtocol.Decode(bytes);
                    // Sequence numbers must strictly rise. The first frame must be above 0, and a
                    // run of 1, 2, 5 is accepted, but a following 5 or 3 gets invalidSequence and
                    // the connection closes.
                    if (message.Sequence <= peer.LastReceivedSequence)
                    {
                        await SendErrorAsync(peer, message.MessageId, "invalidSequence", "Bridge messages must use a strictly increasing sequence.").ConfigureAwait(false);
                        return;
                    }
                    peer.LastReceivedSequence = message.Sequence;
                    // Activity fields are written under the peer lock because CheckLease reads
                    // them from the timer thread for its diagnostic message.
                    lock (peer)
                    {
                        peer.LastActivityUtc = DateTime.UtcNow;
                        peer.LastActivityKind = message.Kind;
                        ++peer.ReceivedMessageCount;
                        if (string.Equals(message.Kind, "heartbeat", StringComparison.Ordinal)) ++peer.ReceivedHeartbeatCount;
                    }
                    // Any decoded frame, even before hello or authorization, refreshes the lease
                    // if this peer owns it.
                    _lease.Heartbeat(peer.Id);
                    // startMeasurement is not awaited, so the loop keeps reading heartbeat and
                    // cancelMeasurement frames while the meter works. Every other kind is handled
                    // before the next frame is read.
                    if (string.Equals(message.Kind, "startMeasurement", StringComparison.Ordinal))
                        HandleSafelyAsync(peer, message);
                    else
                        await HandleSafelyAsync(peer, message).ConfigureAwait(false);
                }
            }
            catch (AuthenticationException error)
            {
                _logs.Warning("lan.tlsFailed", "A secure client reached the listener but TLS authentication failed: " + error.Message);
            }
            catch (IOException error)
            {
                _logs.Warning("lan.peerIOFailure", "The secure controller socket closed during I/O: " + error.Message);
            }
            catch (OperationCanceledException)
            {
                _logs.Info("lan.peerCanceled", "The secure controller socket was canceled during shutdown or recovery.");
            }
            catch (ObjectDisposedException) { }
            catch (Exception error)
            {
                _logs.Warning("lan.peerFailure", error.Message);
            }
            finally
            {
                ClosePeer(peer);
            }
        }

        /// <summary>
        /// Turns handler exceptions into error frames instead of ending the connection. A
        /// cancellation sends nothing.
        /// </summary>
        private async Task HandleSafelyAsync(BridgePeer peer, BridgeWireMessage message)
        {
            try { await HandleAsync(peer, message).ConfigureAwait(false); }
            catch (OperationCanceledException) { }
            catch (UnauthorizedAccessException error) { await SendErrorAsync(peer, message.MessageId, peer.Authorized ? "controllerBusy" : "authorizationRequired", error.Message).ConfigureAwait(false); }
            catch (Exception error) { await SendErrorAsync(peer, message.MessageId, "invalidRequest", error.Message).ConfigureAwait(false); }
        }

        /// <summary>
        /// Applies the gates shared by all kinds in order: protocol major, hello-first, then
        /// busy-measurement. It then dispatches by kind. An unknown kind gets an error, but the
        /// connection stays open.
        /// </summary>
        private async Task HandleAsync(BridgePeer peer, BridgeWireMessage message)
        {
            if (message.ProtocolMajor != BridgeWireProtocol.ProtocolMajor)
            {
                await SendErrorAsync(peer, message.MessageId, "incompatibleProtocol", "This companion requires ElbeRa C-7000 protocol major version 1.").ConfigureAwait(false);
                ClosePeer(peer);
                return;
            }
            // Until hello succeeds, any other kind closes the connection.
            if (!peer.HelloReceived && !string.Equals(message.Kind, "hello", StringComparison.Ordinal))
            {
                await SendErrorAsync(peer, message.MessageId, "invalidRequest", "The first application message must be hello.").ConfigureAwait(false);
                ClosePeer(peer);
                return;
            }
            bool measurementRunning;
            // While a measurement runs, only heartbeat, cancelMeasurement, revokeAuthorization and
            // goodbye pass; anything else is refused so the meter is not sent a second command.
            lock (peer) { measurementRunning = peer.MeasurementCancellation != null; }
            if (measurementRunning &&
                !string.Equals(message.Kind, "heartbeat", StringComparison.Ordinal) &&
                !string.Equals(message.Kind, "cancelMeasurement", StringComparison.Ordinal) &&
                !string.Equals(message.Kind, "revokeAuthorization", StringComparison.Ordinal) &&
                !string.Equals(message.Kind, "goodbye", StringComparison.Ordinal))
            {
                await SendErrorAsync(peer, message.MessageId, "invalidRequest", "Wait for the active C-7000 measurement to finish or cancel it before sending another command.").ConfigureAwait(false);
                return;
            }

            switch (message.Kind)
            {
                case "hello": await HandleHelloAsync(peer, message).ConfigureAwait(false); break;
                case "pairingBegin": await HandlePairingBeginAsync(peer, message).ConfigureAwait(false); break;
                case "pairingProof": await HandlePairingProofAsync(peer, message).ConfigureAwait(false); break;
                case "acquireControl": await HandleAcquireAsync(peer, message).ConfigureAwait(false); break;
                case "releaseControl": await HandleReleaseAsync(peer, message).ConfigureAwait(false); break;
                case "heartbeat": await HandleHeartbeatAsync(peer, message).ConfigureAwait(false); break;
                case "getStatus": await HandleStatusAsync(peer, message).ConfigureAwait(false); break;
                case "configureMeasurement": await HandleConfigureAsync(peer, message).ConfigureAwait(false); break;
                case "startMeasurement": await HandleMeasurementAsync(peer, message).ConfigureAwait(false); break;
                case "cancelMeasurement": HandleCancel(peer); break;
                case "revokeAuthorization": await HandleRevokeAsync(peer, message).ConfigureAwait(false); break;
                case "goodbye": await HandleGoodbyeAsync(peer, message).ConfigureAwait(false); break;
                default: await SendErrorAsync(peer, message.MessageId, "invalidRequest", "Unsupported message kind: " + message.Kind + ".").ConfigureAwait(false); break;
            }
        }

        /// <summary>
        /// Records the client identity, rejects any required capability this bridge lacks, then
        /// replies with a fixed capabilities description.
        /// </summary>
        private async Task HandleHelloAsync(BridgePeer peer, BridgeWireMessage message)
        {
            if (peer.HelloReceived) throw new InvalidDataException("hello may be sent only once per TLS connection.");
            peer.ClientInstallationId = BridgeWireProtocol.RequiredGuid(message.Payload, "clientInstallationID");
            peer.ClientName = BridgeWireProtocol.RequiredString(message.Payload, "clientName");
            peer.ElbeRaVersion = BridgeWireProtocol.RequiredString(message.Payload, "elbeRaVersion");
            string[] required = { "ambientSingle", "completeResult", "pinnedTLS", "fingerprintConfirmation", "oneController", "heartbeats" };
            // Every requested capability must appear in the local list. Example: requesting
            // pinnedTLS and heartbeats passes, while one unknown name gets unsupportedCapability
            // and closes the connection. A missing list yields no checks.
            foreach (object value in BridgeWireProtocol.OptionalArray(message.Payload, "requiredCapabilities"))
            {
                string capability = Convert.ToString(value, CultureInfo.InvariantCulture);
                if (!Array.Exists(required, item => string.Equals(item, capability, StringComparison.Ordinal)))
                {
                    await SendErrorAsync(peer, message.MessageId, "unsupportedCapability", "The companion does not support required capability '" + capability + "'.").ConfigureAwait(false);
                    ClosePeer(peer);
                    return;
                }
            }
            // Set only after the capability check, so a rejected hello never unlocks other kinds.
            peer.HelloReceived = true;

            Dictionary<string, object> capabilities = new Dictionary<string, object>
            {
                { "protocolVersion", new Dictionary<string, object> { { "major", BridgeWireProtocol.ProtocolMajor }, { "minor", BridgeWireProtocol.ProtocolMinor } } },
                { "bridgeVersion", CompanionConstants.AppVersion },
                { "bridgePlatform", Environment.OSVersion.VersionString },
                { "processArchitecture", "x86" },
                { "supportedMeterModels", new string[] { "C-7000" } },
                { "minimumFirmwareVersion", 25 },
                { "maximumConnectedMeters", 1 },
                { "supportsMeterEnumeration", false },
                { "supportedMeasurementModes", new string[] { "ambient" } },
                { "supportedMeasurementMethods", new string[] { "single" } },
                { "supportedExposureTimes", new string[] { "automatic", "milliseconds100", "second1" } },
                { "supportedFieldsOfView", new string[] { "degrees2", "degrees10" } },
                { "supportedResultFamilies", new string[] { "tristimulusXYZ", "cie1931", "cie1976", "cctAndDuv", "illuminance", "cri", "tm30", "ssi", "tlciAndTlmf", "dominantWavelength", "excitationPurity", "ppfd", "peakWavelength", "spectrum1nm", "spectrum5nm" } },
                { "supportsRemoteSSIReferenceSelection", false },
                { "supportsRemoteTLCIReferenceSelection", false },
                { "measurementTimeoutSeconds", 20 }
            };
            await SendAsync(peer, "capabilities", capabilities, message.MessageId, null).ConfigureAwait(false);
            _logs.Info("lan.capabilitiesSent", "Protocol compatibility was confirmed and bridge capabilities were sent.");
        }

        /// <summary>
        /// Stores the client's nonce, public key and optional saved authorization id for this
        /// connection, then issues a challenge that HandlePairingProofAsync checks against.
        /// </summary>
        private async Task HandlePairingBeginAsync(BridgePeer peer, BridgeWireMessage message)
        {
            // Pairing keeps the installation that hello named, so an authorization cannot pass to
            // another installation on this connection.
            if (peer.ClientInstallationId != BridgeWireProtocol.RequiredGuid(message.Payload, "clientInstallationID"))
                throw new InvalidDataException("pairingBegin must name the installation that hello named.");
            peer.PendingAuthorizationId = BridgeWireProtocol.OptionalGuid(message.Payload, "authorizationID");
            peer.ClientInstallationId = BridgeWireProtocol.RequiredGuid(message.Payload, "clientInstallationID");
            peer.ClientName = BridgeWireProtocol.RequiredString(message.Payload, "clientName");
            peer.ClientNonce = BridgeWireProtocol.RequiredString(message.Payload, "clientNonce");
            peer.ClientPublicKey = BridgeWireProtocol.RequiredString(message.Payload, "clientPublicKey");
            peer.BridgeNonce = _pairing.CreateNonce();
            // The challenge is valid for five minutes from now; the proof handler refuses it after
            // that.
            peer.ChallengeExpiresAtUtc = DateTime.UtcNow.AddMinutes(5);
            // A pairing code is waived only when the client names an authorization id that the
            // pairing store still holds.
            bool remembered = peer.PendingAuthorizationId.HasValue && _pairing.HasAuthorization(peer.PendingAuthorizationId.Value);
            Dictionary<string, object> challenge = new Dictionary<string, object>
            {
                { "bridgeID", _identity.BridgeId.ToString("D").ToLowerInvariant() },
                { "bridgeName", _identity.BridgeName },
                { "bridgeNonce", peer.BridgeNonce },
                { "certificateFingerprintSHA256", peer.TlsFingerprintSha256 },
                { "shortFingerprint", BridgeIdentityStore.ShortFingerprint(peer.TlsFingerprintSha256) },
                { "expiresAt", peer.ChallengeExpiresAtUtc.ToString("o", CultureInfo.InvariantCulture) },
                { "requiresCode", !remembered }
            };
            await SendAsync(peer, "pairingChallenge", challenge, message.MessageId, null).ConfigureAwait(false);
            _logs.Info("lan.authorizationChallenge", remembered ? "The saved ElbeRa authorization was recognized." : "A first-contact pairing code and fingerprint confirmation are required.");
        }

        /// <summary>
        /// Checks that the proof repeats exactly what this connection's pairingBegin stored, then
        /// asks the pairing store to verify the signature, the code and the fingerprint
        /// confirmation.
        /// </summary>
        private async Task HandlePairingProofAsync(BridgePeer peer, BridgeWireMessage message)
        {
            // No stored bridge nonce means pairingBegin never ran on this connection.
            if (string.IsNullOrWhiteSpace(peer.BridgeNonce) || DateTime.UtcNow >= peer.ChallengeExpiresAtUtc)
                throw new InvalidDataException("The pairing challenge expired. Start pairing again.");

            Guid installation = BridgeWireProtocol.RequiredGuid(message.Payload, "clientInstallationID");
            string clientNonce = BridgeWireProtocol.RequiredString(message.Payload, "clientNonce");
            string bridgeNonce = BridgeWireProtocol.RequiredString(message.Payload, "bridgeNonce");
            string fingerprint = BridgeWireProtocol.RequiredString(message.Payload, "certificateFingerprintSHA256");
            string clientPublicKey = BridgeWireProtocol.RequiredString(message.Payload, "clientPublicKey");
            Guid? authorizationId = BridgeWireProtocol.OptionalGuid(message.Payload, "authorizationID");
            // Any mismatch with this session's stored values gets pairingCodeRejected but leaves
            // the connection open, so the client can begin pairing again. The string checks are
            // ordinal and treat null as empty.
            if (peer.ClientInstallationId != installation ||
                !ConstantEquals(peer.ClientNonce, clientNonce) ||
                !ConstantEquals(peer.BridgeNonce, bridgeNonce) ||
                !ConstantEquals(peer.ClientPublicKey, clientPublicKey) ||
                !ConstantEquals(peer.TlsFingerprintSha256, fingerprint) ||
                peer.PendingAuthorizationId != authorizationId)
            {
                await SendErrorAsync(peer, message.MessageId, "pairingCodeRejected", "The pairing proof did not match this TLS session.").ConfigureAwait(false);
                return;
            }
            PairingVerificationResult result = _pairing.Verify(new PairingVerificationRequest
            {
                AuthorizationId = authorizationId,
                ClientInstallationId = installation,
                ClientName = peer.ClientName,
                ClientNonce = clientNonce,
                BridgeNonce = bridgeNonce,
                FingerprintSha256 = fingerprint,
                ClientPublicKeyBase64 = clientPublicKey,
                SignatureBase64 = BridgeWireProtocol.RequiredString(message.Payload, "signature"),
                PairingCode = BridgeWireProtocol.OptionalString(message.Payload, "pairingCode"),
                FingerprintConfirmed = BridgeWireProtocol.RequiredBoolean(message.Payload, "fingerprintConfirmed")
            });
            if (!result.Accepted)
            {
                // Rejections may carry a wait time, rounded up to whole seconds. Example: a
                // RetryAfter of 12.3 s adds "Try again in 13 seconds." to the message.
                await SendErrorAsync(peer, message.MessageId, result.ErrorCode, result.Message + (result.RetryAfter.HasValue ? " Try again in " + Math.Ceiling(result.RetryAfter.Value.TotalSeconds).ToString(CultureInfo.InvariantCulture) + " seconds." : string.Empty)).ConfigureAwait(false);
                PublishSnapshot();
                return;
            }
            // Marks the connection authorized; RequireAuthorized still checks the store on every
            // later request.
            peer.Authorized = true;
            peer.AuthorizationId = result.AuthorizationId;
            Dictionary<string, object> accepted = new Dictionary<string, object>
            {
                { "bridgeID", _identity.BridgeId.ToString("D").ToLowerInvariant() },
                { "bridgeName", _identity.BridgeName },
                { "authorizationID", result.AuthorizationId.Value.ToString("D").ToLowerInvariant() },
                { "clientInstallationID", installation.ToString("D").ToLowerInvariant() }
            };
            await SendAsync(peer, "pairingAccepted", accepted, message.MessageId, null).ConfigureAwait(false);
            _logs.Info("pairing.accepted", "A ElbeRa device completed fingerprint-confirmed authorization.");
            PublishSnapshot();
        }

        /// <summary>
        /// Grants the single controller lease to an authorized peer. If another connection of the
        /// same installation holds it, that connection is closed and the lease is taken over once.
        /// </summary>
        private async Task HandleAcquireAsync(BridgePeer peer, BridgeWireMessage message)
        {
            Stopwatch acquisitionClock = Stopwatch.StartNew();
            RequireAuthorized(peer);
            Guid installation = BridgeWireProtocol.RequiredGuid(message.Payload, "clientInstallationID");
            if (peer.ClientInstallationId != installation) throw new InvalidDataException("The controller identity does not match this authorization.");
            if (!_lease.TryAcquire(peer.Id))
            {
                // Only a connection from the same installation may be displaced; a different
                // device holding the lease gets controllerBusy.
                BridgePeer owner = _peers.Values.FirstOrDefault(value => value.Id != peer.Id && value.ClientInstallationId == peer.ClientInstallationId && _lease.IsOwner(value.Id));
                if (owner == null)
                {
                    await SendErrorAsync(peer, message.MessageId, "controllerBusy", "Another ElbeRa device currently owns the C-7000 control lease.").ConfigureAwait(false);
                    return;
                }
                _lease.Release(owner.Id);
                ClosePeer(owner);
                // Retries once after closing the old connection; if the lease is still held, the
                // client is told to reconnect.
                if (!_lease.TryAcquire(peer.Id))
                {
                    await SendErrorAsync(peer, message.MessageId, "controllerBusy", "The previous saved controller session is still closing. Reconnect once more.").ConfigureAwait(false);
                    return;
                }
                _logs.Info("controller.recovered", "The same remembered ElbeRa device replaced its stale controller connection.");
            }
            // Each successful acquire starts a new session id, which is then sent on every reply
            // to this controller.
            peer.SessionId = Guid.NewGuid();
            lock (_snapshotGate)
            {
                _controllerName = peer.ClientName;
                _controllerPeerId = peer.Id;
            }
            // Refreshes the meter state so the first status the controller sees is current; the
            // observer receives the same result.
            PreflightResult preflight = await _coordinator.RefreshAsync().ConfigureAwait(false);
            _preflightObserver(preflight);
            await SendAsync(peer, "status", BridgeMeasurementMapper.MapStatus(preflight), message.MessageId, peer.SessionId).ConfigureAwait(false);
            _logs.Info("controller.acquired", "The authorized ElbeRa controller acquired the single bridge lease and refreshed meter status in " + acquisitionClock.ElapsedMilliseconds.ToString(CultureInfo.InvariantCulture) + " ms.");
            PublishSnapshot();
        }

        /// <summary>
        /// Gives up the lease and clears the controller. The final status still carries the old
        /// session id, which is cleared only after sending.
        /// </summary>
        private async Task HandleReleaseAsync(BridgePeer peer, BridgeWireMessage message)
        {
            RequireController(peer);
            _lease.Release(peer.Id);
            lock (_snapshotGate)
            {
                _controllerName = null;
                _controllerPeerId = null;
            }
            await SendAsync(peer, "status", BridgeMeasurementMapper.MapStatus(_preflightProvider()), message.MessageId, peer.SessionId).ConfigureAwait(false);
            peer.SessionId = null;
            PublishSnapshot();
        }

        /// <summary>
        /// Needs authorization but not the lease, and replies with the bridge's current UTC time.
        /// </summary>
        private async Task HandleHeartbeatAsync(BridgePeer peer, BridgeWireMessage message)
        {
            RequireAuthorized(peer);
            _lease.Heartbeat(peer.Id);
            Dictionary<string, object> payload = new Dictionary<string, object>
            {
                { "sentAt", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture) }
            };
            await SendAsync(peer, "heartbeat", payload, message.MessageId, peer.SessionId).ConfigureAwait(false);
        }

        /// <summary>
        /// Refreshes the meter and returns its status to the lease owner only.
        /// </summary>
        private async Task HandleStatusAsync(BridgePeer peer, BridgeWireMessage message)
        {
            RequireController(peer);
            PreflightResult preflight = await _coordinator.RefreshAsync().ConfigureAwait(false);
            _preflightObserver(preflight);
            await SendAsync(peer, "status", BridgeMeasurementMapper.MapStatus(preflight), message.MessageId, peer.SessionId).ConfigureAwait(false);
        }

        /// <summary>
        /// Accepts one configuration only, ambient, single, automatic exposure and a 2-degree
        /// field; any other combination throws and is answered as invalidRequest.
        /// </summary>
        private async Task HandleConfigureAsync(BridgePeer peer, BridgeWireMessage message)
        {
            RequireController(peer);
            string mode = BridgeWireProtocol.RequiredString(message.Payload, "mode");
            string method = BridgeWireProtocol.RequiredString(message.Payload, "method");
            string exposure = BridgeWireProtocol.RequiredString(message.Payload, "exposureTime");
            string fieldOfView = BridgeWireProtocol.RequiredString(message.Payload, "fieldOfView");
            if (mode != "ambient" || method != "single" || exposure != "automatic" || fieldOfView != "degrees2")
                throw new InvalidDataException("Phase 3 test measurements require ambient, single, automatic exposure, and 2-degree field of view.");
            PreflightResult preflight = await _coordinator.RefreshAsync().ConfigureAwait(false);
            _preflightObserver(preflight);
            await SendAsync(peer, "status", BridgeMeasurementMapper.MapStatus(preflight), message.MessageId, peer.SessionId).ConfigureAwait(false);
        }

        /// <summary>
        /// Runs one test measurement for the lease owner. It is bounded by the client deadline,
        /// capped at 20 seconds, and can be cancelled by the client, the connection or server
        /// shutdown.
        /// </summary>
        private async Task HandleMeasurementAsync(BridgePeer peer, BridgeWireMessage message)
        {
            RequireController(peer);
            Guid attemptId = BridgeWireProtocol.RequiredGuid(message.Payload, "attemptID");
            DateTime deadline = BridgeWireProtocol.RequiredDate(message.Payload, "deadline");
            // Called only to require that a configuration dictionary is present; its contents are
            // not used here.
            BridgeWireProtocol.RequiredDictionary(message.Payload, "configuration");
            if (deadline <= DateTime.UtcNow)
            {
                await SendErrorAsync(peer, message.MessageId, "measurementTimedOut", "The measurement request deadline had already expired.").ConfigureAwait(false);
                return;
            }
            // Checking and setting the token under the peer lock lets at most one measurement run
            // per connection, even though measurement frames are not awaited by the read loop.
            lock (peer)
            {
                if (peer.MeasurementCancellation != null) throw new InvalidDataException("A C-7000 measurement is already running.");
                // Linked to the peer and server tokens, so closing the connection or disposing the
                // server also aborts the meter call.
                peer.MeasurementCancellation = CancellationTokenSource.CreateLinkedTokenSource(peer.Cancellation.Token, _cancellation.Token);
            }
            CancellationTokenSource measurementCancellation = peer.MeasurementCancellation;
            try
            {
                Dictionary<string, object> busyStatus = BridgeMeasurementMapper.MapStatus(_preflightProvider());
                busyStatus["state"] = "measuring";
                busyStatus["message"] = "C-7000 test measurement in progress.";
                busyStatus["correctiveAction"] = null;
                // Tells the client the meter is busy before the measurement starts.
                await SendAsync(peer, "status", busyStatus, message.MessageId, peer.SessionId).ConfigureAwait(false);
                TimeSpan remaining = deadline - DateTime.UtcNow;
                // Cap matches the advertised measurementTimeoutSeconds. Example: a deadline 45 s
                // away gives a 20 s timeout, and one 8 s away gives 8 s.
                if (remaining > TimeSpan.FromSeconds(20)) remaining = TimeSpan.FromSeconds(20);
                measurementCancellation.CancelAfter(remaining);
                TestMeasurementResult outcome = await _coordinator.TestAsync(measurementCancellation.Token).ConfigureAwait(false);
                // Both observers receive the outcome before the result is sent, so local state
                // updates even if the send fails.
                _preflightObserver(outcome.Preflight);
                _measurementObserver(outcome.Attempt);
                Dictionary<string, object> result = BridgeMeasurementMapper.MapAttempt(outcome.Attempt, attemptId, peer.SessionId ?? Guid.NewGuid(), peer.ElbeRaVersion, outcome.Preflight);
                await SendAsync(peer, "measurementResult", result, message.MessageId, peer.SessionId).ConfigureAwait(false);
            }
            finally
            {
                lock (peer)
                {
                    // Clears the slot only if it still holds this measurement's token, then
                    // disposes the token.
                    if (ReferenceEquals(peer.MeasurementCancellation, measurementCancellation)) peer.MeasurementCancellation = null;
                }
                measurementCancellation.Dispose();
            }
        }

        /// <summary>
        /// Cancels the running measurement, if any; nothing is sent back here, and the measurement
        /// handler replies with its own outcome.
        /// </summary>
        private static void HandleCancel(BridgePeer peer)
        {
            lock (peer)
            {
                if (peer.MeasurementCancellation != null) peer.MeasurementCancellation.Cancel();
            }
        }

        /// <summary>
        /// Deletes this peer's stored authorization, releases the lease, says goodbye and closes
        /// the connection.
        /// </summary>
        private async Task HandleRevokeAsync(BridgePeer peer, BridgeWireMessage message)
        {
            RequireAuthorized(peer);
            if (peer.AuthorizationId.HasValue) _pairing.Revoke(peer.AuthorizationId.Value);
            _lease.Release(peer.Id);
            await SendAsync(peer, "goodbye", new Dictionary<string, object>(), message.MessageId, peer.SessionId).ConfigureAwait(false);
            _logs.Info("pairing.revoked", "A ElbeRa device revoked its remembered authorization.");
            PublishSnapshot();
            ClosePeer(peer);
        }

        /// <summary>
        /// Needs no authorization: any peer past hello can end its own session this way.
        /// </summary>
        private async Task HandleGoodbyeAsync(BridgePeer peer, BridgeWireMessage message)
        {
            _lease.Release(peer.Id);
            await SendAsync(peer, "goodbye", new Dictionary<string, object>(), message.MessageId, peer.SessionId).ConfigureAwait(false);
            ClosePeer(peer);
        }

        /// <summary>
        /// Passes only when the connection was authorized and its authorization id still exists in
        /// the pairing store.
        /// </summary>
        private void RequireAuthorized(BridgePeer peer)
        {
            if (!peer.Authorized || !peer.AuthorizationId.HasValue || !_pairing.HasAuthorization(peer.AuthorizationId.Value))
                throw new UnauthorizedAccessException("ElbeRa authorization is required before this request.");
        }

        /// <summary>
        /// Adds lease ownership on top of authorization.
        /// </summary>
        private void RequireController(BridgePeer peer)
        {
            RequireAuthorized(peer);
            if (!_lease.IsOwner(peer.Id)) throw new UnauthorizedAccessException("This ElbeRa device does not own the C-7000 control lease.");
        }

        /// <summary>
        /// Builds an error frame whose classification and disposition come from the code alone.
        /// </summary>
        private async Task SendErrorAsync(BridgePeer peer, Guid correlationId, string code, string message)
        {
            // Example: pairingCodeRejected or authorizationRequired give securityFailure,
            // invalidSequence gives protocolFailure, measurementTimedOut gives transient, and any
            // other code, such as one returned by pairing verification that does not start with
            // pairing, gives sessionWide.
            string classification = code == "controllerBusy" || code.StartsWith("pairing", StringComparison.Ordinal) || code.StartsWith("authorization", StringComparison.Ordinal)
                ? "securityFailure"
                : code == "incompatibleProtocol" || code == "unsupportedCapability" || code == "invalidSequence" || code == "invalidRequest"
                    ? "protocolFailure"
                    : code == "measurementTimedOut" ? "transient" : "sessionWide";
            // Each classification maps to one disposition: securityFailure to rejectRequest,
            // protocolFailure to failBeforeDMX, transient to retryOnce, and sessionWide to
            // pauseAndBlackout.
            string disposition = classification == "securityFailure" ? "rejectRequest"
                : classification == "protocolFailure" ? "failBeforeDMX"
                : classification == "transient" ? "retryOnce" : "pauseAndBlackout";
            Dictionary<string, object> error = new Dictionary<string, object>
            {
                { "code", code },
                { "classification", classification },
                { "disposition", disposition },
                { "sdkStatus", null },
                { "message", message },
                { "correctiveAction", message },
                { "mayContinueOtherReadings", false }
            };
            await SendAsync(peer, "error", error, correlationId, peer.SessionId).ConfigureAwait(false);
        }

        /// <summary>
        /// Writes one framed message. The send gate makes concurrent senders, such as the read loop
        /// and a running measurement, write whole frames one at a time.
        /// </summary>
        private async Task SendAsync(
            BridgePeer peer,
            string kind,
            Dictionary<string, object> payload,
            Guid? correlationId,
            Guid? sessionId)
        {
            // Closed peers are skipped quietly, so handlers can reply without checking for a close
            // first.
            if (peer.IsClosed) return;
            await peer.SendGate.WaitAsync(peer.Cancellation.Token).ConfigureAwait(false);
            try
            {
                // Incremented inside the gate, so outgoing sequence numbers follow write order: 1,
                // 2, 3 and so on.
                long sequence = ++peer.NextSendSequence;
                byte[] bytes = BridgeWireProtocol.Encode(kind, payload, sequence, correlationId, sessionId);
                await peer.Stream.WriteAsync(bytes, 0, bytes.Length, peer.Cancellation.Token).ConfigureAwait(false);
                await peer.Stream.FlushAsync(peer.Cancellation.Token).ConfigureAwait(false);
            }
            finally
            {
                peer.SendGate.Release();
            }
        }

        /// <summary>
        /// Runs on the timer thread every second. It keeps the lease alive during measurements,
        /// then closes the owner if the lease reports an expired owner id.
        /// </summary>
        private void CheckLease(object state)
        {
            foreach (BridgePeer peer in _peers.Values)
            {
                bool measuring;
                lock (peer) { measuring = peer.MeasurementCancellation != null; }
                // A peer that is measuring counts as active even without sending frames, so a long
                // meter call does not lose the lease.
                if (measuring) _lease.Heartbeat(peer.Id);
            }
            Guid? expired = _lease.ExpireAndReturnOwner();
            if (!expired.HasValue) return;
            string diagnostics = "No matching secure peer remained in the bridge.";
            BridgePeer owner;
            // The expired owner may already be gone; in that case only the controller fields are
            // cleared and the fallback diagnostic is logged.
            if (_peers.TryGetValue(expired.Value, out owner))
            {
                lock (owner)
                {
                    diagnostics = "Last authenticated request was " + (string.IsNullOrWhiteSpace(owner.LastActivityKind) ? "unknown" : owner.LastActivityKind)
                        + " at " + owner.LastActivityUtc.ToString("o", CultureInfo.InvariantCulture)
                        + "; received " + owner.ReceivedMessageCount.ToString(CultureInfo.InvariantCulture)
                        + " total messages including " + owner.ReceivedHeartbeatCount.ToString(CultureInfo.InvariantCulture)
                        + " heartbeats on this TLS session.";
                }
                ClosePeer(owner);
            }
            lock (_snapshotGate)
            {
                _controllerName = null;
                _controllerPeerId = null;
            }
            _logs.Warning("controller.heartbeatLost", "The controller lease ended after thirty seconds without client activity outside an active measurement. " + diagnostics);
            PublishSnapshot();
        }

        /// <summary>
        /// Central teardown for a connection: release its lease, remove and dispose it, and clear
        /// the controller fields if it was the controller. Calls after the first return at once.
        /// </summary>
        private void ClosePeer(BridgePeer peer)
        {
            if (peer == null || peer.IsClosed) return;
            _lease.Release(peer.Id);
            BridgePeer removed;
            _peers.TryRemove(peer.Id, out removed);
            // removed is null when another caller already took the entry out.
            if (removed != null) removed.Dispose();
            lock (_snapshotGate)
            {
                if (_controllerPeerId.HasValue && _controllerPeerId.Value == peer.Id)
                {
                    _controllerName = null;
                    _controllerPeerId = null;
                }
            }
            PublishSnapshot();
        }

        /// <summary>
        /// Reads exactly count bytes, or returns null when the stream ends first; this covers both
        /// a clean close between frames and a close part-way through a frame.
        /// </summary>
        private static async Task<byte[]> ReadExactAsync(Stream stream, int count, CancellationToken cancellationToken)
        {
            byte[] value = new byte[count];
            int read = 0;
            while (read < count)
            {
                int got = await stream.ReadAsync(value, read, count - read, cancellationToken).ConfigureAwait(false);
                if (got == 0) return null;
                read += got;
            }
            return value;
        }

        /// <summary>
        /// Takes a snapshot once and calls each subscriber on its own, so one throwing subscriber
        /// does not stop the rest.
        /// </summary>
        private void PublishSnapshot()
        {
            // Copied to a local, so a subscriber leaving between the null check and the call
            // cannot cause a null call.
            Action<LanBridgeSnapshot> changed = SnapshotChanged;
            if (changed == null) return;
            LanBridgeSnapshot snapshot = Snapshot;
            foreach (Action<LanBridgeSnapshot> observer in changed.GetInvocationList())
            {
                try { observer(snapshot); }
                catch (Exception error)
                {
                    // A stopped GUI process can still have a task queued by an
                    // asynchronous receiver. Local UI delivery is advisory and must
                    // never turn an accepted, still-running network peer into a failure.
                    _logs.Warning("lan.snapshotObserverFailed", "The bridge remained active, but a local status notification failed: " + error.Message);
                }
            }
        }

        /// <summary>
        /// Ordinal comparison that treats null and empty as equal.
        /// </summary>
        private static bool ConstantEquals(string first, string second)
        {
            return string.Equals(first ?? string.Empty, second ?? string.Empty, StringComparison.Ordinal);
        }

        private void ThrowIfDisposed()
        {
            if (_disposed) throw new ObjectDisposedException("LanBridgeServer");
        }

        /// <summary>
        /// Shuts down in order: cancel first so the accept loop and measurements see shutdown, then
        /// stop the timer, discovery and listener, close every peer, and wait up to two seconds for
        /// the accept loop.
        /// </summary>
        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            _cancellation.Cancel();
            if (_leaseTimer != null) _leaseTimer.Dispose();
            if (_advertiser != null)
            {
                _advertiser.StateChanged -= HandleDiscoveryStateChanged;
                _advertiser.Dispose();
            }
            if (_listener != null) _listener.Stop();
            // ConcurrentDictionary allows ClosePeer to remove entries during this enumeration.
            foreach (BridgePeer peer in _peers.Values) ClosePeer(peer);
            try { if (_acceptLoop != null) _acceptLoop.Wait(2000); } catch { }
            _advertiser = null;
            _listener = null;
            _endpoint = null;
            _cancellation.Dispose();
            // Fields are cleared first, so subscribers get a final snapshot showing the bridge as
            // not listening.
            PublishSnapshot();
        }

        /// <summary>
        /// Per-connection state: socket, TLS stream, send gate, tokens, pairing data and activity
        /// counters. Dispose is guarded by IsClosed, so later calls do nothing.
        /// </summary>
        private sealed class BridgePeer : IDisposable
        {
            public readonly Guid Id = Guid.NewGuid();
            public readonly TcpClient Client;
            public readonly SslStream Stream;
            public readonly SemaphoreSlim SendGate = new SemaphoreSlim(1, 1);
            public readonly CancellationTokenSource Cancellation = new CancellationTokenSource();
            /// <summary>
            /// Highest sequence accepted from the client; it starts at 0, so the first frame needs
            /// a sequence of at least 1.
            /// </summary>
            public long LastReceivedSequence;
            public long NextSendSequence;
            public bool HelloReceived;
            public bool Authorized;
            public Guid? AuthorizationId;
            public Guid? ClientInstallationId;
            public string ClientName;
            public string ElbeRaVersion;
            public Guid? SessionId;
            public string ClientNonce;
            public string BridgeNonce;
            public string ClientPublicKey;
            public string TlsFingerprintSha256;
            public Guid? PendingAuthorizationId;
            public DateTime ChallengeExpiresAtUtc;
            public DateTime LastActivityUtc;
            public string LastActivityKind;
            public long ReceivedMessageCount;
            public long ReceivedHeartbeatCount;
            /// <summary>
            /// Set only while a measurement runs; other code reads it under the peer lock to learn
            /// whether the meter is busy.
            /// </summary>
            public CancellationTokenSource MeasurementCancellation;
            public bool IsClosed;

            public BridgePeer(TcpClient client)
            {
                Client = client;
                // The SslStream owns the inner network stream; the client is closed as well on
                // Dispose.
                Stream = new SslStream(client.GetStream(), false);
                LastActivityUtc = DateTime.UtcNow;
            }

            public void Dispose()
            {
                if (IsClosed) return;
                IsClosed = true;
                // Tokens are cancelled before the stream is disposed, so pending reads, writes and
                // meter calls end with cancellation.
                try { Cancellation.Cancel(); } catch { }
                try { if (MeasurementCancellation != null) MeasurementCancellation.Cancel(); } catch { }
                try { Stream.Dispose(); } catch { }
                try { Client.Close(); } catch { }
                if (MeasurementCancellation != null) MeasurementCancellation.Dispose();
                SendGate.Dispose();
                Cancellation.Dispose();
            }
        }
    }
}
