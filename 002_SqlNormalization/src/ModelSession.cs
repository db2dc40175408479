/*
 * Session model on a wiC context that adds IAccessPolicy to the shared sink and writer interfaces.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class ModelSession : ModelBase<RequestArgs, ResponseArgs, ItemArgs>, IAccessPolicy, IRecordSink, IEventSink, IPropertyReader, IFileWriter {
		public ModelSession(wiC context) : base(context) {
		}
	}
}
