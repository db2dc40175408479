/*
 * InSelectNormalizer rewrites subquery comparisons into IN form. A non-ALL = comparison becomes
 * IN, and <> ALL becomes a SqlConditionNot over an IN; other conditions go to the base visitor.
 */
using System.Data.SqlTypes;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class InSelectNormalizer : SqlModifier
	{
		protected override SqlConditionNode Visit(SqlConditionNode root)
		{
			SqlConditionNode ret;
			
			if(root is SqlConditionInSelect)
			{
				var condition = (SqlConditionInSelect)(root);
				
				if(condition.GetOperator() == ComparisonType.EQUAL && !condition.IsAll())
				{
					//	=	~ IN
					ret = new SqlConditionInSelect(condition.GetLeft(), condition.GetRightQuery(), false, ComparisonType.IN);
				}
				else if(condition.GetOperator() == ComparisonType.NOT_EQUAL && condition.IsAll())
				{
					//	<>	~ NOT IN
					ret = new SqlConditionNot(new SqlConditionInSelect(condition.GetLeft(), condition.GetRightQuery(), false, ComparisonType.IN));
				}
				else
				{
					ret = base.Visit(root);
				}
			}
			else
			{
				ret = base.Visit(root);
			}
			
			return ret;
		}
	}
}
