/*
 * Works out which filter, ordering and row-limit text can be pushed down to each source table of a
 * join query. CollectCriteria walks the join conditions once into a ConditionBuilder and creates
 * the CriteriaPropagator whose equality classes FindLimitedJoin, CheckInSubquery and
 * GetEquivalentColumns read, so it has to run before them. BuildPushdown calls ResolveConditions,
 * which turns complete expressions into per-table ConditionSets, may pull an ORDER BY out of the
 * expression list, adds join-derived IS NOT NULL filters, and decides whether the stored limit and
 * offset survive. The per-table sets are then cross-combined into one SQL tail per combination.
 * FindLimitedJoin and the table-clause methods keep one limited table and its row cap, which
 * GetJoinLimit and later BuildConditions calls consult.
 */
namespace SqlNormalization
{
	using System;
	using System.Collections.Generic;
	using EvdeFen.Sql;

	class JoinResolver
	{
		/// <summary>
		/// Per-table condition sets. ResolveConditions clears and refills this map, and
		/// BuildPushdown and IsConditionEmpty read it afterwards, so their results reflect the most
		/// recent resolve.
		/// </summary>
		private KeyedMap<SqlTable, ConditionSet> tableConditions = new KeyedMap<SqlTable, ConditionSet>();
		/// <summary>
		/// Clause text stored per table through SetTableClause. IsLimitedTable only accepts the
		/// limited table while it has an entry here.
		/// </summary>
		private KeyedMap<SqlTable, string> tableClauses = new KeyedMap<SqlTable, string>();
		/// <summary>
		/// Working limit and offset. BuildConditions sets both to -1 when the pushdown cannot be
		/// limited and otherwise restores the constructor values kept in the initial fields.
		/// </summary>
		private int limit;
		private int initialLimit;
		private int offset;
		private int initialOffset;
		private SqlQueryAnalyzer analyzer;
		private IQueryContext context;
		private CriteriaPropagator propagator;
		/// <summary>
		/// Nullability state for join columns. It is built once, on the first call that sees join
		/// expressions, and reused by every later call.
		/// </summary>
		private JoinColumnStates joinColumnStates;
		/// <summary>
		/// Tables whose rows survive every join in the chain. CollectJoinConditions fills it and
		/// BuildSqlCondition receives it.
		/// </summary>
		private HashSet<SqlTable> preservedTables;
		/// <summary>
		/// Table chosen by FindLimitedJoin together with its row cap. ClearLimitedTable resets them
		/// to null and 0.
		/// </summary>
		private SqlTable limitedTable;
		private int tableLimit;
		/// <summary>
		/// Cache of the pushed ORDER BY item indexes read from the statement's context variable. A
		/// null result is not cached, so the variable is read again on the next call.
		/// </summary>
		private HashSet<string> pushedOrderByItems;
		/// <summary>
		/// Collects the per-table criteria built by CollectCriteria. EnsurePropagator hands it to
		/// the CriteriaPropagator.
		/// </summary>
		private global::ConditionBuilder conditionBuilder = new global::ConditionBuilder();
		/// <summary>
		/// Makes CollectCriteria run only once for each resolver.
		/// </summary>
		private bool criteriaCollected = false;

		public JoinResolver(int rowLimit, int rowOffset, IQueryContext queryContext)
		{
			// Each limit value is copied twice, so BuildConditions can put the working values back
			// after an earlier call set them to -1.
			limit = initialLimit = rowLimit;
			offset = initialOffset = rowOffset;
			context = queryContext;
			analyzer = queryContext.GetContext();
		}

		private bool IsEqual(ComparisonType type)
		{
			return type.Equals(ComparisonType.EQUAL);
		}

		private bool IsAnd(SqlLogicalOperator op)
		{
			return op.Equals(SqlLogicalOperator.And);
		}

