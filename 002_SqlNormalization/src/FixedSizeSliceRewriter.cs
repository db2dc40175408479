/*
 * Slices a query's columns into consecutive runs whose length is the statement's arity, which
 * ReadParameters stores before BuildSlices runs.
 */
using System.Windows.Forms;
using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization
{
    internal sealed class FixedSizeSliceRewriter : SliceQueryRewriter
    {
        public FixedSizeSliceRewriter(IStatementContext context, IFunctionResolver resolver, SqlQueryAnalyzer analyzer) : base(context, resolver, analyzer)
        {
        }

        protected override void ReadParameters(NumberedQueryStatement statement)
        {
            this.sliceSize = statement.GetArity();
        }

        protected override void BuildSlices(EvdeFen.Sql.SqlSelectStatement select, ItemCollection<SqlCollection<SqlColumn>> groups, ItemCollection<string> aliases)
        {
            var collection = select.GetColumns();
            var collection2 = new SqlCollection<SqlColumn>();
            groups.Add(collection2);
            string alias = this.GetSliceAlias(0);
            aliases.Add(alias);
            // The first group always exists, and a new group starts after every sliceSize columns
            // but never after the last column, so there is no empty trailing group. Aliases use
            // the index of each slice's first column: 5 columns with size 2 give {0,1}, {2,3}, {4}
            // with suffixes 0, 2 and 4. A size of zero or less never matches, leaving a single
            // group.
            for (int i = 0; i < collection.Size(); i++)
            {
                var sqlColumn = collection.Get(i);
                collection2.Add(sqlColumn);
                if (i + 1 == collection.Size())
                {
                    break;
                }
                if (collection2.Size() == this.sliceSize)
                {
                    collection2 = new SqlCollection<SqlColumn>();
                    groups.Add(collection2);
                    alias = this.GetSliceAlias(i + 1);
                    aliases.Add(alias);
                }
            }
        }

        private int sliceSize;
    }
}
