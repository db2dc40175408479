/*
 * Walks a SQL expression tree and rebuilds only the nodes whose children come back as different
 * objects, so a subclass can override one RewriteExpression overload and inherit the traversal for
 * every other node. Rewrite stores the root and dispatches it through the SqlExpression overload
 * to the column or condition overloads, and GetResult hands back the outcome. The shared state
 * field records whether the walk began at a select column or a filter condition, and is switched
 * to FUNCCALL while formula parameters are visited.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	using SelectColumn = EvdeFen.Sql.SqlColumn;
	internal abstract partial class ExpressionRewriter
	{
		protected internal SqlExpression currentExpression;
		/// <summary>
		/// Visible to subclasses; separates select, filter and function-argument positions and
		/// starts at NO.
		/// </summary>
		protected internal ExpressionRewriter.VisitState state;
		/// <summary>
		/// Output of the latest Rewrite call; null until Rewrite has run.
		/// </summary>
		private SqlExpression rewritten;
		protected internal ExpressionRewriter()
		{
			state = ExpressionRewriter.VisitState.NO;
		}
		protected internal bool Rewrite(SqlExpression expression)
		{
			currentExpression = expression;
			rewritten = RewriteExpression(currentExpression);
			// True only when the root itself came back as a different object, so callers must read
			// the new tree through GetResult.
			return (rewritten != currentExpression);
		}
		protected internal SqlExpression GetResult()
		{
			return rewritten;
		}
		protected internal virtual SqlExpression RewriteExpression(SqlExpression expression)
		{
			// Anything that is neither a column nor a condition node is returned unchanged.
			SqlExpression result = expression;
			if (expression is SelectColumn)
			{
				// Only a node reached while the state is still NO sets it, so the root decides the
				// context for everything below it.
				if (state == ExpressionRewriter.VisitState.NO)
				{
					state = ExpressionRewriter.VisitState.SELECTRESULT;
				}
				return (RewriteExpression((SelectColumn)expression));
			}
			else if (expression is SqlConditionNode)
			{
				if (state == ExpressionRewriter.VisitState.NO)
				{
					state = ExpressionRewriter.VisitState.FILTERRESULT;
				}
				return (RewriteExpression((SqlConditionNode)expression));
			}
			return result;
		}
		/// <summary>
		/// Routes a column to the overload for its concrete type; by default general, subquery and
		/// constant columns, and unlisted types, come back unchanged.
		/// </summary>
		protected internal virtual SqlColumn RewriteExpression(SqlColumn column)
		{
			SqlColumn result = column;
			if (column is SqlGeneralColumn)
			{
				return RewriteExpression((SqlGeneralColumn)column);
			}
			else if (column is SqlFormulaColumn)
			{
				return RewriteExpression((SqlFormulaColumn)column);
			}
			else if (column is SqlOperationColumn)
			{
				return RewriteExpression((SqlOperationColumn)column);
			}
			else if (column is SqlConstantColumn)
			{
				return RewriteExpression((SqlConstantColumn)column);
			}
			else if (column is SqlSubQueryColumn)
			{
				return RewriteExpression((SqlSubQueryColumn)column);
			}
			else if (column is SqlDistinctFromColumn)
			{
				return RewriteDistinctFrom((SqlDistinctFromColumn)column);
			}
			return result;
		}
		protected internal virtual SqlColumn RewriteExpression(SqlGeneralColumn column)
		{
			return column;
		}
		/// <summary>
		/// Unlike the other overloads, this always builds a new column even when no parameter
		/// changed, so Rewrite reports a change for any formula at the root.
		/// </summary>
		protected internal virtual SqlColumn RewriteExpression(SqlFormulaColumn column)
		{
			SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
			// The outer state is saved so that, once the parameters are done, siblings see the
			// same context as before.
			ExpressionRewriter.VisitState previousState = state;
			state = ExpressionRewriter.VisitState.FUNCCALL;
			foreach (SqlExpression parameter in column.GetParameters())
			{
				SqlExpression rewrittenParameter = RewriteExpression(parameter);
				parameters.Add(rewrittenParameter);
			}
			state = previousState;
			// The analytic subtype is rebuilt as its own type so its null policy is carried over.
			if (column is SqlAnalyticFormulaColumn)
			{
				return (new SqlAnalyticFormulaColumn(column.GetColumnName(), column.GetAlias(), parameters, column.HasAlias(), column.GetOverClause(), ((SqlAnalyticFormulaColumn)column).GetNullPolicy()));
			}
			else
			{
				return (new SqlFormulaColumn(column.GetColumnName(), column.GetAlias(), parameters, column.HasAlias(), column.GetOverClause()));
			}
		}
		private SqlColumn RewriteDistinctFrom(SqlDistinctFromColumn column)
		{
			SqlExpression left = column.GetLeft();
			SqlExpression right = column.GetRight();
			SqlExpression newLeft = RewriteExpression(left);
			SqlExpression newRight = RewriteExpression(right);
			// Both operands are rewritten, but the column, with its name, alias and IsNotDistinct
			// flag, is rebuilt only if either side is a new object.
			bool changed = (newLeft != left || newRight != right);
			if (changed)
			{
				return new SqlDistinctFromColumn(column.GetColumnName(), column.GetAlias(), newLeft, newRight, column.IsNotDistinct());
			}
			else
			{
				return column;
			}
		}
		protected internal virtual SqlColumn RewriteExpression(SqlOperationColumn column)
		{
			// The cast requires the column to wrap a SqlOperationExpression.
			SqlOperationExpression original = (SqlOperationExpression)column.GetExpr();
			SqlOperationExpression expression = original;
			SqlExpression left = original.GetLeft();
			SqlExpression right = original.GetRight();
			SqlExpression newLeft = RewriteExpression(left);
			SqlExpression newRight = RewriteExpression(right);
			if (newLeft != left || newRight != right)
			{
				expression = (new SqlOperationExpression(original.GetOperator(), newLeft, newRight));
			}
			// The operation is new only if a side changed; otherwise the same column instance goes
			// back so parents see no change.
			if (expression != original)
			{
				return (new SqlOperationColumn(column.GetAlias(), expression, column.HasAlias()));
			}
			else
			{
				return column;
			}
		}
		protected internal virtual SqlColumn RewriteExpression(SqlSubQueryColumn column)
		{
			return column;
		}
		protected internal virtual SqlColumn RewriteExpression(SqlConstantColumn column)
		{
			return column;
		}
		/// <summary>
		/// Handles logical, comparison and NOT nodes and returns any other condition type as is; a
		/// comparison keeps its operator, custom operator and escape when rebuilt.
		/// </summary>
		protected internal virtual SqlConditionNode RewriteExpression(SqlConditionNode condition)
		{
			SqlConditionNode result = condition;
			if (condition is SqlCondition)
			{
				SqlCondition logical = (SqlCondition)condition;
				SqlExpression left = logical.GetLeft();
				SqlExpression newLeft = RewriteExpression(left);
				SqlExpression right = logical.GetRight();
				SqlExpression newRight = RewriteExpression(right);
				if (newLeft != left || newRight != right)
				{
					result = new SqlCondition(newLeft, logical.GetLogicOp(), newRight);
				}
			}
			else if (condition is SqlCriteria)
			{
				SqlCriteria criteria = (SqlCriteria)condition;
				SqlExpression left = criteria.GetLeft();
				SqlExpression newLeft = RewriteExpression(left);
				SqlExpression right = criteria.GetRight();
				SqlExpression newRight = RewriteExpression(right);
				if (newLeft != left || newRight != right)
				{
					result = (new SqlCriteria(newLeft, criteria.GetOperator(), criteria.GetCustomOp(), newRight, criteria.GetEscape()));
				}
			}
			else if (condition is SqlConditionNot)
			{
				SqlConditionNot negation = (SqlConditionNot)condition;
				SqlExpression inner = RewriteExpression(negation.GetCondition());
				if (inner != negation.GetCondition())
				{
					result = new SqlConditionNot(inner);
				}
			}
			return result;
		}
	}
}
