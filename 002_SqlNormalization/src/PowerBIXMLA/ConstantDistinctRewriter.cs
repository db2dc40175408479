using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Replaces SELECT DISTINCT of a single constant column with the same select limited to one
    /// row, since every row would be identical.
    /// </summary>
    internal sealed class ConstantDistinctRewriter : lcH
    {
        public ConstantDistinctRewriter(lcH parent, lDT<Exception> errors) : base(parent, errors)
        {
        }

        public override void dz(SqlStatement query, IDataMetadata metadata)
        {
            if (query is SqlSelectUnionStatement)
            {
                dz(((SqlSelectUnionStatement) query).GetLeft(), metadata);
                dz(((SqlSelectUnionStatement) query).GetRight(), metadata);
            }
            else
            {
                lJE visitor = new lJE(this, I, metadata);
                query.Accept(visitor);
                SqlSelectStatement select = (SqlSelectStatement) query;
                // A select without a FROM table is left unchanged.
                if (select.GetTable() == null)
                {
                    return;
                }
                if (select.IsDistinct() && select.GetColumns().Size() == 1 && select.GetColumns().Get(0) is SqlConstantColumn)
                {
                    select.SetDistinct(false);
                    select.SetLimitExpr(LimitOne);
                }
            }
        }

        private static readonly SqlValueExpression LimitOne = new SqlValueExpression(new SqlValue(SqlValueType.NUMBER, "1"));
    }
}
