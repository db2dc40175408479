/*
 * Read-only configuration contract. Every member is a getter or a test, returning strings, string
 * arrays, a count, an enabled flag or a ByteStream. Several members come in two forms, one with no
 * parameters and one taking a string key.
 */
namespace SqlNormalization
{
    internal interface IConfigReader
    {
        bool IsEnabled();

        bool IsEnabled(string name);

        string GetName();

        string[] GetNames();

        string GetName(string key);

        string GetVersion();

        string[] GetKeys();

        string GetValue(string key);

        string GetPath();

        string GetKind();

        string GetDescription();

        string GetVersion(string key);

        string[] GetValues();

        int GetCount();

        string GetUser();

        string GetLocation();

        string GetFormat();

        /// <summary>
        /// Unlike the other keyed overloads, this GetKeys takes a section name instead of a key.
        /// </summary>
        string[] GetKeys(string section);

        string GetSection();

        ByteStream GetStream();

        string GetPath(string key);

        string[] GetSections();

        string[] GetList(string key);

        string GetDescription(string key);

        string GetOption(string key);

        string[] GetOptions();

        string[] GetDefaults();

        string GetUrl();

        string GetHost();

        string GetBase();
    }
}
