using System;
using EvdeFen.Sql;

/// <summary>
/// NestedQueryFlattener merges nested queries into their outer query.
/// </summary>
namespace SqlNormalization
{
	internal sealed class NestedQueryFlattener : StatementHandler
	{
        public NestedQueryFlattener(StatementHandler parent, ItemCollection<System.Exception> errors) : base(parent, errors)
		{
		}

		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
		{
			// Normalize query statement.
			if (statement is SqlQueryStatement)
			{
				// Normalize SqlSelectUnionStatement.
				if (statement is SqlSelectUnionStatement)
				{
				    Handle(((SqlSelectUnionStatement) statement).GetLeft(), metadata, scope);
				    Handle(((SqlSelectUnionStatement) statement).GetRight(), metadata, scope);
				}
				else
				{
				    var query = (SqlQueryStatement) statement;
                    var modifier = new MetadataModifier(this, this.Errors, metadata, scope);
					modifier.ModifySafely(query);

                    var table = query.GetTable();
					if (table == null || !(table.GetPivot() == null))
					{
						// Do nothing when no table or pivot table exists.
                        return;
					}

                    // Collects all the outer clauses into one state object. Each merge updates
                    // that object, and the query is written back from it only once at the end. The
                    // collections are shared references, so Set and Add calls change the query's
                    // own lists.
                    var state = SelectState.Capture((SqlSelectStatement)query);
					// Normalize at the FROM clause.
					if (table.IsNestedQueryTable())
                    {
						// Normalize nested query.
						ValidateNormalization(query, table.GetJoin(), table.GetQuery(), table.GetCrossApply());

						// Add dummy query table to nested query to avoid NPE (Ex: SELECT 1 FROM (SELECT 1) T1).
						if (table.GetQuery().GetTable() == null)
                        {
                            // The placeholder table keeps later table lookups non-null for queries
                            // such as SELECT 1 FROM (SELECT 1) T1. Its name is also what
                            // ValidateNormalization checks to detect that there is no real table.
                            table.GetQuery().SetTable(SqlTable.CreateBuilder("NO_TABLE_QUERY_TABLE").Build());
						}

						// Normalize the outer query with the nested query.
                        var normalTable = this.MergeNestedQuery(state, table.GetQuery(), table.GetAlias());

						// Move joins to the outer query table.
						if (table.HasJoin())
                        {
                            // The qualifier is built from the nested query before merging, so join
                            // conditions that refer to the old alias are rewritten to its inner
                            // columns.
                            var qualifier = new TableColumnQualifier(SqlTable.CreateNestedQueryBuilder(table.GetQuery()).SetAlias(table.GetAlias()).Build());
                            table = NormalizationHelper.AppendJoin(normalTable, table.GetJoin().GetTable(), table.GetJoin().GetJoinType(), table.GetJoin().HasOuter(), table.GetJoin().IsEach(), table.GetJoin().GetCondition());
                            var current = table;
							// Walks the join chain one table at a time, rewriting each condition
							// against the old nested alias. Replacing each join keeps the order of
							// the chain.
							while (current.HasJoin())
							{
                                var join = current.GetJoin();
								var condition = (SqlConditionNode) NormalizationHelper.RewriteExpression(join.GetCondition(), null, qualifier);
								// Create join for rebuild join condition.
                                var rebuiltJoin = new SqlJoin(join.GetJoinType(), join.GetTable(), condition, join.IsEach(), join.HasOuter());
								// Rebuild join condition.
                                table = NormalizationHelper.ReplaceJoin(table, join, rebuiltJoin);
								// Next join.
								current = join.GetTable();
							}
						}
						else
                        {
                            table = normalTable;
						}
					}

                    var joinedTable = table;
					// Process joined tables.
					while (joinedTable.HasJoin())
					{
                        var join = joinedTable.GetJoin();
						// Retrieve nested query table.
						joinedTable = join.GetTable();
						if (!joinedTable.IsNestedQueryTable())
						{
							// Not normalize nested query.
							continue;
						}

						// Do not normalize when the nested query of the joined table is a join query or has criteria.
						if (join.GetTable().GetQuery().IsJoinQuery() || join.GetTable().GetQuery().GetCriteria() != null)
						{
							continue;
						}

						// Do not normalize when nested query of joined table in parent query cannot be normalized.
						try
						{
                            // A nested query in a join that fails validation is skipped rather
                            // than aborting the statement, and the error is recorded. A nested
                            // query in the FROM position that fails validation throws out of
                            // Handle instead.
                            ValidateNormalization(query, join, join.GetTable().GetQuery(), null);
						}
                        catch (System.Exception ex)
						{
                            this.Errors.Add(ex);
                            continue;
						}

						// Move columns, criteria and group by of nested query of joined table in parent query to parent query.
                        var normalTable = this.MergeNestedQuery(state, joinedTable.GetQuery(), join.GetTable().GetAlias());
						
                        var mergedTable = normalTable;
						// Move joins of nested query of joined table in parent query to the normal query table.
						if (joinedTable.HasJoin())
                        {
                            mergedTable = NormalizationHelper.AppendJoin(mergedTable, joinedTable.GetJoin().GetTable(), joinedTable.GetJoin().GetJoinType(), joinedTable.GetJoin().HasOuter(), joinedTable.GetJoin().IsEach(), joinedTable.GetJoin().GetCondition());
						}

						// Normalize the outer query with the nested query.
                        var condition = (SqlConditionNode) NormalizationHelper.RewriteExpression(join.GetCondition(), null, new TableColumnQualifier(SqlTable.CreateNestedQueryBuilder(joinedTable.GetQuery()).SetAlias(joinedTable.GetAlias()).Build()));

						// Create join to rebuild join condition.
                        var rebuiltJoin = new SqlJoin(join.GetJoinType(), mergedTable, condition, join.IsEach(), join.HasOuter());
						// Rebuild join condition.
                        table = NormalizationHelper.ReplaceJoin(table, join, rebuiltJoin);

						// Retrieve normal query table.
						joinedTable = mergedTable;
					}

					// Update normalized from clause and columns, criteria and group by clause.
					query.SetTable(table);
                    // Written back after every merge, including the case where no table was a
                    // nested query. In that case the values are the ones captured originally.
                    query.SetColumns(state.Columns);
                    ((SqlSelectStatement)query).SetHavingClause(state.HavingClause);
                    query.SetCriteria(state.Criteria);
                    query.SetOrderBy(state.OrderBy);

                    ((SqlSelectStatement)query).SetGroupByClause(state.GroupBy, query.GetEachGroupBy());
                    query.SetLimitExpr(state.LimitExpr);
                    query.SetOffsetExpr(state.OffsetExpr);
				}
			}
		}

