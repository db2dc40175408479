/*
 * Removes comparisons on excluded columns from the criteria clause of a parsed SQL statement.
 * While that clause is visited, any general column whose name matches an entry in the list is
 * replaced by null. A comparison that loses either side is dropped, and a logical condition that
 * loses one side collapses to the other: excluding b turns a = 1 AND b = 2 into a = 1. A condition
 * that loses both sides is dropped as well.
 */
using SqlNormalization;

namespace SqlNormalization
{
	internal class ExcludeColumnsModifier : EvdeFen.Sql.SqlModifier
	{
		private string[] excludedColumns;

		public ExcludeColumnsModifier(string[] aColumns)
		{
			excludedColumns = aColumns;
		}

		protected override EvdeFen.Sql.SqlExpression Visit(EvdeFen.Sql.SqlExpression aExpr)
		{
			if (EvdeFen.Sql.CLAUSE_TYPE.CRITERIA == _clause && aExpr is EvdeFen.Sql.SqlGeneralColumn)
			{
				string cname = ((EvdeFen.Sql.SqlGeneralColumn)aExpr).GetColumnName();
				{
					int i = 0;
					while (i < excludedColumns.Length)
					{
						string kw = excludedColumns[i];
						if (StringHelper.IsKeyMatch(kw, cname))
						{
							return null;
						}
						i++;
					}
				}
			}
			return base.Visit(aExpr);
		}

		protected override EvdeFen.Sql.SqlConditionNode Visit(EvdeFen.Sql.SqlConditionNode aExpr)
		{
			if (aExpr is EvdeFen.Sql.SqlCondition)
			{
				EvdeFen.Sql.SqlCondition cond = (EvdeFen.Sql.SqlCondition)aExpr;
				EvdeFen.Sql.SqlExpression left = Visit(cond.GetLeft());
				EvdeFen.Sql.SqlExpression right = Visit(cond.GetRight());
				// When neither side changed, the original node is returned, so conditions without
				// excluded columns keep their identity.
				if (left != cond.GetLeft() || right != cond.GetRight())
				{
					if (left != null && right != null)
					{
						return new EvdeFen.Sql.SqlCondition(left, cond.GetLogicOp(), right);
					}
					if (left != null)
					{
						return (EvdeFen.Sql.SqlConditionNode)left;
					}
					if (right != null)
					{
						return (EvdeFen.Sql.SqlConditionNode)right;
					}
					return null;
				}
				return cond;
			}
			else if (aExpr is EvdeFen.Sql.SqlCriteria)
			{
				EvdeFen.Sql.SqlCriteria crit = (EvdeFen.Sql.SqlCriteria)aExpr;
				EvdeFen.Sql.SqlExpression left = Visit(crit.GetLeft());
				EvdeFen.Sql.SqlExpression right = Visit(crit.GetRight());
				if (left != crit.GetLeft() || right != crit.GetRight())
				{
					if (left != null && right != null)
					{
						return new EvdeFen.Sql.SqlCriteria(left, crit.GetOperator(), right);
					}
					return null;
				}
				return crit;
			}
			return base.Visit(aExpr);
		}
	}
}
