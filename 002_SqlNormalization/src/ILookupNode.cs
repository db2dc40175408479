/*
 * Lookup tree node with named children and a search by key and index.
 */
namespace SqlNormalization
{
    internal interface ILookupNode
    {
        ILookupNode GetChild(string name);

        LookupResult Find(string key, int index);
    }
}
