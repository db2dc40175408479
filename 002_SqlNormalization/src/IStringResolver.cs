/*
 * Public localization call that maps a key to text, with a default.
 */
namespace SqlNormalization
{
    public interface IStringResolver
    {
        string Localize(string key, string defaultText);
    }
}
