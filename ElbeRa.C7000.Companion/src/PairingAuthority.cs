/*
 * Validates signed pairing proofs from client devices and keeps the accepted client keys in a file
 * encrypted for the current Windows user. Verify checks a P-256 signature over the text that
 * CanonicalProofBytes builds, including a client nonce and a bridge nonce. It accepts a known
 * authorization by its stored key, or a new pairing by the current six-digit code. All reads and
 * changes run under one lock over the in-memory state, and each change to persisted fields is
 * written back through Save. Failed proofs raise a counter that triggers growing lockouts; a
 * success resets it and issues a fresh code.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web.Script.Serialization;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// One accepted client; the lower-case property names are the JSON keys, so renaming one means
    /// files already saved no longer fill that field.
    /// </summary>
    internal sealed class BridgeAuthorizationRecord
    {
        /// <summary>
        /// Kept as lower-case "D"-format GUID text; lookups compare it without regard to case.
        /// </summary>
        public string authorizationID { get; set; }
        public string clientInstallationID { get; set; }
        public string clientName { get; set; }
        public string clientPublicKey { get; set; }
        /// <summary>
        /// Round-trip "o" format of the UTC time the key was first accepted.
        /// </summary>
        public string addedAtUtc { get; set; }
    }

    /// <summary>
    /// Everything persisted: the authorization list plus the failure counter and lockout deadline,
    /// so restarting does not clear a lockout.
    /// </summary>
    internal sealed class PairingPersistentState
    {
        public PairingPersistentState()
        {
            authorizations = new List<BridgeAuthorizationRecord>();
        }

        public List<BridgeAuthorizationRecord> authorizations { get; set; }
        /// <summary>
        /// Failures since the last success or ForgetAll; every third one starts a lockout.
        /// </summary>
        public int failedProofs { get; set; }
        public int penaltyGroups { get; set; }
        /// <summary>
        /// Lockout end as "o"-format text; null or unparseable text means not locked, because
        /// ParseUtc turns it into DateTime.MinValue.
        /// </summary>
        public string blockedUntilUtc { get; set; }
    }

    internal sealed class PairingVerificationRequest
    {
        public Guid? AuthorizationId { get; set; }
        public Guid ClientInstallationId { get; set; }
        public string ClientName { get; set; }
        public string ClientNonce { get; set; }
        public string BridgeNonce { get; set; }
        public string FingerprintSha256 { get; set; }
        public string ClientPublicKeyBase64 { get; set; }
        public string SignatureBase64 { get; set; }
        public string PairingCode { get; set; }
        public bool FingerprintConfirmed { get; set; }
    }

    internal sealed class PairingVerificationResult
    {
        public bool Accepted { get; set; }
        public string ErrorCode { get; set; }
        public string Message { get; set; }
        public Guid? AuthorizationId { get; set; }
        public TimeSpan? RetryAfter { get; set; }
    }

    /// <summary>
    /// Owns pairing proof validation and authorization persistence. It never generates or handles Wi-Fi.
    /// </summary>
    internal sealed class PairingAuthority
    {
        /// <summary>
        /// Extra input to Windows data protection; Unprotect needs the same bytes, so changing them
        /// makes existing state files unreadable and Load falls back to an empty state.
        /// </summary>
        private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("ElbeRa.C7000.Bridge.Pairing.v1");
        private readonly object _gate = new object();
        private readonly string _statePath;
        private readonly Func<DateTime> _utcNow;
        private PairingPersistentState _state;
        /// <summary>
        /// Held only in memory, so each new instance, and so each restart, starts with a new code.
        /// </summary>
        private string _pairingCode;
        private DateTime _pairingCodeExpiresAtUtc;

        public PairingAuthority() : this(
            Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "ElbeRa", "C7000 Companion", "Security", "pairing-state.protected"))
        {
        }

        /// <summary>
        /// statePath is made absolute, and utcNow supplies the clock for code expiry and lockouts,
        /// defaulting to DateTime.UtcNow.
        /// </summary>
        internal PairingAuthority(string statePath, Func<DateTime> utcNow = null)
        {
            _statePath = Path.GetFullPath(statePath);
            _utcNow = utcNow ?? (() => DateTime.UtcNow);
            _state = Load();
            RegeneratePairingCode();
        }

        public string PairingCode
        {
            // Returns null once the five-minute window has passed; Verify checks the expiry itself
            // rather than relying on this.
            get { lock (_gate) { return _utcNow() < _pairingCodeExpiresAtUtc ? _pairingCode : null; } }
        }

        public DateTime PairingCodeExpiresAtUtc
        {
            get { lock (_gate) { return _pairingCodeExpiresAtUtc; } }
        }

        public int AuthorizationCount
        {
            get { lock (_gate) { return _state.authorizations.Count; } }
        }

        public string CreateNonce()
        {
            // 32 random bytes become a 44-character Base64 string.
            return Convert.ToBase64String(RandomBytes(32));
        }

        public void RegeneratePairingCode()
        {
            // Also called from Verify and ForgetAll while they hold the lock; C# locks are
            // re-entrant, so this nested lock does not deadlock.
            lock (_gate)
            {
                // Four random bytes read as an unsigned integer, reduced modulo one million and
                // zero-padded, so 42 becomes "000042".
                uint value = BitConverter.ToUInt32(RandomBytes(4), 0) % 1000000u;
                _pairingCode = value.ToString("D6", CultureInfo.InvariantCulture);
                _pairingCodeExpiresAtUtc = _utcNow().AddMinutes(5);
            }
        }

        public bool HasAuthorization(Guid authorizationId)
        {
            lock (_gate)
            {
                return _state.authorizations.Any(value => string.Equals(value.authorizationID, authorizationId.ToString("D"), StringComparison.OrdinalIgnoreCase));
            }
        }

        public PairingVerificationResult Verify(PairingVerificationRequest request)
        {
            if (request == null) throw new ArgumentNullException("request");

            lock (_gate)
            {
                // A lockout returns before any proof is checked, so attempts during it add no
                // further failures.
                DateTime blockedUntil = ParseUtc(_state.blockedUntilUtc);
                DateTime now = _utcNow();
                if (blockedUntil > now)
                {
                    return new PairingVerificationResult
                    {
                        ErrorCode = "pairingRateLimited",
                        Message = "Pairing is temporarily locked after repeated failed attempts.",
                        RetryAfter = blockedUntil - now
                    };
                }

                // An ID that is supplied but not on file leaves this null, so the request is
                // handled as a new pairing and needs the code.
                BridgeAuthorizationRecord authorization = request.AuthorizationId.HasValue
                    ? _state.authorizations.FirstOrDefault(value => string.Equals(value.authorizationID, request.AuthorizationId.Value.ToString("D"), StringComparison.OrdinalIgnoreCase))
                    : null;

                // For a known authorization the submitted key must equal the stored one;
                // ConstantTimeEquals walks every byte instead of stopping at the first difference.
                bool keyMatches = authorization == null || ConstantTimeEquals(authorization.clientPublicKey, request.ClientPublicKeyBase64);
                // A known authorization needs no code; a new pairing needs the current code before
                // it expires.
                bool newPairingSecretAccepted = authorization != null || (now < _pairingCodeExpiresAtUtc && ConstantTimeEquals(_pairingCode, request.PairingCode));
                bool proofValid = false;
                // Bad Base64, an invalid point or any other error while decoding or verifying
                // counts as an invalid proof instead of propagating.
                try
                {
                    byte[] publicKey = Convert.FromBase64String(request.ClientPublicKeyBase64 ?? string.Empty);
                    byte[] signature = Convert.FromBase64String(request.SignatureBase64 ?? string.Empty);
                    byte[] data = CanonicalProofBytes(request);
                    proofValid = VerifyP256(publicKey, data, signature);
                }
                catch
                {
                    proofValid = false;
                }

                // All four checks share one error code, which does not say which of them failed.
                if (!request.FingerprintConfirmed || !keyMatches || !newPairingSecretAccepted || !proofValid)
                {
                    RecordFailure();
                    return new PairingVerificationResult
                    {
                        ErrorCode = "pairingCodeRejected",
                        Message = "The pairing proof was rejected. Check the six-digit code and confirm that both fingerprints match."
                    };
                }

                Guid authorizationId;
                if (authorization == null)
                {
                    // The new ID is generated here, not taken from the request, even when the
                    // request named an unknown one.
                    authorizationId = Guid.NewGuid();
                    _state.authorizations.Add(new BridgeAuthorizationRecord
                    {
                        authorizationID = authorizationId.ToString("D").ToLowerInvariant(),
                        clientInstallationID = request.ClientInstallationId.ToString("D").ToLowerInvariant(),
                        clientName = SanitizeName(request.ClientName),
                        clientPublicKey = request.ClientPublicKeyBase64,
                        addedAtUtc = now.ToString("o", CultureInfo.InvariantCulture)
                    });
                }
                else
                {
                    authorizationId = Guid.Parse(authorization.authorizationID);
                    // Re-pairing keeps the stored key and ID but updates the name and installation
                    // ID from the request.
                    authorization.clientName = SanitizeName(request.ClientName);
                    authorization.clientInstallationID = request.ClientInstallationId.ToString("D").ToLowerInvariant();
                }
                // Success clears the failure history, so a later lockout starts again at 30
                // seconds.
                _state.failedProofs = 0;
                _state.penaltyGroups = 0;
                _state.blockedUntilUtc = null;
                Save();
                // The code is replaced after every success, so one code admits at most one new
                // pairing.
                RegeneratePairingCode();

                return new PairingVerificationResult
                {
                    Accepted = true,
                    AuthorizationId = authorizationId,
                    Message = "ElbeRa authorization accepted."
                };
            }
        }

        public bool Revoke(Guid authorizationId)
        {
            lock (_gate)
            {
                // Removes every matching record; the file is rewritten only when something was
                // removed.
                int removed = _state.authorizations.RemoveAll(value => string.Equals(value.authorizationID, authorizationId.ToString("D"), StringComparison.OrdinalIgnoreCase));
                if (removed > 0) Save();
                return removed > 0;
            }
        }

        public void ForgetAll()
        {
            lock (_gate)
            {
                _state.authorizations.Clear();
                _state.failedProofs = 0;
                _state.penaltyGroups = 0;
                _state.blockedUntilUtc = null;
                Save();
                RegeneratePairingCode();
            }
        }

        internal static byte[] CanonicalProofBytes(PairingVerificationRequest request)
        {
            // The signed text names the requested ID even when it is not on file, or "new" when
            // none is given.
            string authorization = request.AuthorizationId.HasValue ? request.AuthorizationId.Value.ToString("D").ToLowerInvariant() : "new";
            // Seven newline-joined fields, with missing strings as empty and the GUID and
            // fingerprint lower-cased; ClientName, PairingCode and FingerprintConfirmed are not
            // signed, and a signer must produce this string byte for byte.
            string canonical = string.Join("\n",
                "elbera-c7000-pair-v1",
                authorization,
                request.ClientInstallationId.ToString("D").ToLowerInvariant(),
                request.ClientNonce ?? string.Empty,
                request.BridgeNonce ?? string.Empty,
                (request.FingerprintSha256 ?? string.Empty).ToLowerInvariant(),
                request.ClientPublicKeyBase64 ?? string.Empty);
            return Encoding.UTF8.GetBytes(canonical);
        }

        internal static bool VerifyP256(byte[] x963PublicKey, byte[] data, byte[] rawSignature)
        {
            // Requires an uncompressed point (the 0x04 marker then 32-byte X and Y, 65 bytes) and
            // a 64-byte signature.
            if (x963PublicKey == null || x963PublicKey.Length != 65 || x963PublicKey[0] != 0x04) return false;
            if (rawSignature == null || rawSignature.Length != 64) return false;

            // The point is decoded on the P-256 curve, and r and s are the two unsigned 32-byte
            // halves of the signature.
            X9ECParameters curve = ECNamedCurveTable.GetByName("P-256");
            ECDomainParameters domain = new ECDomainParameters(curve.Curve, curve.G, curve.N, curve.H);
            ECPublicKeyParameters key = new ECPublicKeyParameters(curve.Curve.DecodePoint(x963PublicKey), domain);
            // Hashes the data with SHA-256 and checks a raw signature rather than a DER-encoded
            // one.
            ISigner verifier = SignerUtilities.GetSigner("SHA-256withPLAIN-ECDSA");
            verifier.Init(false, key);
            verifier.BlockUpdate(data, 0, data.Length);
            return verifier.VerifySignature(rawSignature);
        }

        private void RecordFailure()
        {
            _state.failedProofs++;
            // Every third failure adds a penalty group with a delay of 30·2^(groups−1) seconds,
            // capped at 900: failure 3 gives 30 s, 6 gives 60 s, 9 gives 120 s, and from failure
            // 18 (group 6, 960 s) the cap holds it at 15 minutes.
            if (_state.failedProofs % 3 == 0)
            {
                _state.penaltyGroups++;
                double delay = Math.Min(15 * 60, 30 * Math.Pow(2, Math.Max(0, _state.penaltyGroups - 1)));
                _state.blockedUntilUtc = _utcNow().AddSeconds(delay).ToString("o", CultureInfo.InvariantCulture);
            }
            // Saved on every failure, so the count survives restarts.
            Save();
        }

        private PairingPersistentState Load()
        {
            try
            {
                // A missing file, a file protected for another user or with other entropy, and bad
                // JSON all yield an empty state, which holds no authorizations and no lockout.
                if (!File.Exists(_statePath)) return new PairingPersistentState();
                byte[] protectedBytes = File.ReadAllBytes(_statePath);
                byte[] bytes = ProtectedData.Unprotect(protectedBytes, Entropy, DataProtectionScope.CurrentUser);
                string json = Encoding.UTF8.GetString(bytes);
                PairingPersistentState value = new JavaScriptSerializer().Deserialize<PairingPersistentState>(json);
                if (value == null) return new PairingPersistentState();
                // JSON with an explicit null list would otherwise leave the list null for later
                // Add and Count calls.
                if (value.authorizations == null) value.authorizations = new List<BridgeAuthorizationRecord>();
                return value;
            }
            catch
            {
                return new PairingPersistentState();
            }
        }

        private void Save()
        {
            string directory = Path.GetDirectoryName(_statePath);
            // Creates the folder on first save; write errors are not caught here and reach the
            // caller.
            if (!string.IsNullOrWhiteSpace(directory)) Directory.CreateDirectory(directory);
            string json = new JavaScriptSerializer().Serialize(_state);
            // Protected with the current Windows user's data protection key plus the Entropy
            // bytes, so Load must run as the same user to read it back.
            byte[] protectedBytes = ProtectedData.Protect(Encoding.UTF8.GetBytes(json), Entropy, DataProtectionScope.CurrentUser);
            File.WriteAllBytes(_statePath, protectedBytes);
        }

        private static byte[] RandomBytes(int count)
        {
            byte[] bytes = new byte[count];
            // A cryptographic random generator supplies the nonces and pairing codes.
            using (RandomNumberGenerator generator = RandomNumberGenerator.Create())
                generator.GetBytes(bytes);
            return bytes;
        }

        private static bool ConstantTimeEquals(string first, string second)
        {
            byte[] a = Encoding.UTF8.GetBytes(first ?? string.Empty);
            byte[] b = Encoding.UTF8.GetBytes(second ?? string.Empty);
            // Starts nonzero when lengths differ and folds in every byte pair up to the longer
            // length, padding the shorter with zeros; null counts as empty, so null equals "".
            int difference = a.Length ^ b.Length;
            for (int index = 0; index < Math.Max(a.Length, b.Length); index++)
            {
                byte left = index < a.Length ? a[index] : (byte)0;
                byte right = index < b.Length ? b[index] : (byte)0;
                difference |= left ^ right;
            }
            return difference == 0;
        }

        private static DateTime ParseUtc(string value)
        {
            DateTime parsed;
            // Reads the text as UTC and returns DateTime.MinValue for null or unparseable input.
            return DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out parsed)
                ? parsed.ToUniversalTime() : DateTime.MinValue;
        }

        private static string SanitizeName(string value)
        {
            // Blank names become a fixed default; others are trimmed and cut to 80 characters.
            string name = string.IsNullOrWhiteSpace(value) ? "ElbeRa device" : value.Trim();
            return name.Length <= 80 ? name : name.Substring(0, 80);
        }
    }
}
