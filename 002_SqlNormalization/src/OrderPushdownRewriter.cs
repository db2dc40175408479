/*
 * Splits a single-table select into an outer select over a nested inner query built from the same
 * statement, then decides how much of the ORDER BY can move into that inner query. The inner query
 * loses limit and offset, while the outer one loses criteria, having and grouping. PushOrderByDown
 * rewrites every order spec for the outer query through a column alias map. It also trims the
 * incoming list to its pushable leading run and records those positions in a context variable.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class OrderPushdownRewriter : HavingRewriter
	{
		public OrderPushdownRewriter(SqlQueryAnalyzer analyzer)
			: base(analyzer)
		{
		}

		public override bool IsPassThrough()
		{
			return false;
		}

		/// <summary>
		/// True when item is the same object as orderSpec, or is an order spec whose expression is
		/// equal by == to orderSpec's expression.
		/// </summary>
		private static bool IsSameOrderSpec(SqlOrderSpec orderSpec, object item)
		{
			bool result;
			if (item == orderSpec)
			{
				result = true;
			}
			else if (item is SqlOrderSpec)
			{
				result = ((SqlOrderSpec)item).GetExpr() == orderSpec.GetExpr();
			}
			else
			{
				result = false;
			}
			return result;
		}

		public static SqlCollection<SqlOrderSpec> PushOrderByDown(bool pushable, SqlQueryAnalyzer analyzer, IStatementContext context, SqlCollection<SqlOrderSpec> orderBy, SqlTable table, SqlCollection<SqlColumn> outerColumns, SqlCollection<SqlColumn> innerColumns, KeyedMap<string, string> aliases, SqlCollection<SqlColumn> extraColumns)
		{
			SqlCollection<SqlOrderSpec> result = new SqlCollection<SqlOrderSpec>();
			if (orderBy != null && orderBy.Size() != 0)
			{
				ItemCollection<object> orderItems = analyzer.GetElements(OperationRank.OrderBy);
				SqlCollection<SqlColumn> pushedColumns = new SqlCollection<SqlColumn>();
				int pushedCount = 0;
				using (SqlCollectionEnum<SqlOrderSpec> enumerator = orderBy.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						SqlOrderSpec orderSpec = enumerator.Current;
						int index = 0;
						// A spec stops being pushable when it matches any item the analyzer lists
						// under OrderBy. pushable is never set back to true, so once one spec
						// fails, every later spec fails too, and pushedCount counts only the
						// leading run.
						while (pushable && index < orderItems.GetCount())
						{
							pushable = !OrderPushdownRewriter.IsSameOrderSpec(orderSpec, orderItems.ItemAt(index));
							index++;
						}
						// This runs for every spec, even after pushing has stopped, so
						// pushedColumns is gathered from the whole list before the alias map is
						// built.
						bool collected = StatementRewriter.CollectPushableColumns(orderSpec.GetExpr(), orderItems, pushedColumns, analyzer, true);
						pushable = (!collected ? false : pushable);
						if (pushable)
						{
							pushedCount++;
						}
					}
				}
				KeyedMap<SqlColumn, SqlColumn> columnMap = SqlColumnRewriter.BuildColumnAliasMap(context, analyzer, pushedColumns, table, outerColumns, innerColumns, aliases, extraColumns);
				int position = 0;
				// When nothing is pushable, every spec is rewritten into the result and the
				// incoming list is emptied.
				if (pushedCount == 0)
				{
					using (SqlCollectionEnum<SqlOrderSpec> enumerator = orderBy.GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							SqlOrderSpec orderSpec = enumerator.Current;
							SqlExpression expression = SqlColumnRewriter.RewriteExpression(orderSpec.GetExpr(), columnMap);
							SqlOrderSpec rewritten = new SqlOrderSpec(expression, orderSpec.GetOrder(), orderSpec.IsNullsFirst(), orderSpec.HasNulls());
							result.Add(rewritten);
						}
					}
					orderBy.Clear();
				}
				else
				{
					string text = "";
					using (SqlCollectionEnum<SqlOrderSpec> enumerator = orderBy.GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							SqlOrderSpec orderSpec = enumerator.Current;
							SqlExpression expression = SqlColumnRewriter.RewriteExpression(orderSpec.GetExpr(), columnMap);
							SqlOrderSpec rewritten = new SqlOrderSpec(expression, orderSpec.GetOrder(), orderSpec.IsNullsFirst(), orderSpec.HasNulls());
							result.Add(rewritten);
							if (position < pushedCount)
							{
								// Example: with three specs and the first two pushable, text
								// becomes "0,1,", the result holds all three rewritten specs, and
								// the loop below trims the list to the first two.
								text = text + position + ",";
							}
							position++;
						}
					}
					context.SetContextVariable("__partially_pushed_order_by_items__", text);
					while (orderBy.Size() > pushedCount)
					{
						orderBy.RemoveAt(orderBy.Size() - 1);
					}
				}
				return result;
			}
			// A null or empty ORDER BY yields an empty collection, not null.
			return result;
		}

		protected override SqlQueryStatement CreateStatement(SqlQueryAnalyzer analyzer, IStatementContext context)
		{
			SqlStatement statement = analyzer.GetStatement2();
			if (!(statement is SqlSelectStatement))
			{
				return null;
			}
			SqlCollection<SqlTable> tables = ((SqlSelectStatement)statement).GetTables();
			SqlTable firstTable = (tables.Size() > 0) ? tables.Get(0) : null;
			// Only a single table without a join qualifies; any other shape gets no rewrite.
			if (tables.Size() != 1 || firstTable == null || firstTable.HasJoin())
			{
				return null;
			}
			SqlTable table = statement.GetTable();
			object tip = analyzer.GetExecutionTip(table);
			AliasedSelectStatement outer = new AliasedSelectStatement((SqlSelectStatement)statement);
			AliasedSelectStatement inner;
			// A block-based SlicingMode tip or a TimeSpanSlicing tip builds the inner query in
			// nested-query mode.
			if ((tip is SlicingMode && ((SlicingMode)tip).IsBlockBased()) || tip is TimeSpanSlicing)
			{
				inner = new AliasedSelectStatement((SqlSelectStatement)statement, true, AliasedSelectStatement.SelectMode.opt_NestedQuery);
			}
			else
			{
				inner = new AliasedSelectStatement((SqlSelectStatement)statement);
			}
			inner.SetLimitExpr(null);
			inner.SetOffsetExpr(null);
			outer.SetCriteria(null);
			outer.SetHavingClause(null);
			outer.SetGroupByClause(new SqlCollection<SqlExpression>(), inner.GetEachGroupBy());
			string tableName = statement.GetTableName();
			string alias = statement.GetTable().GetAlias();
			// The new table reuses the original name and alias, takes the inner query as its
			// source, and replaces the outer query's table.
			SqlTable symbol = SqlTable.CreateBuilder(tableName).SetQuery(inner).SetAlias(alias).Build();
			outer.SetTable(symbol);
			// The original select list is read here, before fresh empty lists are set on both
			// queries. ExpandSelectList fills both new lists, and a false result abandons the
			// rewrite.
			SqlCollection<SqlColumn> columns = ((SqlSelectStatement)inner).GetColumns();
			SqlCollection<SqlColumn> outerColumns = new SqlCollection<SqlColumn>();
			outer.SetColumns(outerColumns);
			SqlCollection<SqlColumn> innerColumns = new SqlCollection<SqlColumn>();
			inner.SetColumns(innerColumns);
			if (!SqlColumnRewriter.ExpandSelectList(context, analyzer, columns, symbol, outerColumns, innerColumns, null, outer.GetColumns()))
			{
				return null;
			}
			bool canPush = analyzer.CanPushOrderBy(true);
			// The order list obtained from inner is trimmed in place by PushOrderByDown, while the
			// outer query receives every spec rewritten against its own columns.
			SqlCollection<SqlOrderSpec> rhs = OrderPushdownRewriter.PushOrderByDown(canPush, analyzer, context, inner.GetOrderBy(), symbol, outerColumns, innerColumns, null, outer.GetColumns());
			outer.SetOrderBy(rhs);
			HavingRewriter.ReplaceImplicitColumns(innerColumns, context);
			return outer;
		}
	}
}
