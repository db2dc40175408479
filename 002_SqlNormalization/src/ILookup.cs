/*
 * Adds key, name and value triples, and finds a LookupResult by key and index.
 */
namespace SqlNormalization
{
    internal interface ILookup
    {
        void Add(string key, string name, string value);

        LookupResult Find(string key, int index);
    }
}
