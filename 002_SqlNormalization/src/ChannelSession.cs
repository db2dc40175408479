/*
 * Session model on a wiC context; its IStorageOptions and IEventSink let LimitedStorageClient
 * forward flags and events to it.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class ChannelSession : ModelBase<RequestArgs, ResponseArgs, ItemArgs>, IStorageOptions, IRecordSink, IEventSink, IPropertyReader, IFileWriter {
		public ChannelSession(wiC context) : base(context) {
		}
	}
}
