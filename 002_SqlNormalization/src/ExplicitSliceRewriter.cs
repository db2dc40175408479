/*
 * Slices a query's columns by explicit named groups supplied through a TableValuesQueryStatement.
 * ReadParameters stores the groups and the target table. BuildSlices turns each group into the
 * matching select columns of that table and then sweeps every unclaimed column into one final
 * group, so SliceQueryRewriter gets gap-free aliases for all slices.
 */
using System;
using System.Windows.Forms;
using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization
{
    internal sealed class ExplicitSliceRewriter : SliceQueryRewriter
    {
        public ExplicitSliceRewriter(IStatementContext context, IFunctionResolver resolver, SqlQueryAnalyzer analyzer) : base(context, resolver, analyzer)
        {
        }

        /// <summary>
        /// Other statement types leave the fields as they were, so a fresh instance fails the check
        /// below. Empty groups or a missing table also raise the error.
        /// </summary>
        protected override void ReadParameters(NumberedQueryStatement statement)
        {
            if (statement is TableValuesQueryStatement)
            {
                TableValuesQueryStatement values = (TableValuesQueryStatement)statement;
                this.columnGroups = values.GetValues();
                this.table = values.GetTable();
            }
            if (this.columnGroups == null || this.columnGroups.Length == 0 || this.table == null)
            {
                throw DriverErrors.CreateFromRecord(new ErrorRecord("Incorrect slicing parameters."));
            }
        }

        protected override void BuildSlices(SqlSelectStatement select, ItemCollection<SqlCollection<SqlColumn>> groups, ItemCollection<string> aliases)
        {
            var collection = select.GetColumns();
            var hashSet = new System.Collections.Generic.HashSet<SqlColumn>();
            // A null group throws. Matching ignores case for both the column name and the table
            // alias, and columns without a table are never matched.
            foreach (string[] array in this.columnGroups)
            {
                if (array == null)
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord("Incorrect slicing parameters."));
                }
                var collection2 = new SqlCollection<SqlColumn>();
                foreach (SqlColumn sqlColumn in collection)
                {
                    if (sqlColumn.GetTable() == null)
                    {
                        continue;
                    }
                    string[] array2 = array;
                    for (int j = 0; j < array2.Length; j++)
                    {
                        string columnName = array2[j];
                        if (StringComparisons.EqualsIgnoreCase(sqlColumn.GetColumnName(), columnName) && StringComparisons.EqualsIgnoreCase(sqlColumn.GetTable().GetAlias(), this.table.GetAlias()))
                        {
                            hashSet.Add(sqlColumn);
                            collection2.Add(sqlColumn);
                        }
                    }
                }
                // Groups that match nothing are dropped, and the alias index is taken from the
                // group count, so aliases run 0, 1, 2 without gaps.
                if (!collection2.IsEmpty())
                {
                    groups.Add(collection2);
                    string alias = this.GetSliceAlias(groups.GetCount() - 1);
                    aliases.Add(alias);
                }
            }
            // Leftover columns form the last group: select a, b, c with groups [a] and [b] yields
            // {a}, {b}, {c}. When every column was claimed, no extra group is added.
            if (hashSet.Count != collection.Size())
            {
                var collection3 = new SqlCollection<SqlColumn>();
                foreach (SqlColumn item in collection)
                {
                    if (!hashSet.Contains(item))
                    {
                        collection3.Add(item);
                    }
                }
                groups.Add(collection3);
                string alias = this.GetSliceAlias(groups.GetCount() - 1);
                aliases.Add(alias);
            }
        }

        private string[][] columnGroups;

        private SqlTable table;
    }
}
