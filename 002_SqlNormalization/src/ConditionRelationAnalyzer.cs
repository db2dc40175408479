/*
 * ConditionRelationAnalyzer decides whether two criteria on one column can never both hold,
 * judging only their operators and right-hand values. Compare settles null tests through
 * GetOrdering and drops operators it does not handle. It then sends list operands to CompareList
 * and single values to CompareExpressions and Contradicts. HasNonNullRightValue and
 * IsSameColumnDistinctFrom are separate checks for callers. GetCommonType narrows the base
 * ValueComparer, whose boolean, numeric and date comparisons the constructor enables.
 */
using System.Data.SqlTypes;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed partial class ConditionRelationAnalyzer : ValueComparer
	{
		public ConditionRelationAnalyzer()
		{
			allowBooleanComparison = true;
			allowNumericComparison = true;
			allowDateComparison = true;
		}

		/// <summary>
		/// An evaluatable value expression qualifies, and must also be non-null when the operator
		/// is a value comparison, so col IS NULL still returns true. A list qualifies only under IN
		/// or NOT IN with at least one item, each an evaluatable non-null value. Anything else
		/// returns false.
		/// </summary>
		public bool HasNonNullRightValue(SqlCriteria criteria)
		{
			SqlExpression r = criteria.GetRight();
			
			bool ret;
			
			if(r is SqlValueExpression)
			{
				if(!r.IsEvaluatable())
					ret = false;
				else
				{
					if(IsValueComparison(criteria.GetOperator()))
						ret = !r.Evaluate().IsNull();
					else
						ret = true;
				}
			}
			else if(r is SqlExpressionList)
			{
				var op = criteria.GetOperator();
				
				if(op == ComparisonType.IN || op == ComparisonType.NOT_IN)
				{
					var oe = ((SqlExpressionList)(r)).GetExprList();
					
					if(oe != null && oe.Length > 0)
					{
						foreach(var expr2 in oe)
						{
							if(expr2 is SqlValueExpression)
							{
								if(!expr2.IsEvaluatable())
									return false;
								
								if(expr2.Evaluate().IsNull())
									return false;
							}
							else
							{
								return false;
							}
						}
						
						return true;
					}
				}
				
				ret = false;
			}
			else
			{
				ret = false;
			}
			
			return ret;
		}

		/// <summary>
		/// True means a contradiction was proven, and every undecided case, including an UNKNOWN
		/// value comparison, returns false. Example: col = 3 and col &gt; 5 compare LESS, and
		/// Contradicts(EQUAL, BIGGER, LESS) is true.
		/// </summary>
		public override bool Compare(SqlCriteria p1, SqlCriteria p2, int d, SqlLogicalOperator op)
		{
			ComparisonType op3 = p1.GetOperator();
			ComparisonType op2 = p2.GetOperator();
			SqlExpression operand_left1 = p1.GetRight();
			SqlExpression operand_left2 = p2.GetRight();
			// Null tests are settled first: PASS makes this a contradiction and EXCLUDED rules one
			// out.
			ValueOrdering nw = GetOrdering(op3, operand_left1, op2, operand_left2);
			
			bool ret;
			
			if(nw == ValueOrdering.PASS)
			{
				ret = true;
			}
			else if(nw == ValueOrdering.EXCLUDED)
			{
				ret = false;
			}
			else if(IsUnsupportedOperator(op3) || IsUnsupportedOperator(op2))
			{
				ret = false;
			}
			else if(operand_left1 is SqlExpressionList)
			{
				ret = CompareList(op3, (SqlExpressionList)(operand_left1), op2, operand_left2);
			}
			else if(operand_left2 is SqlExpressionList)
			{
				ret = CompareList(op2, (SqlExpressionList)(operand_left2), op3, operand_left1);
			}
			else
			{
				ComparisonOutcome cc;
				
				cc = CompareExpressions(operand_left1, operand_left2, -99);
				
				if(cc == ComparisonOutcome.UNKNOWN)
					ret = false;
				else
					ret = Contradicts(op3, op2, cc);
			}
			
			return ret;
		}

		/// <summary>
		/// True for every operator except the twelve listed, so LIKE or CONTAINS make Compare
		/// return false.
		/// </summary>
		private bool IsUnsupportedOperator(ComparisonType op)
		{
			bool ret;
			
			switch(op)
			{
				case ComparisonType.EQUAL:
				case ComparisonType.BIGGER_EQUAL:
				case ComparisonType.BIGGER:
				case ComparisonType.SMALLER_EQUAL:
				case ComparisonType.SMALLER:
				case ComparisonType.NOT_EQUAL:
				case ComparisonType.IS_NOT:
				case ComparisonType.IS:
				case ComparisonType.IN:
				case ComparisonType.NOT_IN:
				case ComparisonType.DISTINCT_FROM:
				case ComparisonType.NOT_DISTINCT_FROM:
					ret = false;
					break;
				default:
					ret = true;
					break;
			}
			
			return ret;
		}

		/// <summary>
		/// Returns -99 when either value is a string or the two types differ. Only two values of
		/// the same non-string type reach the base.
		/// </summary>
		public override int GetCommonType(SqlValue ll, SqlValue lr)
		{
			SqlValueType type = ll.GetValueType();
			SqlValueType type2;
			
			int ret;
			
			if(type == SqlValueType.STRING)
			{
				ret = -99;
			}
			else
			{
				type2 = lr.GetValueType();
				
				if(type2 == SqlValueType.STRING)
				{
					ret = -99;
				}
				else if(type != type2)
				{
					ret = -99;
				}
				else
				{
					ret = base.GetCommonType(ll, lr);
				}
			}
			
			return ret;
		}

		/// <summary>
		/// True only for DISTINCT_FROM between two general columns whose full names StringHelper.QN
		/// accepts. ContradictionRemover turns such a lone criterion into FALSE_CRITERIA.
		/// </summary>
		public bool IsSameColumnDistinctFrom(SqlCriteria cri)
		{
			SqlCriteria criteria = cri;
			
			bool ret;
			
			if(criteria.GetOperator() == ComparisonType.DISTINCT_FROM)
			{
				var e19 = criteria.GetLeft();
				
				if(e19 is SqlGeneralColumn)
				{
					var e20 = criteria.GetRight();
					
					if(e20 is SqlGeneralColumn)
					{
						var n22 = ((SqlGeneralColumn)(e19)).GetFullName();
						var n23 = ((SqlGeneralColumn)(e20)).GetFullName();
						ret = StringHelper.QN(n22, n23);
					}
					else
					{
						ret = false;
					}
				}
				else
				{
					ret = false;
				}
			}
			else
			{
				ret = false;
			}
			
			return ret;
		}

		/// <summary>
		/// Both orders are checked so that a null test on either criterion counts. The first PASS
		/// or EXCLUDED wins, and UNKNOWN means neither order decided.
		/// </summary>
		private ValueOrdering GetOrdering(ComparisonType op1, SqlExpression value1, ComparisonType op2, SqlExpression value2)
		{
			ValueOrdering result = CheckNullOrdering(op1, value1, op2, value2);
			
			ValueOrdering ret;
			
			if(result == ValueOrdering.PASS)
				ret = ValueOrdering.PASS;
			else if(result == ValueOrdering.EXCLUDED)
				ret = ValueOrdering.EXCLUDED;
			else
			{
				result = CheckNullOrdering(op2, value2, op1, value1);
				
				if(result == ValueOrdering.PASS)
					ret = ValueOrdering.PASS;
				else if(result == ValueOrdering.EXCLUDED)
					ret = ValueOrdering.EXCLUDED;
				else
					ret = ValueOrdering.UNKNOWN;
			}
			
			return ret;
		}

		/// <summary>
		/// Decides only when op1 is IS, IS_NOT or a distinct-from test against a null value.
		/// Examples: col IS NULL with col = 5, or with col IS NOT NULL, gives PASS; col IS NULL
		/// with col IS NOT 5 gives EXCLUDED.
		/// </summary>
		private ValueOrdering CheckNullOrdering(ComparisonType op1, SqlExpression value1, ComparisonType op2, SqlExpression value2)
		{
			ValueOrdering result;
			
			if(op1 == ComparisonType.IS || op1 == ComparisonType.NOT_DISTINCT_FROM)
			{
				if(value1.Evaluate().IsNull())
				{
					if(value2 is SqlValueExpression && value2.Evaluate().IsNull())
					{
						result = op2 == ComparisonType.IS_NOT || op2 == ComparisonType.DISTINCT_FROM
							? ValueOrdering.PASS
							: ValueOrdering.EXCLUDED;
					}
					else
					{
						result = IsValueComparison(op2) || op2 == ComparisonType.IS || op2 == ComparisonType.NOT_DISTINCT_FROM
							? ValueOrdering.PASS
							: ValueOrdering.EXCLUDED;
					}
				}
				else
				{
					result = ValueOrdering.UNKNOWN;
				}
			}
			else if(op1 == ComparisonType.IS_NOT || op1 == ComparisonType.DISTINCT_FROM)
			{
				if(value1.Evaluate().IsNull())
				{
					result = (op2 == ComparisonType.IS || op2 == ComparisonType.NOT_DISTINCT_FROM) && value2.Evaluate().IsNull()
						? ValueOrdering.PASS
						: ValueOrdering.EXCLUDED;
				}
				else
				{
					result = ValueOrdering.UNKNOWN;
				}
			}
			else
			{
				result = ValueOrdering.UNKNOWN;
			}
			
			return result;
		}

		/// <summary>
		/// These operators compare against a value. CheckNullOrdering makes them conflict with IS
		/// NULL, and HasNonNullRightValue demands a non-null value for them.
		/// </summary>
		private bool IsValueComparison(ComparisonType operator_value)
		{
			bool ret;
			
			switch(operator_value)
			{
				case ComparisonType.EQUAL:
				case ComparisonType.BIGGER_EQUAL:
				case ComparisonType.BIGGER:
				case ComparisonType.SMALLER_EQUAL:
				case ComparisonType.SMALLER:
				case ComparisonType.NOT_EQUAL:
				case ComparisonType.LIKE:
				case ComparisonType.IN:
				case ComparisonType.NOT_IN:
				case ComparisonType.CONTAINS:
					ret = true;
					break;
				default:
					ret = false;
					break;
			}
			
			return ret;
		}

		/// <summary>
		/// For two lists, IN with IN conflicts when they share no value, as with IN (1, 2) and IN
		/// (3). IN with NOT IN conflicts when the NOT IN list holds every IN value, as with IN (1,
		/// 2) and NOT IN (1, 2, 3). Two NOT IN lists never conflict. Any op other than IN is
		/// handled as NOT IN.
		/// </summary>
		private bool CompareList(ComparisonType op, SqlExpressionList ll, ComparisonType op2, SqlExpression expr)
		{
			bool ret;
			
			if(expr is SqlExpressionList)
			{
				if(op == ComparisonType.IN)
				{
					if(op2 == ComparisonType.IN)
					{
						ret = AreDisjoint(ll, (SqlExpressionList)(expr));
					}
					else
					{
						ret = ContainsAll((SqlExpressionList)(expr), ll);
					}
				}
				else
				{
					if(op2 == ComparisonType.IN)
					{
						ret = ContainsAll(ll, (SqlExpressionList)(expr));
					}
					else
					{
						ret = false;
					}
				}
			}
			else
			{
				// Against one value, IN needs every item to conflict as an equality, so IN (1, 2)
				// with > 5 conflicts. NOT IN needs only one item to conflict as <>.
				if(op == ComparisonType.IN)
				{
					ret = CompareListWithValue(true, ll, ComparisonType.EQUAL, (SqlValueExpression)(expr), op2);
				}
				else
				{
					ret = CompareListWithValue(false, ll, ComparisonType.NOT_EQUAL, (SqlValueExpression)(expr), op2);
				}
			}
			
			return ret;
		}

		private SqlValue[] EvaluateList(SqlExpressionList expr_list)
		{
			SqlExpression[] el = expr_list.GetExprList();
			
			SqlValue[] ret = new SqlValue[el.Length];
			
			for(int i = 0; i < el.Length; i++)
			{
				ret[i] = el[i].Evaluate();
			}
			
			return ret;
		}

		/// <summary>
		/// An UNKNOWN comparison counts as a shared value, so only lists proven apart are disjoint.
		/// </summary>
		private bool AreDisjoint(SqlExpressionList op1, SqlExpressionList op2)
		{
			SqlValue[] op3, op4;
			
			op3 = EvaluateList(op1);
			op4 = EvaluateList(op2);
			
			ComparisonOutcome result;
			
			foreach(var v1 in op3)
			{
				foreach(var v2 in op4)
				{
					result = CompareValues(v1, v2, -99);
					
					if(result == ComparisonOutcome.EQUAL || result == ComparisonOutcome.UNKNOWN)
						return false;
				}
			}
			
			return true;
		}

		/// <summary>
		/// Every value of op2 must compare EQUAL to some op1 value, and UNKNOWN counts as not
		/// found.
		/// </summary>
		private bool ContainsAll(SqlExpressionList op1, SqlExpressionList op2)
		{
			SqlValue[] op3, op4;
			
			op3 = EvaluateList(op1);
			op4 = EvaluateList(op2);
			
			foreach(var v2 in op4)
			{
				bool found = false;
				
				foreach(var v1 in op3)
				{
					ComparisonOutcome r = CompareValues(v1, v2, -99);
					
					if(r == ComparisonOutcome.EQUAL)
					{
						found = true;
						break;
					}
				}
				
				if(!found)
					return false;
			}
			
			return true;
		}

		/// <summary>
		/// With any_all true, every item must conflict and an UNKNOWN ends with false. With it
		/// false, the first conflicting item returns true and UNKNOWN items are skipped. An empty
		/// list returns any_all.
		/// </summary>
		private bool CompareListWithValue(bool any_all, SqlExpressionList l, ComparisonType op, SqlValueExpression r, ComparisonType rop)
		{
			SqlValue[] ll = EvaluateList(l);
			var variable3 = r.Evaluate();
			ComparisonOutcome res;
			bool b;
			
			foreach(var v in ll)
			{
				res = CompareValues(v, variable3, -99);
				
				if(res == ComparisonOutcome.UNKNOWN)
				{
					if(any_all)
						return false;
				}
				else
				{
					b = Contradicts(op, rop, res);
					
					if(any_all)
					{
						if(!b)
							return false;
					}
					else
					{
						if(b)
							return true;
					}
				}
			}
			
			return any_all;
		}

		/// <summary>
		/// Tries the given order, then swaps the operators and mirrors the outcome. Example: col
		/// &gt; 5 and col = 3 compare GREATER; (BIGGER, EQUAL) has no case, but (EQUAL, BIGGER,
		/// LESS) is true.
		/// </summary>
		private bool Contradicts(ComparisonType op1, ComparisonType op2, ComparisonOutcome result)
		{
			bool ret;
			
			if(ContradictsDirected(op1, op2, result))
			{
				ret = true;
			}
			else
			{
				if(result == ComparisonOutcome.GREATER)
					result = ComparisonOutcome.LESS;
				else if(result == ComparisonOutcome.LESS)
					result = ComparisonOutcome.GREATER;
				
				ret = ContradictsDirected(op2, op1, result);
			}
			
			return ret;
		}

		/// <summary>
		/// result orders op1's value against op2's. Only equality-style op1, and BIGGER or
		/// BIGGER_EQUAL against SMALLER or SMALLER_EQUAL, are handled; other pairs rely on the
		/// swapped call. col &gt;= 5 with col &lt;= 5 gives EQUAL and no conflict, but col &gt; 5
		/// with col &lt;= 5 conflicts.
		/// </summary>
		private bool ContradictsDirected(ComparisonType op1, ComparisonType op2, ComparisonOutcome result)
		{
			bool ret;
			
			switch(op1)
			{
				case ComparisonType.EQUAL:
				case ComparisonType.IS:
				case ComparisonType.NOT_DISTINCT_FROM:
					switch(op2)
					{
						case ComparisonType.EQUAL:
						case ComparisonType.IS:
						case ComparisonType.NOT_DISTINCT_FROM:
							ret = result != ComparisonOutcome.EQUAL;
							break;
						case ComparisonType.NOT_EQUAL:
						case ComparisonType.IS_NOT:
						case ComparisonType.DISTINCT_FROM:
							ret = result == ComparisonOutcome.EQUAL;
							break;
						case ComparisonType.BIGGER:
							ret = result == ComparisonOutcome.LESS || result == ComparisonOutcome.EQUAL;
							break;
						case ComparisonType.BIGGER_EQUAL:
							ret = result == ComparisonOutcome.LESS;
							break;
						case ComparisonType.SMALLER:
							ret = result == ComparisonOutcome.GREATER || result == ComparisonOutcome.EQUAL;
							break;
						case ComparisonType.SMALLER_EQUAL:
							ret = result == ComparisonOutcome.GREATER;
							break;
						default:
							ret = false;
							break;
					}
					break;
				case ComparisonType.BIGGER:
					switch(op2)
					{
						case ComparisonType.SMALLER_EQUAL:
						case ComparisonType.SMALLER:
							ret = result == ComparisonOutcome.GREATER || result == ComparisonOutcome.EQUAL;
							break;
						default:
							ret = false;
							break;
					}
					break;
				case ComparisonType.BIGGER_EQUAL:
					switch(op2)
					{
						case ComparisonType.SMALLER:
							ret = result == ComparisonOutcome.GREATER || result == ComparisonOutcome.EQUAL;
							break;
						case ComparisonType.SMALLER_EQUAL:
							ret = result == ComparisonOutcome.GREATER;
							break;
						default:
							ret = false;
							break;
					}
					break;
				default:
					ret = false;
					break;
			}
			
			return ret;
		}
	}
}
