/*
 * Log writer with info, error, debug and warning methods, plus a Write that takes an int level.
 */
namespace SqlNormalization
{
    internal interface ILogWriter
    {
        void WriteInfo(string message);

        void WriteError(string message);

        void Write(int level, string message);

        void WriteDebug(string message);

        void WriteWarning(string message);
    }
}
