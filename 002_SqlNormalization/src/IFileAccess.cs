/*
 * Attaches to a ResultSinkHandle, writes into a CodeBuilder and reports a name.
 */
namespace SqlNormalization
{
    internal interface IFileAccess
    {
        void Attach(ResultSinkHandle handle);

        void Write(CodeBuilder builder);

        string GetName();
    }
}
