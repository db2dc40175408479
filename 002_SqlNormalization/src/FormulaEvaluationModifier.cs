/*
 * Folds expressions that can be computed without the database server into literal values. It also
 * turns EXISTS tests in the select list into true or false by running their subquery on the
 * connection. The two Visit overrides find formula, operation and distinct-from expressions and
 * pass them to Evaluate, which gets an accessor from the resolver in the connection's default
 * options and computes the value. When Evaluate returns null, the node is left to the base
 * visitor. The evaluation context is created lazily from the connection and the statement being
 * visited, then kept for the modifier's lifetime.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization {
	// Represents a custom SQL modifier that visits and modifies SQL expressions and columns based on specified rules and context
	internal class FormulaEvaluationModifier : SqlModifier
	{
		private readonly DataConnection connection;
		private FormulaEvaluationContext evaluationContext;
		private ColumnFormulaResolver formulaResolver;
		// Visits an SQL expression and modifies it based on the specified rules
		protected override SqlExpression Visit(SqlExpression a)
		{
			bool flag = a is SqlFormulaColumn || a is SqlOperationColumn || a is SqlOperationExpression;
			SqlExpression result;
			if (flag)
			{
				// A null from Evaluate means the expression cannot be folded, and it falls through
				// to the base visitor.
				SqlValueExpression value = this.Evaluate(a);
				flag = (value != null);
				if (flag)
				{
					result = value;
					return result;
				}
			}
			else
			{
				flag = (a is SqlConditionExists && this._clause == CLAUSE_TYPE.COLUMNS);
				if (flag)
				{
					SqlConditionExists sqlConditionExists = (SqlConditionExists)a;
					SqlQueryStatement subQuery = sqlConditionExists.GetSubQuery();
					flag = (subQuery != null);
					if (flag)
					{
						try
						{
							// A subquery that fails the semantic check is not run; the EXISTS node
							// is visited normally instead.
							SqlUtilities.CheckQuerySemantic(subQuery);
						}
						catch (Exception)
						{
							result = base.Visit(a);
							return result;
						}
						SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
						// Parameter values are resolved into the generated SQL text that is sent
						// to the connection.
						sqlBuilder.GetBuildOptions().SetResolveParameterValues(true);
						sqlBuilder.SetStatement(subQuery);
						string sql = sqlBuilder.Build();
						StatementBase statement = new QueryExecutor().CreateStatement(this.connection, 1, sql);
						IResultSet resultSet = null;
						try
						{
							resultSet = statement.Execute(null);
							// Only the first row is read: any row makes EXISTS true, and an empty
							// result makes it false.
							flag = resultSet.Next();
							if (!flag)
							{
								result = new SqlValueExpression(SqlValueType.BOOLEAN, "false");
								return result;
							}
							result = new SqlValueExpression(SqlValueType.BOOLEAN, "true");
						}
						finally
						{
							// The result set is closed on every path, and an error while closing
							// is ignored so it cannot replace the result.
							flag = (resultSet != null);
							if (flag)
							{
								try
								{
									resultSet.Close();
								}
								catch (Exception)
								{
								}
							}
						}
						return result;
					}
				}
			}
			result = base.Visit(a);
			return result;
		}
		// Visits an SQL column and modifies it based on specified rules
		protected override SqlColumn Visit(SqlColumn a)
		{
			bool flag = this._clause == CLAUSE_TYPE.COLUMNS;
			SqlColumn result;
			if (flag)
			{
				flag = (a is SqlGeneralColumn);
				if (flag)
				{
					SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)a;
					SqlExpression valueExpr = sqlGeneralColumn.GetValueExpr();
					flag = (valueExpr != null && valueExpr is SqlFormulaColumn);
					if (flag)
					{
						// A general column computed by a formula keeps its table and name, and its
						// value expression is replaced by the visited, possibly folded,
						// expression.
						result = new SqlGeneralColumn(sqlGeneralColumn.GetTable(), sqlGeneralColumn.GetColumnName(), this.Visit(valueExpr));
						return result;
					}
				}
				else
				{
					flag = (a is SqlFormulaColumn || a is SqlOperationColumn || a is SqlDistinctFromColumn);
					if (flag)
					{
						SqlValueExpression value = this.Evaluate(a);
						flag = (value != null);
						if (flag)
						{
							// The folded value becomes a constant column that keeps the original
							// alias.
							result = new SqlConstantColumn(a.GetAlias(), value);
							return result;
						}
					}
				}
			}
			result = base.Visit(a);
			return result;
		}
		// Evaluates an SQL expression and creates a SqlValueExpression
		private SqlValueExpression Evaluate(SqlExpression expression)
		{
			ColumnAccessor accessor = this.formulaResolver.Resolve(expression);
			bool flag;
			if (expression is SqlFormulaColumn)
			{
				IFunction function = null;
				try
				{
					function = accessor.GetFunction(this.GetEvaluationContext());
				}
				catch (Exception)
				{
				}
				// A formula is folded only when its function is known, runs neither on the server
				// nor as an aggregate, and the accessor reports it as specified. A failure to get
				// the function counts as unknown.
				flag = (function != null && !function.IsServerSideFunction() && !function.IsAggregateFunction() && accessor.IsSpecified());
			}
			else
			{
				flag = (expression is SqlOperationColumn || expression is SqlOperationExpression || expression is SqlDistinctFromColumn);
				if (flag)
				{
					flag = accessor.IsSpecified();
				}
				else
				{
					flag = false;
				}
			}
			SqlValueExpression result;
			if (flag)
			{
				object obj = null;
				try
				{
					flag = (expression is SqlFormulaColumn);
					if (flag)
					{
						SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)expression;
						flag = (sqlFormulaColumn.GetParameters().Size() == 0);
						if (flag)
						{
							// A zero-parameter formula is first looked up by name in the
							// pre-evaluated values. If that lookup yields null, the accessor
							// computes the value instead.
							flag = this.GetEvaluationContext().GetPreEvaluateValues().ContainsKey(sqlFormulaColumn.GetColumnName());
							if (flag)
							{
								obj = this.GetEvaluationContext().GetPreEvaluateValues().v(sqlFormulaColumn.GetColumnName());
							}
						}
					}
					flag = (obj == null);
					if (flag)
					{
						obj = accessor.ComputeValue(this.GetEvaluationContext(), null);
					}
					ResultDataType resultDataType = accessor.GetResultType(this.GetEvaluationContext());
					// Only cast functions pass their result type on as the cast type of the new
					// value.
					ResultDataType castType = (accessor is CastFunctionColumn) ? resultDataType : null;
					result = new SqlValueExpression(new SqlValue(resultDataType.DataType, obj, this.connection.GetTimeFormats(), castType));
				}
				catch (Exception)
				{
					// Any failure while computing leaves the expression unchanged.
					result = null;
				}
			}
			else
			{
				result = null;
			}
			return result;
		}
		// Manages the creation and access of a FormulaEvaluationContext
		private FormulaEvaluationContext GetEvaluationContext()
		{
			FormulaEvaluationContext result;
			// Built at first use from the statement that is current then, and reused after that.
			bool flag = this.evaluationContext == null;
			if (flag)
			{
				this.evaluationContext = new StatementFormulaContext(this.connection, this._statement, null);
			}
			result = this.evaluationContext;
			return result;
		}
		// Initializes an instance with a reference to the data connection
		public FormulaEvaluationModifier(DataConnection dataConnection)
		{
			this.connection = dataConnection;
			this.formulaResolver = dataConnection.GetDefaultOptions();
		}
	}
}