		/// <summary>
		/// Treats a table without a join as inner-joined. Collections of zero or one table return
		/// true without being scanned.
		/// </summary>
		private bool AreAllInnerJoined(ItemCollection<SqlTable> tables)
		{
			if (tables.GetCount() <= 1)
			{
				return true;
			}
			ItemEnumerator<SqlTable> iterator = tables.GetItemEnumerator();
			try
			{
				SqlTable table;

				while (iterator.MoveNext())
				{
					table = iterator.Current;
					if (table.HasJoin() && table.GetJoin().GetJoinType() != JoinType.INNER)
					{
						return false;
					}
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			return true;
		}

		/// <summary>
		/// Walks the expressions in order and narrows canLimit as it goes. Join expressions need
		/// the limited table. Distinct, partitioned or optional expressions rule a limit out.
		/// Ordering expressions may become a pushed ORDER BY and are then removed from the list.
		/// Complete expressions produce one ConditionSet per table. Example: one table, a partial
		/// result, one complete expression with a WHERE filter whose condition resolves. canLimit
		/// stays true, so the initial limit and offset are restored.
		/// </summary>
		private void BuildConditions(ItemCollection<IExpressionBase> expressions, ItemCollection<SqlTable> tables, SqlTable primaryTable, KeyedMap<SqlTable, ConditionSet> conditions, KeyedMap<SqlTable, string> clauses, ItemCollection<IExpressionBase> remaining, bool strict)
		{
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			// The analyzer is null-checked only here. The complete-expression branch calls it
			// without a check.
			bool partialResult = analyzer != null && analyzer.GetResultInfo() == ResultInfo.Partial;
			bool singleTable = tables.GetCount() == 1;
			bool canLimit = singleTable && (partialResult || IsLimitedTable(tables.ItemAt(0)));
			bool hasMultiple = false;
			// Join conditions are collected before the loop, because the loop removes pushed
			// ordering expressions from the same list.
			ItemCollection<IConditionJoin> joinConditions = this.CollectJoinConditions(expressions);
			for (int i = 0; i < expressions.GetCount(); i++)
			{
				IExpressionBase expression = expressions.ItemAt(i);
				if (expression.HasJoin())
				{
					canLimit = canLimit && IsLimitedTable(tables.ItemAt(0));
				}
				else if (expression.AllowsDistinct() || expression.IsPartitioned() || expression.IsOptional())
				{
					canLimit = false;
				}
				else if (expression.HasOrderSpecs())
				{
					string orderBy = null;
					// Calling GetPushedOrderByItems here reads, and on a hit overwrites, the
					// statement's context variable. Once an earlier complete expression has
					// produced a multi-part condition, ordering is no longer pushed.
					if ((partialResult || GetPushedOrderByItems() != null) && !hasMultiple)
					{
						orderBy = BuildOrderBy(expression, tables, remaining, builder);
						if (orderBy != null)
						{
							// BuildOrderBy returns either real " ORDER BY ..." text or the
							// lower-case marker name. The case-sensitive Contains check lets only
							// the real text become the primary table's clause. Both results still
							// remove the expression.
							if (orderBy.Contains("ORDER BY"))
							{
								clauses.Put(primaryTable, orderBy);
							}
							// Decrementing i keeps the loop on the element that moved into the
							// removed slot.
							expressions.RemoveAt(i--);
						}
					}
					canLimit = canLimit && orderBy != null;
				}
				else if (expression.IsComplete())
				{
					bool hasFilter = analyzer.HasWhereFilter();
					if (!hasFilter)
					{
						canLimit = false;
					}
					bool allInner = AreAllInnerJoined(tables);
					// Equality classes are used only when every table is inner-joined. In other
					// cases conditions are built from each table's own columns alone.
					EqualityClasses equalities = propagator == null || !allInner ? null : propagator.GetEqualities();
					ItemEnumerator<SqlTable> tableIterator = tables.GetItemEnumerator();
					try
					{
						SqlTable table;

						while (tableIterator.MoveNext())
						{
							table = tableIterator.Current;
							RowHashSet subQueries = new RowHashSet();
							ConditionSet condition = this.BuildCondition(expression, table, equalities, subQueries, strict, false);
							if (condition != null)
							{
								condition.Normalize();
								if (condition.HasMultiple())
								{
									hasMultiple = true;
								}
								// A resolved condition is stored only when the query has a WHERE
								// filter. An empty condition is stored in every case. Any other
								// outcome leaves the table without a condition and rules out the
								// limit.
								if (condition.IsResolved())
								{
									if (hasFilter)
									{
										conditions.Put(table, condition);
									}
								}
								else if (condition.IsEmpty())
								{
									conditions.Put(table, condition);
								}
								else
								{
									canLimit = false;
								}
							}
						}
					}
					finally
					{
						tableIterator?.Dispose();
					}
				}
			}
			if (!canLimit)
			{
				limit = offset = -1;
			}
			else
			{
				limit = initialLimit;
				offset = initialOffset;
			}
			// Join-derived IS NOT NULL filters are merged in after the WHERE conditions, so they
			// combine with whatever each table already holds.
			AddNotNullConditions(joinConditions, tables, conditions, builder);
		}

		/// <summary>
		/// Returns the join-condition expressions, or null when there are none. On the first call
		/// that finds some, it walks the statement's join chain from its first table. For each join
		/// it records which tables are still preserved and whether each side's join columns may be
		/// null. An example chain is A LEFT JOIN B INNER JOIN C. It gives preservedTables {A},
		/// because B and C are not added once a LEFT join has been seen.
		/// </summary>
		private ItemCollection<IConditionJoin> CollectJoinConditions(ItemCollection<IExpressionBase> expressions)
		{
			ItemCollection<IConditionJoin> joinConditions = null;
			for (int i = 0; i < expressions.GetCount(); i++)
			{
				IExpressionBase expression = expressions.ItemAt(i);
				if (expression.HasJoin())
				{
					if (joinConditions == null)
					{
						joinConditions = new ItemCollection<IConditionJoin>();
					}
					joinConditions.Add((IConditionJoin) expression);
				}
			}
			if (joinConditions == null)
			{
				return null;
			}
			if (joinColumnStates != null)
			{
				return joinConditions;
			}
			joinColumnStates = new JoinColumnStates();
			preservedTables = new HashSet<SqlTable>();
			SqlTable table = context.GetContext().GetStatement2().GetTable();
			preservedTables.Add(table);
			ItemCollection<SqlTable> previousTables = new ItemCollection<SqlTable>();
			bool leftJoined = false;
			bool fullJoined = false;
			do
			{
				previousTables.Add(table);
				SqlJoin join = table.GetJoin();
				JoinType joinType = join.GetJoinType();
				// A RIGHT or FULL join drops every table preserved so far. After a RIGHT join,
				// with no earlier LEFT or FULL, the right-hand table starts the set again.
				if (joinType == JoinType.RIGHT)
				{
					preservedTables.Clear();
				}
				else if (joinType == JoinType.FULL)
				{
					fullJoined = true;
					preservedTables.Clear();
				}
				else if (joinType == JoinType.LEFT)
				{
					leftJoined = true;
				}
				table = join.GetTable();
				if (!leftJoined && !fullJoined)
				{
					preservedTables.Add(table);
				}
				IConditionJoin joinCondition = null;
				ItemEnumerator<IConditionJoin> joinIterator = joinConditions.GetItemEnumerator();
				try
				{
					IConditionJoin candidate;

					while (joinIterator.MoveNext())
					{
						candidate = (IConditionJoin) joinIterator.Current;
						if (join == candidate.GetJoin())
						{
							joinCondition = candidate;
							break;
						}
					}
				}
				finally
				{
					joinIterator?.Dispose();
				}
				if (joinCondition == null)
				{
					// In a do-while, continue goes to the while test. The table has already
					// advanced, so a join without a matching condition is just skipped.
					continue;
				}
				ItemCollection<IJoinCondition> leftColumns = new ItemCollection<IJoinCondition>();
				ItemCollection<IJoinCondition> rightColumns = new ItemCollection<IJoinCondition>();
				// All previously visited tables count as the left side, so a condition that refers
				// back to any earlier table splits correctly.
				SplitJoinColumns(joinCondition, leftColumns, previousTables, rightColumns, table);
				ItemEnumerator<IJoinCondition> columnIterator = leftColumns.GetItemEnumerator();
				try
				{
					IJoinCondition column;

					while (columnIterator.MoveNext())
					{
						column = columnIterator.Current;
						// Left-side columns are registered as nullable for every join type except
						// INNER and RIGHT. Right-side columns on the next loop use the mirror
						// rule: nullable except for INNER and LEFT. Under FULL both sides are
						// nullable.
						joinColumnStates.Register(column, !joinType.Equals(JoinType.INNER) && !joinType.Equals(JoinType.RIGHT), joinCondition);
					}
				}
				finally
				{
					columnIterator?.Dispose();
				}
				columnIterator = rightColumns.GetItemEnumerator();
				try
				{
					IJoinCondition column;

					while (columnIterator.MoveNext())
					{
						column = columnIterator.Current;
						joinColumnStates.Register(column, !joinType.Equals(JoinType.INNER) && !joinType.Equals(JoinType.LEFT), joinCondition);
					}
				}
				finally
				{
					columnIterator?.Dispose();
				}
			}
			while (table.HasJoin());
			return joinConditions;
		}

		/// <summary>
		/// For each table, finds join columns that belong to it and that every registration marked
		/// non-nullable. When the query has a single table and the column's state came from this
		/// join, it first tries to turn the whole join condition into a condition for that table.
		/// Otherwise, with stats enabled, it builds "expr IS NOT NULL" as an IS_NOT comparison
		/// against a SQL null value and merges it into the table's conditions.
		/// </summary>
		private void AddNotNullConditions(ItemCollection<IConditionJoin> joinConditions, ItemCollection<SqlTable> tables, KeyedMap<SqlTable, ConditionSet> conditions, SqlBuilder builder)
		{
			if (joinConditions == null || joinConditions.GetCount() == 0)
			{
				return;
			}
			if (joinColumnStates.GetCount() == 0)
			{
				return;
			}
			
			SqlTextBuilder text = new SqlTextBuilder();
			ItemEnumerator<SqlTable> tableIterator = tables.GetItemEnumerator();
			try
			{
				SqlTable table;

				while (tableIterator.MoveNext())
				{
					table = tableIterator.Current;
					ConditionSet joinConditionSet = null;
					ItemEnumerator<IConditionJoin> joinIterator = joinConditions.GetItemEnumerator();
					try
					{
						IConditionJoin join;

						while (joinIterator.MoveNext())
						{
							join = joinIterator.Current;
							ItemCollection<IJoinCondition> columns = new ItemCollection<IJoinCondition>();
							// Joins that are not AND-trees of simple comparisons are skipped,
							// together with any columns collected before the walk stopped.
							if (!CollectColumns(join, columns))
							{
								continue;
							}
							ItemEnumerator<IJoinCondition> columnIterator = columns.GetItemEnumerator();
							try
							{
								IJoinCondition column;

								while (columnIterator.MoveNext())
								{
									column = columnIterator.Current;
									if (!joinColumnStates.IsNonNullable(column))
									{
										continue;
									}
									SqlTable columnTable = column.GetTable();
									if (!StringComparisons.EqualsIgnoreCase(table.GetAlias(), columnTable.GetAlias()))
									{
										continue;
									}
									if (tables.GetCount() == 1 && joinColumnStates.IsFromJoin(column, join))
									{
										// Only the first usable join-derived condition per table
										// is kept. Later matching columns are skipped.
										if (joinConditionSet != null)
										{
											continue;
										}
										RowHashSet subQueries = new RowHashSet();
										ConditionSet condition = this.BuildCondition((IExpressionBase) join, table, null, subQueries, false, true);
										if (condition != null)
										{
											condition.Normalize();
											// A usable join condition replaces the IS NOT NULL
											// filter for that column. A condition that is neither
											// resolved nor empty falls through to the IS NOT NULL
											// path.
											if (condition.IsResolved() || condition.IsEmpty())
											{
												joinConditionSet = joinConditionSet == null ? condition : joinConditionSet.Merge(condition, context);
												continue;
											}
										}
									}
									if (!context.GetSelectOptions().IsStatsEnabled())
									{
										continue;
									}
									IJoinCondition nullValue = new DerivedTableBase(new SqlValueExpression(SqlValue.GetNullValueInstance()), null, null);
									nullValue.Evaluate(context);
									// The text builder is reused for each column, so it is
									// truncated first.
									text.SetLength(0);
									text.Append(builder.BuildExpr(column.GetExpression()));
									text.Append(" IS NOT NULL");
									ConditionSet notNullCondition = new ConditionSet(true, text.ToString(), null, CriteriaCondition.CreateJoinCondition(column.GetReference(), nullValue, null, context, ComparisonType.IS_NOT, null), true);
									MergeCondition(table, notNullCondition, conditions);
								}
							}
							finally
							{
								columnIterator?.Dispose();
							}
						}
					}
					finally
					{
						joinIterator?.Dispose();
					}
					MergeCondition(table, joinConditionSet, conditions);
				}
			}
			finally
			{
				tableIterator?.Dispose();
			}
		}

		/// <summary>
		/// ANDs the new condition into the table's existing one through Merge and normalizes the
		/// result. If the merged set is neither resolved nor empty, the table's entry is removed
		/// entirely, which also drops the condition it held before. A null condition changes
		/// nothing.
		/// </summary>
		private void MergeCondition(SqlTable table, ConditionSet condition, KeyedMap<SqlTable, ConditionSet> conditions)
		{
			if (condition == null)
			{
				return;
			}
			ConditionSet merged;
			if (conditions.ContainsKey(table))
			{
				merged = conditions.Get(table).Merge(condition, context);
			}
			else
			{
				merged = condition;
			}
			merged.Normalize();
			if (merged.IsResolved() || merged.IsEmpty())
			{
				conditions.Put(table, merged);
			}
			else
			{
				conditions.Remove(table);
			}
		}

		/// <summary>
		/// Returns true and fills columns when the expression is a tree of AND nodes and plain
		/// comparisons (=, &lt;&gt;, &gt;, &gt;=, &lt;, &lt;=, LIKE). Non-constant column operands
		/// are added. A node of any other logical operator or comparison type, or a non-column
		/// child without children, makes it return false. The list keeps whatever was added before
		/// that point.
		/// </summary>
		private bool CollectColumns(IExpressionBase expression, ItemCollection<IJoinCondition> columns)
		{
			if (expression is ConditionBuilder)
			{
				SqlLogicalOperator op = ((ConditionBuilder) expression).GetOperator();
				if (!op.Equals(SqlLogicalOperator.And))
				{
					return false;
				}
			}
			else if (expression is CriteriaCondition)
			{
				ComparisonType type = ((CriteriaCondition) expression).GetComparisonType();
				if (!type.Equals(ComparisonType.EQUAL) && !type.Equals(ComparisonType.NOT_EQUAL) && !type.Equals(ComparisonType.BIGGER) && !type.Equals(ComparisonType.BIGGER_EQUAL) && !type.Equals(ComparisonType.SMALLER) && !type.Equals(ComparisonType.SMALLER_EQUAL) && !type.Equals(ComparisonType.LIKE))
				{
					return false;
				}
			}
			ItemCollection<IOperand> children = expression.GetChildRows();
			if (children == null)
			{
				return false;
			}
			ItemEnumerator<IOperand> iterator = children.GetItemEnumerator();
			try
			{
				IOperand child;

				while (iterator.MoveNext())
				{
					child = iterator.Current;
					if (child is IJoinCondition)
					{
						if (!child.IsConstant())
						{
							columns.Add((IJoinCondition) child);
						}
					}
					else if (!CollectColumns(child, columns))
					{
						return false;
					}
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			return true;
		}

		/// <summary>
		/// Sorts the non-constant column operands found anywhere under the expression. A column
		/// whose alias matches rightTable goes to rightColumns. One matching any alias in
		/// leftTables goes to leftColumns. Columns matching neither are dropped. Alias comparison
		/// ignores case.
		/// </summary>
		private void SplitJoinColumns(IExpressionBase expression, ItemCollection<IJoinCondition> leftColumns, ItemCollection<SqlTable> leftTables, ItemCollection<IJoinCondition> rightColumns, SqlTable rightTable)
		{
			ItemCollection<IOperand> children = expression.GetChildRows();
			if (children == null)
			{
				return;
			}
			ItemEnumerator<IOperand> iterator = children.GetItemEnumerator();
			try
			{
				IOperand child;
				SqlTable childTable;
				SqlTable leftTable;

				while (iterator.MoveNext())
				{
					child = iterator.Current;
					if (!(child is IJoinCondition))
					{
						SplitJoinColumns(child, leftColumns, leftTables, rightColumns, rightTable);
					}
					else
					{
						if (child.IsConstant())
						{
							continue;
						}
						childTable = ((IJoinCondition) child).GetTable();
						if (StringComparisons.EqualsIgnoreCase(rightTable.GetAlias(), childTable.GetAlias()))
						{
							rightColumns.Add((IJoinCondition) child);
						}
						else
						{
							ItemEnumerator<SqlTable> tableIterator = leftTables.GetItemEnumerator();
							try
							{
								while (tableIterator.MoveNext())
								{
									leftTable = tableIterator.Current;
									if (StringComparisons.EqualsIgnoreCase(leftTable.GetAlias(), childTable.GetAlias()))
									{
										leftColumns.Add((IJoinCondition) child);
										break;
									}
								}
							}
							finally
							{
								tableIterator?.Dispose();
							}
						}
					}
				}
			}
			finally
			{
				iterator?.Dispose();
			}
		}

		private HashSet<string> GetPushedOrderByItems()
		{
			if (pushedOrderByItems != null)
			{
				return pushedOrderByItems;
			}
			// Returns a cached set when one exists. Otherwise the context variable is read as a
			// comma-separated list of key positions.
			string value = context.GetStatementSource().GetContextVariableValue("__partially_pushed_order_by_items__");
			string[] items = StringHelper.Split(value, true, ",");
			HashSet<string> result = null;
			if (items != null && items.Length > 0)
			{
				result = new HashSet<string>();
				for (int i = 0; i < items.Length; i++)
				{
					result.Add(items[i]);
				}

				// The variable is overwritten once its items are read. A later resolver on the
				// same statement source then finds nothing unless the variable is set again.
				context.GetStatementSource().SetContextVariable("__partially_pushed_order_by_items__", "");
			}
			pushedOrderByItems = result;
			return pushedOrderByItems;
		}

		/// <summary>
		/// Appends spec to specs, creating the collection when it is null. With unwrap set, an
		/// order expression that is a formula column with exactly one parameter is replaced by that
		/// parameter, and the sort order and null handling are kept.
		/// </summary>
		private SqlCollection<SqlOrderSpec> AddOrderSpec(bool unwrap, SqlCollection<SqlOrderSpec> specs, SqlOrderSpec spec)
		{
			if (specs == null)
			{
				specs = new SqlCollection<SqlOrderSpec>();
			}
			if (unwrap)
			{
				if ((spec.GetExpr() is SqlFormulaColumn) && (((SqlFormulaColumn) spec.GetExpr()).GetParameters().Size() == 1))
				{
					spec = new SqlOrderSpec(((SqlFormulaColumn) spec.GetExpr()).GetParameters().Get(0), spec.GetOrder(), spec.IsNullsFirst(), spec.HasNulls());
				}
			}
			specs.Add(spec);
			return specs;
		}

		/// <summary>
		/// Returns ORDER BY text for the leading keys that can be pushed, the marker name when
		/// pushed item positions drive the choice, or null. Keys that cannot be pushed, after at
		/// least one that can, are split off. In that case two OrderingClauses, one for the pushed
		/// prefix and one for the rest, are appended to remaining. Nothing is pushed while
		/// remaining already holds expressions.
		/// </summary>
		private string BuildOrderBy(IExpressionBase expression, ItemCollection<SqlTable> tables, ItemCollection<IExpressionBase> remaining, SqlBuilder builder)
		{
			if (!(expression is OrderingClause))
			{
				return null;
			}
			if (remaining.GetCount() > 0)
			{
				return null;
			}
			HashSet<string> pushedItems = GetPushedOrderByItems();
			bool usePushedItems = pushedItems != null;
			if (!analyzer.CanPushOrderBy(true) && !usePushedItems)
			{
				return null;
			}
			ItemCollection<object> orderByElements = GetElements(OperationRank.OrderBy);
			ItemCollection<IOperand> keys = ((OrderingClause) expression).GetKeyList();
			if (keys == null || keys.GetCount() == 0)
			{
				return null;
			}
			SqlCollection<SqlOrderSpec> pushedSpecs = null;
			SqlCollection<SqlOrderSpec> remainingSpecs = null;
			int pushedCount = 0;
			bool pushable = true;
			for (int i = 0; i < keys.GetCount(); i++)
			{
				IOperand key = keys.ItemAt(i);
				SqlOrderSpec spec = ((OrderingClause) expression).FindOrderSpec(key);
				if (spec == null)
				{
					break;
				}
				// pushable only ever goes from true to false, so the pushed specs are always a
				// leading run of the keys. Example with pushed items {"0","1"} and three keys:
				// keys 0 and 1 are pushed and key 2 is kept.
				if (usePushedItems)
				{
					pushable = pushable && pushedItems.Contains(i.ToString());
				}
				else
				{
					// With no pushed item list, the first key must lie on the given tables or
					// nothing is pushed. A key whose spec the analyzer already lists among its
					// ORDER BY elements also stops the pushing.
					pushable = pushable && this.IsOnTables(key, tables);
					if (!pushable)
					{
						if (pushedSpecs == null)
						{
							return null;
						}
						remainingSpecs = this.AddOrderSpec(usePushedItems, remainingSpecs, spec);
						continue;
					}
					if (orderByElements != null)
					{
						ItemEnumerator<object> iterator = orderByElements.GetItemEnumerator();
						try
						{
							object element;

							while (iterator.MoveNext())
							{
								element = iterator.Current;
								if (element == (object) spec)
								{
									pushable = false;
									break;
								}
							}
						}
						finally
						{
							iterator?.Dispose();
						}
					}
				}
				if (pushable)
				{
					pushedSpecs = this.AddOrderSpec(usePushedItems, pushedSpecs, spec);
					pushedCount++;
				}
				else
				{
					remainingSpecs = this.AddOrderSpec(usePushedItems, remainingSpecs, spec);
				}
			}

			if (pushedSpecs == null)
			{
				return null;
			}
			
			IExpressionBase remainingOrdering = null;
			if (remainingSpecs != null)
			{
				SqlCollection<SqlExpression> pushedExpressions = new SqlCollection<SqlExpression>();
				SqlCollectionEnum<SqlOrderSpec> enumerator = pushedSpecs.GetEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						SqlOrderSpec pushedSpec = enumerator.Current;
						pushedExpressions.Add(pushedSpec.GetExpr());
					}
				}
				finally
				{
					if (enumerator != null)
					{
						((IDisposable) enumerator).Dispose();
					}
				}
				OrderingClause pushedOrdering = new OrderingClause(pushedExpressions, null, null);
				// The first pushedCount keys bind to the pushed clause and the rest to the
				// remaining one. This matches the order in which the specs were split.
				for (int i = 0; i < pushedCount; i++)
				{
					pushedOrdering.BindArguments(null, keys.ItemAt(i));
				}
				remainingOrdering = new OrderingClause(null, remainingSpecs, null);
				for (int i = pushedCount; i < keys.GetCount(); i++)
				{
					remainingOrdering.BindArguments(null, keys.ItemAt(i));
				}
				ExecModel.GetTracer((EvdeFen.Sql.IDataStatement) context.GetStatementSource()).Log("ORDER BY will be pushed with partial list : " + SqlBuilder.CreateBuilder().BuildOrderBy(pushedSpecs), LogLevel.Debug);
				remaining.Add(pushedOrdering);
				remaining.Add(remainingOrdering);
			}
			if (usePushedItems)
			{
				return "__partially_pushed_order_by_items__";
			}
			SqlTextBuilder text = new SqlTextBuilder();
			text.Append(" ORDER BY ").Append(builder.BuildOrderBy(pushedSpecs));
			return text.ToString();
		}

		/// <summary>
		/// Turns a condition tree into one ConditionSet for the given table. AND nodes merge both
		/// sides and other operators intersect them. A negation reduces its single child. Any
		/// unsupported node, on any side, makes the whole result null. forJoin picks the analyzer's
		/// Join elements instead of its Where elements for the locality check.
		/// </summary>
		private ConditionSet BuildCondition(IExpressionBase expression, SqlTable table, EqualityClasses equalities, RowHashSet subQueries, bool strict, bool forJoin)
		{
			if (expression is CriteriaCondition)
			{
				// Equivalent columns are tracked only when equality classes are supplied.
				ColumnSortedStore equivalents = equalities == null ? null : new ColumnSortedStore();
				bool local = this.IsLocalTo(expression, table, forJoin ? GetElements(OperationRank.Join) : GetElements(OperationRank.Where), equalities, equivalents, subQueries);
				return ((CriteriaCondition) expression).BuildSqlCondition(analyzer, local, table, equivalents, subQueries, context, strict, preservedTables);
			}
			else if (expression is ConditionBuilder)
			{
				ConditionBuilder node = (ConditionBuilder) expression;
				IExpressionBase left = ((IBinaryExpression) node).GetLeft();
				ConditionSet leftCondition = this.BuildCondition(left, table, equalities, subQueries, strict, forJoin);
				if (leftCondition == null)
				{
					return null;
				}
				IExpressionBase right = node.GetRight();
				ConditionSet rightCondition = this.BuildCondition(right, table, equalities, subQueries, strict, forJoin);
				if (rightCondition == null)
				{
					return null;
				}
				return node.GetOperator() == SqlLogicalOperator.And ? leftCondition.Merge(rightCondition, context) : leftCondition.Intersect(rightCondition);
			}
			else if (expression is NegatedCondition)
			{
				NegatedCondition negated = (NegatedCondition) expression;
				ConditionSet inner = this.BuildCondition((IExpressionBase) negated.GetChildRows().ItemAt(0), table, equalities, subQueries, strict, forJoin);
				if (inner == null)
				{
					return null;
				}
				return inner.Reduce(context);
			}
			return null;
		}

		private ItemCollection<object> GetElements(OperationRank rank)
		{
			return analyzer.GetElements(rank);
		}

		/// <summary>
		/// True when every leaf under the operand is a constant or a column whose alias matches one
		/// of the tables. A non-column, non-constant operand returns false even when all its
		/// children pass.
		/// </summary>
		private bool IsOnTables(IOperand operand, ItemCollection<SqlTable> tables)
		{
			ItemCollection<IOperand> children = operand.GetChildRows();
			if (children != null)
			{
				ItemEnumerator<IOperand> iterator = children.GetItemEnumerator();
				try
				{
					IOperand child;

					while (iterator.MoveNext())
					{
						child = iterator.Current;
						if (!this.IsOnTables(child, tables))
						{
							return false;
						}
					}
				}
				finally
				{
					iterator?.Dispose();
				}
			}
			if (operand.IsConstant())
			{
				return true;
			}
			if (!(operand is IJoinCondition))
			{
				return false;
			}
			IJoinCondition column = (IJoinCondition) operand;
			ItemEnumerator<SqlTable> tableIterator = tables.GetItemEnumerator();
			try
			{
				SqlTable table;

				while (tableIterator.MoveNext())
				{
					table = tableIterator.Current;
					if (StringComparisons.EqualsIgnoreCase(column.GetTable().GetAlias(), table.GetAlias()))
					{
						return true;
					}
				}
			}
			finally
			{
				tableIterator?.Dispose();
			}
			return false;
		}

		/// <summary>
		/// Reports whether the expression can be evaluated from the given table alone. As a side
		/// effect it records scalar subqueries that the analyzer's elements already reference, and
		/// maps foreign columns to equivalent columns of the table found through equalities. A
		/// foreign column with an equivalent still returns false. The mapping in equivalents is
		/// what lets BuildSqlCondition use it.
		/// </summary>
		private bool IsLocalTo(IExpressionBase expression, SqlTable table, ItemCollection<object> elements, EqualityClasses equalities, ColumnSortedStore equivalents, RowHashSet subQueries)
		{
			if (((IComparableValue) expression).IsReferencedBy(elements))
			{
				if (expression is ScalarSubQuery && subQueries != null)
				{
					subQueries.Add(expression);
				}
				else if (equivalents != null)
				{
					// An expression the analyzer already references, other than a recorded scalar
					// subquery, voids every equivalence gathered so far.
					equivalents.Clear();
				}
				return false;
			}
			ItemCollection<IOperand> children = expression.GetChildRows();
			if (children == null)
			{
				if (expression.IsConstant())
				{
					return true;
				}
				else if (!(expression is IJoinCondition))
				{
					if (equivalents != null)
					{
						equivalents.Clear();
					}
					return false;
				}
				IJoinCondition column = (IJoinCondition) expression;
				bool sameTable = StringComparisons.EqualsIgnoreCase(column.GetTable().GetAlias(), table.GetAlias());
				if (sameTable)
				{
					return true;
				}
				else if (equalities == null)
				{
					return false;
				}
				IJoinCondition equivalent = equalities.FindEquivalentColumn(column, table);
				if (equivalent != null)
				{
					equivalents.Put(column, equivalent);
				}
				return false;
			}
			bool local = true;
			ItemEnumerator<IOperand> iterator = children.GetItemEnumerator();
			try
			{
				IOperand child;

				while (iterator.MoveNext())
				{
					child = iterator.Current;
					if (!IsLocalTo(child, table, elements, equalities, equivalents, subQueries))
					{
						// With neither collection to fill, the first non-local child ends the walk
						// early. In other cases all children are visited so their subqueries and
						// equivalents are collected.
						if (equivalents == null && subQueries == null)
						{
							return false;
						}
						local = false;
					}
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			return local;
		}

		/// <summary>
		/// Builds keyed criteria for the table from a comparison or an AND/OR tree. An OR lowers
		/// the kind to Partial, or keeps level when level is already lower. AND keeps the incoming
		/// level. Other expression types give null.
		/// </summary>
		private KeyedSet BuildCriteria(IExpressionBase expression, SqlTable table, ItemCollection<SqlTable> tables, bool hasJoin, bool innerJoin, ConditionKind level, ColumnLookup lookup)
		{
			if (expression is CriteriaCondition)
			{
				return BuildComparisonCriteria((CriteriaCondition) expression, table, tables, hasJoin, innerJoin, level);
			}
			else if (expression is ConditionBuilder)
			{
				ConditionBuilder node = (ConditionBuilder) expression;
				ConditionKind kind = level;
				if (!IsAnd(((ConditionBuilder) expression).GetOperator()))
				{
					kind = ConditionKind.Partial;
					if (((System.Enum) kind).CompareTo((object)level) > 0)
					{
						kind = level;
					}
				}
				IExpressionBase left = ((IBinaryExpression) node).GetLeft();
				KeyedSet leftCriteria = BuildCriteria(left, table, tables, hasJoin, innerJoin, kind, lookup);
				IExpressionBase right = node.GetRight();
				KeyedSet rightCriteria = BuildCriteria(right, table, tables, hasJoin, innerJoin, kind, lookup);
				return node.GetOperator() == SqlLogicalOperator.And ? global::ConditionBuilder.CombineAnd(leftCriteria, rightCriteria, kind, lookup) : global::ConditionBuilder.CombineOr(leftCriteria, rightCriteria, kind, lookup);
			}
			return null;
		}

		/// <summary>
		/// Builds criteria that link one column of the table to columns of already visited tables.
		/// The comparison must have only column operands, none of them an outer reference. It must
		/// have at least one column of this table and at least one operand of other tables.
		/// Otherwise it returns null. When several operands belong to this table, the last one is
		/// used.
		/// </summary>
		private KeyedSet BuildComparisonCriteria(CriteriaCondition comparison, SqlTable table, ItemCollection<SqlTable> tables, bool hasJoin, bool innerJoin, ConditionKind level)
		{
			TermGroup terms = null;
			IJoinCondition tableColumn = null;
			ConditionKind kind;
			// Subquery comparisons get kind None, equality keeps level, and every other comparison
			// type is capped at Partial.
			if (comparison.IsSubqueryComparison())
			{
				kind = ConditionKind.None;
			}
			else if (IsEqual(comparison.GetComparisonType()))
			{
				kind = level;
			}
			else
			{
				kind = ConditionKind.Partial;
				if (((System.Enum) kind).CompareTo((object)level) > 0)
				{
					kind = level;
				}
			}
			ItemEnumerator<IOperand> iterator = comparison.GetChildRows().GetItemEnumerator();
			try
			{
				IOperand operand;

				while (iterator.MoveNext())
				{
					operand = iterator.Current;
					if (!(operand is IJoinCondition))
					{
						return null;
					}
					else if (operand.IsOuterReference())
					{
						return null;
					}
					else if (StringComparisons.EqualsIgnoreCase(((ISubQuery) operand).GetTable().GetAlias(), table.GetAlias()))
					{
						tableColumn = (IJoinCondition) operand;
					}
					else if (!ReferencesOnly(operand, tables))
					{
						return null;
					}
					else
					{
						// Under a non-inner join a Partial term drops to None, unless the operand
						// is a constant and the comparison has its strategy applied.
						if (kind == ConditionKind.Partial && hasJoin && !innerJoin && !(operand.IsConstant() && comparison.IsStrategyApplied()))
						{
							kind = ConditionKind.None;
						}
						if (terms == null)
						{
							terms = new TermGroup();
						}
						terms.Add(new KeyMatch(new MasterKey((IJoinCondition) operand, context.GetEventSink()), comparison.GetComparisonType(), kind));
					}
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			if (tableColumn == null || terms == null)
			{
				return null;
			}
			MasterKey key = new MasterKey(tableColumn, context.GetEventSink());
			ConditionTree tree = new ConditionTree(key, terms);
			return new KeyedSet(key, tree, context);
		}

		/// <summary>
		/// True when every leaf under the expression is a constant or a column whose alias matches
		/// one of the tables. A leaf that is neither returns false. An expression whose children
		/// pass needs no further check on itself.
		/// </summary>
		private bool ReferencesOnly(IExpressionBase expression, ItemCollection<SqlTable> tables)
		{
			ItemCollection<IOperand> children = expression.GetChildRows();
			if (children == null || children.GetCount() == 0)
			{
				if (expression.IsConstant())
				{
					return true;
				}
				else if (!(expression is ISubQuery))
				{
					return false;
				}
				SqlTable expressionTable = ((ISubQuery) expression).GetTable();
				ItemEnumerator<SqlTable> tableIterator = tables.GetItemEnumerator();
				try
				{
					SqlTable table;

					while (tableIterator.MoveNext())
					{
						table = tableIterator.Current;
						if (StringComparisons.EqualsIgnoreCase(expressionTable.GetAlias(), table.GetAlias()))
						{
							return true;
						}
					}
				}
				finally
				{
					tableIterator?.Dispose();
				}
				return false;
			}
			else
			{
				ItemEnumerator<IOperand> iterator = children.GetItemEnumerator();
				try
				{
					IOperand child;

					while (iterator.MoveNext())
					{
						child = iterator.Current;
						if (!ReferencesOnly(child, tables))
						{
							return false;
						}
					}
				}
				finally
				{
					iterator?.Dispose();
				}
				return true;
			}
		}

		/// <summary>
		/// Adds the join's criteria for one table, then marks the table as visited. Because
		/// visitedTables is passed as the set other operands may refer to, each table's criteria
		/// can refer only to tables visited before it. For a nested join table, the nested table is
		/// handled first, then the table it joins to.
		/// </summary>
		private void AddTableCriteria(IConditionJoin join, SqlTable table, ItemCollection<SqlTable> visitedTables, bool hasJoin, bool innerJoin, ColumnLookup lookup)
		{
			if (table.IsNestedJoinTable())
			{
				table = table.GetNestedJoin();
				AddTableCriteria(join, table, visitedTables, hasJoin, innerJoin, lookup);
				table = table.GetJoin().GetTable();
			}
			KeyedSet criteria = BuildCriteria(join, table, visitedTables, hasJoin, innerJoin, ConditionKind.Full, lookup);
			conditionBuilder.AddCriteria(table, criteria, lookup);
			visitedTables.Add(table);
		}

		/// <summary>
		/// Runs once per resolver. For each complete, non-optional join-condition expression that
		/// is not partitioned and has no order specs, it adds criteria for every table. It then
		/// creates the propagator from the collected conditions.
		/// </summary>
		public void CollectCriteria(ItemCollection<IExpressionBase> expressions, ItemCollection<SqlTable> tables, ColumnLookup lookup)
		{
			if (criteriaCollected)
			{
				return;
			}
			ItemEnumerator<IExpressionBase> iterator = expressions.GetItemEnumerator();
			try
			{
				IExpressionBase expression;
				IConditionJoin joinCondition;
				SqlJoin join;
				bool hasJoin;
				bool innerJoin;
				ItemCollection<SqlTable> visitedTables;

				while (iterator.MoveNext())
				{
					expression = iterator.Current;
					if (expression.IsPartitioned() || expression.HasOrderSpecs())
					{
						continue;
					}
					else if (!expression.IsComplete() || expression.IsOptional())
					{
						continue;
					}
					else if (!(expression is IConditionJoin))
					{
						continue;
					}
					joinCondition = (IConditionJoin) expression;
					join = joinCondition.GetJoin();
					hasJoin = join != null;
					// innerJoin is false when the expression has no join.
					innerJoin = hasJoin && join.GetJoinType().Equals(JoinType.INNER);
					visitedTables = new ItemCollection<SqlTable>();
					ItemEnumerator<SqlTable> tableIterator = tables.GetItemEnumerator();
					try
					{
						SqlTable table;

						while (tableIterator.MoveNext())
						{
							table = tableIterator.Current;
							AddTableCriteria(joinCondition, table, visitedTables, hasJoin, innerJoin, lookup);
						}
					}
					finally
					{
						tableIterator?.Dispose();
					}
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			this.EnsurePropagator(tables, lookup);
			criteriaCollected = true;
		}

		/// <summary>
		/// The propagator is built once, from the tables and lookup of the first call. Later calls
		/// keep it.
		/// </summary>
		private void EnsurePropagator(ItemCollection<SqlTable> tables, ColumnLookup lookup)
		{
			if (propagator != null)
			{
				return;
			}
			propagator = new CriteriaPropagator(tables, conditionBuilder, lookup, ExecModel.GetTracer((EvdeFen.Sql.IDataStatement) context.GetStatementSource()));
		}

		/// <summary>
		/// Reads the propagator without a null check, so CollectCriteria must have run first.
		/// </summary>
		public ItemCollection<IJoinCondition> GetEquivalentColumns(ItemCollection<SqlTable> tables)
		{
			return propagator.GetEqualities().GetColumnsForTables(tables);
		}

		public KeyedSet GetCriteria(SqlTable table, int index, ColumnLookup lookup)
		{
			return conditionBuilder.GetCriteria(table, index, ConditionKind.Full, lookup);
		}

		/// <summary>
		/// Pairs every item of first with every item of second and lets CombineInto append the
		/// results. Two items and three items give six calls, in first-major order.
		/// </summary>
		private ItemCollection<ConditionItem> CrossCombine(ItemCollection<ConditionItem> first, ItemCollection<ConditionItem> second)
		{
			ItemCollection<ConditionItem> combined = new ItemCollection<ConditionItem>();
			ItemEnumerator<ConditionItem> firstIterator = first.GetItemEnumerator();
			try
			{
				ConditionItem firstItem;

				while (firstIterator.MoveNext())
				{
					firstItem = firstIterator.Current;
					ItemEnumerator<ConditionItem> secondIterator = second.GetItemEnumerator();
					try
					{
						ConditionItem secondItem;

						while (secondIterator.MoveNext())
						{
							secondItem = secondIterator.Current;
							firstItem.CombineInto(secondItem, combined, context);
						}
					}
					finally
					{
						secondIterator?.Dispose();
					}
				}
			}
			finally
			{
				firstIterator?.Dispose();
			}
			return combined;
		}

		/// <summary>
		/// Clears the per-table conditions before rebuilding them, and returns the clause map. The
		/// only entry it can hold is the ORDER BY text keyed by primaryTable. The call also resets
		/// the working limit and offset.
		/// </summary>
		public KeyedMap<SqlTable, string> ResolveConditions(ItemCollection<IExpressionBase> expressions, ItemCollection<SqlTable> tables, SqlTable primaryTable, ItemCollection<IExpressionBase> remaining, bool strict)
		{
			tableConditions.Clear();
			KeyedMap<SqlTable, string> clauses = new KeyedMap<SqlTable, string>();
			BuildConditions(expressions, tables, primaryTable, tableConditions, clauses, remaining, strict);
			return clauses;
		}

		/// <summary>
		/// Builds one SQL tail (WHERE, ORDER BY, LIMIT, OFFSET) per cross-combined condition item,
		/// or a single tail when there are no items. The result flag is set when any table's
		/// condition carries its flag.
		/// </summary>
		public PushdownResult BuildPushdown(ItemCollection<IExpressionBase> expressions, ItemCollection<SqlTable> tables, SqlTable primaryTable, ItemCollection<IExpressionBase> remaining, string extraCriteria, bool strict)
		{
			KeyedMap<SqlTable, string> clauses = ResolveConditions(expressions, tables, primaryTable, remaining, strict);
			ItemCollection<ConditionItem> items = new ItemCollection<ConditionItem>();
			bool flagged = false;
			ItemEnumerator<SqlTable> iterator = tables.GetItemEnumerator();
			try
			{
				SqlTable table;
				ConditionSet condition;
				ItemCollection<ConditionItem> tableItems;

				while (iterator.MoveNext())
				{
					table = iterator.Current;
					condition = tableConditions.ContainsKey(table) ? tableConditions.Get(table) : null;
					if (condition == null)
					{
						continue;
					}
					else if (condition.GetFlag())
					{
						flagged = true;
					}
					// In strict mode, an empty condition on any table means no query needs to run.
					// The result then holds no clauses and offset -1.
					if (strict && condition.IsEmpty())
					{
						return new PushdownResult(new string[0], flagged, -1);
					}
					tableItems = condition.GetItems();
					// Tables are folded in turn, so each final item combines one item from every
					// table that has a condition.
					items = items.GetCount() > 0 ? CrossCombine(items, tableItems) : tableItems;
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			string[] results = new string[items.GetCount() > 0 ? items.GetCount() : 1];
			bool canPushLimit = analyzer.CanPushLimit(offset);
			// The offset is pushed only when a single query is produced. With several queries the
			// limit is widened instead. Example: limit 10, offset 5, offset pushable gives LIMIT
			// 10 OFFSET 5; offset not pushable gives LIMIT 15 and no OFFSET.
			bool pushOffset = results.Length == 1 && analyzer.CanPushOffset();
			int rowLimit = -1;
			if (limit >= 0 && canPushLimit)
			{
				rowLimit = limit;
				if (offset > 0 && !pushOffset)
				{
					rowLimit += offset;
				}
			}
			int rowOffset = -1;
			if (offset > 0 && pushOffset)
			{
				rowOffset = offset;
			}
			string orderBy = null;
			// ORDER BY is used only for a single result. The stored text already starts with a
			// space, so it is appended directly.
			if (results.Length == 1)
			{
				orderBy = clauses.ContainsKey(primaryTable) ? clauses.Get(primaryTable) : "";
			}
			SqlTextBuilder text = new SqlTextBuilder();
			for (int i = 0; i < results.Length; i++)
			{
				string criteria = i < items.GetCount() ? items.ItemAt(i).ToSqlText() : null;
				text.SetLength(0);
				if (!StringComparisons.IsBlank(extraCriteria) && !StringComparisons.IsBlank(criteria))
				{
					text.Append("WHERE ").Append(criteria).Append(" AND ").Append(extraCriteria);
				}
				else if (!StringComparisons.IsBlank(criteria))
				{
					text.Append("WHERE ").Append(criteria);
				}
				else if (!StringComparisons.IsBlank(extraCriteria))
				{
					text.Append("WHERE ").Append(extraCriteria);
				}
				if (!StringComparisons.IsBlank(orderBy))
				{
					text.Append(orderBy);
				}
				if (rowLimit >= 0)
				{
					text.Append(" LIMIT ").Append((object) rowLimit);
				}
				if (rowOffset > 0)
				{
					text.Append(" OFFSET ").Append((object) rowOffset);
				}
				results[i] = text.ToString();
			}
			return new PushdownResult(results, flagged, rowOffset);
		}

		public bool IsConditionEmpty(SqlTable table)
		{
			ConditionSet condition = tableConditions.ContainsKey(table) ? tableConditions.Get(table) : null;
			return condition != null && condition.IsEmpty();
		}

		/// <summary>
		/// Scans the column metadata for each given column by name, ignoring case. isKey takes the
		/// key flag of each match. A non-key match stops that column's scan, but later columns
		/// overwrite the value again. The result is therefore the flag from the last match
		/// examined, and false when nothing matches.
		/// </summary>
		private bool ContainsKeyColumn(EvdeFen.Sql.ColumnInfo[] columnInfos, ItemCollection<IJoinCondition> columns)
		{
			bool isKey = false;
			ItemEnumerator<IJoinCondition> iterator = columns.GetItemEnumerator();
			try
			{
				IJoinCondition column;
				EvdeFen.Sql.ColumnInfo[] infos;
				int i;
				EvdeFen.Sql.ColumnInfo info;

				while (iterator.MoveNext())
				{
					column = iterator.Current;
					infos = columnInfos;
					for (i = 0; i < infos.Length; i++)
					{
						info = infos[i];
						if (StringComparisons.EqualsIgnoreCase(column.GetColumnName(), info.GetColumnName()))
						{
							isKey = info.GetIsKey();
							if (!isKey)
							{
								break;
							}
						}
					}
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			return isKey;
		}

		private bool ContainsJoinType(JoinType joinType, ItemCollection<JoinType> joinTypes)
		{
			if (joinTypes != null)
			{
				ItemEnumerator<JoinType> iterator = joinTypes.GetItemEnumerator();
				try
				{
					JoinType candidate;

					while (iterator.MoveNext())
					{
						candidate = iterator.Current;
						if (joinType == candidate)
						{
							return true;
						}
					}
				}
				finally
				{
					iterator?.Dispose();
				}
			}
			return false;
		}

		/// <summary>
		/// Records table as the limited table with rowLimit as its cap, or clears both when
		/// rowLimit is zero or negative. It returns a pair of keyTable and table only when a
		/// positive cap was set and create is true. In all other cases it returns null.
		/// </summary>
		private TablePair SetLimitedTable(SqlTable keyTable, SqlTable table, int rowLimit, bool create)
		{
			limitedTable = rowLimit <= 0 ? null : table;
			tableLimit = limitedTable == null ? 0 : rowLimit;
			return tableLimit > 0 && create != false ? new TablePair(keyTable, table) : null;
		}

		private TablePair ClearLimitedTable()
		{
			return SetLimitedTable(null, null, 0, false);
		}

		/// <summary>
		/// Compares by reference, and also needs a clause stored for that table.
		/// </summary>
		private bool IsLimitedTable(SqlTable table)
		{
			return limitedTable == table && tableClauses.ContainsKey(table);
		}

		public void SetTableClause(SqlTable table, string clause)
		{
			if (clause != null)
			{
				tableClauses.Put(table, clause);
			}
		}

		public bool RemoveTableClause(SqlTable table)
		{
			if (!tableClauses.ContainsKey(table))
			{
				return false;
			}
			tableClauses.Remove(table);
			return true;
		}

		public string GetTableClause(SqlTable table)
		{
			return tableClauses.ContainsKey(table) ? tableClauses.Get(table) : null;
		}

		/// <summary>
		/// With merging enabled for this join type and a positive merge depth, returns the limited
		/// table's cap when it exists and does not exceed the depth. In other cases it returns the
		/// depth. Examples: depth 100 with cap 20 gives 20, and depth 10 with cap 20 gives 10.
		/// Without merging, the cap is returned as it is, which is 0 when no table is limited.
		/// </summary>
		public int GetJoinLimit(JoinType joinType)
		{
			ExecutionOptions options = analyzer.GetFilter();
			bool merge = options.IsMergeEnabled() && this.ContainsJoinType(joinType, options.GetAllowedJoinTypes()) && options.GetMergeDepth() > 0;
			if (merge)
			{
				int depth = options.GetMergeDepth();
				return tableLimit > 0 && depth >= tableLimit ? tableLimit : depth;
			}
			return tableLimit;
		}

		/// <summary>
		/// Chooses a row cap for a two-table join with exactly one INNER, NONE or RIGHT join
		/// expression. Tables are checked from the second to the first. The first table that has a
		/// key column among its equality columns decides the result: when its join columns also
		/// include a key, the other table gets the cap. Every path that rejects the join clears the
		/// limited table. A table chosen earlier is kept, and null is returned.
		/// </summary>
		internal TablePair FindLimitedJoin(ItemCollection<SqlTable> tables, ItemCollection<IExpressionBase> expressions)
		{
			if (limitedTable != null)
			{
				return null;
			}
			ExecutionOptions options = analyzer.GetFilter();
			bool outerJoinAllowed = options.IsOuterJoinAllowed();
			bool enabled = outerJoinAllowed || options.IsMergeEnabled();
			if (!enabled)
			{
				return ClearLimitedTable();
			}
			IExpressionBase joinExpression = null;
			ItemEnumerator<IExpressionBase> iterator = expressions.GetItemEnumerator();
			try
			{
				IExpressionBase expression;

				while (iterator.MoveNext())
				{
					expression = iterator.Current;
					if (!expression.HasJoin())
					{
						continue;
					}
					else if (joinExpression != null)
					{
						return ClearLimitedTable();
					}
					joinExpression = expression;
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			if (!(joinExpression is IConditionJoin))
			{
				return ClearLimitedTable();
			}
			JoinType joinType = ((IConditionJoin) joinExpression).GetJoin().GetJoinType();
			if (joinType != JoinType.INNER && joinType != JoinType.NONE && joinType != JoinType.RIGHT)
			{
				return ClearLimitedTable();
			}
			else if (tables.GetCount() != 2)
			{
				return ClearLimitedTable();
			}
			// Relies on CollectCriteria having created the propagator.
			EqualityClasses equalities = propagator.GetEqualities();
			if (equalities == null)
			{
				return ClearLimitedTable();
			}
			int rowLimit;
			// The cap is the initial limit, widened by the initial offset when the offset cannot
			// be pushed. Example: limit 50, offset 10 gives 60. When the limit cannot be pushed,
			// the merge depth is used instead, and a depth of zero or less gives up.
			if (initialLimit >= 0 && context.GetContext().CanPushLimit(offset))
			{
				rowLimit = initialLimit;
				if (initialOffset > 0 && !context.GetContext().CanPushOffset())
				{
					rowLimit += initialOffset;
				}
			}
			else
			{
				int mergeDepth = options.IsMergeEnabled() ? options.GetMergeDepth() : 0;
				if (mergeDepth <= 0)
				{
					return ClearLimitedTable();
				}
				rowLimit = mergeDepth;
			}
			ItemCollection<IJoinCondition> leftColumns = new ItemCollection<IJoinCondition>();
			ItemCollection<IJoinCondition> rightColumns = new ItemCollection<IJoinCondition>();
			ItemCollection<SqlTable> leftTables = new ItemCollection<SqlTable>();
			leftTables.Add(tables.ItemAt(0));
			SplitJoinColumns(joinExpression, leftColumns, leftTables, rightColumns, tables.ItemAt(1));
			bool create = false;
			for (int i = 1; i >= 0; i--)
			{
				SqlTable table = tables.ItemAt(i);
				if (table.IsNestedQueryTable() || table.IsFunctionValueTable() || EvdeFen.Sql.SqlUtilities.IsDummyTable(table.GetName()))
				{
					return ClearLimitedTable();
				}
				ItemCollection<IJoinCondition> equalColumns = equalities.GetColumnsForTable(table);
				if (equalColumns == null)
				{
					return ClearLimitedTable();
				}
				EvdeFen.Sql.ColumnInfo[] columnInfos = context.GetConnection().GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
				if (columnInfos.Length == 0)
				{
					return ClearLimitedTable();
				}
				bool hasKey = ContainsKeyColumn(columnInfos, equalColumns);
				if (!hasKey)
				{
					// A table without a key equality column marks the pair for creation and passes
					// the check to the other table.
					create = true;
					continue;
				}
				bool joinHasKey = ContainsKeyColumn(columnInfos, i == 0 ? leftColumns : rightColumns);
				SqlTable keyTable = null;
				SqlTable otherTable = null;
				if (joinHasKey)
				{
					// i is 0 or 1 here, so i % 2 is the current table and (i + 1) % 2 is the other
					// one. Without a key among the join columns, both stay null and the call
					// clears the limited table. If the second table decides, create is still
					// false, so the cap is recorded but no pair is returned.
					keyTable = tables.ItemAt(i % 2);
					otherTable = tables.ItemAt((i + 1) % 2);
				}
				return SetLimitedTable(keyTable, otherTable, rowLimit, create);
			}
			return ClearLimitedTable();
		}

		/// <summary>
		/// Looks at the first complete non-join expression only. If its AND-tree holds an IN
		/// (SELECT ...) comparison that is part of the WHERE elements and has no execution tip, and
		/// any table has a column equivalent to the left operand, it throws
		/// QueryModificationException with a rewrite request for that subquery. In other cases it
		/// returns without effect.
		/// </summary>
		public void CheckInSubquery(ItemCollection<SqlTable> tables, ItemCollection<IExpressionBase> expressions)
		{
			if (tables.GetCount() < 2)
			{
				return;
			}
			EqualityClasses equalities = propagator.GetEqualities();
			if (equalities == null)
			{
				return;
			}
			CriteriaCondition comparison = null;
			ItemEnumerator<IExpressionBase> iterator = expressions.GetItemEnumerator();
			try
			{
				IExpressionBase expression;

				while (iterator.MoveNext())
				{
					expression = iterator.Current;
					if (expression.HasJoin() || !expression.IsComplete())
					{
						continue;
					}
					comparison = FindSubqueryComparison(expression);
					break;
				}
			}
			finally
			{
				iterator?.Dispose();
			}
			if (comparison == null || !(comparison.GetCondition() is SqlConditionInSelect))
			{
				return;
			}
			EvdeFen.Sql.SqlConditionInSelect inCondition = (EvdeFen.Sql.SqlConditionInSelect) comparison.GetCondition();
			bool notInWhere = !comparison.IsReferencedBy(analyzer.GetElements(OperationRank.Where));
			if (analyzer.GetExecutionTip(inCondition) != null || notInWhere)
			{
				return;
			}
			for (int i = 0; i < tables.GetCount(); i++)
			{
				SqlTable table = tables.ItemAt(i);
				IOperand operand = comparison.GetLeftOperand();
				if (!(operand is IJoinCondition))
				{
					continue;
				}
				IJoinCondition equivalent = equalities.FindEquivalentColumn((IJoinCondition) operand, table);
				if (equivalent != null)
				{
					throw new QueryModificationException(QueryModificationException.ErrorKind.RewriteInSubquery, new SubQueryNode(context.GetCache(false), inCondition));
				}
			}
		}

		/// <summary>
		/// Depth-first search, left side first, through AND nodes only. A subquery comparison under
		/// any other operator is not found.
		/// </summary>
		private CriteriaCondition FindSubqueryComparison(IExpressionBase expression)
		{
			if (expression is CriteriaCondition && ((CriteriaCondition) expression).IsSubqueryComparison())
			{
				return (CriteriaCondition) expression;
			}
			else if (expression is ConditionBuilder)
			{
				ConditionBuilder node = (ConditionBuilder) expression;
				if (node.GetOperator() == SqlLogicalOperator.And)
				{
					CriteriaCondition found = FindSubqueryComparison(((IBinaryExpression) node).GetLeft());
					if (found != null)
					{
						return found;
					}
					return FindSubqueryComparison(node.GetRight());
				}
			}
			return null;
		}

		/// <summary>
		/// Result of BuildPushdown: the SQL tails, whether any table condition was flagged, and the
		/// pushed offset. The offset is -1 when none was pushed.
		/// </summary>
		public sealed class PushdownResult
		{
			private string[] clauses;
			private bool flag;
			private int offset;

			public PushdownResult(string[] clauses, bool flag, int offset)
			{
				this.clauses = clauses;
				this.flag = flag;
				this.offset = offset;
			}

			public string[] GetClauses()
			{
				return this.clauses;
			}

			public bool GetFlag()
			{
				return flag;
			}

			public int GetOffset()
			{
				return this.offset;
			}
		}

		/// <summary>
		/// Map from a column key to that column's accumulated nullability and the join that last
		/// registered it as non-nullable.
		/// </summary>
		internal sealed class JoinColumnStates : KeyedMap<string, JoinColumnStates.ColumnState>
		{
			private string GetKey(IJoinCondition column)
			{
				// Columns are keyed by alias prefix, table alias and column name in lower case, so
				// states merge case-insensitively.
				return (column.GetAliasPrefix() + ":" + column.GetTableAlias() + ":" + column.GetColumnName()).ToLower();
			}

			/// <summary>
			/// Registering the same column again combines the states through Update, so a single
			/// non-nullable registration makes the column non-nullable for good.
			/// </summary>
			public void Register(IJoinCondition column, bool nullable, IConditionJoin join)
			{
				string key = GetKey(column);
				if (ContainsKey(key))
				{
					Get(key).Update(nullable, join);
				}
				else
					Put(key, new ColumnState(nullable, join));
			}

			public bool IsNonNullable(IJoinCondition column)
			{
				string key = GetKey(column);
				// Unregistered columns count as nullable.
				return ContainsKey(key) && !Get(key).IsNullable();
			}

			public bool IsFromJoin(IJoinCondition column, IConditionJoin join)
			{
				string key = GetKey(column);
				return ContainsKey(key) && Get(key).IsFromJoin(join);
			}

			/// <summary>
			/// Holds the combined nullable flag and the most recent join that registered the column
			/// as non-nullable. Nullable registrations never change the recorded join.
			/// </summary>
			internal sealed class ColumnState
			{
				private bool nullable;
				private IConditionJoin join;

				public ColumnState(bool nullable, IConditionJoin join)
				{
					this.nullable = nullable;
					SetJoin(nullable, join);
				}

				private void SetJoin(bool nullable, IConditionJoin join)
				{
					bool isNullable = nullable;
					if (!isNullable)
					{
						this.join = join;
					}
				}

				public void Update(bool nullable, IConditionJoin join)
				{
					// The flag is ANDed: once false it stays false, and while true it takes the
					// new value. Example: registrations true, false, true leave it false.
					this.nullable = !this.nullable ? false : nullable;
					SetJoin(nullable, join);
				}

				public bool IsNullable()
				{
					return nullable;
				}

				public bool IsFromJoin(IConditionJoin join)
				{
					return this.join == join;
				}
			}
		}
	}
}
