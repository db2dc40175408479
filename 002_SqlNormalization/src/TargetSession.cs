/*
 * Session model on a wiC context that adds ISessionProvider to the shared sink and writer
 * interfaces; its constructor only passes the context on.
 */
using System.Security;
using System.Security.Cryptography;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class TargetSession : ModelBase<RequestArgs, ResponseArgs, ItemArgs>, ISessionProvider, IRecordSink, IEventSink, IPropertyReader, IFileWriter {
		public TargetSession(wiC context) : base(context) {
		}
	}
}
