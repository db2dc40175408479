/*
 * ContradictionRemover replaces a condition in the CRITERIA or HAVING clause, or under a join,
 * with SqlCriteria.FALSE_CRITERIA when it can prove the condition never holds. Visit lets the base
 * modifier rebuild the subtree first, then checks the result. A lone criterion is tested only
 * through IsSameColumnDistinctFrom. Anything else goes through HasContradiction, which walks AND
 * branches and hands criteria on the same column to ConditionRelationAnalyzer.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class ContradictionRemover : SqlModifier
	{
		private readonly ConditionRelationAnalyzer analyzer = new ConditionRelationAnalyzer();

		protected override SqlConditionNode Visit(SqlConditionNode root)
		{
			// _clause is shared modifier state. It is saved here and restored on both exits, so
			// the join override does not leak to sibling nodes.
			var oc = _clause;
			
			if(CurrentParent() is SqlJoin)
				_clause = CLAUSE_TYPE.CRITERIA;
			
			SqlConditionNode res = base.Visit(root);
			
			if(res != null && (_clause == CLAUSE_TYPE.CRITERIA || _clause == CLAUSE_TYPE.HAVING))
			{
				bool flag;
				
				if(res is SqlCriteria)
				{
					flag = analyzer.IsSameColumnDistinctFrom((SqlCriteria)(res));
				}
				else
				{
					flag = HasContradiction(res, new KeyedMap<string, object>());
				}
				
				if(flag)
				{
					_clause = oc;
					return SqlCriteria.FALSE_CRITERIA;
				}
			}
			
			_clause = oc;
			
			return res;
		}

		/// <summary>
		/// criteriaByColumn maps each column key to either one SqlCriteria or an ItemCollection of
		/// them. It is shared across every AND branch, so criteria from different branches meet. OR
		/// and other conditions end the walk with false.
		/// </summary>
		private bool HasContradiction(SqlExpression expr, KeyedMap<string, object> criteriaByColumn)
		{
			if(expr is SqlValueExpression)
			{
				var expr3 = (SqlValueExpression)(expr);
				
				if(expr3.IsEvaluatable())
				{
					var variable5 = expr3.Evaluate();
					
					return variable5.GetValueType() == SqlValueType.BOOLEAN && !variable5.GetValueAsBool(true);
				}
			}
			else if(expr is SqlCriteria)
			{
				var criteria1 = (SqlCriteria)(expr);
				
				if(criteria1.GetOperator() == ComparisonType.FALSE)
					return true;
				
				var expr2 = criteria1.GetLeft();
				
				if(expr2 is SqlGeneralColumn)
				{
					var expr3 = criteria1.GetRight();
					
					if(expr3 is SqlValueExpression || expr3 is SqlExpressionList)
					{
						var name = StringHelper.fH(((SqlGeneralColumn)(expr2)).GetFullName());
						var key1 = criteriaByColumn.v(name);
						
						// A stored criterion without a usable right value is replaced, while a new
						// one without one is dropped. Otherwise the new criterion is checked with
						// analyzer.CompareCriteria and, if no conflict is reported, kept beside
						// the old one in a list.
						if(key1 == null)
						{
							criteriaByColumn.v(name, criteria1);
						}
						else if(key1 is SqlCriteria)
						{
							var c1 = (SqlCriteria)(key1);
							
							if(!analyzer.HasNonNullRightValue(c1))
							{
								criteriaByColumn.v(name, criteria1);
							}
							else
							{
								if(analyzer.HasNonNullRightValue(criteria1))
								{
									if(analyzer.CompareCriteria(criteria1, c1))
									{
										return true;
									}
									
									var list = new ItemCollection<SqlCriteria>(2);
									list.Add(c1);
									list.Add(criteria1);
									
									criteriaByColumn.v(name, list);
								}
							}
						}
						else
						{
							if(analyzer.HasNonNullRightValue(criteria1))
							{
								var list = (ItemCollection<SqlCriteria>)(key1);
								
								using(var items = list.GetItemEnumerator())
								{
									while(items.MoveNext())
									{
										var c1 = items.Current;
										
										if(analyzer.CompareCriteria(criteria1, c1))
										{
											return true;
										}
									}
								}
								
								list.Add(criteria1);
							}
						}
					}
				}
			}
			else if(expr is SqlCondition)
			{
				var condition2 = (SqlCondition)(expr);
				
				if(condition2.GetLogicOp() == SqlLogicalOperator.And)
				{
					return HasContradiction(condition2.GetLeft(), criteriaByColumn) || HasContradiction(condition2.GetRight(), criteriaByColumn);
				}
			}
			
			return false;
		}
	}
}
