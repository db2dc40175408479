/*
 * Extends IFileWriter with message, entry, error, warning, header, detail, flag, connection and
 * record writes, plus a status setter, completion and chunked byte writes.
 */
namespace SqlNormalization
{
    internal interface IDataWriter : IFileWriter
    {
        void WriteMessage(int code, string message);

        void WriteEntry(string name, int code, string value);

        void WriteError(int code, string message);

        void SetStatus(int status);

        void WriteWarning(int code, string message);

        void WriteHeader(string name, string value);

        void WriteDetail(int code, string name, string value);

        void WriteFlags(string name, bool[] flags);

        void WriteConnection(string name, string address, string user, string protocol, string version, bool secure);

        void WriteRecord(string name, int code, string value);

        void Complete(int code);

        /// <summary>
        /// Each chunk write carries a channel, a long offset, an int length and the bytes.
        /// </summary>
        void WriteChunk(int channel, long offset, int length, byte[] data);
    }
}
