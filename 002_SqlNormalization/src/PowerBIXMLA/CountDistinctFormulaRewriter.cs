using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Rewrites COUNT(DISTINCT x) as a single COUNT_DISTINCT(x) formula and keeps the alias.
    /// </summary>
    internal sealed class CountDistinctFormulaRewriter : lcH
    {
        public CountDistinctFormulaRewriter(lcH parent, lDT<Exception> errors) : base(parent, errors)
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
                if (!lNZ.U(select.GetColumns()))
                {
                    for (int index = 0; index < select.GetColumns().Size(); index++)
                    {
                        SqlColumn column = select.GetColumns().Get(index);
                        if (!(column is SqlFormulaColumn))
                        {
                            continue;
                        }
                        if (!mc.rI("COUNT", column.GetColumnName()))
                        {
                            continue;
                        }
                        SqlFormulaColumn count = (SqlFormulaColumn) column;
                        // Only the first parameter is checked. A COUNT whose argument is not a
                        // DISTINCT formula is left unchanged.
                        SqlExpression argument = count.GetParameters().Get(0);
                        if (!(argument is SqlFormulaColumn))
                        {
                            continue;
                        }
                        SqlFormulaColumn distinct = (SqlFormulaColumn) argument;
                        if (mc.rI("DISTINCT", distinct.GetColumnName()))
                        {
                            SqlFormulaColumn countDistinct = new SqlFormulaColumn("COUNT_DISTINCT", count.GetAlias(), distinct.GetParameters());
                            select.GetColumns().Set(index, countDistinct);
                        }
                    }
                }
            }
        }
    }
}
