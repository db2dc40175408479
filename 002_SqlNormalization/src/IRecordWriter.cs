/*
 * Record writer for strings, flags, byte chunks, errors, warnings, names, certificates, table
 * descriptions and properties. Every method takes a name string first.
 */
namespace SqlNormalization
{
    internal interface IRecordWriter
    {
        void WriteString(string name, int code, string value);

        void WriteFlags(string name, int code, bool[] flags);

        void WriteBytes(string name, byte[] data, bool last);

        void WriteError(string name, int code, string message);

        void WriteWarning(string name, int code, string message);

        void WriteName(string name);

        void WriteCertificate(string name, byte[] data, string subject, string issuer, string thumbprint, bool[] flags);

        /// <summary>
        /// Table writes take an int array of types and string arrays of columns, values and
        /// defaults.
        /// </summary>
        void WriteTable(string name, string schema, string catalog, int[] types, string[] columns, string[] values, string[] defaults);

        void WriteProperty(string name, string value);
    }
}
