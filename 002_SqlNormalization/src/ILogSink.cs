/*
 * Public settings sink taking a name, a level, a value and a persist flag.
 */
namespace SqlNormalization
{
    public interface ILogSink
    {
        void SaveSettings(string name, int level, string value, bool persist);
    }
}
