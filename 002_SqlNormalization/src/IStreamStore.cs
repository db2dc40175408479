/*
 * Stream store that opens read or write streams with a binary flag, deletes files, creates and
 * deletes directories, and returns full paths and lengths.
 */
using System.IO;
namespace SqlNormalization
{
    internal interface IStreamStore
    {
        Stream OpenRead(string path, string name, bool binary);

        Stream OpenWrite(string path, string name, bool binary);

        void Delete(string path, string name);

        void CreateDirectory(string path);

        void DeleteDirectory(string path);

        string GetFullPath(string path);

        long GetLength(string path);
    }
}
