/*
 * Returns the non-key SqlColumns for a connection, a metadata source and a statement.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IColumnSource
    {
        SqlCollection<SqlColumn> GetNonKeyColumns(ConnectionBase connection, IDataMetadata metadata, SqlStatement statement);
    }
}
