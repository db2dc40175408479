/*
 * Rewrites a parsed SELECT into equivalent nested forms that move part of the work into a derived
 * table. NestedQueryRewriter moves the pieces of expandable formula columns into an inner query
 * and rebuilds the formulas over its aliases. JoinFlattener regroups a chain of joins into one
 * nested join table and lifts split-off join predicates into WHERE. GroupByRewriter and
 * HavingRewriter wrap a single-table query so that grouping, ORDER BY and HAVING run over an inner
 * query, with GroupByRewriter calling HavingRewriter's static helper for HAVING. Each
 * CreateStatement reads the statement and the marked elements from the analyzer and returns null
 * when its rewrite does not apply.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	// Rewriting class.
	internal abstract class NestedQueryRewriter : StatementRewriter
	{
		/// <summary>
		/// Alias for the derived table; when null, CreateStatement draws a fresh one from
		/// StatementRewriter.NextAlias on each call.
		/// </summary>
		private readonly string nestedAlias;

		// The columns of the formula that are computed in the nested query.
		protected abstract SqlCollection<SqlColumn> ExpandFormulaColumns(
			SqlQueryAnalyzer analyzer,
			SqlTable table,
			SqlFormulaColumn column
			);

		// Whether the formula column can be computed over a nested query.
		protected abstract bool IsExpandableFormula(
			SqlQueryAnalyzer analyzer,
			SqlFormulaColumn column
			);

		// Modifier for converting a column to a column of the nested query.
		private sealed class ColumnAliasReplacer : SqlModifier
		{
			/// <summary>
			/// The exact column object to replace; Visit compares by reference, so a distinct
			/// column with the same text is left unchanged.
			/// </summary>
			private readonly SqlColumn target;

			/// <summary>
			/// Table alias and column alias that the target is rewritten to, forming a column
			/// qualified by the derived table.
			/// </summary>
			private readonly String tableAlias;
			private readonly string columnAlias;

			public ColumnAliasReplacer(
			SqlColumn column,
			String table,
			string alias
			)
			{
				this.target = column;
				tableAlias = table;
				columnAlias = alias;
			}

			// Modify the expression and return the modified one.
			public SqlColumn ReplaceColumn(
			SqlColumn column
			)
			{
				// Dispatches to the column overload below, which walks the tree and returns a
				// rebuilt column wherever the target is found.
				return Visit(column);
			}

			protected override SqlExpression Visit(
			SqlExpression expression
			)
			{
				// Literal values and subqueries are returned as they are, so the walk never
				// descends into a subquery and columns inside it keep their own qualification.
				if ((expression is SqlValueExpression)
				|| (expression is SqlSubQueryExpression))
				{
					return expression;
				}

				return base.Visit(expression);
			}

			protected override SqlColumn Visit(
			SqlColumn column
			)
			{
				if (column is SqlSubQueryColumn)
				{
					return column;
				}

				if ((object)column == (object)this.target)
				{
					// The target becomes a plain column qualified by the derived table alias; for
					// example, with tableAlias T and columnAlias C the target becomes T.C.
					return new SqlGeneralColumn(SqlTable.CreateBuilder(tableAlias).Build(), columnAlias);
				}

				// Any other column is rebuilt by the base walk, which can reach the target nested
				// inside it.
				return base.Visit(column);
			}
		}

		/// <summary>
		/// Passes a null alias, so a fresh derived-table alias is generated for each rewrite.
		/// </summary>
		public NestedQueryRewriter(
		SqlQueryAnalyzer analyzer
		)
		: this(analyzer, (string) null)
		{
		}

		public NestedQueryRewriter(
		SqlQueryAnalyzer analyzer,
		string alias
		)
		: base(analyzer)
		{
			this.nestedAlias = alias;
		}

		protected override SqlQueryStatement CreateStatement(
		SqlQueryAnalyzer analyzer,
		IStatementContext context
		)
		{
			// Without select-list items marked by the analyzer there is nothing to expand; a UNION
			// is refused below as well.
			ItemCollection<object> selectItems = analyzer.GetElements(OperationRank.SelectListItem);

			if ((selectItems == null) || selectItems.IsEmpty()) {
				return null;
			}

			SqlStatement statement = analyzer.GetStatement2();

			if (statement is SqlSelectUnionStatement) {
				return null;
			}

			SqlCollection<SqlColumn> columns = statement.GetColumns();
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			// Indexes every existing column by its rendered SQL text, ignoring case, so an
			// expanded part that is already selected can reuse that column's alias instead of
			// adding a new column.
			OrderedStoreBase<string, SqlColumn> columnsByExpression = new OrderedStoreBase<string, SqlColumn>(System.StringComparer.CurrentCultureIgnoreCase);

			foreach (SqlColumn column in columns)
			{
				string expression = builder.BuildExpr(column);
				columnsByExpression.oX(expression, column);
			}

			// addedColumns collects new hidden columns for the final result, hiddenColumns removes
			// duplicates by rendered text, innerColumns is the derived table's select list, and
			// outerColumns holds only the rebuilt formulas.
			SqlCollection<SqlColumn> addedColumns = new SqlCollection<SqlColumn>();
			KeyedMap<string, SqlColumn> hiddenColumns = new KeyedMap<string, SqlColumn>();
			SqlCollection<SqlColumn> innerColumns = new SqlCollection<SqlColumn>();
			SqlCollection<SqlColumn> outerColumns = new SqlCollection<SqlColumn>();
			string tableAlias = (nestedAlias != null) ? nestedAlias : StatementRewriter.NextAlias("NESTED_QUERY_mq1234567890");

			foreach (SqlColumn column in columns)
			{
				SqlColumn copy = (SqlColumn) column.Clone();

				// A column is expanded only when it is a formula with at least one parameter, is
				// among the analyzer's select-list items, and the subclass accepts it; any other
				// column is copied into the inner query unchanged.
				bool expandable =
				(column is SqlFormulaColumn) &&
				!((SqlFormulaColumn) column).GetParameters().IsEmpty() &&
				selectItems.Contains(column) &&
				this.IsExpandableFormula(analyzer, (SqlFormulaColumn) column);

				if (!expandable) {
					innerColumns.Add(copy);
					continue;
				}

				SqlCollection<SqlColumn> parts = this.ExpandFormulaColumns(analyzer, statement.GetTable(), (SqlFormulaColumn) column);

				// A subclass can decline by returning null or no parts; the column then also stays
				// in the inner query.
				if ((parts == null) || parts.IsEmpty()) {
					innerColumns.Add(copy);
					continue;
				}

				// replaced is rewritten once for each part, so after the loop every part reference
				// points at the derived table.
				SqlColumn replaced = copy;

				foreach (SqlColumn part in parts)
				{
					string expression = builder.BuildExpr(part);
					string qualified = builder.BuildTable(statement.GetTable()) + ("." + expression);
					// Looks up the part first by its bare text, then qualified with the
					// statement's table, such as price and then ORDERS.price; a match reuses that
					// select column's alias.
					string key = columnsByExpression.ContainsKey(expression) ? expression : (columnsByExpression.ContainsKey(qualified) ? qualified : null);
					string columnAlias;

					if (key != null) {
						columnAlias = columnsByExpression.NN(key).GetAlias();
					} else {
						// Otherwise the part becomes a hidden column; hiddenColumns keys it by
						// bare text, so two formulas that use the same part share one hidden
						// column and alias.
						SqlColumn existing = hiddenColumns.v(expression);

						if (existing == null) {
							columnAlias = StatementRewriter.NextAlias("HPC0123456789");
							SqlColumn hidden = part;

							// The part is rebuilt only when its own alias differs from the new
							// one.
							if (!columnAlias.Equals(part.GetAlias())) {
								hidden = new ColumnRebuilder().SetColumn(part).SetAlias(columnAlias).BuildColumn();
							}

							// The hidden column goes both into the inner select list and into
							// addedColumns, which are appended to the outer result at the end.
							addedColumns.Add(hidden);
							hiddenColumns.v(expression, hidden);
							innerColumns.Add(hidden);
						} else {
							columnAlias = existing.GetAlias();
						}
					}

					replaced = new ColumnAliasReplacer(part, tableAlias, columnAlias).ReplaceColumn(replaced);
				}

				outerColumns.Add(replaced);
			}

			// If no formula could be expanded, nesting gains nothing, so the rewrite does not
			// apply.
			if (outerColumns.IsEmpty()) {
				return null;
			}

			// The inner query is a normalized clone in Nested mode that is given the inner list;
			// the outer query selects the rebuilt formulas from it under tableAlias, and the
			// hidden columns are then appended to the outer list.
			SqlSelectStatement inner = NestedQueryRewriter.NormalizeAliases(analyzer, (SqlSelectStatement) statement.Clone());
			inner = new AliasedSelectStatement(inner, true, AliasedSelectStatement.SelectMode.Nested);
			inner.SetColumns(innerColumns);
			SqlSelectStatement outer = StatementRewriter.BuildNestedSelect(inner, tableAlias, null, outerColumns);
			AliasedSelectStatement result = new AliasedSelectStatement(outer, false, AliasedSelectStatement.SelectMode.Default);
			result.GetColumns().AddAll(addedColumns);

			return result;
		}

		/// <summary>
		/// Runs QueryNormalizer over the clone with only the two listed options plus the analyzer's
		/// options, and casts the result back to a select.
		/// </summary>
		private static SqlSelectStatement NormalizeAliases(
		SqlQueryAnalyzer analyzer,
		SqlSelectStatement statement
		)
		{
			string[] options = new string[] {
				"ReplaceAliasInOrderBy",
				"ReplaceAliasInHaving"
				};

			NormalizationOption option = NormalizationOption.BuildNormalizationOption(options);
			QueryNormalizer normalizer = new QueryNormalizer();
			return (SqlSelectStatement) normalizer.Normalize(option, statement, analyzer.GetOptions());
		}
	}

	// Rewriting class:
	// Query with nested join (<table> JOIN (<table> JOIN <table> ON ...) ON ...)
	internal class JoinFlattener : SqlColumnRewriter
	{
		public JoinFlattener(
		SqlQueryAnalyzer analyzer
		)
		: base(analyzer)
		{
		}

		/// <summary>
		/// JoinFlattener reports pass-through; GroupByRewriter overrides this with false.
		/// </summary>
		public override bool IsPassThrough()
		{
			return true;
		}

		// Return a copy of the table which carries the given join.
		public static SqlTable CloneTableWithJoin(
		SqlTable table,
		SqlJoin join
		)
		{
			SqlTable result;

			// Copies catalog, schema, name, alias, nested join, query, table-valued function,
			// cross apply and pivot and swaps only the join; a null join yields the table with no
			// join.
			result = SqlTable.CreateBuilder(table.GetCatalog(),
			table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(join).
			SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).
			SetTableValueFunction(table.GetTableValueFunction()).
			SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();

			return result;
		}

		// Split an AND condition into the part that is the item and the rest.
		private SqlConditionNode[] SplitCondition(
		SqlConditionNode condition,
		object item
		)
		{
			// Returns null unless the condition is an AND whose two sides are both condition
			// nodes, and null tells the caller the item cannot be separated; on success, index 0
			// holds the item and index 1 holds the remaining condition.
			if (!(condition is SqlCondition))
			{
				return null;
			}

			SqlCondition andCondition = (SqlCondition) condition;

			if (andCondition.GetLogicOp() != SqlLogicalOperator.And)
			{
				return null;
			}

			SqlExpression leftExpression = andCondition.GetLeft();

			if (!(leftExpression is SqlConditionNode))
			{
				return null;
			}

			SqlConditionNode left = (SqlConditionNode) leftExpression;
			SqlExpression rightExpression = andCondition.GetRight();

			if (!(rightExpression is SqlConditionNode))
			{
				return null;
			}

			SqlConditionNode right = (SqlConditionNode) rightExpression;

			// A direct child that is the item by reference splits at once into the item and its
			// sibling.
			if ((object) left == item)
			{
				return new SqlConditionNode[] { left, right };
			}

			if ((object) right == item)
			{
				return new SqlConditionNode[] { right, left };
			}

			SqlConditionNode[] parts;

			// Otherwise the method recurses into the side that contains the item and ANDs that
			// side's remainder with the other side; for (A AND B) AND C with item B, the left call
			// gives [B, A] and the result is [B, A AND C].
			if (SqlQueryAnalyzer.FindReference(left, item) == SqlQueryAnalyzer.MatchResult.Contained)
			{
				parts = this.SplitCondition(left, item);

				if (parts == null)
				{
					return null;
				}

				return new SqlConditionNode[]
				{
					parts[0],
					new SqlCondition(parts[1], SqlLogicalOperator.And, right)
				};
			}

			if (SqlQueryAnalyzer.FindReference(right, item) == SqlQueryAnalyzer.MatchResult.Contained)
			{
				parts = this.SplitCondition(right, item);

				if (parts == null)
				{
					return null;
				}

				return new SqlConditionNode[]
				{
					parts[0],
					new SqlCondition(parts[1], SqlLogicalOperator.And, left)
				};
			}

			return null;
		}

		protected override SqlQueryStatement CreateStatement(
		SqlQueryAnalyzer analyzer,
		IStatementContext context
		)
		{
			SqlStatement statement = analyzer.GetStatement2();

			if (!(statement is SqlSelectStatement)) {
				return null;
			}

			// Join elements the analyzer marked; a join that touches one of them either stays
			// outside the nested group or, for an INNER join, has the marked predicate lifted out
			// to WHERE.
			ItemCollection<object> joinItems = analyzer.GetElements(OperationRank.Join);
			SqlTable table = statement.GetTable();

			if (table == null) {
				return null;
			}

			if (SqlColumnRewriter.IsKnownTable(table)) {
				return null;
			}

			// The rewrite works on a clone; the analyzer's statement is only read.
			SqlSelectStatement select = (SqlSelectStatement) statement.Clone();
			SqlCollection<SqlJoin> nestedJoins = null;
			ItemCollection<SqlConditionNode> nestedConditions = null;
			SqlConditionNode movedCriteria = null;
			SqlTable outerTable = null;
			JoinType outerJoinType = JoinType.NONE;
			SqlConditionNode outerCondition = null;

			// Walks the join chain from the first table, stepping to the table each join brings
			// in, and stops at the first join that cannot be nested or at the end of the chain.
			while ((table != null) && (table.GetJoin() != null)) {
				SqlJoin join = table.GetJoin();
				SqlTable nestedJoin = table.GetNestedJoin();
				table = join.GetTable();
				bool nestable = true;
				SqlConditionNode condition = join.GetCondition();

				// The join cannot be nested if its joined table is known, or if the join, its
				// condition, its nested join or that nested join's own join is a marked item.
				if (SqlColumnRewriter.IsKnownTable(table)) {
					nestable = false;
				} else if (joinItems != null) {
					ItemEnumerator<object> items = joinItems.GetItemEnumerator();

					try {
						while (items.MoveNext()) {
							object item = items.get_Current();

							if (item == null) {
								continue;
							}

							if ((item == (object) join) || (item == (object) condition)) {
								nestable = false;
								break;
							}

							if ((nestedJoin != null) && ((item == (object) nestedJoin) || (item == (object) nestedJoin.GetJoin()))) {
								nestable = false;
								break;
							}

							// A marked item inside the condition can be separated only for INNER
							// joins, because moving a predicate from ON to WHERE keeps the same
							// rows there; for outer joins it would change which rows are
							// null-extended.
							if (SqlQueryAnalyzer.FindReference(condition, item) != SqlQueryAnalyzer.MatchResult.Contained) {
								continue;
							}

							if (join.GetJoinType() != JoinType.INNER) {
								nestable = false;
								break;
							}

							// A separable item is added to movedCriteria, and the remaining
							// condition is checked against the next items; an item that cannot be
							// separated stops the walk at this join.
							SqlConditionNode[] parts = this.SplitCondition(condition, item);

							if (parts == null) {
								nestable = false;
								break;
							}

							movedCriteria = ((movedCriteria == null) ? (parts[0]) : new SqlCondition(movedCriteria, SqlLogicalOperator.And, parts[0]));
							condition = parts[1];
						}
					} finally {
						// The enumerator is disposed whether the scan ends normally, by break, or
						// by an exception.
						if (items != null) {
							((IDisposable) items).Dispose();
						}
					}
				}

				// The first join that cannot be nested becomes the outer join, and its table keeps
				// its own further joins, so the rest of the chain stays attached to it unchanged.
				if (!nestable) {
					outerTable = table;
					outerCondition = condition;
					outerJoinType = join.GetJoinType();
					break;
				}

				if (nestedJoins == null) {
					nestedJoins = new SqlCollection<SqlJoin>();
				}

				if (nestedConditions == null) {
					nestedConditions = new ItemCollection<SqlConditionNode>();
				}

				nestedJoins.Add(join);
				nestedConditions.Add(condition);
			}

			// No nestable join at all means there is nothing to flatten.
			if (nestedJoins == null) {
				return null;
			}

			SqlJoin innerJoin = null;

			// Rebuilds the nested chain from its last join back to its first, so each join's table
			// carries the join built in the step before; for joins J1 and J2 the result is J1 to a
			// table carrying J2 to a table with no join.
			for (int index = (nestedJoins.Size() - 1); 0 <= index; --index) {
				SqlTable joinedTable = CloneTableWithJoin(nestedJoins.Get(index).GetTable(), innerJoin);
				SqlConditionNode joinCondition = nestedConditions.ItemAt(index);
				JoinType joinType = nestedJoins.Get(index).GetJoinType();
				innerJoin = new SqlJoin(joinType, joinedTable, joinCondition);
			}

			// The original first table carries the rebuilt chain and becomes the nested join of a
			// wrapper table with a fresh alias, to which the non-nestable join, if any, is
			// attached.
			SqlTable nestedTable = CloneTableWithJoin(select.GetTable(), innerJoin);
			SqlJoin outerJoin = ((outerTable == null) ? null : new SqlJoin(outerJoinType, outerTable, outerCondition));
			string alias = StatementRewriter.NextAlias("mj1234567890");
			SqlTable wrapper = SqlTable.CreateBuilder((string) null, (string) null, alias).SetJoin(outerJoin).SetNestedJoin(nestedTable).SetQuery(null).SetTableValueFunction(null).Build();

			select.SetTable(wrapper);
			SqlConditionNode criteria = select.GetCriteria();

			// Lifted predicates are ANDed onto the existing WHERE, or become the WHERE when there
			// was none.
			if (movedCriteria != null) {
				if (criteria != null) {
					select.SetCriteria(new SqlCondition(criteria, SqlLogicalOperator.And, movedCriteria));
				} else {
					select.SetCriteria(movedCriteria);
				}
			}

			return select;
		}
	}

	internal class SimpleJoinFlattener : JoinFlattener
	{
		public SimpleJoinFlattener(
		SqlQueryAnalyzer analyzer
		)
		: base(analyzer)
		{
		}
	}

	// Rewriting class for grouped queries.
	internal class GroupByRewriter : SimpleJoinFlattener
	{
		/// <summary>
		/// Pairs each aggregate with the function the outer query applies to the inner results:
		/// partial COUNTs are combined with SUM, while SUM, MIN and MAX combine with themselves.
		/// Only these four names are present.
		/// </summary>
		private static KeyedMap<string, string> aggregateFunctions;

		static GroupByRewriter()
		{
			aggregateFunctions = new KeyedMap<string, string>();

			aggregateFunctions.v("COUNT", "SUM");
			aggregateFunctions.v("SUM", "SUM");
			aggregateFunctions.v("MIN", "MIN");
			aggregateFunctions.v("MAX", "MAX");
		}

		public GroupByRewriter(
		SqlQueryAnalyzer analyzer
		)
		: base(analyzer)
		{
		}

		public override bool IsPassThrough()
		{
			return false;
		}

		/// <summary>
		/// Splits select into an inner query without LIMIT, OFFSET and HAVING and an outer query
		/// over it without WHERE and HAVING; firstPass picks Default rather than Wrapped mode for
		/// the inner query, and the method returns null when the select list cannot be expanded.
		/// </summary>
		private static AliasedSelectStatement BuildGroupedSelect(
		SqlQueryAnalyzer analyzer,
		IStatementContext context,
		SqlSelectStatement select,
		bool grouped,
		bool firstPass
		)
		{
			// HAVING is read before the split, because both new queries have theirs cleared below.
			SqlConditionNode having = select.GetHavingClause();
			AliasedSelectStatement outer = new AliasedSelectStatement(select, false, AliasedSelectStatement.SelectMode.Wrapped);
			AliasedSelectStatement inner = new AliasedSelectStatement(select, false, (firstPass ? AliasedSelectStatement.SelectMode.Default : AliasedSelectStatement.SelectMode.Wrapped));

			inner.SetLimitExpr(null);
			inner.SetOffsetExpr(null);
			inner.SetHavingClause(null);

			outer.SetCriteria(null);
			outer.SetHavingClause(null);

			// The derived table takes the original table's name and alias, so references qualified
			// by them still resolve in the outer query.
			string tableName = select.GetTableName();
			string alias = select.GetTable().GetAlias();
			SqlTable table = SqlTable.CreateBuilder(tableName).SetQuery(inner).SetAlias(alias).Build();

			outer.SetTable(table);

			SqlCollection<SqlColumn> sourceColumns = ((SqlSelectStatement) inner).GetColumns();
			SqlCollection<SqlColumn> outerColumns = new SqlCollection<SqlColumn>();

			outer.SetColumns(outerColumns);

			SqlCollection<SqlColumn> innerColumns = new SqlCollection<SqlColumn>();

			inner.SetColumns(innerColumns);

			// Fills the new outer and inner lists from the inner query's original columns; the
			// aggregate map is supplied only on grouped passes.
			bool expanded = SqlColumnRewriter.ExpandSelectList(context, analyzer, sourceColumns, table, outerColumns, innerColumns, grouped ? aggregateFunctions : null, outer.GetColumns());

			if (!expanded) {
				return null;
			}

			// ORDER BY goes through the same column mapping, so the outer query sorts by the inner
			// query's output.
			SqlCollection<SqlOrderSpec> orderBy = OrderPushdownRewriter.PushOrderByDown(
				false, analyzer, context, inner.GetOrderBy(), table, outerColumns, innerColumns, grouped ? aggregateFunctions : null, outer.GetColumns()
			);

			outer.SetOrderBy(orderBy);

			if (grouped) {
				SqlCollection<SqlExpression> groupBy = inner.GetGroupBy();
				SqlCollection<SqlExpression> newGroupBy = new SqlCollection<SqlExpression>();

				// Non-column GROUP BY expressions are kept. A column is matched against inner
				// aliases by its name; with no match it is added to the inner list (unless an
				// inner * already covers it) and the outer query groups by its alias or else its
				// name, while a match keeps the column.
				foreach (SqlExpression expression in groupBy)
				{
					if (!(expression is SqlColumn))
					{
						newGroupBy.Add(expression);

						continue;
					}

					bool aliasFound = false;
					bool starFound = false;
					SqlColumn column = (SqlColumn) expression;

					foreach (SqlColumn innerColumn in innerColumns)
					{
						if (!aliasFound && StringComparisons.EqualsIgnoreCase(innerColumn.GetAlias(), column.GetColumnName()))
						{
							aliasFound = true;
						}

						if (!starFound && StringComparisons.EqualsIgnoreCase(innerColumn.GetColumnName(), "*"))
						{
							starFound = true;
						}
					}

					if (!aliasFound)
					{
						if(!starFound)
						{
							innerColumns.Add((SqlColumn) column.Clone());
						}

						newGroupBy.Add(new SqlGeneralColumn((column.GetAlias() != null) ? column.GetAlias() : column.GetColumnName()));
					}
					else
					{
						newGroupBy.Add(column);
					}
				}

				outer.SetGroupByClause(newGroupBy, inner.GetEachGroupBy());
			} else {
				// Without grouping, the outer query gets an empty GROUP BY.
				outer.SetGroupByClause(new SqlCollection<SqlExpression>(), false);
			}

			if (having == null)
			{
				return outer;
			}

			// HAVING is rewritten over the derived columns; on an ungrouped pass the outer query
			// has no GROUP BY, so the condition goes to WHERE instead.
			SqlConditionNode condition = HavingRewriter.BuildHavingCondition(
				context, analyzer, having, table, outerColumns, innerColumns, grouped ? aggregateFunctions : null, outer.GetColumns()
			);

			if (grouped) {
				outer.SetHavingClause(condition);
			} else {
				outer.SetCriteria(condition);
			}

			return outer;
		}

		protected override SqlQueryStatement CreateStatement(
		SqlQueryAnalyzer analyzer,
		IStatementContext context)
		{
			SqlStatement statement = analyzer.GetStatement2();

			if (!(statement is SqlSelectStatement)) {
				return null;
			}

			// An AliasedSelectStatement is already output of these rewrites, so it is not
			// rewritten again.
			if (statement is AliasedSelectStatement) {
				return null;
			}

			// Grouping items that are missing, or that include anything other than the reserved
			// key, send the statement to the inherited join flattening instead.
			ItemCollection<object> groupingItems = analyzer.GetElements(OperationRank.Grouping);

			if ((groupingItems == null) || (groupingItems.GetCount() == 0)) {
				return base.CreateStatement(analyzer, context);
			}

			{
				ItemEnumerator<object> items = groupingItems.GetItemEnumerator();

				try {
					while (items.MoveNext()) {
						object item = items.get_Current();

						if (item != QueryEvaluator.ReservedKey) {
							return base.CreateStatement(analyzer, context);
						}
					}
				} finally {
					if (items != null) {
						((IDisposable) items).Dispose();
					}
				}
			}

			SqlCollection<SqlTable> tables = ((SqlSelectStatement) statement).GetTables();
			SqlTable firstTable = (tables.Size() > 0) ? tables.Get(0) : null;

			// Only a single table with no join is grouped here.
			if ((tables.Size() > 1) || (firstTable == null) || firstTable.HasJoin()) {
				return null;
			}

			AliasedSelectStatement result = BuildGroupedSelect(analyzer, context, (SqlSelectStatement) statement, true, true);

			if (result == null) {
				return null;
			}

			// A HAVING or ORDER BY in the original query needs a second, ungrouped pass in Wrapped
			// mode that adds a further outer query over the first result.
			if (((((SqlSelectStatement) statement)).GetHavingClause() != null) ||
			(((SqlSelectStatement) statement).GetOrderBy().Size() > 0))
			{
				result = BuildGroupedSelect(analyzer, context, result, false, false);

				if (result == null) {
					return null;
				}
			}

			// The final list keeps only columns whose alias starts with the string
			// NestedQueryRewriter passes to NextAlias for hidden columns; every other column is
			// dropped from it.
			SqlCollection<SqlColumn> hiddenColumns = new SqlCollection<SqlColumn>();

			foreach (SqlColumn column in result.GetColumns())
			{
				if ((column.GetAlias() != null) && column.GetAlias().StartsWith("HPC0123456789"))
				{
					hiddenColumns.Add(column);
				}
			}

			result.GetColumns().Clear();
			result.GetColumns().AddAll(hiddenColumns);

			return result;
		}
	}

	// Rewriting class for queries with a HAVING clause.
	internal class HavingRewriter : GroupByRewriter
	{
		public HavingRewriter(
		SqlQueryAnalyzer analyzer
		) : base(analyzer)
		{
		}

		/// <summary>
		/// Rewrites the column references in the condition through columnMap.
		/// </summary>
		private static SqlConditionNode RewriteCondition(
		SqlConditionNode condition,
		KeyedMap<SqlColumn, SqlColumn> columnMap
		)
		{
			return (SqlConditionNode) SqlColumnRewriter.RewriteExpression(condition, columnMap);
		}

		/// <summary>
		/// Columns flagged implicit_item in their metadata are replaced in place by NULL constants
		/// that keep the alias and metadata, with one log entry each. If every column is implicit,
		/// including an empty list, nothing changes; with columns a, b and an implicit c, only c
		/// becomes NULL AS c.
		/// </summary>
		protected static void ReplaceImplicitColumns(
		SqlCollection<SqlColumn> columns,
		IStatementContext context
		)
		{
			int implicitCount = 0;

			for (int index = 0; (index < columns.Size()); ++index)
			{
				SqlColumn column = columns.Get(index);

				SqlColumnMeta meta = column.GetMetadata();

				if (meta != null)
				{
					ColumnInfo info = meta.GetInfo();

					if ((info != null) && (info.GetExtraInfo("implicit_item") != null))
					{
						++implicitCount;
					}
				}
			}

			if (implicitCount == columns.Size())
			{
				return;
			}

			// The tracer is fetched only after the count shows that a replacement will happen.
			IStatementLogger logger = ExecModel.GetTracer((IDataStatement) context);

			for (int index = 0; (index < columns.Size()); ++index)
			{
				SqlColumn column = columns.Get(index);

				SqlColumnMeta meta = column.GetMetadata();

				if (meta != null)
				{
					ColumnInfo info = meta.GetInfo();

					if ((info != null) && (info.GetExtraInfo("implicit_item") != null))
					{
						SqlColumn nullColumn = new SqlConstantColumn(column.GetAlias(),
						(SqlExpression) new SqlValueExpression(SqlValue.GetNullValueInstance()), true);

						nullColumn.SetMetadata(meta);
						// Removing and then inserting at the same index keeps the column order and
						// the loop index valid.
						columns.RemoveAt(index);
						columns.Add(index, nullColumn);

						logger.LogOperation(
						"Implicitly queried column replaced with NULL constant.",
						LogLevel.Info
						);
					}
				}
			}
		}

		public static SqlConditionNode BuildHavingCondition(
		IStatementContext context,
		SqlQueryAnalyzer analyzer,
		SqlConditionNode having,
		SqlTable table,
		SqlCollection<SqlColumn> outerColumns,
		SqlCollection<SqlColumn> innerColumns,
		KeyedMap<string, string> functionMap,
		SqlCollection<SqlColumn> extraColumns
		)
		{
			ItemCollection<object> havingItems;
			SqlCollection<SqlColumn> havingColumns;
			KeyedMap<SqlColumn, SqlColumn> columnMap;
			SqlConditionNode condition;

			// A null HAVING gives null; otherwise the HAVING columns tied to the analyzer's HAVING
			// items are mapped to derived-table columns, and the condition is rewritten through
			// that map.
			if (having == null)
			{
				return null;
			}

			havingItems = analyzer.GetElements(OperationRank.Having);
			havingColumns = new SqlCollection<SqlColumn>();

			StatementRewriter.CollectPushableColumns(having, havingItems, havingColumns, analyzer, true);

			columnMap = SqlColumnRewriter.BuildColumnAliasMap(context, analyzer, havingColumns, table, outerColumns, innerColumns, functionMap, extraColumns);
			condition = RewriteCondition(having, columnMap);

			return condition;
		}

		protected override SqlQueryStatement CreateStatement(
		SqlQueryAnalyzer analyzer,
		IStatementContext context
		)
		{
			SqlStatement statement = analyzer.GetStatement2();

			if (!(statement is SqlSelectStatement)) {
				return null;
			}

			SqlCollection<SqlTable> tables = ((SqlSelectStatement) statement).GetTables();

			// Only a single-table query without joins is handled.
			if ((tables == null) || (tables.Size() > 1) || tables.Get(0).HasJoin()) {
				return null;
			}

			// outer is cloned from inner before inner is trimmed, so outer still holds HAVING,
			// ORDER BY, LIMIT and OFFSET, while inner keeps WHERE and GROUP BY.
			SqlSelectStatement inner = (SqlSelectStatement) statement.Clone();
			SqlSelectStatement outer = (SqlSelectStatement) inner.Clone();

			outer.SetCriteria(null);
			outer.SetTable(null);
			outer.SetGroupByClause(new SqlCollection<SqlExpression>(), inner.GetEachGroupBy());
			outer.SetTables(new SqlCollection<SqlTable>());
			inner.SetLimitExpr(null);
			inner.SetOffsetExpr(null);
			inner.SetOrderBy(new SqlCollection<SqlOrderSpec>());
			inner.SetHavingClause(null);

			SqlCollection<SqlColumn> innerColumns = inner.GetColumns();
			SqlCollection<SqlColumn> outerColumns = new SqlCollection<SqlColumn>();

			// Each outer column selects the inner column by its alias, under the same alias.
			foreach (SqlColumn column in innerColumns)
			{
				outerColumns.Add((SqlColumn)
				new SqlGeneralColumn(column.GetAlias(), column.GetAlias()));
			}

			outer.SetColumns(outerColumns);

			SqlConditionNode having = outer.GetHavingClause();

			ItemCollection<object> havingItems = analyzer.GetElements(OperationRank.Having);

			SqlCollection<SqlColumn> havingColumns = new SqlCollection<SqlColumn>();

			StatementRewriter.CollectPushableColumns(having, havingItems, havingColumns, analyzer, true);

			string alias = tables.Get(0).GetAlias();
			string name = tables.Get(0).GetName();
			SqlTable table = SqlTable.CreateBuilder(name).SetQuery(inner).SetAlias(alias).Build();

			outer.SetTable(table);

			// No aggregate map is passed because the outer query is not grouped, so the HAVING
			// condition, rewritten over the inner aliases, becomes the outer WHERE below.
			KeyedMap<SqlColumn, SqlColumn> columnMap = SqlColumnRewriter.BuildColumnAliasMap(context, analyzer, havingColumns, table, outerColumns, innerColumns, null, new SqlCollection<SqlColumn>());

			inner.SetColumns(innerColumns);

			SqlConditionNode criteria = RewriteCondition(having, columnMap);

			outer.SetCriteria(criteria);
			outer.SetHavingClause(null);
			// Implicit inner columns are replaced by NULL constants only after the map has been
			// built.
			ReplaceImplicitColumns(innerColumns, context);

			return outer;
		}
	}
}
