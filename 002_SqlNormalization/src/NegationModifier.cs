/*
 * Normalizes arithmetic in a query: any column, value expression or operation expression that
 * contains an operation is sent through OperationExpressionRewriter, and a NEGATE call is moved
 * out of a single-argument aggregate. ContainsOperation and ConditionContainsOperation search
 * formulas and conditions recursively to decide whether that rewrite is needed. Table visits
 * descend into subqueries with a fresh NegationModifier, into nested joins and into join tables
 * and conditions, rebuilding the table only when one of those parts changed.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal sealed class NegationModifier : SqlModifier
	{
		/// <summary>
		/// Matches an operation column or expression, or a formula with any parameter that contains
		/// one (null parameters are skipped and the loop stops at the first hit); condition nodes
		/// are passed to ConditionContainsOperation, and anything else is false.
		/// </summary>
		private static bool ContainsOperation(SqlExpression expression)
		{
			bool found = false;
			if (expression is SqlOperationColumn)
			{
				found = true;
			}
			else if (expression is SqlOperationExpression)
			{
				found = true;
			}
			else if (expression is SqlFormulaColumn)
			{
				SqlFormulaColumn formula = (SqlFormulaColumn)expression;
				foreach (SqlExpression parameter in formula.GetParameters())
				{
					if (parameter == null)
					{
						continue;
					}
					found = ContainsOperation(parameter);
					if (found)
					{
						break;
					}
				}
			}
			else if (expression is SqlConditionNode)
			{
				found = ConditionContainsOperation((SqlConditionNode)expression);
			}
			return found;
		}
		/// <summary>
		/// A comparison is searched on both operands; a logical condition only follows operands
		/// that are condition nodes or formula columns, left before right, stopping at the first
		/// match, so an operation placed directly as a logical operand is not found here; other
		/// condition types give false.
		/// </summary>
		private static bool ConditionContainsOperation(SqlConditionNode condition)
		{
			bool found = false;
			if (condition is SqlCriteria)
			{
				SqlCriteria criteria = (SqlCriteria)condition;
				SqlExpression left = criteria.GetLeft();
				SqlExpression right = criteria.GetRight();
				if (ContainsOperation(left) || ContainsOperation(right))
				{
					found = true;
				}
			}
			else if (condition is SqlCondition)
			{
				SqlCondition logical = (SqlCondition)condition;
				if (logical.GetLeft() is SqlConditionNode)
				{
					found = ConditionContainsOperation((SqlConditionNode)logical.GetLeft());
				}
				if (!found && logical.GetLeft() is SqlFormulaColumn)
				{
					found = ContainsOperation(logical.GetLeft());
				}
				if (!found && logical.GetRight() is SqlConditionNode)
				{
					found = ConditionContainsOperation((SqlConditionNode)logical.GetRight());
				}
				if (!found && logical.GetRight() is SqlFormulaColumn)
				{
					found = ContainsOperation(logical.GetRight());
				}
			}
			return found;
		}
		protected override SqlTable Visit(SqlTable table)
		{
			SqlQueryStatement query = table.GetQuery();
			SqlTable nestedJoin = table.GetNestedJoin();
			SqlJoin join = table.GetJoin();
			bool changed = false;
			// The subquery gets its own modifier through a new parser, and the Modify result alone
			// decides whether this counts as a change.
			if (query != null)
			{
				SqlModifier modifier = new NegationModifier();
				changed = modifier.Modify(new EvdeFen.Sql.SqlParser(query));
			}
			if (nestedJoin != null)
			{
				SqlTable visitedNested = Visit(nestedJoin);
				if (visitedNested != nestedJoin)
				{
					nestedJoin = visitedNested;
					changed = true;
				}
			}
			if (join != null)
			{
				SqlTable joinTable = Visit(join.GetTable());
				SqlConditionNode joinCondition = Visit(join.GetCondition());
				// The join is rebuilt, keeping its type and both flags, only when its table or
				// condition came back as a new object.
				if (joinTable != join.GetTable() || joinCondition != join.GetCondition())
				{
					join = new SqlJoin(join.GetJoinType(), joinTable, joinCondition, join.IsEach(), join.HasOuter());
					changed = true;
				}
			}
			// Rebuilding copies every other table property as it was; an untouched table goes back
			// as the same instance.
			if (changed)
			{
				table = SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(join).SetNestedJoin(nestedJoin).SetQuery(query).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
			}
			return table;
		}
		protected override SqlColumn Visit(SqlColumn column)
		{
			// Checks run in order: an operation in the column itself, then in its value
			// expression, then a NEGATE inside an aggregate; a column matching none is returned
			// unchanged.
			if (ContainsOperation(column))
			{
				OperationExpressionRewriter rewriter = new OperationExpressionRewriter();
				rewriter.Rewrite(column);
				return (SqlColumn)rewriter.GetResult();
			}
			else if (column.GetValueExpr() != null && ContainsOperation(column.GetValueExpr()))
			{
				OperationExpressionRewriter rewriter = new OperationExpressionRewriter();
				rewriter.Rewrite(column.GetValueExpr());
				// Only the value expression is rewritten, and it is wrapped in a new general
				// column that carries just the original column name.
				return new SqlGeneralColumn(column.GetColumnName(), rewriter.GetResult());
			}
			else if (SqlQueryAnalysis.ContainsAggregation(column))
			{
				// The cast assumes a column with aggregation is a formula column; aggregates
				// without exactly one formula argument fall through unchanged.
				SqlFormulaColumn aggregate = (SqlFormulaColumn)column;
				if (1 == aggregate.GetParameters().Size() && aggregate.GetParameters().Get(0) is SqlFormulaColumn)
				{
					SqlFormulaColumn negation = (SqlFormulaColumn)aggregate.GetParameters().Get(0);
					// MIN(NEGATE(x)) becomes NEGATE(MAX(x)) and MAX(NEGATE(x)) becomes
					// NEGATE(MIN(x)), since min(-a, -b) = -max(a, b): for x in {2, 5}, MIN(-x) =
					// -5 = -MAX(x). Any other aggregate except COUNT has NEGATE pulled outside as
					// is, as in SUM(NEGATE(x)) to NEGATE(SUM(x)).
					if (StringHelper.IsKeyMatch("NEGATE", negation.GetColumnName()) && !StringHelper.IsKeyMatch("COUNT", aggregate.GetColumnName()))
					{
						// NEGATE's argument becomes the aggregate's argument and the aggregate
						// then becomes NEGATE's argument, so the two calls swap places.
						SqlExpression operand = negation.GetParameters().Get(0);
						if (StringHelper.IsKeyMatch("MIN", aggregate.GetColumnName()))
						{
							aggregate = new SqlFormulaColumn("MAX", aggregate.GetAlias(), aggregate.GetParameters());
							aggregate.GetParameters().Set(0, operand);
						}
						else if (StringHelper.IsKeyMatch("MAX", aggregate.GetColumnName()))
						{
							aggregate = new SqlFormulaColumn("MIN", aggregate.GetAlias(), aggregate.GetParameters());
							aggregate.GetParameters().Set(0, operand);
						}
						else
						{
							aggregate.GetParameters().Set(0, operand);
						}
						negation.GetParameters().Set(0, aggregate);
						// The outer NEGATE takes the aggregate's alias.
						negation = new SqlFormulaColumn("NEGATE", aggregate.GetAlias(), negation.GetParameters());
						return negation;
					}
					else
					{
						// A COUNT, or a single formula argument that is not NEGATE, goes to the
						// base visit instead.
						return base.Visit(column);
					}
				}
			}
			return column;
		}
		protected override SqlExpression Visit(SqlExpression expression)
		{
			// A bare operation expression always goes through OperationExpressionRewriter; every
			// other expression takes the base visit.
			if (expression is SqlOperationExpression)
			{
				OperationExpressionRewriter rewriter = new OperationExpressionRewriter();
				rewriter.Rewrite(expression);
				return rewriter.GetResult();
			}
			else
			{
				return base.Visit(expression);
			}
		}
	}
}