        /// <summary>
        /// Mutates the state and returns the table that replaces the nested query. The nested query
        /// is assumed to be a select with a non-null table.
        /// </summary>
        private SqlTable MergeNestedQuery(SelectState state, SqlQueryStatement nested, string alias)
		{
			// Check SELECT for non-aggregate columns.
			if (SqlQueryAnalysis.HasNonAggregateColumn(nested.GetColumns()))
			{
				// Move criteria to the having clause.
                state.HavingClause = (SqlConditionNode) NormalizationHelper.CombineConditions(state.HavingClause, state.Criteria);
                state.Criteria = null;
			}

            var count = state.Columns.Size();
            var qualifier = new TableColumnQualifier(SqlTable.CreateNestedQueryBuilder(nested).SetAlias(alias).Build());
			// Normalize columns on FROM clause.
			for (int i = 0; i < count; ++i)
			{
                var column = state.Columns.Get(i);
				// Wildcards, and columns qualified by a different table alias, are left as they
				// are. Only columns that are unqualified or belong to this alias are rewritten.
				if (column is SqlWildcardColumn)
				{
					continue;
				}

				if (column.GetTable() != null && !(StringHelper.IsKeyMatch(column.GetTable().GetAlias(), alias)))
				{
					continue;
				}

                var rewritten = (SqlColumn) NormalizationHelper.RewriteExpression(column, null, qualifier);
				state.Columns.Set(i, rewritten);
			}

            var aliasQualifier = new ColumnAliasQualifier(SqlTable.CreateNestedQueryBuilder(nested).SetAlias(alias).Build());
			// Normalize criteria on FROM clause.
            state.Criteria = (SqlConditionNode) NormalizationHelper.RewriteExpression(state.Criteria, null, qualifier);
            // Outer references are resolved with the column qualifier, while the nested WHERE is
            // resolved with the alias qualifier. The two results are then ANDed or combined
            // together.
            state.Criteria = (SqlConditionNode) NormalizationHelper.CombineConditions(state.Criteria, NormalizationHelper.RewriteExpression(nested.GetCriteria(), null, aliasQualifier));

			// Normalize having on from clause.
            state.HavingClause = (SqlConditionNode) NormalizationHelper.RewriteExpression(state.HavingClause, null, qualifier);
            state.HavingClause = (SqlConditionNode) NormalizationHelper.CombineConditions(state.HavingClause, ((SqlSelectStatement)nested).GetHavingClause());

			// Normalize order by for columns on FROM clause.
			for (int i = 0; i < state.OrderBy.Size(); i++)
			{
                var orderSpec = state.OrderBy.Get(i);
                var expr = orderSpec.GetExpr();
                var rewritten = (SqlColumn) NormalizationHelper.RewriteExpression(expr, null, qualifier);
				// Add aliases to changed column to maintain alias column names.
				if (rewritten != expr)
				{
					if (rewritten.HasAlias())
					{
                        rewritten = new ColumnRebuilder().SetColumn(rewritten).SetAliasWithFlag(rewritten.GetAlias(), false).BuildColumn();
					}
                    orderSpec = new SqlOrderSpec(rewritten, orderSpec.GetOrder(), orderSpec.IsNullsFirst(), orderSpec.HasNulls());
                    state.OrderBy.Set(i, orderSpec);
				}
			}

			// Normalize order by.
			for (int i = 0; i < nested.GetOrderBy().Size(); ++i)
			{
                var orderSpec = nested.GetOrderBy().Get(i);
                var expr = NormalizationHelper.RewriteExpression(orderSpec.GetExpr(), null, aliasQualifier);
				if (expr != orderSpec.GetExpr())
				{
                    orderSpec = new SqlOrderSpec(expr, orderSpec.GetOrder(), orderSpec.IsNullsFirst(), orderSpec.HasNulls());
				}
				// Nested ORDER BY keys are appended after the outer keys. Validation allows this
				// only when one of the two lists is empty.
				state.OrderBy.Add(orderSpec);
			}

			// Rebuild group by clause.
			for (int i = 0; i < state.GroupBy.Size(); i++)
			{
                var groupExpr = state.GroupBy.Get(i);
                var rewritten = NormalizationHelper.RewriteExpression(groupExpr, null, qualifier);
				if (rewritten == groupExpr)
				{
					continue;
				}

				if (rewritten is SqlColumn && ((SqlColumn) rewritten).HasAlias())
				{
					state.GroupBy.Set(i, new ColumnRebuilder().SetColumn((SqlColumn) rewritten).SetAliasWithFlag(((SqlColumn) rewritten).GetAlias(), false).BuildColumn());
					continue;
				}
				state.GroupBy.Set(i, rewritten);
			}

			foreach (var groupExpr in nested.GetGroupBy())
			{
				// Nested GROUP BY expressions are appended after the rewritten outer ones.
				state.GroupBy.Add(NormalizationHelper.RewriteExpression(groupExpr, null, aliasQualifier));
			}

			// Process LIMIT and OFFSET clause of nested query.
			if (nested.GetLimitExpr() != null)
			{
				// A nested LIMIT or OFFSET replaces the outer one. Validation rejects the case
				// where both queries have one.
				state.LimitExpr = nested.GetLimitExpr();
			}

			if (nested.GetOffsetExpr() != null)
			{
				state.OffsetExpr = nested.GetOffsetExpr();
			}

            SqlTable result;
			// A nested query with joins or cross apply keeps its own table object. Otherwise a
			// copy of its single table is built under the outer alias with its join removed.
			if (nested.GetJoins().Size() > 0 || nested.IsCrossApply())
			{
				result = nested.GetTable();
			}
			else
			{
				result = SqlTable.CreateBuilder(nested.GetTable().GetCatalog(), nested.GetTable().GetSchema(), nested.GetTable().GetName()).SetAlias(alias).SetJoin(null).SetNestedJoin(nested.GetTable().GetNestedJoin()).SetQuery(nested.GetTable().GetQuery()).SetTableValueFunction(nested.GetTable().GetTableValueFunction()).SetCrossApply(nested.GetTable().GetCrossApply()).SetPivot(nested.GetTable().GetPivot()).Build();
			}

			return result;
		}

