/*
 * Returns a ScriptGroupElement and removes entries by ResultSinkHandle.
 */
namespace SqlNormalization
{
    internal interface ISessionStore
    {
        ScriptGroupElement GetGroup();

        void Remove(ResultSinkHandle handle);
    }
}
