/*
 * String key-value map with key listing, lookup and assignment.
 */
namespace SqlNormalization
{
    internal interface IMetadataMap
    {
        string[] GetKeys();

        string GetValue(string key);

        void SetValue(string key, string value);
    }
}
