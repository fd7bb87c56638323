/*
 * Runs a real LAN bridge server on the loopback adapter and drives it with a minimal TLS client,
 * checking pairing, control, measurement, protocol errors, mDNS behaviour and identity
 * persistence. Bridge builds the server the way the main window does: a meter coordinator
 * connected to the test runtime, a pairing authority and a TLS identity stored in a temporary
 * directory. Client speaks TLS 1.2, generates its own P-256 key for signing pairing proofs, and
 * exchanges length-prefixed frames whose sequence number rises with every message sent. Each case
 * first sets up the meter through the runner's Meter helper before constructing a bridge.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;
using static ElbeRa.C7000.Companion.Tests.TestRunner;

namespace ElbeRa.C7000.Companion.Tests
{
    internal static class LanBridgeTests
    {
        public static IEnumerable<KeyValuePair<string, Action>> Cases()
        {
            yield return Case("LAN bridge: pairing, control and a measurement over TLS", PairControlAndMeasure);
            yield return Case("LAN bridge: protocol errors before hello and on old sequences", ProtocolErrors);
            yield return Case("mDNS: the announcements are heard on the adapter, and no response is answered", AnnouncementsWithoutEcho);
            yield return Case("bridge identity: a reload keeps the fingerprint, an unreadable file gives a new one", IdentityPersists);
        }

        private static void PairControlAndMeasure()
        {
            // These values are what the measurement must echo back; the result check below
            // compares the raw x and lux text with them.
            Meter("x=0.3457", "y=0.3585", "lux=640", "cct=5003", "measuring_ms=300");
            // Two clients share one bridge: the first pairs with the code, and the second later
            // reuses that authorization.
            using (Bridge bridge = new Bridge())
            using (Client first = bridge.Connect())
            using (Client second = bridge.Connect())
            {
                Guid installation = Guid.NewGuid();
                Assert(first.Hello(installation).Kind == "capabilities", "hello is answered with capabilities");
                // Without an authorization id, the bridge's challenge must ask for the pairing
                // code.
                Dictionary<string, object> challenge = first.Request("pairingBegin", first.PairingBegin(installation, null)).Payload;
                // The fingerprint in the challenge must equal the one the client captured during
                // the TLS handshake.
                Assert((string)challenge["certificateFingerprintSHA256"] == first.PresentedFingerprint && (bool)challenge["requiresCode"],
                    "the challenge names the presented certificate and asks for the code");

                // Picks a code that cannot be the current one: "000001" when the current code is
                // "000000", otherwise "000000".
                BridgeWireMessage rejected = first.Request("pairingProof", first.Proof(installation, null, challenge, "000000" == bridge.Pairing.PairingCode ? "000001" : "000000"));
                Assert(rejected.Kind == "error" && (string)rejected.Payload["code"] == "pairingCodeRejected", "a wrong code is rejected");
                // The same challenge is reused after the rejection, and the correct code must
                // still be accepted with it.
                BridgeWireMessage accepted = first.Request("pairingProof", first.Proof(installation, null, challenge, bridge.Pairing.PairingCode));
                Assert(accepted.Kind == "pairingAccepted", "the current code pairs");
                // This authorization id is kept so the second client can pair without a code.
                Guid authorization = Guid.Parse((string)accepted.Payload["authorizationID"]);

                BridgeWireMessage control = first.Request("acquireControl", new Dictionary<string, object> { { "clientInstallationID", installation.ToString() } });
                // The controller name shown is the clientName "Test iPad" sent in hello and
                // pairing.
                Assert(control.Kind == "status" && (string)control.Payload["state"] == "connecting" && bridge.Server.Snapshot.ControllerName == "Test iPad",
                    "the controller gets the meter's status and is shown");

                // Sent without waiting for a reply because two messages follow, a measuring status
                // and then the result, and Receive reads them in that order.
                first.Send("startMeasurement", new Dictionary<string, object>
                {
                    { "attemptID", Guid.NewGuid().ToString() },
                    { "deadline", DateTime.UtcNow.AddSeconds(30).ToString("o") },
                    { "configuration", new Dictionary<string, object>() }
                });
                BridgeWireMessage measuring = first.Receive();
                Assert(measuring.Kind == "status" && (string)measuring.Payload["state"] == "measuring", "the bridge reports measuring");
                BridgeWireMessage result = first.Receive();
                Dictionary<string, object> values = (Dictionary<string, object>)result.Payload["result"];
                // The result is nested dictionaries: result, then cie1931, then x, then its raw
                // text, which must match the meter's value exactly.
                Assert(result.Kind == "measurementResult" && (string)result.Payload["resultValidity"] == "valid"
                       && (string)((Dictionary<string, object>)((Dictionary<string, object>)values["cie1931"])["x"])["raw"] == "0.3457"
                       && (string)((Dictionary<string, object>)values["illuminanceLux"])["raw"] == "640",
                    "the measurement result carries the meter file's values");
                // LastMeasurement is filled by the observer callback the Bridge passes to the
                // server.
                Assert(bridge.LastMeasurement != null && bridge.LastMeasurement.Success, "the window's measurement observer sees the result");

                Guid otherInstallation = Guid.NewGuid();
                second.Hello(otherInstallation);
                // The second client sends another installation id together with the first client's
                // authorization and public key.
                Dictionary<string, object> remembered = second.Request("pairingBegin", second.PairingBegin(otherInstallation, authorization, first.PublicKey)).Payload;
                Assert(!(bool)remembered["requiresCode"], "a remembered authorization needs no code");
                // The proof is signed with the first client's private key, so the remembered
                // authorization is accepted on a new connection and installation id as long as the
                // signature matches the paired key.
                Assert(second.Request("pairingProof", second.Proof(otherInstallation, authorization, remembered, null, first.Key)).Kind == "pairingAccepted",
                    "the remembered device proves its key");
                // Once this connection has paired one installation, asking to pair another one is
                // refused as invalidRequest.
                BridgeWireMessage switched = second.Request("pairingBegin", second.PairingBegin(installation, null));
                Assert(switched.Kind == "error" && (string)switched.Payload["code"] == "invalidRequest", "pairing cannot switch to another installation");
                BridgeWireMessage busy = second.Request("acquireControl", new Dictionary<string, object> { { "clientInstallationID", otherInstallation.ToString() } });
                // The first client still holds control, so a second acquireControl must fail with
                // controllerBusy.
                Assert(busy.Kind == "error" && (string)busy.Payload["code"] == "controllerBusy", "a second controller is refused");

                Assert(first.Request("releaseControl", new Dictionary<string, object>()).Kind == "status", "release answers with status");
                Assert(bridge.Server.Snapshot.ControllerName == null, "the released controller is no longer shown");
                Assert(first.Request("goodbye", new Dictionary<string, object>()).Kind == "goodbye", "goodbye is answered");
            }
        }

        private static void ProtocolErrors()
        {
            Meter();
            using (Bridge bridge = new Bridge())
            {
                using (Client early = bridge.Connect())
                {
                    // No hello has been sent, so even a read-only request is refused; this
                    // connection is then disposed.
                    BridgeWireMessage refused = early.Request("getStatus", new Dictionary<string, object>());
                    Assert(refused.Kind == "error" && (string)refused.Payload["code"] == "invalidRequest", "a request before hello is refused");
                }
                using (Client client = bridge.Connect())
                {
                    client.Hello(Guid.NewGuid());
                    BridgeWireMessage unauthorized = client.Request("getStatus", new Dictionary<string, object>());
                    // Hello alone does not authorize; status requires pairing.
                    Assert(unauthorized.Kind == "error" && (string)unauthorized.Payload["code"] == "authorizationRequired", "status needs pairing");
                    // Hello went out as 1 and getStatus as 2; resetting to 1 makes the next Send
                    // pre-increment to 2, repeating a sequence the bridge has already seen.
                    client.Sequence = 1;
                    BridgeWireMessage replay = client.Request("heartbeat", new Dictionary<string, object>());
                    Assert(replay.Kind == "error" && (string)replay.Payload["code"] == "invalidSequence", "an old sequence ends the session");
                }
            }
        }

        private static void AnnouncementsWithoutEcho()
        {
            Meter();
            using (UdpClient listener = new UdpClient(AddressFamily.InterNetwork))
            {
                // ReuseAddress lets the listener share port 5353 with the bridge's own mDNS socket
                // on the same host.
                listener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                listener.Client.Bind(new IPEndPoint(IPAddress.Any, 5353));
                // Joining the mDNS group on the loopback interface hears what the bridge sends on
                // its loopback adapter.
                listener.JoinMulticastGroup(IPAddress.Parse("224.0.0.251"), IPAddress.Loopback);
                // A 200 ms timeout lets the loop wake up and check the clock when nothing arrives.
                listener.Client.ReceiveTimeout = 200;
                using (new Bridge())
                {
                    // The bridge's own announcements come back to it on the loopback adapter.
                    int responses = 0;
                    for (Stopwatch clock = Stopwatch.StartNew(); clock.ElapsedMilliseconds < 2500;)
                    {
                        try
                        {
                            IPEndPoint remote = null;
                            // Byte 2 is the high flags byte of the DNS header, and its top bit
                            // (0x80) marks a response; announcements are responses, so each one
                            // heard is counted.
                            if ((listener.Receive(ref remote)[2] & 0x80) != 0) responses++;
                        }
                        catch (SocketException) { }
                    }
                    // At least one announcement must be heard; more than five would mean the
                    // bridge is also answering traffic, such as its own announcements coming back.
                    Assert(responses >= 1 && responses <= 5, "the startup announcements are heard and none is answered (" + responses + " responses)");
                }
            }
        }

        private static void IdentityPersists()
        {
            string directory = TemporaryDirectory("Identity");
            try
            {
                string path = Path.Combine(directory, "bridge-identity.protected");
                // Two separate stores on the same path, so the second identity can only match the
                // first if it was read back from the file.
                BridgeTlsIdentity created = new BridgeIdentityStore(path).LoadOrCreate();
                BridgeTlsIdentity reloaded = new BridgeIdentityStore(path).LoadOrCreate();
                Assert(created.FingerprintSha256 == reloaded.FingerprintSha256 && created.BridgeId == reloaded.BridgeId && reloaded.Certificate.HasPrivateKey,
                    "a reloaded identity keeps its fingerprint and key");
                // Overwriting the file with plain text must make LoadOrCreate create a new
                // identity rather than throw.
                File.WriteAllText(path, "not protected");
                Assert(new BridgeIdentityStore(path).LoadOrCreate().FingerprintSha256 != created.FingerprintSha256, "an unreadable identity is replaced");
            }
            finally { Directory.Delete(directory, true); }
        }

        /// <summary>
        /// A LanBridgeServer on 127.0.0.1 built the way CompanionForm builds it.
        /// </summary>
        private sealed class Bridge : IDisposable
        {
            /// <summary>
            /// The field initializer runs before the constructor body, so the directory exists
            /// before the logs and stores are placed in it.
            /// </summary>
            private readonly string _directory = TemporaryDirectory("Bridge");
            private readonly MeterCoordinator _coordinator;
            private PreflightResult _lastPreflight;

            public Bridge()
            {
                LocalLogStore logs = new LocalLogStore(Path.Combine(_directory, "Logs"));
                _coordinator = new MeterCoordinator(logs);
                // Connecting blocks until preflight finishes; the result goes into a field that
                // the server reads and updates through the two lambdas below.
                _lastPreflight = _coordinator.ConnectAsync(RuntimeDirectory).GetAwaiter().GetResult();
                Pairing = new PairingAuthority(Path.Combine(_directory, "pairing-state.protected"));
                Server = new LanBridgeServer(
                    new NetworkAdapterChoice { Name = "lo", IPv4Address = "127.0.0.1", OperationalStatus = "Up" },
                    _coordinator,
                    () => _lastPreflight,
                    preflight => _lastPreflight = preflight,
                    attempt => LastMeasurement = attempt,
                    logs,
                    new BridgeIdentityStore(Path.Combine(_directory, "bridge-identity.protected")).LoadOrCreate(),
                    Pairing);
                // The server is started only after construction; Connect reads its endpoint from
                // the snapshot afterwards.
                Server.Start();
            }

            public PairingAuthority Pairing { get; private set; }
            public LanBridgeServer Server { get; private set; }
            public ElbeRa.C7000.Proof.MeasurementAttempt LastMeasurement { get; private set; }

            public Client Connect()
            {
                // Takes the port from a host:port endpoint; Split(':')[1] expects exactly one
                // colon, as an IPv4 host gives.
                return new Client(int.Parse(Server.Snapshot.Endpoint.Split(':')[1]));
            }

            /// <summary>
            /// The server is disposed before the coordinator it uses, and only then is the
            /// directory holding logs, pairing state and identity deleted.
            /// </summary>
            public void Dispose()
            {
                Server.Dispose();
                _coordinator.Dispose();
                Directory.Delete(_directory, true);
            }
        }

        /// <summary>
        /// An ElbeRa client: TLS 1.2, framed JSON, and a P-256 key for pairing proofs.
        /// </summary>
        private sealed class Client : IDisposable
        {
            private readonly TcpClient _tcp = new TcpClient();
            private readonly SslStream _stream;

            public Client(int port)
            {
                _tcp.Connect("127.0.0.1", port);
                // The validation callback records the SHA-256 fingerprint of whatever certificate
                // the bridge presents and accepts it, so the test can compare that fingerprint
                // with the pairing challenge; passing false means disposing the SslStream also
                // closes the network stream.
                _stream = new SslStream(_tcp.GetStream(), false, (sender, certificate, chain, errors) =>
                {
                    PresentedFingerprint = BridgeIdentityStore.FingerprintSha256(certificate.GetRawCertData());
                    return true;
                });
                // Authenticates as host "elbera-c7000" with no client certificates, TLS 1.2 only
                // and no revocation check.
                _stream.AuthenticateAsClient("elbera-c7000", null, SslProtocols.Tls12, false);
                ECKeyPairGenerator generator = new ECKeyPairGenerator();
                generator.Init(new ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, new SecureRandom()));
                Key = generator.GenerateKeyPair();
                // The public key is the uncompressed P-256 point (0x04 followed by X and Y, 65
                // bytes), Base64-encoded.
                PublicKey = Convert.ToBase64String(((ECPublicKeyParameters)Key.Public).Q.GetEncoded(false));
            }

            public string PresentedFingerprint { get; private set; }
            public AsymmetricCipherKeyPair Key { get; private set; }
            public string PublicKey { get; private set; }
            /// <summary>
            /// The last sequence number sent; Send increments it first, so the first frame carries
            /// 1.
            /// </summary>
            public long Sequence { get; set; }

            public BridgeWireMessage Hello(Guid installation)
            {
                return Request("hello", new Dictionary<string, object>
                {
                    { "clientInstallationID", installation.ToString() },
                    { "clientName", "Test iPad" },
                    { "elbeRaVersion", "1.2" },
                    { "requiredCapabilities", new[] { "ambientSingle", "pinnedTLS" } }
                });
            }

            /// <summary>
            /// A null publicKey falls back to this client's own key, and a missing authorization is
            /// sent as a JSON null.
            /// </summary>
            public Dictionary<string, object> PairingBegin(Guid installation, Guid? authorization, string publicKey = null)
            {
                return new Dictionary<string, object>
                {
                    { "authorizationID", authorization.HasValue ? authorization.Value.ToString() : null },
                    { "clientInstallationID", installation.ToString() },
                    { "clientName", "Test iPad" },
                    { "clientNonce", "Y2xpZW50IG5vbmNl" },
                    { "clientPublicKey", publicKey ?? PublicKey }
                };
            }

            /// <summary>
            /// Builds the same PairingVerificationRequest the bridge will check and signs
            /// PairingAuthority's canonical bytes for it, so the signature covers exactly what the
            /// verifier rebuilds.
            /// </summary>
            public Dictionary<string, object> Proof(Guid installation, Guid? authorization, Dictionary<string, object> challenge, string code, AsymmetricCipherKeyPair key = null)
            {
                // Defaults to this client's key; the second client passes the first client's key
                // to prove it holds the paired key.
                key = key ?? Key;
                string publicKey = Convert.ToBase64String(((ECPublicKeyParameters)key.Public).Q.GetEncoded(false));
                PairingVerificationRequest request = new PairingVerificationRequest
                {
                    AuthorizationId = authorization,
                    ClientInstallationId = installation,
                    ClientNonce = "Y2xpZW50IG5vbmNl",
                    BridgeNonce = (string)challenge["bridgeNonce"],
                    FingerprintSha256 = (string)challenge["certificateFingerprintSHA256"],
                    ClientPublicKeyBase64 = publicKey
                };
                // PLAIN-ECDSA produces a fixed-length r followed by s (64 bytes for P-256) rather
                // than a DER-encoded signature.
                ISigner signer = SignerUtilities.GetSigner("SHA-256withPLAIN-ECDSA");
                signer.Init(true, key.Private);
                byte[] proof = PairingAuthority.CanonicalProofBytes(request);
                signer.BlockUpdate(proof, 0, proof.Length);
                return new Dictionary<string, object>
                {
                    { "authorizationID", authorization.HasValue ? authorization.Value.ToString() : null },
                    { "clientInstallationID", installation.ToString() },
                    { "clientNonce", request.ClientNonce },
                    { "bridgeNonce", request.BridgeNonce },
                    { "certificateFingerprintSHA256", request.FingerprintSha256 },
                    { "clientPublicKey", publicKey },
                    { "signature", Convert.ToBase64String(signer.GenerateSignature()) },
                    { "pairingCode", code },
                    { "fingerprintConfirmed", true }
                };
            }

            public BridgeWireMessage Request(string kind, Dictionary<string, object> payload)
            {
                Send(kind, payload);
                return Receive();
            }

            public void Send(string kind, Dictionary<string, object> payload)
            {
                // Pre-incrementing means each frame carries one more than the last; the two
                // trailing nulls are passed as they are.
                byte[] frame = BridgeWireProtocol.Encode(kind, payload, ++Sequence, null, null);
                _stream.Write(frame, 0, frame.Length);
                _stream.Flush();
            }

            public BridgeWireMessage Receive()
            {
                byte[] prefix = ReadExact(4);
                // The 4-byte prefix is a big-endian length: bytes 00 00 01 2C read as 300, and
                // then exactly that many bytes are decoded as one message.
                return BridgeWireProtocol.Decode(ReadExact((prefix[0] << 24) | (prefix[1] << 16) | (prefix[2] << 8) | prefix[3]));
            }

            private byte[] ReadExact(int count)
            {
                byte[] buffer = new byte[count];
                // The timeout is set on the socket under the TLS stream, so a silent bridge makes
                // a read fail after 15 seconds instead of hanging.
                _tcp.ReceiveTimeout = 15000;
                for (int read = 0; read < count;)
                {
                    int got = _stream.Read(buffer, read, count - read);
                    // A zero-byte read means the bridge closed the connection in the middle of a
                    // frame.
                    if (got == 0) throw new EndOfStreamException("The bridge closed the connection.");
                    read += got;
                }
                return buffer;
            }

            public void Dispose()
            {
                // The TLS stream is disposed first, then the TCP client is closed.
                _stream.Dispose();
                _tcp.Close();
            }
        }
    }
}
