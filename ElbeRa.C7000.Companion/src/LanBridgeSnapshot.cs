/*
 * Holds a point-in-time view of LAN bridge state. BuildReport copies the listening, discovery,
 * endpoint and last-error fields, derives connection from ControllerName, and omits the pairing
 * and authorization fields.
 */
using System;

namespace ElbeRa.C7000.Companion
{
    internal sealed class LanBridgeSnapshot
    {
        public bool IsListening { get; set; }
        public bool DiscoveryReady { get; set; }
        public string Endpoint { get; set; }
        public string PairingCode { get; set; }
        public DateTime PairingCodeExpiresAtUtc { get; set; }
        public string ShortFingerprint { get; set; }
        public int AuthorizationCount { get; set; }
        public string ControllerName { get; set; }
        public string LastError { get; set; }
    }
}
