namespace EvdeFen.Sql
{
    public enum LogLevel
    {
        Error = 1
    }

    /// <summary>
    /// A part of the provider that log lines are filed under.
    /// </summary>
    public interface ILogModule
    {
    }

    public interface ILogger
    {
        bool IsEnabled(LogLevel level, ILogModule module);
        void Log(LogLevel level, ILogModule module, string message);
    }
}
