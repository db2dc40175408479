/*
 * Connection-aware reader returning a TableInfo and a ColumnInfo array by catalog, schema and
 * table.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface ISchemaReader : ISupportConnection
    {
        TableInfo GetTable(string catalog, string schema, string table);

        ColumnInfo[] GetColumns(string catalog, string schema, string table);
    }
}
