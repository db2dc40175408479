/*
 * Session model on a wiC context; its IFlagTarget and IEventSink let StorageServiceWrapper forward
 * flags and events to it.
 */
using System.Security;
using System.Security.Cryptography;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class CoreSession : ModelBase<RequestArgs, ResponseArgs, ItemArgs>, IFlagTarget, IRecordSink, IEventSink, IPropertyReader, IFileWriter {
		public CoreSession(wiC context) : base(context){
		}
	}
}
