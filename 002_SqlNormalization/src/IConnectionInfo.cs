/*
 * Public contract for connection properties: the full KeyedMap, the name list, a connection
 * string, the provider name, single-property lookups and Reset.
 */
namespace SqlNormalization
{
    public interface IConnectionInfo
    {
        KeyedMap<string, string> GetProperties();

        ItemCollection<string> GetPropertyNames();

        string GetConnectionString(bool includeAll);

        string GetProviderName();

        /// <summary>
        /// There are two GetProperty overloads: this one takes a required flag, and the one below
        /// takes a default value string.
        /// </summary>
        string GetProperty(string name, bool required);

        bool HasProperty(string name);

        string GetProperty(string name, string defaultValue);

        void Reset();
    }
}
