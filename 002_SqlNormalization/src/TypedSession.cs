/*
 * Session model on a wiC context; implementing IGoogleClient lets GoogleStorageClient forward
 * SetFlags calls to it.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class TypedSession : ModelBase<RequestArgs, ResponseArgs, ItemArgs>, IGoogleClient, IRecordSink, IEventSink, IPropertyReader, IFileWriter {
		public TypedSession(wiC context) : base(context) {
		}
	}
}
