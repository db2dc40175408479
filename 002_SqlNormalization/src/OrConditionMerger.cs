/*
 * Folds OR-ed comparisons on the same column into one IN comparison. At each OR node, Visit tries
 * both operand orders. Two EQUAL or IN comparisons on one column become a single IN. A comparison
 * OR-ed with a nested OR is matched against a comparison found inside that nested OR. The two are
 * merged, the found comparison is cut out of the nested OR by CriteriaReplacer on a throwaway
 * statement, and what remains is OR-ed with the merged comparison.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Merges OR-ed equality and IN comparisons on the same column into a single IN comparison.
	/// </summary>
	internal sealed class OrConditionMerger : SqlModifier
	{
		protected override SqlConditionNode Visit(SqlConditionNode node)
		{
			// The node returned by base.Visit is what gets inspected and, if nothing merges,
			// returned unchanged.
			SqlConditionNode csn = base.Visit(node);
			if (csn is SqlCondition)
			{
				SqlCondition cc = (SqlCondition)csn;
				SqlExpression left = cc.GetLeft(), right = cc.GetRight();
				if (cc.GetLogicOp() == SqlLogicalOperator.Or)
				{
					SqlConditionNode scn = TryCombineOr(cc, left, right);
					if (scn != null)
						return scn;
					// The swapped call catches pairs that TryCombineOr only accepts in one order:
					// for "a IN (1,2) OR a = 3" the first call fails, and this one yields "a IN
					// (1,2,3)".
					scn = TryCombineOr(cc, right, left);
					if (scn != null)
						return scn;
				}
			}
			return csn;
		}

		private SqlConditionNode TryCombineOr(SqlCondition csc, SqlExpression left, SqlExpression right)
		{
			if (IsEqualComp(left, ComparisonType.EQUAL) && IsEqualComp(right, ComparisonType.EQUAL) && SharesColumn((SqlCriteria)left, (SqlCriteria)right))
			{
				return CombineEqualComps((SqlCriteria)left, (SqlCriteria)right);
			}
			if (IsEqualComp(left, ComparisonType.EQUAL) && IsEqualComp(right, ComparisonType.IN) && SharesColumn((SqlCriteria)left, (SqlCriteria)right))
			{
				return CombineEqualWithInComp((SqlCriteria)left, (SqlCriteria)right);
			}
			if (IsEqualComp(left, ComparisonType.IN) && IsEqualComp(right, ComparisonType.IN) && SharesColumn((SqlCriteria)left, (SqlCriteria)right))
			{
				return CombineInComps((SqlCriteria)left, (SqlCriteria)right);
			}
			// The cast to SqlCriteria holds because IsEqualComp has already confirmed the type.
			if((IsEqualComp(left, ComparisonType.EQUAL) || IsEqualComp(left, ComparisonType.IN)) && right is SqlCondition && ((SqlCondition)right).GetLogicOp() == SqlLogicalOperator.Or)
			{
				return CombineExpressionWithORCondition(csc, (SqlCondition)right, (SqlCriteria)left);
			}
			return null;
		}

		private SqlConditionNode CombineExpressionWithORCondition(SqlCondition ms, SqlCondition condition, SqlCriteria leftCom)
		{
			SqlCriteria isCom = GetRelatedComparisonFromCondition(leftCom, condition);

			if (isCom != null)
			{
				SqlConditionNode scn = null;
				if (isCom.GetOperator() == ComparisonType.EQUAL)
					scn = leftCom.GetOperator() == ComparisonType.IN ? CombineEqualWithInComp(isCom, leftCom) : CombineEqualComps(leftCom, isCom);
				else if (isCom.GetOperator() == ComparisonType.IN)
				{
					if (leftCom.GetOperator() == ComparisonType.EQUAL)
						scn = CombineEqualWithInComp(leftCom, isCom);
					else if (leftCom.GetOperator() == ComparisonType.IN)
						scn = CombineInComps(leftCom, isCom);
				}
				if (scn != null)
				{
					//now combine the new comparison with the rest of the conditions
					SqlExpression right = RemoveComparisonFromCondition(condition, isCom);
					// Trace for "a = 1 OR (b = 2 OR a = 3)": isCom is "a = 3", scn is "a IN
					// (1,3)", the remainder is "b = 2", and the result is "b = 2 OR a IN (1,3)".
					scn = new SqlCondition(right, ms.GetLogicOp(), scn);
					return scn;
				}
			}
			return null;
		}

		private SqlExpression RemoveComparisonFromCondition(SqlCondition condition, SqlCriteria cmp)
		{
			// The placeholder statement only hosts the condition so that SqlModifier.Modify can
			// run over it; the table name has no meaning.
			SqlParser pi = SqlParser.Parse("SELECT * FROM T");
			pi.GetStatement().AddCondition(condition);
			try
			{
				SqlModifier sm = new CriteriaReplacer(cmp);
				sm.Modify(pi);
			}
			catch (Exception se)
			{
				// Any exception from the replacement is rethrown after conversion by
				// DriverErrors.ToOmException.
				throw DriverErrors.ToOmException(se);
			}
			return pi.GetStatement().GetCriteria();
			//do it this way to preserve parenthesis, and avoid having to repackage it
		}

		private SqlCriteria GetRelatedComparisonFromCondition(SqlCriteria first, SqlCondition sc)
		{
			// Direct operands are checked first, left before right. After that the search recurses
			// only into nested OR conditions, not AND, and returns the first match.
			if((IsEqualComp(sc.GetLeft(), ComparisonType.EQUAL) || IsEqualComp(sc.GetLeft(), ComparisonType.IN)) && SharesColumn(first, (SqlCriteria)sc.GetLeft()))
			{
				return (SqlCriteria)sc.GetLeft();
			}
			if ((IsEqualComp(sc.GetRight(), ComparisonType.EQUAL) || IsEqualComp(sc.GetRight(), ComparisonType.IN)) && SharesColumn(first, (SqlCriteria)sc.GetRight()))
			{
				return (SqlCriteria)sc.GetRight();
			}
			SqlCriteria ret = null;
			if (sc.GetLeft() is SqlCondition && ((SqlCondition)sc.GetLeft()).GetLogicOp() == SqlLogicalOperator.Or)
			{
				ret = GetRelatedComparisonFromCondition(first, (SqlCondition)sc.GetLeft());
			}
			if (ret == null)
			{
				if (sc.GetRight() is SqlCondition && ((SqlCondition)sc.GetRight()).GetLogicOp() == SqlLogicalOperator.Or)
				{
					ret = GetRelatedComparisonFromCondition(first, (SqlCondition)sc.GetRight());
				}
			}
			return ret;
		}

		private static bool SharesColumn (SqlCriteria first, SqlCriteria second)
		{
			// The casts rely on callers having passed both comparisons through IsEqualComp, which
			// guarantees a SqlGeneralColumn on the left.
			return StringHelper.IsKeyMatch(((SqlGeneralColumn)first.GetLeft()).GetColumnName(), ((SqlGeneralColumn)second.GetLeft()).GetColumnName());
		}

		private static bool IsEqualComp(SqlExpression exp, ComparisonType type)
		{
			// Requires the operator given, a column on the left, and a single value or a value
			// list on the right.
			return (exp is SqlCriteria &&
					((SqlCriteria)exp).GetOperator() == type &&
					((SqlCriteria)exp).GetLeft() is SqlGeneralColumn &&
					(((SqlCriteria)exp).GetRight() is SqlValueExpression || ((SqlCriteria)exp).GetRight() is SqlExpressionList));
		}

		private static SqlConditionNode CombineEqualComps(SqlCriteria first, SqlCriteria second)
		{
			SqlValueExpression left = (SqlValueExpression)first.GetRight();
			SqlValueExpression right = (SqlValueExpression)second.GetRight();
			SqlExpression[] exprs = { left, right };
			// The new list keeps first's value before second's; equal values are not removed.
			return new SqlCriteria(first.GetLeft(), ComparisonType.IN, new SqlExpressionList(exprs));
		}

		private static SqlConditionNode CombineEqualWithInComp(SqlCriteria first, SqlCriteria second)
		{
			SqlExpression[] secondArray = ((SqlExpressionList)second.GetRight()).GetExprList();
			SqlExpression[] newSecond = new SqlExpression[secondArray.Length + 1];
			for (int i = 0; i < secondArray.Length; i++)
			{
				newSecond[i] = secondArray[i];
			}
			// The EQUAL value goes after the existing items, so IN (1,2) with "= 3" gives IN
			// (1,2,3), and a repeated value is kept twice.
			newSecond[newSecond.Length - 1] = first.GetRight();
			return new SqlCriteria(second.GetLeft(), ComparisonType.IN, new SqlExpressionList(newSecond));
		}

		private static SqlConditionNode CombineInComps(SqlCriteria first, SqlCriteria second)
		{
			SqlExpression[] firstArray = ((SqlExpressionList)first.GetRight()).GetExprList();
			SqlExpression[] secondArray = ((SqlExpressionList)second.GetRight()).GetExprList();
			SqlExpression[] combined = new SqlExpression[firstArray.Length + secondArray.Length];
			// Copies all of first's items, then all of second's, so lengths 2 and 3 give a list of
			// 5 with any duplicates kept.
			for (int i = 0; i < firstArray.Length + secondArray.Length; i++)
			{
				if (i < firstArray.Length)
				{
					combined[i] = firstArray[i];
				}
				else
				{
					combined[i] = secondArray[i - firstArray.Length];
				}
			}
			return new SqlCriteria(first.GetLeft(), ComparisonType.IN, new SqlExpressionList(combined));
		}

		/// <summary>
		/// Replaces a condition holding the given comparison by its other operand.
		/// </summary>
		internal sealed class CriteriaReplacer : SqlModifier
		{
			/// <summary>
			/// Matched by reference, so only this exact node instance is removed, not another
			/// comparison that merely looks the same.
			/// </summary>
			private readonly SqlCriteria _criteria;

			public CriteriaReplacer(SqlCriteria criteria)
			{
				this._criteria = criteria;
			}

			protected override SqlConditionNode Visit(SqlConditionNode node)
			{
				if (node is SqlCondition)
				{
					SqlCondition condition = (SqlCondition)node;
					SqlExpression left = condition.GetLeft(), right = condition.GetRight();
					// The condition holding the comparison collapses to its other operand; other
					// nodes go on to base.Visit.
					if (left is SqlCriteria && object.ReferenceEquals(left, _criteria))
						return (SqlConditionNode)right;
					if (right is SqlCriteria && object.ReferenceEquals(right, _criteria))
						return (SqlConditionNode)left;
				}
				return base.Visit(node);
			}
		}
	}
}
