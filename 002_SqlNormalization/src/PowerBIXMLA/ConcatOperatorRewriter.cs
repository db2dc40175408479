using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Replaces chains of the string concatenation operator in select columns with a single
    /// CONCAT(...) call, using ConcatTreeFlattener to do the rewrite.
    /// </summary>
    internal sealed class ConcatOperatorRewriter : lcH
    {
        private readonly ConcatTreeFlattener concatRewriter = new ConcatTreeFlattener();

        public ConcatOperatorRewriter(lcH parent, lDT<Exception> errors) : base(parent, errors)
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
                SqlCollection<SqlColumn> columns = query.GetColumns();
                for (int index = 0; index < columns.Size(); index++)
                {
                    SqlColumn column = query.GetColumns().Get(index);
                    SqlColumn rewritten = (SqlColumn) lJm.T(column, null, concatRewriter);
                    // Only changed columns are written back. The list is still reassigned
                    // afterwards so the statement picks up the edits.
                    if (column != rewritten)
                    {
                        columns.Set(index, rewritten);
                    }
                }
                query.SetColumns(columns);
            }
        }
    }
}
