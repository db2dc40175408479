using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Starts error records from a message format and its arguments.
    /// </summary>
    internal static class ExceptionMessageBuilder
    {
        internal static ErrorRecord.Builder W(string format, params object[] args)
        {
            return new ErrorRecord.Builder().WithMessage(format, args);
        }
    }
}
