/*
 * Trace writer for info, debug, error, warning and level-numbered messages. It also writes
 * formatted text from string arguments, header and body text, properties and values, and request
 * and response records with a secure flag.
 */
namespace SqlNormalization
{
    internal interface ITraceWriter
    {
        void WriteInfo(string message);

        void WriteDebug(string message);

        void WriteRequest(string method, string address, string body, bool secure);

        void WriteError(string message);

        void Write(int level, string message);

        void WriteFormat(string format, string[] args);

        void WriteWarning(string message);

        void WriteHeader(string text);

        void WriteBody(string text);

        void WriteProperty(string name, string value);

        void WriteResponse(string status, string address, string body, bool secure);

        void WriteValue(string name, string value);
    }
}
