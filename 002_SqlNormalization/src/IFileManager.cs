/*
 * Sets a root path, releases handles with an optional force flag, and returns their
 * ScriptDefinition.
 */
namespace SqlNormalization
{
    internal interface IFileManager
    {
        void SetRoot(string path);

        void Release(ResultSinkHandle handle, bool force);

        ScriptDefinition GetScript(ResultSinkHandle handle);
    }
}
