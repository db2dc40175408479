/*
 * Gives a generated alias to each unaliased constant, operation, DISTINCT FROM and subquery column
 * in a SELECT, and handles both sides of a UNION recursively. A parameter constant takes an alias
 * built from its parameter name. Every other case takes a name from a counter that lives as long
 * as the handler, so generated names do not repeat across the statements or union branches it
 * handles.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal class ColumnAliasAssigner : StatementHandler {
		/// <summary>
		/// Suffix for the next generated name. It starts at 0, only grows, and is shared by every
		/// Handle call on this instance.
		/// </summary>
		private int columnCounter = 0;

		public ColumnAliasAssigner(StatementHandler next, ItemCollection<Exception> errors) : base(next, errors) {
		}

		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope) {
			SqlSelectStatement select;
			MetadataModifier modifier;
			SqlCollection<SqlColumn> columns;
			SqlCollection<SqlColumn> newColumns;
			int i;
			SqlColumn column;
			string alias;
			ColumnExpressionChecker checker;
			SqlValueExpression valueExpr;
			string parameterName;
			SqlConstantColumn constantColumn;
			SqlOperationColumn operationColumn;
			SqlDistinctFromColumn distinctColumn;
			SqlSubQueryColumn subQueryColumn;
			if (statement is SqlQueryStatement) {
				if (!(statement is SqlSelectUnionStatement)) {
					select = (SqlSelectStatement)statement;
					modifier = new MetadataModifier(this, Errors, metadata, scope);
					// Metadata modification runs first, so the columns read below are the ones it
					// leaves on the statement.
					modifier.ModifySafely(statement);
					columns = select.GetColumns();
					// An empty column list is left as it is. Otherwise the whole list is rebuilt
					// in the same order and then swapped in.
					if (columns.Size() > 0) {
						newColumns = new SqlCollection<SqlColumn>();
						for (i = 0; i < columns.Size(); i++) {
							column = columns.Get(i);
							if (column is SqlConstantColumn) {
								alias = null;
								if (null == column.GetAlias()) {
									checker = new ColumnExpressionChecker();
									if (checker.IsParameterColumn(column)) {
										valueExpr = (SqlValueExpression)column.GetExpr();
										parameterName = valueExpr.GetParameterName();
										// A parameter column is named after its parameter and does
										// not use a counter value, so it does not shift the
										// numbering of the other columns.
										alias = StringSlicer.SubstringFrom(parameterName, 2);
									} else {
										alias = NextColumnName();
									}
									constantColumn = (SqlConstantColumn)column;
									// An aliased column is replaced by a new instance rather than
									// changed in place. Columns that already have an alias, or are
									// of other kinds, are added unchanged.
									column = new SqlConstantColumn(alias, (SqlValueExpression)constantColumn.GetExpr());
								}
							} else {
								if (column is SqlOperationColumn) {
									if (null == column.GetAlias()) {
										alias = NextColumnName();
										operationColumn = (SqlOperationColumn)column;
										column = new SqlOperationColumn(alias, (SqlOperationExpression)operationColumn.GetExpr());
									}
								} else {
									if (column is SqlDistinctFromColumn) {
										if (null == column.GetAlias()) {
											alias = NextColumnName();
											distinctColumn = (SqlDistinctFromColumn)column;
											column = new SqlDistinctFromColumn(distinctColumn.GetColumnName(), alias, distinctColumn.GetLeft(), distinctColumn.GetRight(), distinctColumn.IsNotDistinct());
										}
									} else {
										if (column is SqlSubQueryColumn && null == column.GetAlias()) {
											alias = NextColumnName();
											subQueryColumn = (SqlSubQueryColumn)column;
											column = new SqlSubQueryColumn(alias, (SqlSubQueryExpression)subQueryColumn.GetExpr());
										}
									}
								}
							}
							newColumns.Add(column);
						}
						select.SetColumns(newColumns);
					}
				} else {
					// Each branch is handled on its own, but the counter is shared: one unaliased
					// expression on each side yields Column0 on the left and Column1 on the right.
					Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
					Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
				}
			}
		}

		private string NextColumnName() {
			string prefix = "Column";
			string name;
			int current;
			// This is a post-increment that returns the old value, so the first call gives
			// "Column0" and the second "Column1".
			columnCounter = (current = columnCounter) + 1;
			name = string.Concat(new object[] {
				prefix,
				current
			});
			return name;
		}
	}
}
