/*
 * Returns a string array through GetPropertyTable, with no arguments.
 */
namespace SqlNormalization
{
    internal interface IStringsProvider
    {
        string[] GetPropertyTable();
    }
}
