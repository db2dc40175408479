/*
 * Public visitor that receives column info for each table column, plus a visited call carrying a
 * CodedException and flags.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    public interface IJoinVisitor
    {
        void AddColumnInfo(MetaInfoReader reader, SqlTable table, SqlColumn column, ColumnInfo columnInfo);

        void OnColumnsVisited(MetaInfoReader reader, SqlTable table, SqlColumn column, CodedException error, bool[] flags);
    }
}
