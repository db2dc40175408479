/*
 * Builds a key string from name and value arrays, and exposes a key.
 */
namespace SqlNormalization
{
    internal interface IKeyBuilder
    {
        string Build(string[] names, string[] values);

        string GetKey();
    }
}
