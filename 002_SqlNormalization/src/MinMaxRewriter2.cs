/*
 * Turns a simple SELECT whose only aggregate is one MIN or MAX over a non-nullable column into a
 * query that orders by that column and keeps one row (LIMIT 1). Options chooses between MIN and
 * MAX. Apply rewrites a clone and copies the new columns, ORDER BY and LIMIT back to the statement
 * only when the query evaluation service reports the rewritten query as Complete. Any exception is
 * added to Errors instead of being thrown. The evaluation service is fetched once in the
 * constructor, and ShouldApply turns the step off when that service is missing.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class MinMaxRewriter2 : NormalizationStep {
		/// <summary>
		/// Stays null if GetQueryEvaluation throws, and ShouldApply then returns false for every
		/// statement.
		/// </summary>
		private IQueryEvaluation queryEvaluation = null;

		public MinMaxRewriter2(NormalizationOptions options, IDataConnection connection, IDataMetadata metadata, ItemCollection<Exception> errors) : base(options, metadata, errors) {
			// Failures are swallowed on purpose, so a connection without query evaluation only
			// disables this step.
			try {
				queryEvaluation = connection.GetQueryEvaluation();
			} catch (Exception) {
			}
		}

		public override void Apply(SqlStatement statement, CommonTableScope scope) {
			try {
				SqlSelectStatement select;
				ItemCollection<SqlFormulaColumn> columns;
				IQueryEvaluationResult result;
				if (!(statement is SqlSelectStatement)) {
					return;
				}
				// A statement that already has grouping, ordering, limits, joins and the like is
				// left unchanged, because the added ORDER BY and LIMIT would clash with them.
				if (IsComplexSelect((SqlSelectStatement)statement)) {
					return;
				}
				// The clone lets the original statement stay as it was when the rewritten form is
				// rejected.
				select = (SqlSelectStatement)statement.Clone();
				// A null result means some column blocks the rewrite; an empty result means no
				// aggregate was found. In both cases nothing is rewritten.
				columns = FindMinMaxColumns(select.GetTable(), select.GetColumns());
				if (columns != null && !columns.IsEmpty()) {
					RewriteAsOrderedLimit(select, columns);
					result = queryEvaluation.CanExecute(new SQLQuery(new SqlParser(select), 1));
					// Only a Complete result commits the three rewritten parts; any other result
					// leaves the statement untouched.
					if (result.GetResultInfo() == ResultInfo.Complete) {
						statement.SetColumns(select.GetColumns());
						((SqlSelectStatement)statement).SetOrderBy(select.GetOrderBy());
						((SqlSelectStatement)statement).SetLimitExpr(select.GetLimitExpr());
					}
				}
			} catch (Exception ex) {
				Errors.Add(ex);
			}
		}

		protected internal override bool ShouldApply(SqlStatement statement) {
			bool result;
			// The step is on only when Options is exactly one of the two transform values and an
			// evaluation service exists.
			bool enabled = (Options == NormalizationOptions.TransformMinFunction || Options == NormalizationOptions.TransformMaxFunction) && queryEvaluation != null;
			if (!enabled) {
				result = false;
			} else {
				result = IsSelectWithColumnsAndTable(statement);
			}
			return result;
		}

		/// <summary>
		/// For each aggregate found, orders by its argument column, descending for MAX and
		/// ascending for MIN, and puts the bare column in the aggregate's place in the select list.
		/// For example, SELECT MAX(price) AS top FROM t becomes SELECT price AS top FROM t ORDER BY
		/// price DESC LIMIT 1.
		/// </summary>
		private void RewriteAsOrderedLimit(SqlSelectStatement select, ItemCollection<SqlFormulaColumn> columns) {
			SqlCollection<SqlOrderSpec> orderBy = new SqlCollection<SqlOrderSpec>();
			SqlFormulaColumn formula;
			SqlGeneralColumn column;
			SortOrder order;
			int index;
			ItemEnumerator<SqlFormulaColumn> items = columns.GetItemEnumerator();
			try {
				while (items.MoveNext()) {
					formula = items.get_Current();
					column = (SqlGeneralColumn)formula.GetParameters().Get(0);
					order = Options == NormalizationOptions.TransformMaxFunction ? SortOrder.Descending : SortOrder.Ascending;
					orderBy.Add(new SqlOrderSpec(column, order, false, false));
					index = select.GetColumns().IndexOf(formula);
					if (index != -1) {
						if (formula.HasAlias()) {
							// The alias is carried over so the result column keeps the name the
							// caller asked for.
							column = new SqlGeneralColumn(column.GetTable(), column.GetColumnName(), formula.GetAlias(), column.GetValueExpr(), true, column.GetCollation());
						}
						select.GetColumns().Set(index, column);
					}
				}
			} finally {
				if (items != null) {
					((IDisposable)items).Dispose();
				}
			}

			select.SetOrderBy(orderBy);
			select.SetLimitExpr(new SqlValueExpression(new SqlValue(SqlValueType.NUMBER, "1")));
		}

		/// <summary>
		/// Returns true unless every condition holds: no GROUP BY, WITH or HAVING, no ORDER BY,
		/// LIMIT or OFFSET, not DISTINCT, a simple table, at most one table and no joins.
		/// </summary>
		private static bool IsComplexSelect(SqlSelectStatement select) {
			SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
			bool simple = false;
			if (groupBy == null || groupBy.IsEmpty()) {
				if (select.GetWithClause() == null || select.GetWithClause().IsEmpty()) {
					if (select.GetHavingClause() == null) {
						if (select.GetOrderBy() == null || select.GetOrderBy().IsEmpty()) {
							if (select.GetLimitExpr() == null && select.GetOffsetExpr() == null && !select.IsDistinct() && SqlUtilities.IsSimpleTable(select.GetTable())) {
								if (select.GetTables() == null || select.GetTables().Size() <= 1) {
									simple = select.GetJoins() == null || !(select.GetJoins().Size() > 0);
								}
							}
						}
					}
				}
			}
			bool result;
			if (!simple) {
				result = true;
			} else {
				result = false;
			}
			return result;
		}

		/// <summary>
		/// Every column must be either a constant or the target aggregate, and anything else
		/// returns null. The aggregate needs a plain column as its first parameter, no OVER clause
		/// and a non-nullable column, so the result holds at most one entry. For example, MIN(id),
		/// 1 gives [MIN(id)]; MIN(id), MIN(x) or MIN(id), name gives null; an empty column list
		/// gives an empty collection.
		/// </summary>
		private ItemCollection<SqlFormulaColumn> FindMinMaxColumns(SqlTable table, SqlCollection<SqlColumn> columns) {
			ItemCollection<SqlFormulaColumn> result = new ItemCollection<SqlFormulaColumn>();
			SqlColumn column;
			SqlFormulaColumn formula;
			SqlCollection<SqlExpression> parameters;
			string functionName;
			SqlGeneralColumn argument;
			SqlTable source;
			SqlCollectionEnum<SqlColumn> items = columns.GetEnumerator();
			try {
				while (items.MoveNext()) {
					column = items.Current;
					if (column is SqlFormulaColumn) {
						formula = (SqlFormulaColumn)column;
						parameters = formula.GetParameters();
						functionName = Options == NormalizationOptions.TransformMaxFunction ? "MAX" : "MIN";
						if (StringSlicer.EqualsIgnoreCase(functionName, formula.GetColumnName()) && !parameters.IsEmpty() && parameters.Get(0) is SqlGeneralColumn && formula.GetOverClause() == null) {
							argument = (SqlGeneralColumn)parameters.Get(0);
							source = argument.GetTable();
							// An unqualified argument is resolved against the statement's own
							// table.
							if (source == null) {
								source = table;
							}
							// A second qualifying aggregate, or a nullable column, falls through
							// to the null return below.
							if (!IsColumnNullable(source, argument.GetColumnName()) && result.IsEmpty()) {
								result.Add(formula);
								continue;
							}
						}
						return null;
					}
					if (!(column is SqlConstantColumn)) {
						return null;
					}
				}
			} finally {
				if (items != null) {
					((IDisposable)items).Dispose();
				}
			}

			return result;
		}

		/// <summary>
		/// Looks up the table's column metadata, and the first column whose name matches decides
		/// the answer. The nullable check matters because MIN and MAX skip NULLs, while the first
		/// row of an ordered result could be a NULL.
		/// </summary>
		private bool IsColumnNullable(SqlTable table, string columnName) {
			ColumnInfo[] infos;
			int i;
			ColumnInfo info;
			try {
				infos = Metadata.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), table.GetName());
				if (infos != null && infos.Length > 0) {
					for (i = 0; i < infos.Length; i++) {
						info = infos[i];
						if (StringHelper.IsKeyMatch(columnName, info.GetColumnName())) {
							return info.GetIsNullable();
						}
					}
				}
			} catch (Exception) {
			}
			// Missing metadata, no matching column or a lookup error all count as nullable, which
			// keeps the rewrite from being applied.
			return true;
		}
	}
}
