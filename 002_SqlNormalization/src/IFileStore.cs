/*
 * Extends IStreamStore with file creation from string content, move, copy, listing by pattern and
 * options, existence checks, path combining, parent lookup and renaming.
 */
namespace SqlNormalization
{
    internal interface IFileStore : IStreamStore
    {
        void CreateFile(string path, string name, string content);

        void Move(string source, string target);

        void CopyFile(string source, string target);

        FileEntry[] List(string path, string pattern, string options);

        bool Exists(string path, string name);

        string Combine(string path, string name);

        string GetParent(string path);

        void Rename(string path, string oldName, string newName);
    }
}
