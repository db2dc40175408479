/*
 * Writer contract for credentials, a retry limit, log messages and warnings, ranges with flags,
 * metadata, owners, transfer and operation records, content types, chunk info and appends, blobs,
 * and an int flags value.
 */
namespace SqlNormalization
{
    internal interface IStatementWriter
    {
        void SetCredentials(string user, string password, string domain, string host);

        void SetRetryLimit(int limit);

        void LogMessage(int level, string message);

        void SetRange(int start, int end, bool[] flags);

        void SetMetadata(string name, string value);

        void LogWarningDetail(int code, string message, string detail);

        void SetOwner(string name, string owner);

        /// <summary>
        /// RecordTransfer takes eleven arguments: name, source and target, a long size, type,
        /// encoding, two time strings, an owner and two bools.
        /// </summary>
        void RecordTransfer(string name, string source, string target, long size, string type, string encoding, string modified, string created, string owner, bool isDirectory, bool isHidden);

        void RecordOperation(int code, string name, string path, long size, string type, string modified, string owner);

        void SetContentType(string name, string contentType);

        /// <summary>
        /// Chunk info uses a long offset and a long length, while AppendChunk uses a long offset
        /// and an int length.
        /// </summary>
        void SetChunkInfo(int channel, long offset, long length, int count);

        void WriteBlob(byte[] data, string subject, string issuer, string thumbprint, bool[] flags);

        void LogWarning(string message);

        void SetFlags(int flags);

        void AppendChunk(int channel, long offset, int length, byte[] data);
    }
}
