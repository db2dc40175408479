/*
 * Builds on the nested-limit rewrite. When the limit is a literal and the analyzer reports no
 * Limit elements, the inner query's limit is raised by the outer offset.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class LimitValueRewriter : NestedLimitRewriter
	{
		public LimitValueRewriter(SqlQueryAnalyzer analyzer)
			: base(analyzer)
		{
		}

		protected override SqlQueryStatement CreateStatement(SqlQueryAnalyzer analyzer, IStatementContext context)
		{
			SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)base.CreateStatement(analyzer, context);
			if (sqlSelectStatement == null)
			{
				return null;
			}
			SqlExpression limitExpr = sqlSelectStatement.GetLimitExpr();
			if (limitExpr is SqlValueExpression && analyzer.GetElements(OperationRank.Limit) == null)
			{
				int offset = sqlSelectStatement.GetOffset();
				int limit = sqlSelectStatement.GetLimit();
				// For example, LIMIT 10 OFFSET 5 gives the inner query a limit of 15. A limit of
				// -1 or a zero offset leaves the inner query unchanged.
				if (limit > -1 && offset > 0)
				{
					limit += offset;
					SqlValueExpression limitValue = new SqlValueExpression(new SqlValue(11, limit, null));
					// The wrapper's table carries the inner query; the new limit goes there, not
					// on the wrapper.
					SqlSelectStatement sqlSelectStatement2 = (SqlSelectStatement)sqlSelectStatement.GetTable().GetQuery();
					sqlSelectStatement2.SetLimitExpr(limitValue);
				}
			}
			return sqlSelectStatement;
		}
	}
}
