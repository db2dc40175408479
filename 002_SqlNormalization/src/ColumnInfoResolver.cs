/*
 * Resolves a column's metadata by position. The column's index in the column collection picks the
 * entry at the same index of the parallel info array, so both must be in the same order.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{

    class ColumnInfoResolver : ColumnResolver
    {
        private ColumnInfo[] columnInfos;
        private SqlCollection<SqlColumn> columns;
        public ColumnInfoResolver(
            SqlCollection<SqlColumn> sqlColumns, ColumnInfo[] infos)
        {
            columns = sqlColumns;
            columnInfos = infos;
        }
        public override ColumnInfo FindColumnInfo(SqlTable table, SqlColumn column)
        {
            // The table argument plays no part, and a column that is not in the collection yields
            // null.
            int index = columns.IndexOf(column);
            if (index > -1)
            {
                return columnInfos[index];
            }
            return null;
        }
    }
}
