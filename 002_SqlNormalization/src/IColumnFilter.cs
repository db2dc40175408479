/*
 * Boolean accept test over a ColumnInfo, a MetaInfoReader and a DataConnection.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IColumnFilter
    {
        bool Accept(ColumnInfo column, MetaInfoReader reader, DataConnection connection);
    }
}
