/*
 * Qualifies column references that name no table with one fixed table. gb accepts only a
 * SqlGeneralColumn whose table is null, and gD rebuilds that column with the table set by
 * UseTable, keeping any column alias. UseTable returns the same instance, so one instance is
 * reused by setting its table before each rewrite.
 */
using System.Diagnostics.CodeAnalysis;
using EvdeFen.Sql;

namespace SqlNormalization
{
    //Adding the table to column references that have none.
    internal sealed class AliasQualifier : ColumnAliasMapBase //@Ok
    {
        private EvdeFen.Sql.SqlTable table;
        public ColumnAliasMapBase UseTable(EvdeFen.Sql.SqlTable table) //@Ok
        {
            this.table = table;
            return this;
        }

        public bool gb(EvdeFen.Sql.SqlExpression expression, EvdeFen.Sql.SqlExpression parent) //@Ok
        {
            return (expression is EvdeFen.Sql.SqlGeneralColumn && ((EvdeFen.Sql.SqlGeneralColumn)expression).GetTable() == null);
        }

        public EvdeFen.Sql.SqlExpression gD(EvdeFen.Sql.SqlExpression expression, EvdeFen.Sql.SqlExpression parent) //@Ok
        {
            EvdeFen.Sql.SqlGeneralColumn column = (EvdeFen.Sql.SqlGeneralColumn)expression;
            return (column.HasAlias()) ? new ColumnRebuilder().SetColumn(column).SetTable(table).SetAlias(column.GetAlias()).BuildColumn() : new ColumnRebuilder().SetColumn(column).SetTable(table).BuildColumn();
        }
    }
}
