using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web.Script.Serialization;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// The certificate the bridge presents over TLS, with the fingerprint a paired client pins.
    /// </summary>
    internal sealed class BridgeTlsIdentity
    {
        public X509Certificate2 Certificate { get; set; }
        public string FingerprintSha256 { get; set; }
        public string ShortFingerprint { get; set; }
        public string BridgeName { get; set; }
        public Guid BridgeId { get; set; }
    }

    internal sealed class BridgeIdentityRecord
    {
        public string bridgeID { get; set; }
        public string pkcs12 { get; set; }
        public string password { get; set; }
    }

    /// <summary>
    /// Keeps one self-signed bridge certificate beside the pairing state, protected with DPAPI
    /// the same way, so a pinned fingerprint stays valid across restarts.
    /// </summary>
    internal sealed class BridgeIdentityStore
    {
        private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("ElbeRa.C7000.Bridge.Identity.v1");
        private readonly string _identityPath;

        public BridgeIdentityStore() : this(
            Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "ElbeRa", "C7000 Companion", "Security", "bridge-identity.protected"))
        {
        }

        internal BridgeIdentityStore(string identityPath)
        {
            _identityPath = Path.GetFullPath(identityPath);
        }

        /// <summary>
        /// An unreadable or missing file gives a new identity, which is saved at once.
        /// </summary>
        public BridgeTlsIdentity LoadOrCreate()
        {
            return Load() ?? Identity(Create());
        }

        public static string FingerprintSha256(byte[] rawCertData)
        {
            using (SHA256 sha = SHA256.Create())
                return BitConverter.ToString(sha.ComputeHash(rawCertData)).Replace("-", string.Empty).ToLowerInvariant();
        }

        /// <summary>
        /// The first 16 hex digits in upper-case groups of four, for reading aloud.
        /// </summary>
        public static string ShortFingerprint(string fingerprint)
        {
            if (string.IsNullOrWhiteSpace(fingerprint)) return null;
            string head = fingerprint.ToUpperInvariant();
            return string.Join("-", head.Substring(0, 4), head.Substring(4, 4), head.Substring(8, 4), head.Substring(12, 4));
        }

        private BridgeTlsIdentity Load()
        {
            try
            {
                if (!File.Exists(_identityPath)) return null;
                byte[] bytes = ProtectedData.Unprotect(File.ReadAllBytes(_identityPath), Entropy, DataProtectionScope.CurrentUser);
                return Identity(new JavaScriptSerializer().Deserialize<BridgeIdentityRecord>(Encoding.UTF8.GetString(bytes)));
            }
            catch
            {
                return null;
            }
        }

        private static BridgeTlsIdentity Identity(BridgeIdentityRecord record)
        {
            X509Certificate2 certificate = new X509Certificate2(Convert.FromBase64String(record.pkcs12), record.password, X509KeyStorageFlags.Exportable);
            string fingerprint = FingerprintSha256(certificate.GetRawCertData());
            return new BridgeTlsIdentity
            {
                Certificate = certificate,
                FingerprintSha256 = fingerprint,
                ShortFingerprint = ShortFingerprint(fingerprint),
                BridgeName = "ElbeRa C-7000 — " + Environment.MachineName,
                BridgeId = Guid.Parse(record.bridgeID)
            };
        }

        private BridgeIdentityRecord Create()
        {
            SecureRandom random = new SecureRandom();
            Guid bridgeId = Guid.NewGuid();
            RsaKeyPairGenerator keys = new RsaKeyPairGenerator();
            keys.Init(new KeyGenerationParameters(random, 2048));
            AsymmetricCipherKeyPair pair = keys.GenerateKeyPair();
            X509Name name = new X509Name("CN=ElbeRa C-7000 Bridge " + bridgeId.ToString("N").Substring(0, 8));
            X509V3CertificateGenerator generator = new X509V3CertificateGenerator();
            generator.SetSerialNumber(new BigInteger(63, random).Add(BigInteger.One));
            generator.SetIssuerDN(name);
            generator.SetSubjectDN(name);
            generator.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            generator.SetNotAfter(DateTime.UtcNow.AddYears(10));
            generator.SetPublicKey(pair.Public);
            Org.BouncyCastle.X509.X509Certificate certificate = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", pair.Private, random));

            string password = Convert.ToBase64String(SecureRandom.GetNextBytes(random, 24));
            Pkcs12Store store = new Pkcs12StoreBuilder().Build();
            store.SetKeyEntry("bridge", new AsymmetricKeyEntry(pair.Private), new[] { new X509CertificateEntry(certificate) });
            BridgeIdentityRecord record;
            using (MemoryStream pkcs12 = new MemoryStream())
            {
                store.Save(pkcs12, password.ToCharArray(), random);
                record = new BridgeIdentityRecord { bridgeID = bridgeId.ToString("D"), pkcs12 = Convert.ToBase64String(pkcs12.ToArray()), password = password };
            }

            string directory = Path.GetDirectoryName(_identityPath);
            if (!string.IsNullOrWhiteSpace(directory)) Directory.CreateDirectory(directory);
            byte[] json = Encoding.UTF8.GetBytes(new JavaScriptSerializer().Serialize(record));
            File.WriteAllBytes(_identityPath, ProtectedData.Protect(json, Entropy, DataProtectionScope.CurrentUser));
            return record;
        }
    }
}
