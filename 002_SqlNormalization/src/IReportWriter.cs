/*
 * Report writer with Begin and End taking int codes. It writes status, entries, errors, warnings,
 * headers, details, flags, connections, certificates, text, records and chunks.
 */
namespace SqlNormalization
{
    internal interface IReportWriter
    {
        void WriteStatus(int code, string message);

        void WriteEntry(string name, int code, string value);

        void WriteError(int code, string message);

        void WriteWarning(int code, string message);

        void WriteHeader(string name, string value);

        void WriteDetail(int code, string name, string value);

        void WriteFlags(string name, bool[] flags);

        void WriteConnection(string name, string address, string user, string protocol, string version, bool secure);

        void WriteCertificate(byte[] data, string subject, string issuer, string thumbprint, bool[] flags);

        void WriteText(string text);

        void Begin(int code);

        void End(int code);

        void WriteRecord(string name, int code, string value);

        /// <summary>
        /// Unlike IDataWriter, this chunk write takes an int offset and count over the byte array.
        /// </summary>
        void WriteChunk(int channel, byte[] data, int offset, int count);
    }
}
