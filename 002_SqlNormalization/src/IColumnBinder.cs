/*
 * Maps a ColumnInfo on a DataConnection, with an IPropertyBag, to a ByteStream.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IColumnBinder
    {
        ByteStream MapColumn(DataConnection connection, ColumnInfo column, IPropertyBag properties);
    }
}