        private static bool CanMergeColumns(SqlQueryStatement outer, SqlQueryStatement nested, bool outerIsSimple)
		{
            var nestedSelect = (SqlSelectStatement) nested;
			// Check columns.
			var hasSubQueryColumn = false;
            foreach (var column in nestedSelect.GetColumns())
            {
				if (column is SqlSubQueryColumn)
				{
					hasSubQueryColumn = true;
					break;
				}
			}
			// An alias that shadows a bare column name is a problem only when the outer query
			// groups rows.
			var hasAmbiguousGroupBy = HasAmbiguousAlias(nestedSelect.GetColumns()) && outer.GetGroupBy().Size() > 0;
            var hasLimitOrOffset = nestedSelect.GetLimitExpr() != null || nestedSelect.GetOffsetExpr() != null;
            // A nested LIMIT or OFFSET blocks merging when the outer query has joins or is not
            // simple, because it would then apply to a different row set.
            var limitBlocks = hasLimitOrOffset && (outer.IsJoinQuery() || !outerIsSimple);
            // Nested WHERE and HAVING filters can be merged only when the outer query has no
            // joins.
            var filtersAllowed = outer.GetJoins().Size() == 0 || (nestedSelect.GetCriteria() == null && nestedSelect.GetHavingClause() == null);
            return filtersAllowed && !limitBlocks && !hasSubQueryColumn && !hasAmbiguousGroupBy;
		}

