/*
 * Checks a parsed query once, at construction, for parts that are not handled: unions, nested or
 * function-valued tables, joins, unsupported WHERE shapes, grouping, HAVING, ordering, limit and
 * offset. Each hit lowers resultInfo to None and files the element under its OperationRank in
 * UnsupportedOperations, which callers read through GetUnsupportedOperations. A query with none of
 * these stays Partial. The getters for the executable query, the element list and the tips return
 * null.
 */
using System;
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class QueryEvaluationResult2 : IQueryEvaluationResult
	{
		/// <summary>
		/// Starts at Partial; SetResultInfo never raises it, so once None it stays None.
		/// </summary>
		private ResultInfo resultInfo = ResultInfo.Partial;
		internal KeyedMap<OperationRank, ItemCollection<Object>> UnsupportedOperations = new KeyedMap<OperationRank, ItemCollection<Object>>();

		public QueryEvaluationResult2(SQLQuery query)
		{
			this.Evaluate(query);
		}

		public ResultInfo GetResultInfo()
		{
			return this.resultInfo;
		}

		public SQLQuery GetExecutableQuery()
		{
			return null;
		}

		public ItemCollection<Object> GetUnsupportedElements()
		{
			return null;
		}

		public KeyedMap<Object, Object> GetExecutionTips()
		{
			return null;
		}

		public KeyedMap<OperationRank, ItemCollection<Object>> GetUnsupportedOperations()
		{
			return this.UnsupportedOperations;
		}

		private void Evaluate(SQLQuery sQLQuery)
		{
			// A null query or one without a select leaves resultInfo at Partial and the map empty;
			// the && keeps the second call from running on a null parser.
			SqlParser parser = sQLQuery != null ? sQLQuery.GetQuery() : null;
			if (sQLQuery != null && parser.GetSelect() != null)
			{
				SqlQueryStatement statement = parser.GetSelect();
				// Tested before SqlSelectStatement, so a union is reported only as Union and its
				// tables are not inspected.
				if (statement is SqlSelectUnionStatement)
				{
					this.SetResultInfo(ResultInfo.None);
					this.AddUnsupported(null, OperationRank.Union);
				}
				else if (statement is SqlSelectStatement)
				{
					SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)statement;
					foreach (SqlTable table in sqlSelectStatement.GetTables())
					{
						if (!this.IsPlainTable(table))
						{
							this.SetResultInfo(ResultInfo.None);
							this.AddUnsupported(table, OperationRank.SubSelect);
						}
					}
				}
				else if (!this.IsPlainTable(statement.GetTable()))
				{
					this.SetResultInfo(ResultInfo.None);
					this.AddUnsupported(statement.GetTable(), OperationRank.SubSelect);
				}
				// Every join counts; foreach throws if GetJoins returns null.
				foreach (SqlJoin join in statement.GetJoins())
				{
					this.SetResultInfo(ResultInfo.None);
					this.AddUnsupported(join, OperationRank.Join);
				}
				// For an IN criterion that fails, IsSupportedCondition has already filed the
				// criterion itself; the null element here only makes sure the Where key exists.
				if (statement.GetCriteria() != null && !this.IsSupportedCondition(statement.GetCriteria()))
				{
					this.SetResultInfo(ResultInfo.None);
					this.AddUnsupported(null, OperationRank.Where);
				}
				if (statement.GetGroupBy() != null)
				{
					foreach (SqlExpression expression2 in statement.GetGroupBy())
					{
						this.SetResultInfo(ResultInfo.None);
						this.AddUnsupported(expression2, OperationRank.Grouping);
					}
				}
				if (statement is SqlSelectStatement && ((SqlSelectStatement)statement).GetHavingClause() != null)
				{
					this.SetResultInfo(ResultInfo.None);
					this.AddUnsupported(null, OperationRank.Having);
				}
				if (statement.GetOrderBy() != null)
				{
					foreach (SqlOrderSpec spec in statement.GetOrderBy())
					{
						this.SetResultInfo(ResultInfo.None);
						this.AddUnsupported(spec, OperationRank.OrderBy);
					}
				}
				if (statement.GetLimitExpr() != null)
				{
					this.SetResultInfo(ResultInfo.None);
					this.AddUnsupported(statement.GetLimitExpr(), OperationRank.Limit);
				}
				if (statement.GetOffsetExpr() != null)
				{
					this.SetResultInfo(ResultInfo.None);
					this.AddUnsupported(statement.GetOffsetExpr(), OperationRank.Offset);
				}
			}
		}

		/// <summary>
		/// True unless the table is a nested query or a function-valued table; a null table throws.
		/// </summary>
		private bool IsPlainTable(SqlTable table)
		{
			if (table.IsNestedQueryTable())
			{
				return false;
			}
			if (table.IsFunctionValueTable())
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Walks the condition tree: a SqlCondition passes only when both sides that are condition
		/// nodes pass, and a SqlCriteria passes for IN with a value or a list, for EQUAL, LIKE, or
		/// the custom operator "PREDICT TRUE". Any other operator fails, and any other node type
		/// passes.
		/// </summary>
		private bool IsSupportedCondition(SqlConditionNode a)
		{
			if (a is SqlCondition)
			{
				SqlCondition condition = (SqlCondition) a;
				SqlExpression left = condition.GetLeft();
				if (left is SqlConditionNode)
				{
					if (!this.IsSupportedCondition((SqlConditionNode)left))
					{
						return false;
					}
				}
				SqlExpression right = condition.GetRight();
				if (right is SqlConditionNode)
				{
					if (!this.IsSupportedCondition((SqlConditionNode)right))
					{
						return false;
					}
				}
			}
			else if (a is SqlCriteria)
			{
				SqlCriteria c = (SqlCriteria) a;
				if (ComparisonType.IN == c.GetOperator())
				{
					SqlExpression e = c.GetRight();
					if (e is SqlValueExpression || e is SqlExpressionList)
					{
						return true;
					}
					// Only this branch files the offending criterion; other failures reach the
					// caller as a bare false.
					this.AddUnsupported(c, OperationRank.Where);
					return false;
				}
				if (!ComparisonType.EQUAL.Equals(c.GetOperator()) && !ComparisonType.LIKE.Equals(c.GetOperator()) && !"PREDICT TRUE".Equals(c.GetCustomOp()))
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Order is None, then Partial, then Complete, and the value only moves down: from Partial,
		/// None is stored, and a later Partial or Complete is ignored.
		/// </summary>
		private void SetResultInfo(ResultInfo info)
		{
			if (info == ResultInfo.Partial && this.resultInfo == ResultInfo.None)
			{
				return;
			}
			if (info == ResultInfo.Complete && (this.resultInfo == ResultInfo.None || this.resultInfo == ResultInfo.Partial))
			{
				return;
			}
			this.resultInfo = info;
		}

		/// <summary>
		/// The list is made on first use of a rank, and a null element still creates the key, so
		/// Union shows up as a rank with an empty list.
		/// </summary>
		private void AddUnsupported(object element, OperationRank rank)
		{
			ItemCollection<object> elements;
			if (!this.UnsupportedOperations.ContainsKey(rank))
			{
				elements = new ItemCollection<object>();
				this.UnsupportedOperations.v(rank, elements);
			}
			else
			{
				elements = this.UnsupportedOperations.v(rank);
			}
			if (element != null)
			{
				elements.Add(element);
			}
		}
	}
}
