using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// This class rearranges WHERE clause for query optimization.
	/// </summary>
	internal sealed class CaseConditionRewriter : SqlModifier
	{
		protected override SqlConditionNode Visit(SqlConditionNode node)
		{
			return VisitOrCondition(node);
		}

		/// <summary>
		/// Rebuilds AND/OR trees bottom up and rewrites a comparison against a CASE whose first
		/// condition is "x IN (...) OR y IS NULL" and whose value equals the compared constant.
		/// </summary>
		private static SqlConditionNode VisitOrCondition(SqlConditionNode node)
		{
			if (node is SqlCondition)
			{
				SqlCondition condition = (SqlCondition)node;
				SqlExpression left = condition.GetLeft();
				SqlExpression right = condition.GetRight();
				if (left is SqlConditionNode)
				{
					left = VisitOrCondition((SqlConditionNode)left);
				}
				if (right is SqlConditionNode)
				{
					right = VisitOrCondition((SqlConditionNode)right);
				}
				return new SqlCondition(left, condition.GetLogicOp(), right);
			}
			else if (node is SqlCriteria)
			{
				SqlCriteria condition = (SqlCriteria)node;
				if (condition.GetLeft() is SqlFormulaColumn && condition.GetRight() is SqlValueExpression)
				{
					SqlFormulaColumn left = (SqlFormulaColumn)condition.GetLeft();
					string rightValue = condition.GetRight().Evaluate().GetValueAsString("");
					if (left.GetColumnName().Equals("CASE"))
					{
						SqlCollection<SqlExpression> parameters = left.GetParameters();
						// Parameter 1 must be the OR condition and parameter 2 the CASE's result
						// value.
						if (parameters.Get(1) is SqlCondition && parameters.Get(2) is SqlValueExpression)
						{
							SqlCondition expression = (SqlCondition)parameters.Get(1);
							if (expression.GetLeft() is SqlCriteria && expression.GetRight() is SqlCriteria)
							{
								SqlCriteria leftCriteria = (SqlCriteria)expression.GetLeft();
								SqlCriteria rightCriteria = (SqlCriteria)expression.GetRight();
								if (expression.GetLogicOp() == SqlLogicalOperator.Or
									&& leftCriteria.GetOperator() == ComparisonType.IN
									&& rightCriteria.GetOperator() == ComparisonType.IS
									&& rightCriteria.GetRight().Evaluate().IsNull())
								{
									string leftValue = parameters.Get(2).Evaluate().GetValueAsString("");
									// Only "CASE ... <> v" with the same v, one WHEN and an ELSE
									// value that is neither v nor NULL is rewritten: "CASE WHEN a
									// IN (l) OR b IS NULL THEN 'v' ELSE 'w' END <> 'v'" becomes
									// "a NOT IN (l) AND b IS NOT NULL".
									if (condition.GetOperator() == ComparisonType.NOT_EQUAL && leftValue.Equals(rightValue)
										&& parameters.Size() == 4 && parameters.Get(3) is SqlValueExpression
										&& !parameters.Get(3).Evaluate().IsNull() && !parameters.Get(3).Evaluate().GetValueAsString("").Equals(rightValue))
									{
										SqlCriteria newLeft = new SqlCriteria(leftCriteria.GetLeft(), ComparisonType.NOT_IN, leftCriteria.GetRight());
										SqlCriteria newRight = new SqlCriteria(rightCriteria.GetLeft(), ComparisonType.IS_NOT, rightCriteria.GetRight());
										return new SqlCondition(newLeft, SqlLogicalOperator.And, newRight);
									}
								}
							}
						}
					}
				}
				return node;
			}
			else
			{
				return node;
			}
		}
	}
}
