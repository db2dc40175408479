/*
 * ConditionNormalizer moves literals to the right of comparisons. A criterion with a value on the
 * left and a column on the right is rebuilt column-first with its operator mirrored, and logical
 * conditions are rebuilt around their normalized children.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class ConditionNormalizer : SqlModifier
	{
		/// <summary>
		/// Normalize does its own recursion, so base.Visit is not called for condition roots.
		/// </summary>
		protected override SqlConditionNode Visit(SqlConditionNode root)
		{
			return Normalize(root);
		}

		private static SqlConditionNode Normalize(SqlConditionNode root)
		{
			SqlConditionNode ret = root;
			
			if(root is SqlCondition)
			{
				var s = (SqlCondition)(root);
				SqlExpression left_node = s.GetLeft();
				SqlExpression right_node = s.GetRight();
				
				if(left_node is SqlConditionNode)
				{
					left_node = Normalize((SqlConditionNode)(left_node));
				}
				
				if(right_node is SqlConditionNode)
				{
					right_node = Normalize((SqlConditionNode)(right_node));
				}
				
				// Each SqlCondition is rebuilt even when neither child changed.
				ret = new SqlCondition(left_node, s.GetLogicOp(), right_node);
			}
			else if(root is SqlCriteria)
			{
				var r = (SqlCriteria)(root);
				
				// Column-against-column and value-against-value criteria, and operators not in the
				// switch, keep the original node.
				if(r.GetRight() is SqlGeneralColumn &&
					r.GetLeft() is SqlValueExpression)
				{
					switch(r.GetOperator())
					{
						case ComparisonType.EQUAL:
							ret = new SqlCriteria(r.GetRight(), ComparisonType.EQUAL, r.GetLeft());
							break;
						// Mirroring keeps the meaning: 5 >= col becomes col <= 5.
						case ComparisonType.BIGGER_EQUAL:
							ret = new SqlCriteria(r.GetRight(), ComparisonType.SMALLER_EQUAL, r.GetLeft());
							break;
						case ComparisonType.BIGGER:
							ret = new SqlCriteria(r.GetRight(), ComparisonType.SMALLER, r.GetLeft());
							break;
						case ComparisonType.SMALLER_EQUAL:
							ret = new SqlCriteria(r.GetRight(), ComparisonType.BIGGER_EQUAL, r.GetLeft());
							break;
						case ComparisonType.SMALLER:
							ret = new SqlCriteria(r.GetRight(), ComparisonType.BIGGER, r.GetLeft());
							break;
						case ComparisonType.NOT_EQUAL:
							ret = new SqlCriteria(r.GetRight(), ComparisonType.NOT_EQUAL, r.GetLeft());
							break;
					}
				}
			}
			
			return ret;
		}
	}
}
