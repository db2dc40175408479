/*
 * Open, close and fail callbacks, each taking a ResultSinkHandle and an IFileAccess. Fail also
 * takes a CodedException.
 */
namespace SqlNormalization
{
    internal interface ISessionHandler
    {
        void Open(ResultSinkHandle handle, IFileAccess access);

        void Close(ResultSinkHandle handle, IFileAccess access);

        void Fail(ResultSinkHandle handle, IFileAccess access, CodedException error);
    }
}
