/*
 * Writer contract whose Begin and End each take an int code. Separate calls write a header, a name
 * list and byte data.
 */
namespace SqlNormalization
{
    internal interface IBinaryWriter
    {
        void Begin(int code, bool[] flags);

        void End(int code);

        void WriteHeader(string name, int offset, int length, string type, bool[] flags);

        void WriteNames(string[] names, bool[] flags);

        void WriteData(byte[] data, string name, long position, int length);
    }
}
