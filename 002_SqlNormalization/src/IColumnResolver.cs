/*
 * Builds a SqlColumn collection from a connection, IDataMetadata and a SqlStatement.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IColumnResolver
    {
        SqlCollection<SqlColumn> BuildColumns(ConnectionBase connection, IDataMetadata metadata, SqlStatement statement);
    }
}
