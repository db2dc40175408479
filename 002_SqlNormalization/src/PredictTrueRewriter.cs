/*
 * Turns each operand of a logical condition, and the operand of a NOT, into a predicate: an
 * operand that is not already a condition node is wrapped in an IS criteria with custom operator
 * text "PREDICT TRUE" against a true value.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal sealed class PredictTrueRewriter : ExpressionRewriter
	{
		protected internal override SqlConditionNode RewriteExpression(SqlConditionNode condition)
		{
			if (condition is SqlCondition)
			{
				SqlCondition logical = (SqlCondition)condition;
				// The base dispatch sends nested condition nodes back into this override, so
				// wrapping reaches every level of nested logical conditions.
				SqlExpression left = RewriteExpression(logical.GetLeft());
				if (!(left is SqlConditionNode))
				{
					left = new SqlCriteria(left, ComparisonType.IS, "PREDICT TRUE", new SqlValueExpression(SqlValue.GetTrueValueInstance()));
				}
				SqlExpression right = RewriteExpression(logical.GetRight());
				if (!(right is SqlConditionNode))
				{
					right = new SqlCriteria(right, ComparisonType.IS, "PREDICT TRUE", new SqlValueExpression(SqlValue.GetTrueValueInstance()));
				}
				if (left != logical.GetLeft() || right != logical.GetRight())
				{
					condition = new SqlCondition(left, logical.GetLogicOp(), right);
					return condition;
				}
			}
			else if (condition is SqlConditionNot)
			{
				// The NOT's operand is wrapped but not rewritten, and a NOT over a condition node
				// is returned unchanged.
				SqlConditionNot negation = (SqlConditionNot)condition;
				SqlExpression inner = negation.GetCondition();
				if (!(inner is SqlConditionNode))
				{
					SqlValue trueValue = new SqlValue(SqlValueType.BOOLEAN, "TRUE");
					return new SqlConditionNot(new SqlCriteria(inner, ComparisonType.IS, "PREDICT TRUE", new SqlValueExpression(trueValue)));
				}
			}
			else
			{
				return base.RewriteExpression(condition);
			}
			return condition;
		}
	}
}
