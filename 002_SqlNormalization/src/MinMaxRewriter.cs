/*
 * Rewrites a plain single-table SELECT whose columns are all MIN, or all MAX, of one same column
 * into an outer aggregate over an ORDER BY ... LIMIT 1 subquery. ResolveStatement screens the
 * statement and calls IsMinMaxColumn on each select column; that call queues eligible aggregates
 * in the instance field localAggregates. It then reads them back to build the inner and outer
 * queries. CreateResult decides from the data accessor's evaluation whether the rewritten
 * statement proceeds to the base result.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class MinMaxRewriter : TableAwareBuilder
	{
		private static string MinName = "MIN";

		private static string MaxName = "MAX";

		/// <summary>
		/// Written by IsMinMaxColumn and read by the second loop of ResolveStatement, so those two
		/// steps must run in that order on the same instance.
		/// </summary>
		private ItemCollection<SqlFormulaColumn> localAggregates = new ItemCollection<SqlFormulaColumn>();

		public MinMaxRewriter(IStatementContext context, IFunctionResolver resolver)
			: base(context, resolver)
		{
		}

		/// <summary>
		/// Accepts only non-remote MIN/MAX with exactly one bare column argument and queues them
		/// in localAggregates for the rewrite below.
		/// </summary>
		private bool IsMinMaxColumn(SqlExpression expression)
		{
			IFunction function = FindAggregate(expression);
			if (function != null && (StringComparisons.EqualsIgnoreCase(function.GetName(), MinName) || StringComparisons.EqualsIgnoreCase(function.GetName(), MaxName)))
			{
				SqlCollection<SqlExpression> parameters = ((SqlFormulaColumn)expression).GetParameters();
				if (parameters != null && parameters.Size() == 1 && parameters.Get(0) is SqlGeneralColumn)
				{
					// A remote MIN/MAX makes the column ineligible, and ResolveStatement then
					// abandons the whole rewrite.
					if (!IsRemoteFunction(function))
					{
						localAggregates.Add((SqlFormulaColumn)expression);
					}
					else
					{
						return false;
					}
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Returns null on GROUP BY, ORDER BY, HAVING, a table count other than one, or a table
		/// that is joined, nested or function-valued. The rewrite supplies its own ORDER BY and
		/// LIMIT over one plain table.
		/// </summary>
		protected override SqlQueryStatement ResolveStatement(IStatementContext context)
		{
			SqlQueryStatement select = context.GetQuery().GetQuery().GetSelect();
			if (!(select is SqlSelectStatement))
			{
				return null;
			}
			if (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0)
			{
				return null;
			}
			if (select.GetOrderBy() != null && select.GetOrderBy().Size() > 0)
			{
				return null;
			}
			SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)select;
			if (sqlSelectStatement.GetHavingClause() != null)
			{
				return null;
			}
			SqlCollection<SqlTable> tables = sqlSelectStatement.GetTables();
			if (tables == null || tables.Size() != 1)
			{
				return null;
			}
			SqlTable table = select.GetTable();
			if (table.HasJoin() || table.IsNestedQueryTable() || table.IsNestedJoinTable() || table.IsFunctionValueTable())
			{
				return null;
			}
			SqlCollectionEnum<SqlColumn> enumerator = select.GetColumns().GetEnumerator();
			try
			{
				while (true)
				{
					if (!enumerator.MoveNext())
					{
						break;
					}
					SqlColumn current = enumerator.Current;
					// A single column that is not an eligible MIN/MAX cancels the rewrite.
					if (!IsMinMaxColumn(current))
					{
						return null;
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
			SqlGeneralColumn target = null;
			SqlFormulaColumn funCol = null;
			SqlCollection<SqlColumn> sqlCollection = null;
			ItemEnumerator<SqlFormulaColumn> enumerator2 = localAggregates.GetItemEnumerator();
			try
			{
				while (enumerator2.MoveNext())
				{
					SqlFormulaColumn current2 = enumerator2.get_Current();
					SqlCollection<SqlExpression> parameters2 = current2.GetParameters();
					if (parameters2 == null || parameters2.Size() > 1)
					{
						return null;
					}
					SqlExpression sqlExpression = parameters2.Get(0);
					if (!(sqlExpression is SqlGeneralColumn))
					{
						return null;
					}
					SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)sqlExpression;
					// The first queued aggregate fixes the target column and function. A later one
					// with a different column name, or MIN mixed with MAX, cancels the rewrite.
					if (target == null)
					{
						target = sqlGeneralColumn;
						funCol = current2;
					}
					else if (!StringComparisons.EqualsIgnoreCase(target.GetColumnName(), sqlGeneralColumn.GetColumnName()) || !StringComparisons.EqualsIgnoreCase(funCol.GetColumnName(), current2.GetColumnName()))
					{
						return null;
					}
					// Each aggregate becomes a plain reference to its argument column on a clone
					// of the table, carrying the aggregate's alias.
					SqlGeneralColumn item = new SqlGeneralColumn((SqlTable)table.Clone(), sqlGeneralColumn.GetColumnName(), current2.GetAlias());
					if (sqlCollection == null)
					{
						sqlCollection = new SqlCollection<SqlColumn>();
					}
					sqlCollection.Add(item);
				}
			}
			finally
			{
				((IDisposable)enumerator2).Dispose();
			}
			// Null when nothing was queued.
			if (target == null)
			{
				return null;
			}
			// MIN sorts ascending and MAX descending, so the one row kept by LIMIT 1 holds the
			// extreme value. E.g. SELECT MAX(p) AS hi FROM t becomes SELECT MAX(hi) over the
			// subquery SELECT t.p AS hi FROM t ORDER BY t.p DESC LIMIT 1, aliased t.
			bool flag = StringComparisons.EqualsIgnoreCase(funCol.GetColumnName(), MinName);
			SqlSelectStatement sqlSelectStatement2 = (SqlSelectStatement)select.Clone();
			sqlSelectStatement2.SetColumns(sqlCollection);
			SqlGeneralColumn expr = new SqlGeneralColumn((SqlTable)table.Clone(), target.GetColumnName());
			SqlOrderSpec item2 = new SqlOrderSpec(expr, flag ? SortOrder.ASC : SortOrder.DESC, true, false);
			SqlCollection<SqlOrderSpec> sqlCollection2 = new SqlCollection<SqlOrderSpec>();
			sqlCollection2.Add(item2);
			sqlSelectStatement2.SetOrderBy(sqlCollection2);
			sqlSelectStatement2.SetLimitExpr(new SqlValueExpression(SqlValueType.NUMBER, "1"));
			SqlCollection<SqlColumn> sqlCollection3 = new SqlCollection<SqlColumn>();
			enumerator = sqlCollection.GetEnumerator();
			try
			{
				while (true)
				{
					if (!enumerator.MoveNext())
					{
						break;
					}
					SqlColumn current3 = enumerator.Current;
					SqlCollection<SqlExpression> sqlCollection4 = new SqlCollection<SqlExpression>();
					// The outer query applies the same aggregate again to each inner column,
					// referenced by its alias, over the one-row subquery.
					sqlCollection4.Add(new SqlGeneralColumn(current3.GetAlias()));
					SqlFormulaColumn item3 = new SqlFormulaColumn(flag ? MinName : MaxName, sqlCollection4);
					sqlCollection3.Add(item3);
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((IDisposable)enumerator).Dispose();
				}
			}
			// The inner query becomes a nested table under the original table alias, inside a new
			// statement built with the context's dialect processor.
			SqlTable sqlTable = SqlTable.CreateNestedQueryBuilder(sqlSelectStatement2).SetAlias(table.GetAlias()).Build();
			SqlSelectStatement sqlSelectStatement3 = sqlSelectStatement = new SqlSelectStatement(context.GetDialectProcessor());
			sqlSelectStatement.SetTable(sqlTable);
			sqlSelectStatement3.SetColumns(sqlCollection3);
			return sqlSelectStatement;
		}

		/// <summary>
		/// None returns null. Partial runs the analyzer, logs its rank, and goes on to the base
		/// result only when it reports the ORDER BY can be pushed. Any other result goes straight
		/// to the base result.
		/// </summary>
		protected override MockQueryRunner CreateResult(IDataAccessor e, IStatementContext query, bool ignoreErrorsFlag)
		{
			EvdeFen.Sql.SQLQuery query2 = query.GetQuery();
			IQueryEvaluationResult queryEvaluationResult = e.EvaluateStatement(query);
			switch (queryEvaluationResult.GetResultInfo())
			{
			default:
				return base.CreateResult(e, query, ignoreErrorsFlag);
			case ResultInfo.Partial:
			{
				IStatementLogger tracer = ExecModel.GetTracer(query);
				SqlQueryAnalyzer analyzer = new SqlQueryAnalyzer(query2.GetQuery().GetStatement(), e.GetDataConnection(), e.GetSettings(), tracer);
				analyzer.Analyze(queryEvaluationResult, false);
				tracer.LogEvaluation(queryEvaluationResult, analyzer.GetRank());
				if (analyzer.CanPushOrderBy(false))
				{
					break;
				}
				return null;
			}
			case ResultInfo.None:
				return null;
			}
			return base.CreateResult(e, query, ignoreErrorsFlag);
		}
	}
}
