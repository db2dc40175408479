/*
 * Session contract exposing an id, a name, an active state, a config reader, a buffer writer and a
 * metadata map. It also holds named values and creates a RowSource for a name and handle.
 */
namespace SqlNormalization
{
    internal interface ISessionState
    {
        string GetId();

        IConfigReader GetConfig();

        IBufferWriter GetWriter();

        IMetadataMap GetMetadata();

        string GetName();

        bool IsActive();

        bool HasValue(string name);

        string GetString(string name);

        object GetValue(string name);

        void SetValue(string name, object value);

        RowSource CreateSource(string name, ResultSinkHandle handle);
    }
}
