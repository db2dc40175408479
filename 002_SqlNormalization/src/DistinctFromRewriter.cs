/*
 * Rewrites IS DISTINCT FROM and IS NOT DISTINCT FROM, whether used as a condition or as a select
 * column, into plain IS NULL, <> and EXISTS tests. The condition visitor and the column visitor
 * both go through BuildDistinctFrom or BuildNotDistinctFrom. Those methods first try
 * ExpandComposite for row lists and subqueries, and otherwise fall back to NULL-literal shortcuts
 * or a general null-aware expansion. ExpandComposite splits lists into element comparisons that
 * recurse back through BuildComparison. It turns list-to-subquery comparisons into an EXISTS or
 * NOT EXISTS over a rewritten form of the subquery.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class DistinctFromRewriter : SqlModifier
	{
		/// <summary>
		/// A DISTINCT FROM used as a select column becomes a CASE formula whose parameters are a
		/// leading null slot, the rewritten condition, TRUE and FALSE, so the column yields a
		/// boolean value; the original alias is carried over when present.
		/// </summary>
		protected override SqlColumn Visit(SqlColumn column)
		{
			SqlColumn sqlColumn;
			if (column is SqlDistinctFromColumn)
			{
				SqlDistinctFromColumn sqlDistinctFromColumn = (SqlDistinctFromColumn)column;
				SqlExpression left = sqlDistinctFromColumn.GetLeft();
				SqlExpression right = sqlDistinctFromColumn.GetRight();
				SqlConditionNode node;
				if (sqlDistinctFromColumn.IsNotDistinct())
				{
					node = this.BuildNotDistinctFrom(left, right);
				}
				else
				{
					node = this.BuildDistinctFrom(left, right);
				}
				SqlCollection<SqlExpression> sqlCollection = new SqlCollection<SqlExpression>();
				sqlCollection.Add(null);
				sqlCollection.Add(node);
				sqlCollection.Add(SqlValueExpression.GetTrueValueInstance());
				sqlCollection.Add(SqlValueExpression.GetFalseInstance());
				string alias = sqlDistinctFromColumn.GetAlias();
				if (sqlDistinctFromColumn.HasAlias())
				{
					sqlColumn = new SqlFormulaColumn("CASE", alias, sqlCollection);
				}
				else
				{
					sqlColumn = new SqlFormulaColumn("CASE", sqlCollection);
				}
			}
			else
			{
				sqlColumn = base.Visit(column);
			}
			return sqlColumn;
		}

		/// <summary>
		/// Rebuilds condition trees bottom-up and returns the same node instance when nothing
		/// beneath it changed, so callers can detect a change by reference.
		/// </summary>
		protected override SqlConditionNode Visit(SqlConditionNode node)
		{
			SqlConditionNode sqlConditionNode;
			if (node is SqlCondition)
			{
				SqlCondition sqlCondition = (SqlCondition)node;
				SqlConditionNode left = this.Visit(sqlCondition.GetLeft());
				SqlConditionNode right = this.Visit(sqlCondition.GetRight());
				// When a child visit returns null, the surviving side replaces the whole AND/OR
				// node; if both sides vanish the node itself becomes null and its own parent drops
				// it in turn.
				if (left != sqlCondition.GetLeft() || right != sqlCondition.GetRight())
				{
					if (left != null && right != null)
					{
						sqlConditionNode = new SqlCondition(left, sqlCondition.GetLogicOp(), right);
					}
					else if (left != null)
					{
						sqlConditionNode = left;
					}
					else if (right != null)
					{
						sqlConditionNode = right;
					}
					else
					{
						sqlConditionNode = null;
					}
				}
				else
				{
					sqlConditionNode = sqlCondition;
				}
			}
			else if (node is SqlCriteria)
			{
				SqlCriteria sqlCriteria = (SqlCriteria)node;
				if (sqlCriteria.GetOperator() == ComparisonType.DISTINCT_FROM)
				{
					// The replacement is visited again so its operand expressions, including any
					// nested DISTINCT FROM, are rewritten too.
					sqlConditionNode = this.Visit(this.ReplaceDistinctFrom(sqlCriteria));
				}
				else if (sqlCriteria.GetOperator() == ComparisonType.NOT_DISTINCT_FROM)
				{
					sqlConditionNode = this.Visit(this.ReplaceNotDistinctFrom(sqlCriteria));
				}
				else
				{
					SqlExpression left2 = this.Visit(sqlCriteria.GetLeft());
					SqlExpression right2 = this.Visit(sqlCriteria.GetRight());
					if (left2 != sqlCriteria.GetLeft() || right2 != sqlCriteria.GetRight())
					{
						// A criterion whose operand visited to null cannot stand with one side, so
						// the whole criterion is removed by returning null.
						if (left2 != null && right2 != null)
						{
							sqlConditionNode = new SqlCriteria(left2, sqlCriteria.GetOperator(), right2);
						}
						else
						{
							sqlConditionNode = null;
						}
					}
					else
					{
						sqlConditionNode = sqlCriteria;
					}
				}
			}
			else
			{
				sqlConditionNode = base.Visit(node);
			}
			return sqlConditionNode;
		}

		private SqlConditionNode ReplaceDistinctFrom(SqlCriteria criteria)
		{
			if (criteria.GetOperator() != ComparisonType.DISTINCT_FROM)
			{
				DriverErrors.ThrowDriverException("Incorrect criteria supplied to function 'replaceDistinctFrom'.");
			}
			SqlExpression sqlExpression = criteria.GetLeft();
			SqlExpression sqlExpression2 = criteria.GetRight();
			return this.BuildDistinctFrom(sqlExpression, sqlExpression2);
		}

		/// <summary>
		/// Produces a condition that is true when the two sides differ, treating two NULLs as equal
		/// and exactly one NULL as a difference.
		/// </summary>
		private SqlConditionNode BuildDistinctFrom(SqlExpression first, SqlExpression second)
		{
			SqlConditionNode sqlConditionNode = this.ExpandComposite(first, second, false);
			SqlConditionNode result;
			if (sqlConditionNode != null)
			{
				result = sqlConditionNode;
			}
			else if (DistinctFromRewriter.IsNullLiteral(second))
			{
				result = new SqlCriteria(first, ComparisonType.IS_NOT, SqlValueExpression.GetNullValueInstance());
			}
			else if (DistinctFromRewriter.IsNullLiteral(first))
			{
				result = new SqlCriteria(second, ComparisonType.IS_NOT, SqlValueExpression.GetNullValueInstance());
			}
			else
			{
				// General form: (a <> b OR a IS NULL OR b IS NULL) AND NOT (a IS NULL AND b IS
				// NULL). For a=1, b=NULL the first part is true through b IS NULL and the NOT part
				// is true, giving true; for two NULLs the NOT part is false; for a=b=1 every test
				// is false. The IS NULL tests use clones so they share no expression objects with
				// the <> comparison.
				SqlCriteria left = new SqlCriteria((SqlExpression)first.Clone(), ComparisonType.IS, SqlValueExpression.GetNullValueInstance());
				SqlCriteria right = new SqlCriteria((SqlExpression)second.Clone(), ComparisonType.IS, SqlValueExpression.GetNullValueInstance());
				SqlCriteria left2 = new SqlCriteria(first, ComparisonType.NOT_EQUAL, second);
				SqlCondition left3 = new SqlCondition(left, SqlLogicalOperator.Or, right);
				SqlCondition right2 = new SqlCondition(left2, SqlLogicalOperator.Or, left3);
				SqlCondition right3 = new SqlCondition(left, SqlLogicalOperator.And, right);
				SqlConditionNot right4 = new SqlConditionNot(right3);
				SqlCondition sqlCondition = new SqlCondition(right2, SqlLogicalOperator.And, right4);
				result = sqlCondition;
			}
			return result;
		}

		private SqlConditionNode ReplaceNotDistinctFrom(SqlCriteria criteria)
		{
			if (criteria.GetOperator() != ComparisonType.NOT_DISTINCT_FROM)
			{
				DriverErrors.ThrowDriverException("Incorrect criteria supplied to function 'replaceNotDistinctFrom'.");
			}
			SqlExpression sqlExpression = criteria.GetLeft();
			SqlExpression sqlExpression2 = criteria.GetRight();
			return this.BuildNotDistinctFrom(sqlExpression, sqlExpression2);
		}

		/// <summary>
		/// Produces the complement of BuildDistinctFrom: true when both sides are equal or both are
		/// NULL.
		/// </summary>
		private SqlConditionNode BuildNotDistinctFrom(SqlExpression first, SqlExpression second)
		{
			SqlConditionNode sqlConditionNode = this.ExpandComposite(first, second, true);
			SqlConditionNode result;
			if (sqlConditionNode != null)
			{
				result = sqlConditionNode;
			}
			else if (DistinctFromRewriter.IsNullLiteral(second))
			{
				result = new SqlCriteria(first, ComparisonType.IS, SqlValueExpression.GetNullValueInstance());
			}
			else if (DistinctFromRewriter.IsNullLiteral(first))
			{
				result = new SqlCriteria(second, ComparisonType.IS, SqlValueExpression.GetNullValueInstance());
			}
			else
			{
				// General form: NOT (a <> b OR a IS NULL OR b IS NULL) OR (a IS NULL AND b IS
				// NULL). For a=b=1 the inner OR is false, so the NOT gives true; for a=1, b=NULL
				// the inner OR is true and only one side is NULL, giving false; for two NULLs the
				// second branch gives true.
				SqlCriteria left = new SqlCriteria((SqlExpression)first.Clone(), ComparisonType.IS, SqlValueExpression.GetNullValueInstance());
				SqlCriteria right = new SqlCriteria((SqlExpression)second.Clone(), ComparisonType.IS, SqlValueExpression.GetNullValueInstance());
				SqlCriteria left2 = new SqlCriteria(first, ComparisonType.NOT_EQUAL, second);
				SqlCondition left3 = new SqlCondition(left, SqlLogicalOperator.Or, right);
				SqlCondition right2 = new SqlCondition(left, SqlLogicalOperator.And, right);
				SqlCondition right3 = new SqlCondition(left2, SqlLogicalOperator.Or, left3);
				SqlConditionNot left4 = new SqlConditionNot(right3);
				SqlCondition sqlCondition = new SqlCondition(left4, SqlLogicalOperator.Or, right2);
				result = sqlCondition;
			}
			return result;
		}

		/// <summary>
		/// Lets the composite helpers recurse with the same flag in either direction, so nested
		/// lists are expanded element by element.
		/// </summary>
		private SqlConditionNode BuildComparison(SqlExpression first, SqlExpression second, bool notDistinct)
		{
			SqlConditionNode result;
			if (notDistinct)
			{
				result = this.BuildNotDistinctFrom(first, second);
			}
			else
			{
				result = this.BuildDistinctFrom(first, second);
			}
			return result;
		}

		/// <summary>
		/// Returns null for two plain scalars, which tells the callers to use the NULL-literal or
		/// general expansion. The checks run in order: list against list, list against subquery in
		/// either order, subquery against subquery, list against scalar, then scalar against
		/// subquery with the scalar moved to the first argument.
		/// </summary>
		private SqlConditionNode ExpandComposite(SqlExpression first, SqlExpression second, bool notDistinct)
		{
			SqlConditionNode result;
			if (first is SqlExpressionList && second is SqlExpressionList)
			{
				result = this.CompareLists((SqlExpressionList)first, (SqlExpressionList)second, notDistinct);
			}
			else if ((first is SqlExpressionList || second is SqlExpressionList) && (first is SqlSubQueryExpression || second is SqlSubQueryExpression))
			{
				result = this.CompareListToSubQuery(first, second, notDistinct);
			}
			else if (first is SqlSubQueryExpression && second is SqlSubQueryExpression)
			{
				result = this.CompareSubQueries((SqlSubQueryExpression)first, (SqlSubQueryExpression)second, notDistinct);
			}
			else if (first is SqlExpressionList || second is SqlExpressionList)
			{
				result = this.CompareListToScalar(first, second, notDistinct);
			}
			else if (!(first is SqlSubQueryExpression) && !(first is SqlExpressionList) && second is SqlSubQueryExpression)
			{
				result = this.CompareScalarToSubQuery(first, second, notDistinct);
			}
			else if (first is SqlSubQueryExpression && !(second is SqlSubQueryExpression) && !(second is SqlExpressionList))
			{
				result = this.CompareScalarToSubQuery(second, first, notDistinct);
			}
			else
			{
				result = null;
			}
			return result;
		}

		/// <summary>
		/// Wraps the scalar in a one-element list so it reuses the list-to-subquery rewrite, which
		/// then requires a subquery with exactly one column.
		/// </summary>
		private SqlConditionNode CompareScalarToSubQuery(SqlExpression first, SqlExpression second, bool notDistinct)
		{
			SqlExpression[] array = new SqlExpression[1];
			array[0] = first;
			SqlExpressionList sqlExpressionList = new SqlExpressionList(array);
			return this.CompareListToSubQuery(sqlExpressionList, second, notDistinct);
		}

		private SqlConditionNode CompareLists(SqlExpressionList first, SqlExpressionList second, bool notDistinct)
		{
			if (first.GetExprList().Length != second.GetExprList().Length)
			{
				string format = "Number of elements in DISTINCT FROM lists must be equal. Left length = {0}, Right length = {1}.";
				string[] array = new string[2];
				array[0] = (string.Concat(first.GetExprList().Length));
				array[1] = (string.Concat(second.GetExprList().Length));
				DriverErrors.ThrowDriverException(StringHelper.FormatString(format, array));
			}
			// Only the first element of each list decides whether a side holds nested rows, and
			// both lists need at least one element because that element is read unconditionally.
			bool flag = first.GetExprList()[0] is SqlExpressionList;
			bool flag2 = second.GetExprList()[0] is SqlExpressionList;
			SqlConditionNode sqlConditionNode = null;
			if (flag || flag2)
			{
				// When exactly one side holds rows, each row is compared with the whole other
				// list, like a membership test. For (x, y) NOT DISTINCT FROM ((1, 2), (3, 4)) this
				// gives nd((1,2),(x,y)) OR nd((3,4),(x,y)); DISTINCT joins the parts with AND
				// instead.
				if (!flag || !flag2)
				{
					SqlExpressionList sqlExpressionList = flag ? first : second;
					SqlExpressionList sqlExpressionList2 = flag ? second : first;
					int num = 0;
					while (num < sqlExpressionList.GetExprList().Length)
					{
						if (num == 0)
						{
							sqlConditionNode = this.BuildComparison(sqlExpressionList.GetExprList()[num], sqlExpressionList2, notDistinct);
						}
						else
						{
							sqlConditionNode = new SqlCondition(sqlConditionNode, notDistinct ? SqlLogicalOperator.Or : SqlLogicalOperator.And, this.BuildComparison(sqlExpressionList.GetExprList()[num], sqlExpressionList2, notDistinct));
						}
						num++;
					}
				}
				else
				{
					sqlConditionNode = this.BuildComparison(first.GetExprList()[0], second.GetExprList()[0], notDistinct);
					for (int num2 = 1; num2 < first.GetExprList().Length; num2++)
					{
						sqlConditionNode = new SqlCondition(sqlConditionNode, notDistinct ? SqlLogicalOperator.And : SqlLogicalOperator.Or, this.BuildComparison(first.GetExprList()[num2], second.GetExprList()[num2], notDistinct));
					}
				}
			}
			else
			{
				// Element-wise pairing: (a, b) NOT DISTINCT FROM (c, d) becomes nd(a, c) AND nd(b,
				// d), while DISTINCT joins the pairs with OR because one differing pair is enough;
				// the chain nests to the left.
				sqlConditionNode = this.BuildComparison(first.GetExprList()[0], second.GetExprList()[0], notDistinct);
				for (int num3 = 1; num3 < first.GetExprList().Length; num3++)
				{
					sqlConditionNode = new SqlCondition(sqlConditionNode, notDistinct ? SqlLogicalOperator.And : SqlLogicalOperator.Or, this.BuildComparison(first.GetExprList()[num3], second.GetExprList()[num3], notDistinct));
				}
			}
			return sqlConditionNode;
		}

		/// <summary>
		/// Every subquery-to-subquery pair is reported as a driver error, with NOT added to the
		/// message for the NOT DISTINCT case.
		/// </summary>
		private SqlConditionNode CompareSubQueries(SqlSubQueryExpression first, SqlSubQueryExpression second, bool notDistinct)
		{
			DriverErrors.ThrowDriverException("Subquery to subquery comparisons are not supported for the " + (notDistinct ? "NOT " : "") + "DISTINCT FROM operator.");
			return null;
		}

		/// <summary>
		/// A scalar compared with a list matches if it equals any element, and it differs only if
		/// it differs from all of them: x NOT DISTINCT FROM (1, 2) becomes nd(x, 1) OR nd(x, 2),
		/// and DISTINCT uses AND.
		/// </summary>
		private SqlConditionNode CompareListToScalar(SqlExpression first, SqlExpression second, bool notDistinct)
		{
			SqlExpressionList sqlExpressionList = (first is SqlExpressionList) ? ((SqlExpressionList)first) : ((SqlExpressionList)second);
			SqlExpression left = (first is SqlExpressionList) ? second : first;
			SqlConditionNode sqlConditionNode = this.BuildComparison(left, sqlExpressionList.GetExprList()[0], notDistinct);
			for (int num = 1; num < sqlExpressionList.GetExprList().Length; num++)
			{
				sqlConditionNode = new SqlCondition(sqlConditionNode, notDistinct ? SqlLogicalOperator.Or : SqlLogicalOperator.And, this.BuildComparison(left, sqlExpressionList.GetExprList()[num], notDistinct));
			}
			return sqlConditionNode;
		}

		/// <summary>
		/// Rewrites the given subquery object in place into an outer query over a derived copy of
		/// itself, filtered so each list value matches its column. The result is wrapped in EXISTS,
		/// or in NOT EXISTS for DISTINCT. Example: (a, b) against SELECT p, q FROM t becomes EXISTS
		/// over SELECT p__EVDEFEN0, q__EVDEFEN1 FROM (SELECT p AS p__EVDEFEN0, q AS q__EVDEFEN1
		/// FROM t) NESTED_QRY__EVDEFEN_1 with a match test on each pair.
		/// </summary>
		private SqlConditionNode CompareListToSubQuery(SqlExpression first, SqlExpression second, bool notDistinct)
		{
			SqlExpressionList sqlExpressionList = (SqlExpressionList)((first is SqlExpressionList) ? first : second);
			SqlSubQueryExpression sqlSubQueryExpression = (SqlSubQueryExpression)((first is SqlSubQueryExpression) ? first : second);
			// The list length must equal the size of the subquery's select list, because values
			// are paired with columns by index.
			if (sqlExpressionList.GetExprList().Length != sqlSubQueryExpression.GetQuery().GetColumns().Size())
			{
				DriverErrors.ThrowDriverException("Cannot normalize NOT DISTINCT FROM. The number of values on either side of the expression do not match.");
			}
			SqlSubQueryExpression right = sqlSubQueryExpression;
			// The clone keeps the original select list and becomes the derived table
			// "NESTED_QRY__EVDEFEN_1". The original query is then turned into the outer query
			// over that table.
			SqlSubQueryExpression sqlSubQueryExpression2 = (SqlSubQueryExpression)sqlSubQueryExpression.Clone();
			string text = "__EVDEFEN";
			SqlCollection<SqlColumn> columns = right.GetQuery().GetColumns();
			SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
			SqlCollection<SqlColumn> sqlCollection2 = new SqlCollection<SqlColumn>();
			SqlTable.Builder builder = new SqlTable.Builder("NESTED_QRY__EVDEFEN_1");
			builder.SetAlias("NESTED_QRY__EVDEFEN_1");
			builder.SetQuery(sqlSubQueryExpression2.GetQuery());
			SqlTable build = builder.Build();
			for (int num = 0; num < columns.Size(); num++)
			{
				SqlColumn sqlColumn = columns.Get(num);
				SqlColumn sqlColumn2 = null;
				// Each column is aliased as name + "__EVDEFEN" + index, so a column named X at
				// index 2 becomes "X__EVDEFEN2"; the index keeps duplicate names distinct.
				string text2 = string.Concat(new object[]
				{
					sqlColumn.GetColumnName(),
					text,
					num
				});
				SqlGeneralColumn item = new SqlGeneralColumn(text2);
				// Each select column is rebuilt with the new alias according to its concrete type;
				// a wildcard has no fixed column to alias and is rejected, and so is any type not
				// listed here.
				if (sqlColumn is SqlConstantColumn)
				{
					sqlColumn2 = new SqlConstantColumn(text2, (SqlValueExpression)((SqlConstantColumn)sqlColumn).GetExpr(), true);
				}
				else if (sqlColumn is SqlAnalyticFormulaColumn)
				{
					sqlColumn2 = new SqlAnalyticFormulaColumn(sqlColumn.GetColumnName(), text2, ((SqlAnalyticFormulaColumn)sqlColumn).GetParameters(), true, ((SqlFormulaColumn)sqlColumn).GetOverClause(), ((SqlAnalyticFormulaColumn)sqlColumn).GetNullPolicy());
				}
				else if (sqlColumn is SqlFormulaColumn)
				{
					sqlColumn2 = new SqlFormulaColumn(sqlColumn.GetColumnName(), text2, ((SqlFormulaColumn)sqlColumn).GetParameters(), true, ((SqlFormulaColumn)sqlColumn).GetOverClause());
				}
				else if (sqlColumn is SqlWildcardColumn)
				{
					DriverErrors.ThrowDriverException("Cannot normalize NOT DISTINCT FROM. A wildcard cannot be used in a subquery with DISTINCT FROM.");
				}
				else if (sqlColumn is SqlGeneralColumn)
				{
					sqlColumn2 = new SqlGeneralColumn(sqlColumn.GetTable(), sqlColumn.GetColumnName(), text2, sqlColumn.GetValueExpr(), true, ((SqlGeneralColumn)sqlColumn).GetCollation());
				}
				else if (sqlColumn is SqlOperationColumn)
				{
					sqlColumn2 = new SqlOperationColumn(text2, (SqlOperationExpression)((SqlOperationColumn)sqlColumn).GetExpr(), true);
				}
				else if (sqlColumn is SqlSubQueryColumn)
				{
					sqlColumn2 = new SqlSubQueryColumn(text2, true, (SqlSubQueryExpression)((SqlSubQueryColumn)sqlColumn).GetExpr());
				}
				else
				{
					DriverErrors.ThrowDriverException("Cannot normalize NOT DISTINCT FROM. Unknown SqlColumn type. Please add handling for this new type here.");
				}
				sqlCollection.Add(sqlColumn2);
				// The outer query selects the alias by name only; its position matches index num
				// of the value list.
				sqlCollection2.Add(item);
			}
			// These three calls mutate the query held by the subquery passed in, so the caller's
			// expression tree now carries the outer query.
			sqlSubQueryExpression2.GetQuery().SetColumns(sqlCollection);
			sqlSubQueryExpression.GetQuery().SetColumns(sqlCollection2);
			sqlSubQueryExpression.GetQuery().SetTable(build);
			SqlConditionNode sqlCondition = null;
			SqlLogicalOperator sqlLogicalOperator = SqlLogicalOperator.And;
			for (int num2 = 0; num2 < sqlCollection.Size(); num2++)
			{
				SqlConditionNode node;
				// Both branches build a NOT DISTINCT FROM test for each column; for DISTINCT the
				// meaning comes from the NOT EXISTS wrapper below.
				if (notDistinct)
				{
					node = this.ReplaceNotDistinctFrom(new SqlCriteria(sqlExpressionList.GetExprList()[num2], ComparisonType.NOT_DISTINCT_FROM, sqlCollection2.Get(num2)));
				}
				else
				{
					node = this.ReplaceNotDistinctFrom(new SqlCriteria(sqlExpressionList.GetExprList()[num2], ComparisonType.NOT_DISTINCT_FROM, sqlCollection2.Get(num2)));
				}
				if (sqlCondition == null)
				{
					// The first node is kept as it is: a NULL literal value rewrites to a
					// single criterion rather than a SqlCondition.
					sqlCondition = node;
				}
				else
				{
					// Each later test goes on the left, so three columns give c2 AND (c1 AND c0).
					sqlCondition = new SqlCondition(node, sqlLogicalOperator, sqlCondition);
				}
			}
			sqlSubQueryExpression.GetQuery().SetCriteria(sqlCondition);
			SqlConditionNode result;
			if (notDistinct)
			{
				result = new SqlConditionExists(sqlSubQueryExpression.GetQuery());
			}
			else
			{
				result = new SqlConditionNot(new SqlConditionExists(sqlSubQueryExpression.GetQuery()));
			}
			return result;
		}

		/// <summary>
		/// Only a literal value whose evaluated type is NULL counts; a column or expression that
		/// may yield NULL at run time does not take the shortcut.
		/// </summary>
		private static bool IsNullLiteral(SqlExpression expression)
		{
			bool result;
			if (expression is SqlValueExpression)
			{
				result = (expression.Evaluate().GetValueType() == SqlValueType.NULL);
			}
			else
			{
				result = false;
			}
			return result;
		}
	}
}