        private static bool HasWindowFunction(SqlCollection<SqlColumn> columns)
		{
            foreach (var column in columns)
            {
				if (column is SqlFormulaColumn && ((SqlFormulaColumn)column).GetOverClause() != null)
				{
					return true;
				}
			}
			return false;
		}

        private static void ValidateNormalization(SqlQueryStatement outer, SqlJoin join, SqlQueryStatement nested, SqlCrossApply crossApply)
		{
            var isSelect = nested is SqlSelectStatement;

            // Criteria count as simple when there are none or when they are a single EXISTS
            // condition.
            var hasSimpleCriteria = outer.GetCriteria() == null || outer.GetCriteria() is SqlConditionExists;

            var nestedHasNoJoins = 0 == nested.GetJoins().Size();
            var outerHasNoJoin = !outer.GetTable().HasJoin();
            var joinsSupported = nestedHasNoJoins || outerHasNoJoin;

            // Outer joins are allowed only when the nested columns are all constants. Otherwise
            // the columns would lose their null-extension when moved into the outer query.
            var joinTypeSupported = join == null || (join.GetJoinType() != JoinType.LEFT && join.GetJoinType() != JoinType.RIGHT && join.GetJoinType() != JoinType.FULL) || !SqlQueryAnalysis.HasNonConstantColumn(nested.GetColumns());

            // A query is simple when it has no non-aggregate columns and no GROUP BY. For example,
            // SELECT COUNT(*) FROM t is simple.
            var outerIsSimple = (!SqlQueryAnalysis.HasNonAggregateColumn(outer.GetColumns()) && 0 == outer.GetGroupBy().Size());
            var nestedIsSimple = (!SqlQueryAnalysis.HasNonAggregateColumn(nested.GetColumns()) && 0 == nested.GetGroupBy().Size());

			// Check for window functions.
            var hasNoWindowFunction = !HasWindowFunction(nested.GetColumns());

            var hasWithClause = nested.GetWithClause() != null && nested.GetWithClause().Size() > 0;

            var hasNoCrossApply = crossApply == null;

            // An asterisk nested query is mergeable only as a lone wildcard over one table that
            // has no joins.
            var asteriskSupported = !nested.IsAsteriskQuery() || (nested.IsAsteriskQuery() && !nested.IsJoinQuery() && nested.GetColumns().Size() == 1);

			// Check that the query structures can be merged.
            var structureSupported = false;
			
			// Check single table in nested query.
            var singleTable = true;

			// Process LIMIT or OFFSET clause.
            var hasLimitOrOffset = (outer.GetOffsetExpr() != null || outer.GetLimitExpr() != null) && (nested.GetOffsetExpr() != null || nested.GetLimitExpr() != null);

			// Check as DISTINCT query.
            var isDistinct = nested.IsDistinct();

			// Check using dummy table.
            var hasRealTable = nested.GetTable() != null && !(StringHelper.IsKeyMatch("NO_TABLE_QUERY_TABLE", nested.GetTableName())) || (outerHasNoJoin && outerIsSimple && hasSimpleCriteria);

			if (nested is SqlSelectStatement)
			{
				singleTable = ((SqlSelectStatement) nested).GetTables().Size() <= 1;
			}

			// Two non-simple queries are never merged. A non-simple nested query also needs an
			// outer query with no join and simple criteria.
			if (outerIsSimple && nestedIsSimple)
			{
				structureSupported = true;
			}
			else if (outerIsSimple)
			{
				if (outerHasNoJoin && hasSimpleCriteria)
				{
					structureSupported = true;
				}
			}
			else if (nestedIsSimple)
			{
				structureSupported = true;
			}

			var orderByMergeable = outer.GetOrderBy() == null || outer.GetOrderBy().Size() == 0 || nested.GetOrderBy() == null || nested.GetOrderBy().Size() == 0;
			// Every condition must hold. Any failure throws, so callers must catch the exception
			// to skip the merge.
			var canNormalize = !(nested is SqlSelectUnionStatement) && CanMergeColumns(outer, nested, outerIsSimple) && isSelect && joinsSupported && structureSupported && !hasLimitOrOffset && singleTable && !isDistinct && asteriskSupported && hasRealTable && joinTypeSupported && hasNoWindowFunction && (orderByMergeable) && !hasWithClause && hasNoCrossApply;
			if (!canNormalize)
			{
				throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithCode(0).WithSource(ErrorSource.SQL).WithMessage("Normalization is not supported for the SQL statement '{0}'.", outer.ToString()).WithProperty("exception.code", "Normalization No Support Exception").Build());
			}
		}

