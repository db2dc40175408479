/*
 * Rebuilds a SQL column object with an optional new alias or table. Callers set the column and, if
 * needed, an alias and a table through chained setters, then call BuildColumn. BuildColumn creates
 * a fresh column of the same concrete kind, or hands back the stored column. SetAlias forces the
 * alias flag on, while SetAliasWithFlag lets the caller choose the flag.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
	class ColumnRebuilder {
		/// <summary>
		/// A non-null alias replaces the column's naming in BuildColumn; null means none was
		/// requested, which strips an existing alias from formula, analytic and operation columns.
		/// </summary>
		private String alias = null;
		private bool aliasFlag = false;
		private SqlColumn column = null;
		private SqlTable table = null;
		public ColumnRebuilder() { }

		public ColumnRebuilder SetAlias(String alias) {
			this.alias = alias;
			this.aliasFlag = true;
			return this;
		}

		public ColumnRebuilder SetAliasWithFlag(String alias, bool flag) {
			this.alias = alias;
			this.aliasFlag = flag;
			return this;
		}

		public ColumnRebuilder SetColumn(SqlColumn column) {
			this.column = column;
			return this;
		}

		public ColumnRebuilder SetTable(SqlTable table) {
			this.table = table;
			return this;
		}

		/// <summary>
		/// The type tests run in order and the first match wins. A null column or an unlisted type
		/// falls through to returning the stored column unchanged. For general and wildcard
		/// columns, a table set on the builder overrides the column's own table.
		/// </summary>
		public SqlColumn BuildColumn() {
			if (this.column is SqlAnalyticFormulaColumn) {
				if (alias != null) {
					return new SqlAnalyticFormulaColumn(column.GetColumnName(), alias, ((SqlAnalyticFormulaColumn)column).GetParameters(), aliasFlag, ((SqlAnalyticFormulaColumn)column).GetOverClause(), ((SqlAnalyticFormulaColumn)column).GetNullPolicy());
				} else if (!column.HasAlias()) {
					return column;
				} else {
					return new SqlAnalyticFormulaColumn(column.GetColumnName(), ((SqlFormulaColumn)column).GetParameters(), ((SqlFormulaColumn)column).GetOverClause(), ((SqlAnalyticFormulaColumn)column).GetNullPolicy());
				}
			} else if (this.column is SqlFormulaColumn) {
				if (alias != null) {
					return new SqlFormulaColumn(column.GetColumnName(), alias, ((SqlFormulaColumn)column).GetParameters(), aliasFlag, ((SqlFormulaColumn)column).GetOverClause());
				} else if (!column.HasAlias()) {
					return column;
				} else {
					return new SqlFormulaColumn(column.GetColumnName(), ((SqlFormulaColumn)column).GetParameters(), ((SqlFormulaColumn)column).GetOverClause());
				}
			} else if (this.column is SqlOperationColumn) {
				SqlOperationColumn operationColumn = (SqlOperationColumn)column;
				if (alias != null) {
					return new SqlOperationColumn(alias, (SqlOperationExpression)operationColumn.GetExpr(), aliasFlag);
				} else if (!column.HasAlias()) {
					return column;
				} else {
					// With an alias present but none requested, the column is rebuilt from its
					// name and expression with the flag forced to false.
					return new SqlOperationColumn(operationColumn.GetColumnName(), (SqlOperationExpression)operationColumn.GetExpr(), false);
				}
			} else if (this.column is SqlWildcardColumn) {
				return new SqlWildcardColumn(table != null ? table : column.GetTable());
			} else if (this.column is SqlGeneralColumn) {
				if (alias != null) {
					return new SqlGeneralColumn(table != null ? table : column.GetTable(), column.GetColumnName(), alias, null, aliasFlag);
				} else {
					return new SqlGeneralColumn(table != null ? table : column.GetTable(), column.GetColumnName());
				}
			} else if (this.column is SqlConstantColumn) {
				// Constant and distinct-from columns always take the builder's alias, even when it
				// is null, and do not use aliasFlag.
				return new SqlConstantColumn(alias, (SqlValueExpression)column.GetExpr());
			} else if (this.column is SqlDistinctFromColumn) {
				SqlDistinctFromColumn distinctColumn = (SqlDistinctFromColumn)column;
				return new SqlDistinctFromColumn(distinctColumn.GetColumnName(), alias, distinctColumn.GetLeft(), distinctColumn.GetRight(), distinctColumn.IsNotDistinct());
			}

			return column;
		}
	}
}
