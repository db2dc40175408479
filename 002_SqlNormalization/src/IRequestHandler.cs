/*
 * Handles one ResultSinkHandle with a RowSource. IFileHandler extends it.
 */
namespace SqlNormalization
{
    internal interface IRequestHandler
    {
        void Handle(ResultSinkHandle handle, RowSource source);
    }
}
