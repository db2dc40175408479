/*
 * Storage client that passes 7 to the base, keeps its own three queues and accepts a narrower set
 * of config names. GetConfigValue rejects five property names with error 202 and passes every
 * other name to the base. When the owner implements IStorageOptions, flag changes and recorded
 * events are forwarded to it; otherwise both are dropped.
 */
using System.Security;
using System.Security.Cryptography;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal class LimitedStorageClient : ClientBase<RequestArgs, ResponseArgs, ItemArgs> {
		public LimitedStorageClient(object owner, object settings)
			: base(owner, settings, 7) { 
			this.pendingQueue = new AttributeList(); 
			this.readyQueue = new AttributeList(); 
			this.doneQueue = new AttributeList(); 
			// Stays null unless the owner is an IStorageOptions; SetFlags and RecordEvent check
			// for that.
			this.storageOptions = null; 
			bool hasOptions = owner is IStorageOptions; 
			if (hasOptions) {
				this.storageOptions = ( IStorageOptions )owner; 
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
		protected internal override string GetConfigValue(ParameterReader item) {
			string value;
			// These five names are refused here; GoogleStorageClient refuses the same five along
			// with others.
			bool unsupported = item.H("EnableTransferAcceleration") || item.H("UseTransferAcceleration") || item.H("ProductToken") || item.H("UserToken") || item.H("UseServerSideEncryption");
			if (unsupported) {
				throw new AuthMechanismException(202, "Unknown config property name \"" + item.W() + "\".");
			} else {
				value = base.GetConfigValue(item);
			}
			return value; 
		}
		public override void SetFlags(int kind, int value, bool[] flags) { 
			bool hasOptions = this.storageOptions != null;
			if (hasOptions) {
				this.storageOptions.qN(kind, value, flags);
			}
		}
		/// <summary>
		/// The owner must also implement IEventSink, because the stored reference is cast to it.
		/// Every argument is passed through unchanged.
		/// </summary>
		public override void RecordEvent(int code, string name, string path, long size, string created, string modified, string tag) {
			bool hasOptions = this.storageOptions != null; 
			if (hasOptions) {
				((IEventSink)this.storageOptions).q(code, name, path, size, created, modified, tag); 
			}
		}
		private AttributeList pendingQueue;
		private AttributeList readyQueue;
		private AttributeList doneQueue;
		private IStorageOptions storageOptions;
	}
}
