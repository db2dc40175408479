/*
 * Resolves a value, or a default, by catalog, schema, table and column.
 */
namespace SqlNormalization
{
    internal interface IValueResolver
    {
        object Resolve(string catalog, string schema, string table, string column);

        object ResolveDefault(string catalog, string schema, string table, string column);
    }
}
