/*
 * Rewrites SQL condition trees so that NOT is pushed down toward the comparisons, building new
 * nodes rather than changing the input. Visit hands each condition to Normalize, which rebuilds
 * AND/OR nodes from normalized children and sends the operand of a NOT to Negate. Negate applies
 * De Morgan's laws to AND/OR, cancels a double NOT, flips comparison operators to their
 * complements, and keeps NOT around forms it cannot invert. Normalize and Negate call each other
 * until each NOT has been absorbed or sits around a leaf.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	sealed class ConditionNormalizer2 : SqlModifier
	{
		protected override SqlConditionNode Visit (SqlConditionNode condition)
		{
			return Normalize(condition);
		}

		/// <summary>
		/// Nodes that are neither AND/OR nor NOT, such as plain comparisons, come back as the same
		/// instance.
		/// </summary>
		static SqlConditionNode Normalize(SqlConditionNode condition)
		{
			SqlConditionNode ret = condition;

				if (condition is SqlCondition) 
				{
					SqlCondition cond = (SqlCondition)condition;
						SqlExpression left = cond.GetLeft();
						SqlExpression right = cond.GetRight();

					// Only children that are condition nodes are recursed into; other expressions
					// are kept as they stand.
					if (left is SqlConditionNode)
					{
							left = ConditionNormalizer2.Normalize((SqlConditionNode)left);
					}

					if (right is SqlConditionNode)
					{
							right = ConditionNormalizer2.Normalize((SqlConditionNode)right);
					}

						ret = new SqlCondition(left, cond.GetLogicOp(), right);
				}
				else if (condition is SqlConditionNot) 
				{
					SqlExpression operand = ((SqlConditionNot)condition).GetCondition();

					// A NOT whose operand is not a condition node is returned unchanged.
					if (operand is SqlConditionNode)
					{
							ret = Negate((SqlConditionNode)operand);
					}
				}

			return ret;
		}

		/// <summary>
		/// Returns a condition equivalent to NOT condNode.
		/// </summary>
		static SqlConditionNode Negate(SqlConditionNode condNode)
		{
			SqlConditionNode ret = condNode;

			// Subquery tests (IN SELECT, EXISTS) have no complement operator here, so they are
			// wrapped in a NOT.
			if (condNode is SqlConditionInSelect)
			{
					ret = new SqlConditionNot(condNode);
			} 
			else if (condNode is SqlConditionExists) 
			{
					ret = new SqlConditionNot(condNode);
			}
			else if (condNode is SqlCondition) 
			{
					SqlCondition cond = (SqlCondition)condNode;
					SqlExpression left = cond.GetLeft();
					SqlExpression right = cond.GetRight();
				SqlLogicalOperator op;

				if (cond.GetLogicOp() == SqlLogicalOperator.And)
				{
						op = SqlLogicalOperator.Or;
				}
				else
				{
						op = SqlLogicalOperator.And;
				}

					// De Morgan: NOT (a = 1 AND b > 2) becomes NOT a = 1 OR NOT b > 2, and
					// Normalize then negates each side to give a <> 1 OR b <= 2.
					ret = ConditionNormalizer2.Normalize(
					new SqlCondition(new SqlConditionNot(left), op, new SqlConditionNot(right))
				);
			}
			else if (condNode is SqlConditionNot) 
			{
					SqlExpression operand = ((SqlConditionNot)condNode).GetCondition();

					// Double negation: NOT NOT x is just x, normalized further; the cast assumes
					// the inner operand is a condition node.
					ret = ConditionNormalizer2.Normalize((SqlConditionNode)operand);
			}
			else if (condNode is SqlCriteria) 
			{
					SqlCriteria cri = (SqlCriteria)condNode;

					switch (cri.GetOperator())
					{
						case ComparisonType.EQUAL:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.NOT_EQUAL, cri.GetRight());
							break;
						// Each comparison maps to its complement, e.g. NOT x >= 5 becomes x < 5
						// and NOT x < 5 becomes x >= 5.
						case ComparisonType.BIGGER_EQUAL:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.SMALLER, cri.GetRight());
							break;
						case ComparisonType.BIGGER:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.SMALLER_EQUAL, cri.GetRight());
							break;
						case ComparisonType.SMALLER_EQUAL:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.BIGGER, cri.GetRight());
							break;
						case ComparisonType.SMALLER:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.BIGGER_EQUAL, cri.GetRight());
							break;
						case ComparisonType.NOT_EQUAL:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.EQUAL, cri.GetRight());
							break;
						case ComparisonType.IS_NOT:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.IS, cri.GetRight());
							break;
						case ComparisonType.NOT_IN:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.IN, cri.GetRight());
							break;
						case ComparisonType.IN:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.NOT_IN, cri.GetRight());
							break;
						case ComparisonType.IS:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.IS_NOT, cri.GetRight());
							break;
						case ComparisonType.DISTINCT_FROM:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.NOT_DISTINCT_FROM, cri.GetRight());
							break;
						case ComparisonType.NOT_DISTINCT_FROM:
							ret = new SqlCriteria(cri.GetLeft(), ComparisonType.DISTINCT_FROM, cri.GetRight());
							break;
						case ComparisonType.FALSE:
						case ComparisonType.LIKE:
							ret = new SqlConditionNot(cri);
							break;
						case ComparisonType.CUSTOM:
							// A custom operator has no known complement, so the NOT is kept
							// around the comparison.
							ret = new SqlConditionNot(cri);
							break;
						default:
							ret = new SqlConditionNot(cri);
							break;
					}
			}

				return ret;
		}
	}
}
