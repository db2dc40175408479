using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Drops the GROUP BY clause when every item is a constant, or an alias of a constant select
    /// column. Such grouping yields one group, just like having no GROUP BY at all.
    /// </summary>
    internal class ConstantGroupByRemover : lcH
    {
        public ConstantGroupByRemover(lcH parent, lDT<Exception> errors) : base(parent, errors)
        {
        }
        
        public override void dz(SqlStatement query, IDataMetadata metadata)
        {
            if (!(query is SqlQueryStatement))
            {
                return;
            }
            if (query is SqlSelectUnionStatement)
            {
                dz(((SqlSelectUnionStatement) query).GetLeft(), metadata);
                dz(((SqlSelectUnionStatement) query).GetRight(), metadata);
            }
            else
            {
                SqlSelectStatement select = (SqlSelectStatement) query;
                lJE visitor = new lJE(this, I, metadata);
                select.Accept(visitor);
                SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
                if (groupBy == null || groupBy.Size() == 0)
                {
                    return;
                }
                for (int index = 0; index < groupBy.Size(); index++)
                {
                    SqlExpression item = groupBy.Get(index);
                    if (item is SqlConstantColumn)
                    {
                        continue;
                    }
                    if (item is SqlGeneralColumn)
                    {
                        if (IsConstantColumnAlias((SqlGeneralColumn) item, select))
                        {
                            continue;
                        }
                    }
                    // Any item that is not constant keeps the whole clause unchanged.
                    return;
                }
                select.SetGroupByClause(new SqlCollection<SqlExpression>(), false);
            }
        }
        
        /// <summary>
        /// Matches the alias against the select list, then follows nested-query tables down, level
        /// by level, until one level has a constant column with that alias.
        /// </summary>
        private bool IsConstantColumnAlias(SqlGeneralColumn column, SqlQueryStatement query)
        {
            SqlCollection<SqlColumn> columns = query.GetColumns();
            for (int index = 0; index < columns.Size(); index++)
            {
                SqlColumn selected = columns.Get(index);
                if (mc.rI(column.GetAlias(), selected.GetAlias()) && selected is SqlConstantColumn)
                {
                    return true;
                }
            }
            SqlTable table = query.GetTable();
            if (table != null && table.IsNestedQueryTable())
            {
                return IsConstantColumnAlias(column, table.GetQuery());
            }
            return false;
        }
    }
}
