/*
 * Public visitor with Begin and End, plus notifications for table info, table columns and a
 * visited table.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    public interface ITableVisitor
    {
        void NotifyTable(TableInfo table);

        void NotifyColumns(SqlTable table, ColumnInfo[] columns);

        void Begin();

        void End();

        void NotifyTableVisited(SqlTable table);
    }
}
