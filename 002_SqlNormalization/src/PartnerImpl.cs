/*
 * Implements a process-wide binary signal per partner id: callers take it with WaitForSignal and
 * release it with Signal. Create picks the implementation from a type code. The named lock keeps
 * one ReplicationState per id in a static map shared by every instance and guarded by syncRoot. A
 * new state starts signaled, so the first waiter for an id passes at once, and later waiters block
 * until a Signal or their timeout.
 */
using System;
using System.Data.CData;
using System.Data.CData.Sql;
using System.Threading;


namespace SqlNormalization {
	/// <summary>
	/// Thrown by WaitForSignal when the wait itself throws.
	/// </summary>
	internal class ReplicationBusyException : Exception {
		public ReplicationBusyException(string message) : base(message) { }

		public override string ToString() {
			return "Replication busy: " + this.Message;
		}
	}

	// Base class of ReplicationPartner
	internal abstract class ReplicationLock {

		public abstract void WaitForSignal(int milliseconds); // lock
		public abstract void Signal(); // unlock

		/// <summary>
		/// Type 0 gives a NamedReplicationLock, type 1 throws CodedException, and any other value
		/// returns null.
		/// </summary>
		public static ReplicationLock Create(string partnerID, int type) {
			ReplicationLock partner;
			switch (type) {
				case 0: partner = new NamedReplicationLock(partnerID); break; // LOCAL
				case 1: throw new CodedException("NotImplemented", "This feature is not yet implemented."); // TCPIP
				default: partner = null; break;
			}
			return partner;
		}
	}

	// An implementation that is locked within the local process
	internal sealed class NamedReplicationLock : ReplicationLock {
		private static readonly object syncRoot = new object();

		private static readonly KeyedMap<string, ReplicationState> states = new KeyedMap<string, ReplicationState>();

		internal sealed class ReplicationState {
			public object lockObject = new object();
			public bool isSignaled;
			public ReplicationState() {
				isSignaled = true;
			}
		}

		private string partnerId;

		public NamedReplicationLock(string partnerID) : base() {
			this.partnerId = partnerID;
		}

		/// <summary>
		/// The fast path claims a signaled state under syncRoot and returns. Otherwise it waits on
		/// the state's own monitor, turns any exception from that wait into
		/// ReplicationBusyException, and then clears the flag again.
		/// </summary>
		public override void WaitForSignal(int milliseconds) {
			ReplicationState p;
			lock (syncRoot) {
				if (states.ContainsKey(partnerId)) {
					p = states.v(partnerId);
				} else {
					p = new ReplicationState();
					states.v(partnerId, p);
				}
				if (p.isSignaled) {
					p.isSignaled = false;
					return;
				}
			}

			lock (p) {
				try {
					if (!p.isSignaled) {
						WaitOn(p, milliseconds);
					}
				} catch (Exception) {
					throw new ReplicationBusyException("Replicate is busy.");
				}
				p.isSignaled = false;
			}
		}

		/// <summary>
		/// Does nothing for an id that no waiter has registered yet. Otherwise it marks the state
		/// signaled and pulses one waiter.
		/// </summary>
		public override void Signal() {
			lock (syncRoot) {
				string s = this.partnerId;
				if (states.ContainsKey(s)) {
					ReplicationState p = states.v(this.partnerId);
					p.isSignaled = true;
					lock (p) {
						PulseOn(p);
					}
				}
			}
		}

		private static void WaitOn(object o, int millis) {
			System.Threading.Monitor.Wait(o, millis);
		}

		private static void PulseOn(object o) {
			System.Threading.Monitor.Pulse(o);
		}
	}
}
