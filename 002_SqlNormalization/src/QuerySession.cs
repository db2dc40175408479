/*
 * Session model on a wiC context that adds IVersionedSession to the shared sink and writer
 * interfaces.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class QuerySession : ModelBase<RequestArgs, ResponseArgs, ItemArgs>, IVersionedSession, IRecordSink, IEventSink, IPropertyReader, IFileWriter {
		public QuerySession(wiC context) : base(context) {
		}
	}
}
