/*
 * Rewrites a single SELECT into several column slices that are joined back together on the tables'
 * key columns. ResolveStatement accepts only a NumberedQueryStatement with one SELECT child, lets
 * the subclass read parameters and split the columns into groups with matching aliases, and
 * returns null when there is just one group. Otherwise each group becomes a cloned, aliased nested
 * query, and these are chained with INNER joins whose conditions equate the key columns each slice
 * exposes, read by an outer SELECT *. BuildOuterColumns both adds missing key columns to a slice
 * and returns the outer references those join conditions compare.
 */
using System;
using System.Windows.Forms;
using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization
{
    internal abstract class SliceQueryRewriter : TableAwareBuilder
    {
        /// <summary>
        /// Supplies the key-column metadata and the filter option that decides whether limits are
        /// pushed into the slices.
        /// </summary>
        private SqlQueryAnalyzer analyzer;

        /// <summary>
        /// Called before BuildSlices, so subclasses can read settings from the numbered statement
        /// first.
        /// </summary>
        protected abstract void ReadParameters(NumberedQueryStatement statement);

        /// <summary>
        /// Must fill both lists in parallel: aliases.ItemAt(j) names the slice built from
        /// groups.ItemAt(j).
        /// </summary>
        protected abstract void BuildSlices(SqlSelectStatement select, ItemCollection<SqlCollection<SqlColumn>> groups, ItemCollection<string> aliases);

        public SliceQueryRewriter(IStatementContext context, IFunctionResolver resolver, SqlQueryAnalyzer analyzer) : base(context, resolver)
        {
            this.analyzer = analyzer;
        }

        protected string GetSliceAlias(int index)
        {
            // NextAlias with the VST_ prefix, followed by the slice index.
            return StatementRewriter.NextAlias("VST_") + index;
        }
        private void CollectKeyColumns(SqlTable table, SqlCollection<SqlColumn> keys)
        {
            // Only plain tables contribute key columns, and any plain table without one aborts the
            // rewrite, since its slices could not be matched back together.
            if (StringComparisons.IsPlainTable(table))
            {
                ColumnInfo[] columns = this.analyzer.GetOptions().GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
                bool found = false;
                foreach (ColumnInfo column in columns)
                {
                    if (column.GetIsKey())
                    {
                        keys.Add(new SqlGeneralColumn(table, column.GetColumnName()));
                        found = true;
                    }
                }
                if (!found)
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord("Primary key not found in '" + table.GetName() + "' in order to calculate a self-join query."));
                }
            }
            // Joined and nested-join tables are walked recursively, so every table in the FROM
            // tree adds its keys in join order.
            if (table.HasJoin())
            {
                CollectKeyColumns(table.GetJoin().GetTable(), keys);
            }
            if (table.IsNestedJoinTable())
            {
                CollectKeyColumns(table.GetNestedJoin(), keys);
            }
        }
        private SqlCollection<SqlColumn> CollectAllKeyColumns(SqlCollection<SqlTable> tables, SqlCollection<SqlColumn> keys)
        {
            foreach (SqlTable sqlTable in tables)
            {
                this.CollectKeyColumns(sqlTable, keys);
            }
            return keys;
        }
        private SqlCollection<SqlColumn> BuildOuterColumns(SqlCollection<SqlColumn> keys, string alias, SqlCollection<SqlColumn> sliceColumns, SqlCollection<SqlColumn> outerColumns, bool first)
        {
            // One alias table per source table, each named with this slice's alias, so the
            // returned columns read as alias.column.
            KeyedMap<SqlTable, SqlTable> dictionary = new KeyedMap<SqlTable, SqlTable>();
            SqlCollection<SqlColumn> collection = new SqlCollection<SqlColumn>();
            foreach (SqlColumn sqlColumn in keys)
            {
                SqlTable table = sqlColumn.GetTable();
                SqlTable sliceTable = dictionary.v(table);
                if (sliceTable == null)
                {
                    sliceTable = SqlTable.CreateBuilder(alias).Build();
                    dictionary.v(table, sliceTable);
                }
                SqlGeneralColumn other = null;
                // A slice column matches a key when the names agree case-insensitively and both
                // tables share an alias or both are null.
                foreach (SqlColumn sqlColumn2 in sliceColumns)
                {
                    if (sqlColumn2 is SqlGeneralColumn)
                    {
                        if (StringComparisons.EqualsIgnoreCase(sqlColumn2.GetColumnName(), sqlColumn.GetColumnName()))
                        {
                            SqlTable table2 = sqlColumn2.GetTable();
                            SqlTable table3 = sqlColumn.GetTable();
                            if (table2 != null && table3 != null && StringComparisons.EqualsIgnoreCase(table2.GetAlias(), table3.GetAlias()))
                            {
                                other = (SqlGeneralColumn)sqlColumn2;
                                break;
                            }
                            if (table2 == null && table3 == null)
                            {
                                other = (SqlGeneralColumn)sqlColumn2;
                                break;
                            }
                        }
                    }
                }
                if (other == null)
                {
                    // A missing key is added to the slice: the first slice keeps the column name
                    // as its alias, while later slices get a fresh VSPK alias that is also
                    // appended to the outer column list.
                    other = new SqlGeneralColumn(table, sqlColumn.GetColumnName(), first ? sqlColumn.GetColumnName() : StatementRewriter.NextAlias("VSPK"));
                    sliceColumns.Add(other);
                    if (!first)
                    {
                        outerColumns.Add(other);
                    }
                }
                // References the key through the slice's alias and the slice column's alias, which
                // is what the join conditions compare.
                SqlGeneralColumn outerColumn = new SqlGeneralColumn(sliceTable, other.GetAlias());
                collection.Add(outerColumn);
            }
            return collection;
        }
        protected override SqlQueryStatement ResolveStatement(IStatementContext context)
        {
            var b = context.GetQuery().GetQuery().GetStatement();
            // Only a numbered statement wrapping exactly one SELECT is rewritten; anything else
            // returns null.
            if (!(b is NumberedQueryStatement)) return null;
            NumberedQueryStatement d = (NumberedQueryStatement)b;
            ItemCollection<SqlQueryStatement> children = d.GetChildren();
            if (children == null || children.GetCount() != 1 || !(children.ItemAt(0) is SqlSelectStatement))
                return null;
            ReadParameters(d);
            SqlSelectStatement select = (SqlSelectStatement)children.ItemAt(0);
            // When the filter is preferred, no limit is pushed into the slices and each clone
            // drops its own limit.
            bool skipLimit = this.analyzer.GetFilter().IsPreferred();
            SqlExpression limit = skipLimit ? null : context.GetLimit(select.GetTable());
            // Kept so the outer query can still apply the original limit when none is pushed down.
            SqlExpression originalLimit = select.GetLimitExpr();
            ItemCollection<SqlCollection<SqlColumn>> groups = new ItemCollection<SqlCollection<SqlColumn>>();
            ItemCollection<string> aliases = new ItemCollection<string>();
            this.BuildSlices(select, groups, aliases);
            // A single group needs no self-join, so the rewrite is declined with a verbose log
            // entry.
            if (groups.GetCount() == 1)
            {
                IStatementLogger logger = ExecModel.GetTracer((IDataStatement)context);
                logger.LogOperation("Slicing is not required", LogLevel.Verbose);
                return null;
            }
            // Keys are collected once and reused for every slice, so each BuildOuterColumns call
            // returns them in the same order and count.
            SqlCollection<SqlColumn> keyColumns = this.CollectAllKeyColumns(select.GetTables(), new SqlCollection<SqlColumn>());
            SqlTable joinedTable = null;
            SqlCollection<SqlColumn> previousKeys = null;
            SqlSelectStatement outerSelect = new SqlSelectStatement(select.GetDialectProcessor());
            SqlCollection<SqlColumn> outerColumns = new SqlCollection<SqlColumn>();
            // The outer query selects * from the joined chain; later slices may append their VSPK
            // key columns to its column list.
            outerColumns.Add(new SqlWildcardColumn());
            outerSelect.SetColumns(outerColumns);
            AliasedSelectStatement outer = new AliasedSelectStatement(outerSelect, false, 0);
            bool last = true;
            // Groups are processed from last to first, and the first one kept becomes the base of
            // the join chain.
            for (int j = groups.GetCount() - 1; j >= 0; j--)
            {
                SqlCollection<SqlColumn> group = groups.ItemAt(j);
                bool differs = false;
                // A group is skipped only when each of its columns matches each key column by
                // table and column name, which holds for an empty group or when there are no keys.
                for (int l = 0; l < keyColumns.Size() && !differs; l++)
                {
                    SqlColumn sqlColumn = keyColumns.Get(l);
                    foreach (SqlColumn sqlColumn2 in group)
                    {
                        if (!StringComparisons.EqualsIgnoreCase(sqlColumn2.GetTableName(), sqlColumn.GetTableName()) || !StringComparisons.EqualsIgnoreCase(sqlColumn2.GetColumnName(), sqlColumn.GetColumnName()))
                        {
                            differs = true;
                            break;
                        }
                    }
                }
                if (differs)
                {
                    string alias = aliases.ItemAt(j);
                    // Each slice is built from its own clone of the original select, then narrowed
                    // to the group's columns.
                    SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)select.Clone();
                    if (skipLimit)
                    {
                        sqlSelectStatement.SetLimitExpr(null);
                    }
                    sqlSelectStatement = new AliasedSelectStatement(sqlSelectStatement, false, 0);
                    sqlSelectStatement.SetColumns(group);
                    if (limit != null)
                    {
                        // With a limit, the slice is wrapped in a NESTED_QUERY select that carries
                        // it.
                        sqlSelectStatement = StatementRewriter.WrapInNestedSelect(sqlSelectStatement, "NESTED_QUERY", limit);
                    }
                    if (last)
                    {
                        previousKeys = this.BuildOuterColumns(keyColumns, alias, group, outer.GetColumns(), true);
                        joinedTable = SqlTable.CreateNestedQueryBuilder(sqlSelectStatement).SetAlias(alias).Build();
                        last = false;
                    }
                    else
                    {
                        SqlCollection<SqlColumn> currentKeys = this.BuildOuterColumns(keyColumns, alias, group, outer.GetColumns(), false);
                        SqlConditionNode join_criteria_condition = null;
                        // Keys are paired by index, which holds because both lists follow
                        // keyColumns' order; with keys K1 and K2 the condition is cur.K2 = prev.K2
                        // AND cur.K1 = prev.K1.
                        for (int index2 = 0; index2 < previousKeys.Size(); index2++)
                        {
                            SqlColumn previousKey = previousKeys.Get(index2);
                            SqlColumn currentKey = currentKeys.Get(index2);
                            SqlCriteria criteria = new SqlCriteria(currentKey, ComparisonType.EQUAL, previousKey);
                            if (index2 == 0)
                            {
                                join_criteria_condition = criteria;
                                // A single key ends the loop after its one criterion.
                                if (previousKeys.Size() == 1)
                                {
                                    break;
                                }
                            }
                            else
                            {
                                join_criteria_condition = new SqlCondition(criteria, SqlLogicalOperator.And, join_criteria_condition);
                            }
                        }
                        SqlJoin sqlJoin = new SqlJoin(JoinType.INNER, joinedTable, join_criteria_condition);
                        // The new table wraps this slice under its alias and INNER-joins the chain
                        // built so far, then becomes the chain.
                        joinedTable = SqlTable.CreateBuilder((string)null, (string)null, "NESTED_QUERY").SetAlias(alias).SetJoin(sqlJoin).SetNestedJoin(null).SetQuery(sqlSelectStatement).SetTableValueFunction(null).SetCrossApply(null).SetPivot(null).Build();
                        // The next slice joins against this slice's key references.
                        previousKeys = currentKeys;
                    }
                }
            }
            outer.SetTable(joinedTable);
            // The outer statement gets a clone of the pushed-down limit, or failing that a clone
            // of the original SELECT's limit.
            if (limit != null)
                outer.SetLimitExpr((SqlExpression)limit.Clone());
            else if (originalLimit != null)
                outer.SetLimitExpr((SqlExpression)originalLimit.Clone());
            return outer;
        }
        protected override MockQueryRunner CreateResult(IDataAccessor accessor, IStatementContext context, bool flag)
        {
            // The caller's flag is ignored; false is always passed to the base.
            return base.CreateResult(accessor, context, false);
        }
        protected override void PrepareStatement(IStatementContext context, ExecutionOptions options)
        {
            // Join aliases are registered only when the options are not preferred and a query with
            // an inner query is present.
            if (!options.IsPreferred() && context.GetQuery() != null && context.GetQuery().GetQuery() != null)
            {
                SqlQueryStatement statement = context.GetQuery().GetQuery().GetSelect();
                if (statement is AliasedSelectStatement)
                {
                    foreach (SqlJoin sqlJoin in statement.GetJoins())
                    {
                        ((AliasedSelectStatement)statement).RegisterAlias(sqlJoin.GetTable());
                    }
                }
            }
        }
    }
}
