/*
 * Moves a SELECT's LIMIT onto a wrapping nested select, and decides whether the OFFSET stays
 * inside or moves to the wrapper. It stays inside when present and the analyzer reports no Offset
 * elements. Under block-based slicing it also stays inside when the query is simple: no join,
 * offset, grouping, ordering, filter, HAVING or aggregate. A simple query is re-aliased as a
 * nested query, and its limit is stored in the context. ContainsAggregate and HasNoAggregates
 * serve that test.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class NestedLimitRewriter : OrderPushdownRewriter
	{
		public NestedLimitRewriter(SqlQueryAnalyzer analyzer)
			: base(analyzer)
		{
		}

		/// <summary>
		/// Recursive: true when the formula's name is an aggregate or any formula parameter
		/// contains one. Parameters that are not formulas are not searched.
		/// </summary>
		private static bool ContainsAggregate(SqlFormulaColumn formula)
		{
			if (SelectRewriter.IsAggregateName(formula.GetColumnName()))
			{
				return true;
			}
			using (SqlCollectionEnum<SqlExpression> enumerator = formula.GetParameters().GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlExpression parameter = enumerator.Current;
					if (parameter is SqlFormulaColumn && NestedLimitRewriter.ContainsAggregate((SqlFormulaColumn)parameter))
					{
						return true;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// True when no column is a formula containing an aggregate; an empty list gives true.
		/// </summary>
		private static bool HasNoAggregates(SqlCollection<SqlColumn> columns)
		{
			using (SqlCollectionEnum<SqlColumn> enumerator = columns.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlColumn column = enumerator.Current;
					if (column is SqlFormulaColumn && NestedLimitRewriter.ContainsAggregate((SqlFormulaColumn)column))
					{
						return false;
					}
				}
			}
			return true;
		}

		public override bool IsPassThrough()
		{
			return false;
		}

		protected override SqlQueryStatement CreateStatement(SqlQueryAnalyzer analyzer, IStatementContext context)
		{
			SqlStatement statement = analyzer.GetStatement2();
			if (!(statement is SqlSelectStatement))
			{
				return null;
			}
			SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)analyzer.GetStatement2().Clone();
			SqlExpression offsetExpr = sqlSelectStatement.GetOffsetExpr();
			SqlExpression limitExpr = sqlSelectStatement.GetLimitExpr();
			bool offsetInside = offsetExpr != null && analyzer.GetElements(OperationRank.Offset) == null;
			// The clone always loses its limit; the limit is handed to the wrapper below.
			sqlSelectStatement.SetLimitExpr(null);
			if (!offsetInside)
			{
				sqlSelectStatement.SetOffsetExpr(null);
				SqlTable table = statement.GetTable();
				object tip = analyzer.GetExecutionTip(table);
				if (tip is SlicingMode && ((SlicingMode)tip).IsBlockBased())
				{
					// offsetExpr == null is required, so this path only turns on block mode and
					// never keeps a real offset inside.
					bool simpleQuery = !sqlSelectStatement.IsJoinQuery() && offsetExpr == null && (sqlSelectStatement.GetGroupBy() == null || sqlSelectStatement.GetGroupBy().Size() == 0) && (sqlSelectStatement.GetOrderBy() == null || sqlSelectStatement.GetOrderBy().Size() == 0) && sqlSelectStatement.GetCriteria() == null && sqlSelectStatement.GetHavingClause() == null && NestedLimitRewriter.HasNoAggregates(sqlSelectStatement.GetColumns());
					offsetInside = simpleQuery;
					if (offsetInside)
					{
						sqlSelectStatement = new AliasedSelectStatement(sqlSelectStatement, true, AliasedSelectStatement.SelectMode.opt_NestedQuery);
						// The context receives its own copy of the limit, keyed by the re-aliased
						// table.
						context.SetLimit(sqlSelectStatement.GetTable(), (SqlExpression)limitExpr.Clone());
					}
				}
			}
			string alias = StatementRewriter.NextAlias("NESTED_QUERY_mq1234567890");
			SqlSelectStatement sqlSelectStatement2 = StatementRewriter.WrapInNestedSelect(sqlSelectStatement, alias, limitExpr);
			// The offset removed from the clone goes on the wrapper; offsetExpr may be null here.
			if (!offsetInside)
			{
				sqlSelectStatement2.SetOffsetExpr(offsetExpr);
			}
			return sqlSelectStatement2;
		}
	}
}
