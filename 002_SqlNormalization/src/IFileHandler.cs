/*
 * Request handler that adds open, fail (with a CodedException) and close for a ResultSinkHandle.
 */
namespace SqlNormalization
{
    internal interface IFileHandler : IRequestHandler
    {
        void Open(ResultSinkHandle handle);

        void Fail(ResultSinkHandle handle, CodedException error);

        void Close(ResultSinkHandle handle);
    }
}