        /// <summary>
        /// True when some unaliased plain column has a name equal to an alias in the same select
        /// list. The search also looks inside formulas and conditions.
        /// </summary>
        private static bool HasAmbiguousAlias(SqlCollection<SqlColumn> columns)
		{
			// Retrieve aliases.
			ItemCollection<string> aliases = new ItemCollection<string>();
            foreach (var column in columns)
            {
				if (column.HasAlias())
				{
					aliases.Add(column.GetAlias());
				}
			}
            foreach (var column in columns)
            {
				// Check each SqlColumn for ambiguous alias column.
				if (ContainsAmbiguousAlias(aliases, column))
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Verify that there is an ambiguous alias within the specified column.
		/// </summary>
		/// <param name="aliases">
		///            The list of alias column names </param>
		/// <param name="expr">
		///            The expression </param>
		/// <returns> True if an ambiguous aliased column is found.  False otherwise. </returns>
		private static bool ContainsAmbiguousAlias(ItemCollection<string> aliases, SqlExpression expr)
		{
			// Check SqlFormulaColumn.
			if (expr is SqlFormulaColumn)
			{
                var parameters = ((SqlFormulaColumn) expr).GetParameters();

                foreach (var parameter in parameters)
                {
					if (ContainsAmbiguousAlias(aliases, parameter))
					{
						return true;
					}
				}
			}
			else if (expr is SqlCondition)
			{
                var condition = (SqlCondition) expr;
				// Check left side.
				if (ContainsAmbiguousAlias(aliases, condition.GetLeft()))
				{
					return true;
				}

				// Check right side.
				if (ContainsAmbiguousAlias(aliases, condition.GetRight()))
				{
					return true;
				}
			}
			else if (expr is SqlCriteria)
			{
                var criteria = (SqlCriteria) expr;
				// Check left side.
				if (ContainsAmbiguousAlias(aliases, criteria.GetLeft()))
				{
					return true;
				}

				// Check right side.
				if (ContainsAmbiguousAlias(aliases, criteria.GetRight()))
				{
					return true;
				}
			}
			else if (expr is SqlGeneralColumn)
			{
                var column = (SqlGeneralColumn) expr;

				// If SqlGeneralColumn has an alias,  it's normal.   Continue.
				if (column.HasAlias())
				{
					return false;
				}

				// Search for alias column names that are defined as a general column, but without the table.
                var enumerator = aliases.GetItemEnumerator();
                // The enumerator is disposed by hand so that an early return still releases it.
                try
                {
                    while (enumerator.MoveNext())
                    {
						// Check alias column name with name of SqlGeneralColumn.
						if (StringHelper.IsKeyMatch(enumerator.Current, column.GetColumnName()))
						{
							return true;
						}
                    }
                }
                finally
                {
                    if (enumerator != null)
                    {
                        ((IDisposable)enumerator).Dispose();
                    }
                }
			}

			return false;
		}

		/// <summary>
		/// Holds the clauses of the outer query while it is being normalized.
		/// </summary>
		private sealed class SelectState
		{
			public SqlCollection<SqlColumn> Columns;
			public SqlConditionNode Criteria;
			public SqlConditionNode HavingClause;
			public SqlCollection<SqlExpression> GroupBy;
			public SqlCollection<SqlOrderSpec> OrderBy;
			public SqlExpression LimitExpr;
			public SqlExpression OffsetExpr;

            public static SelectState Capture(SqlSelectStatement select)
			{
                var state = new SelectState();
                state.Columns = select.GetColumns();
                state.GroupBy = select.GetGroupBy();
                state.OrderBy = select.GetOrderBy();
                state.Criteria = select.GetCriteria();
                state.HavingClause = select.GetHavingClause();
                state.LimitExpr = select.GetLimitExpr();
                state.OffsetExpr = select.GetOffsetExpr();
				return state;
			}
		}
	}
}
