/*
 * Turns literal values in the select list and in criteria into numbered parameters named like @3.
 * Each new parameter is added to the statement being visited and to the statements held in
 * _statuses. Expression lists are rewritten element by element, and a general column is rebuilt
 * when its value expression changes. IS and IS NOT criteria are returned without being visited, so
 * their operands stay inline.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	// This class extends SqlModifier and modifies SqlExpressions and SqlColumns based on context and clause statuses
	internal class ParameterizeValuesModifier : SqlModifier
	{
		/// <summary>
		/// While this is -1, numbers come from the statement's parameter count instead.
		/// </summary>
		private int parameterIndex = -1;

		// Handles modifications to SqlExpression objects
		protected override SqlExpression Visit(SqlExpression a)
		{
			bool flag = this._clause != CLAUSE_TYPE.CRITERIA && this._clause != CLAUSE_TYPE.COLUMNS;
			SqlExpression result;
			if (!flag)
			{
				flag = (a is SqlValueExpression);
				if (flag)
				{
					SqlValueExpression sqlValueExpression = (SqlValueExpression)a;
					// A value that is already a parameter is left to the base visitor.
					flag = !sqlValueExpression.IsParameter();
					if (flag)
					{
						flag = (this.parameterIndex != -1);
						int num;
						if (flag)
						{
							this.parameterIndex++;
							num = this.parameterIndex;
						}
						else
						{
							// Example: with two parameters already in the list, the new one is
							// named @3, and adding it makes the next one @4.
							num = this._statement.GetParameterList().Size() + 1;
						}
						string text = "@" + num;
						SqlValueExpression sqlValueExpression2 = new SqlValueExpression(text, sqlValueExpression.Evaluate());
						this._statement.GetParameterList().Add(sqlValueExpression2);
						// The same parameter object is also appended to each statement in
						// _statuses that has a parameter list, walking from the last entry to the
						// first.
						for (int i = this._statuses.c() - 1; i >= 0; i--)
						{
							SqlModifierStatus sqlModifierStatus = this._statuses.S(i);
							flag = (sqlModifierStatus.Statement == null || sqlModifierStatus.Statement.GetParameterList() == null);
							if (!flag)
							{
								sqlModifierStatus.Statement.GetParameterList().Add(sqlValueExpression2);
							}
						}
						result = sqlValueExpression2;
						return result;
					}
				}
				else
				{
					flag = (a is SqlExpressionList);
					if (flag)
					{
						// Each element is visited and written back into the array from
						// GetExprList, and the list object itself is returned.
						SqlExpression[] exprList = ((SqlExpressionList)a).GetExprList();
						for (int j = 0; j < exprList.Length; j++)
						{
							SqlExpression expr = exprList[j];
							exprList[j] = this.Visit(expr);
						}
						result = a;
						return result;
					}
				}
			}
			result = base.Visit(a);
			return result;
		}

		// Handles modifications to SqlColumn objects
		protected override SqlColumn Visit(SqlColumn a)
		{
			bool flag = this._clause != CLAUSE_TYPE.COLUMNS;
			SqlColumn result;
			if (!flag)
			{
				flag = (a is SqlGeneralColumn);
				if (flag)
				{
					SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)a;
					flag = (sqlGeneralColumn.GetValueExpr() != null);
					if (flag)
					{
						SqlExpression valueExpr = sqlGeneralColumn.GetValueExpr();
						valueExpr = this.Visit(valueExpr);
						// This is a reference comparison: a new column is built only when visiting
						// returned a different expression object.
						flag = ((object)valueExpr != (object)sqlGeneralColumn.GetValueExpr());
						if (flag)
						{
							result = new SqlGeneralColumn(sqlGeneralColumn.GetColumnName(), valueExpr);
							return result;
						}
					}
				}
			}
			result = base.Visit(a);
			return result;
		}

		// Handles modifications to SqlConditionNode objects
		protected override SqlConditionNode Visit(SqlConditionNode a)
		{
			bool flag = a is SqlCriteria;
			SqlConditionNode result;
			if (flag)
			{
				SqlCriteria sqlCriteria = (SqlCriteria)a;
				// IS and IS NOT criteria are returned without visiting, so their operands never
				// become parameters.
				flag = (ComparisonType.IS == sqlCriteria.GetOperator() || ComparisonType.IS_NOT == sqlCriteria.GetOperator());
				if (flag)
				{
					result = a;
					return result;
				}
			}
			result = base.Visit(a);
			return result;
		}
	}
}
