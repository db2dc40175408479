/*
 * Callback type that receives a ResultSinkHandle and returns nothing.
 */
namespace SqlNormalization
{
    internal delegate void FileAction(ResultSinkHandle handle);
}
