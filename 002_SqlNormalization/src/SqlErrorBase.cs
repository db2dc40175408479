/*
 * Coded exception that carries a numeric class and an SQL state, saves both when serialized and
 * includes them in its text form.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace SqlNormalization {
	[Serializable]
	internal abstract partial class SqlErrorBase : CodedException {
		public int GetCode() {
			return this.cvt;
		}
		public string GetBaseMessage() {
			return this.cvu;
		}
		[SecurityPermissionAttribute(SecurityAction.Demand, SerializationFormatter=true )]
		public override void GetObjectData(SerializationInfo info, StreamingContext context) {
			bool missing = info == null;
			if (missing) {
				throw new System.ArgumentNullException("info");
			}
			// Stored under the keys "GetExceptionType" and "GetSqlState" before the base data is
			// added.
			info.AddValue("GetExceptionType", this.GetCode());
			info.AddValue("GetSqlState", this.GetBaseMessage());
			base.GetObjectData(info, context);
		}
		public override string ToString() {
			string text;
			// With SQL state "42000" and message "bad", the result is "SQLState 42000: bad"; with
			// no state and class 3, it is "Class 3 error: bad". The two unset slots in parts are
			// null and add nothing to the concatenation.
			bool noState = StringHelper.IsNullOrEmpty(this.cvu);
			if (!noState) {
				string[] parts = new string[6];
				parts[0] = "SQLState ";
				parts[1] = this.cvu;
				parts[2] = ": ";
				parts[3] = this.Message;
				text = string.Concat(parts);
			} else {
				object[] parts = new object[4];
				parts[0] = "Class ";
				parts[1] = this.cvt;
				parts[2] = " error: ";
				parts[3] = this.Message;
				text = string.Concat(parts);
			}
			return text;
		}
	}
}
