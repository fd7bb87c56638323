/*
 * Grants one peer at a time exclusive control, keyed by a Guid, for a fixed duration that
 * heartbeats renew. Every public method takes the same lock. Acquire, ownership and expiry-report
 * calls first drop a lease whose last heartbeat is at least the duration old, so expiry happens on
 * the next call rather than on a timer. The injected clock lets callers supply their own time
 * source.
 */
using System;

namespace ElbeRa.C7000.Companion
{
    /// <summary>Single-controller lease for the LAN bridge.</summary>
    internal sealed class ControllerLease
    {
        private readonly object _gate = new object();
        private readonly Func<DateTime> _utcNow;
        private readonly TimeSpan _leaseDuration;
        private Guid? _peerId;
        private DateTime _lastHeartbeatUtc;

        public ControllerLease()
            : this(() => DateTime.UtcNow, TimeSpan.FromSeconds(30d))
        {
        }

        /// <summary>
        /// Rejects a zero or negative duration; the public constructor uses 30 seconds against
        /// DateTime.UtcNow.
        /// </summary>
        internal ControllerLease(Func<DateTime> utcNow, TimeSpan leaseDuration)
        {
            _utcNow = utcNow ?? throw new ArgumentNullException(nameof(utcNow));
            if (leaseDuration <= TimeSpan.Zero)
                throw new ArgumentOutOfRangeException(nameof(leaseDuration));
            _leaseDuration = leaseDuration;
        }

        public bool TryAcquire(Guid peerId)
        {
            lock (_gate)
            {
                ExpireIfNeeded();
                // A different peer is refused while the lease is live; the same peer acquiring
                // again simply renews its timestamp.
                if (_peerId.HasValue && _peerId.Value != peerId) return false;
                _peerId = peerId;
                _lastHeartbeatUtc = _utcNow();
                return true;
            }
        }

        public bool IsOwner(Guid peerId)
        {
            lock (_gate)
            {
                ExpireIfNeeded();
                return _peerId.HasValue && _peerId.Value == peerId;
            }
        }

        public void Heartbeat(Guid peerId)
        {
            lock (_gate)
            {
                // Heartbeats only renew the current owner. A lapsed lease is left for the expiry
                // check to end and report.
                if (_peerId.HasValue && _peerId.Value == peerId && _utcNow() - _lastHeartbeatUtc < _leaseDuration)
                    _lastHeartbeatUtc = _utcNow();
            }
        }

        public bool Release(Guid peerId)
        {
            lock (_gate)
            {
                if (!_peerId.HasValue || _peerId.Value != peerId) return false;
                _peerId = null;
                _lastHeartbeatUtc = DateTime.MinValue;
                return true;
            }
        }

        public Guid? ExpireAndReturnOwner()
        {
            lock (_gate)
            {
                var previous = _peerId;
                ExpireIfNeeded();
                // Reports the owner only when this call's expiry check removed it; a lease that
                // was already released or is still live returns null.
                return previous.HasValue && !_peerId.HasValue ? previous : null;
            }
        }

        private void ExpireIfNeeded()
        {
            if (!_peerId.HasValue) return;
            // The boundary counts as expired: with 30 seconds, a heartbeat at t=0 lapses at t=30,
            // while a heartbeat at t=29 moves expiry to t=59.
            if (_utcNow() - _lastHeartbeatUtc >= _leaseDuration)
            {
                _peerId = null;
                _lastHeartbeatUtc = DateTime.MinValue;
            }
        }
    }
}
