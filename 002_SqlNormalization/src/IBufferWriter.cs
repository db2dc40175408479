/*
 * Buffer writer contract: header, status, length and content-type setters, text and byte writes,
 * an open test, flushing with a final flag, and text retrieval.
 */
namespace SqlNormalization
{
    internal interface IBufferWriter
    {
        void SetHeader(string name, string value);

        void AddHeader(string name, string value);

        void Begin();

        void SetStatus(int code, string message);

        bool IsOpen();

        void SetLength(int length);

        int GetLength();

        void SetContentType(string type);

        void Write(string text);

        void WriteLine(string text);

        /// <summary>
        /// The byte overload takes a buffer with an int offset and count, unlike the string
        /// overloads.
        /// </summary>
        void Write(byte[] buffer, int offset, int count);

        void Flush(bool final);

        string GetText();
    }
}
