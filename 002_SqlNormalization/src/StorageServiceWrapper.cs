/*
 * Storage client that passes 0 to the base, keeps its own pending, ready and done queues and has
 * no config rules of its own. When the owner implements IFlagTarget, flag changes and recorded
 * events go to it; otherwise both are dropped.
 */
using System.Security;
using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class StorageServiceWrapper : ClientBase<RequestArgs, ResponseArgs, ItemArgs> {
		public StorageServiceWrapper(object owner, object settings) : base(owner, settings, 0) {
			this.pendingQueue = new AttributeList();
			this.readyQueue = new AttributeList();
			this.doneQueue = new AttributeList();
			// Stays null unless the owner is an IFlagTarget; both forwarding methods check for
			// that.
			this.flagTarget = null;
			bool isTarget = owner is IFlagTarget;
			if (isTarget) {
				this.flagTarget = (IFlagTarget)owner;
			}
		}
		protected internal override RequestArgs NewRequestArgs() {
			return new RequestArgs();
		}
		protected internal override ResponseArgs NewResponseArgs() {
			return new ResponseArgs();
		}
		protected internal override ItemArgs NewItemArgs() {
			return new ItemArgs();
		}
		protected internal override AttributeList GetPendingQueue() {
			return this.pendingQueue;
		}
		protected internal override AttributeList GetReadyQueue() {
			return this.readyQueue;
		}
		protected internal override AttributeList GetDoneQueue() {
			return this.doneQueue;
		}
		public override void SetFlags(int kind, int value, bool[] flags) {
			bool hasTarget = this.flagTarget != null;
			if (hasTarget) {
				this.flagTarget.qN(kind, value, flags);
			}
		}
		/// <summary>
		/// The owner must also implement IEventSink, because the stored reference is cast to it
		/// before the event is passed on.
		/// </summary>
		public override void RecordEvent(int code, string name, string path, long size, string created, string modified, string tag) {
			bool hasTarget = this.flagTarget != null;
			if (hasTarget) {
				((IEventSink)this.flagTarget).q(code, name, path, size, created, modified, tag);
			}
		}
		private AttributeList pendingQueue;
		private AttributeList doneQueue;
		private IFlagTarget flagTarget;
		private AttributeList readyQueue;
	}
}
