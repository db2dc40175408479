/*
 * Adds SQL Server rules to the shared SQL dialect: bracket quoting, ALTER TABLE ADD, ALTER COLUMN
 * and DROP COLUMN actions, column definitions, primary keys and a few special terms. Every
 * identifier goes through QuoteName, which escapes with brackets via EncodeIdentifier and then
 * wraps through the static Options. ParseAlterAction reads only the strict forms that
 * BuildAlterAction writes.
 */
using System;
using System.Data.CData;
using System.Data.CData.Sql;
using System.Text;


namespace SqlNormalization {
	internal class SqlServerDialect : Dialect {


		/// <summary>
		/// Doubles each close character without adding the brackets, so a]b becomes a]]b. An empty
		/// open or close string returns the name unchanged. If either one is null, brackets are
		/// used.
		/// </summary>
		public override String EncodeIdentifier(String name, String open, String close) {
			if (StringHelper.IsNullOrEmpty(name)) {
				return name;
			}
			if ((open != null && open.Length == 0) || (close != null && close.Length == 0)) {
				return name;
			}
			if (open == null || close == null) {
				open = "[";
				close = "]";
			}
			char _open = open[0];
			char _close = close[0];
			StringBuilder buf = new StringBuilder();
			for (int i = 0; i < name.Length; i++) {
				char c = name[i];
				if (c == _close) {
					buf.Append(c);
				}
				buf.Append(c);
			}
			return buf.ToString();
		}
		/// <summary>
		/// Each supported option requires exactly one column definition. ADD emits the full column
		/// definition with no COLUMN keyword, and ALTER COLUMN puts the type directly after the
		/// name.
		/// </summary>
		public override String BuildAlterAction(AlterAction action) {
			if (action is AlterTableAction) {
				AlterTableAction alterTableAction = (AlterTableAction)action;
				SqlCollection<SqlColumnDefinition> cols = alterTableAction.GetColumnDefinitions();
				if (alterTableAction.GetAlterOption() == SqlAlterOptions.ADD_COLUMN) {
					if (cols.Size() != 1) {
						throw new CodedException("SqlServerDialect", "Add column action must have one column definition.");
					}
					StringBuilder buf = new StringBuilder();
					buf.Append(" ADD ");
					buf.Append(BuildColumnDefinition(cols.Get(0)));

					return buf.ToString();
				} else if (alterTableAction.GetAlterOption() == SqlAlterOptions.ALTER_COLUMN) {
					if (cols.Size() != 1) {
						throw new CodedException("SqlServerDialect", "Alter column action must have one column definition.");
					}
					StringBuilder buf = new StringBuilder();
					buf.Append(" ALTER COLUMN");
					SqlColumnDefinition col = cols.Get(0);
					buf.Append(" ").Append(this.QuoteName(col.ColumnName));
					buf.Append(" ").Append(DialectUtilities.AppendDataType(col.DataType, col.ColumnSize, col.Scale));

					return buf.ToString();
				} else if (alterTableAction.GetAlterOption() == SqlAlterOptions.DROP_COLUMN) {
					if (cols.Size() != 1) {
						throw new CodedException("SqlServerDialect", "Drop column action must have one column definition.");
					}
					StringBuilder buf = new StringBuilder();
					buf.Append(" DROP COLUMN");
					SqlColumnDefinition col = cols.Get(0);
					buf.Append(" ").Append(this.QuoteName(col.ColumnName));

					return buf.ToString();
				}
			}
			return base.BuildAlterAction(action);
		}

		/// <summary>
		/// ADD takes a column definition straight away. ALTER and DROP require the COLUMN keyword,
		/// and EnsureNextToken fails the parse without it.
		/// </summary>
		public override AlterAction ParseAlterAction(SqlTokenizer s) {
			SqlToken tkn = s.LookaheadToken2();
			if (tkn.Equals("ADD")) {
				s.NextToken(); // consume 'ADD'
				SqlCollection<SqlColumnDefinition> columns = new SqlCollection<SqlColumnDefinition>();
				columns.Add(ParseColumnDefinition(s));
				return new AddColumnAction(columns, false, false);
			} else if (tkn.Equals("ALTER")) {
				SqlCollection<SqlColumnDefinition> columns = new SqlCollection<SqlColumnDefinition>();
				s.NextToken(); // consume 'ALTER'
				s.EnsureNextToken("COLUMN");// consume 'COLUMN'
				tkn = s.NextToken();// read column name
				SqlColumnDefinition col = new SqlColumnDefinition();
				col.ColumnName = DialectUtilities.ParseIdentifierName(tkn, this);
				// The type follows the column name directly. Its first factor becomes the size and
				// its second becomes the scale, so decimal(18,4) gives size 18 and scale 4.
				DataTypeDefinition typ = DialectUtilities.ParseDataType(s, null);
				col.DataType = typ.GetDataType();
				if (typ.GetFactors().Length >= 1)
					col.ColumnSize = typ.GetFactors()[0];
				if (typ.GetFactors().Length >= 2)
					col.Scale = typ.GetFactors()[1];
				columns.Add(col);

				return new AlterColumnAction(columns);
			} else if (tkn.Equals("DROP")) {
				s.NextToken(); // consume 'DROP'
				s.EnsureNextToken("COLUMN"); // consume 'COLUMN'
				tkn = s.NextToken(); // read column name

				SqlCollection<SqlColumnDefinition> columns = new SqlCollection<SqlColumnDefinition>();
				SqlColumnDefinition col = new SqlColumnDefinition();
				col.ColumnName = DialectUtilities.ParseIdentifierName(tkn, this);
				columns.Add(col);

				return new DropColumnAction(columns, false);
			} else {
				return base.ParseAlterAction(s);
			}
		}

		/// <summary>
		/// Clauses are written in a fixed order: type, COLLATE, NOT NULL, UNIQUE, IDENTITY,
		/// DEFAULT. Any non-empty AutoIncrement value only adds IDENTITY.
		/// </summary>
		public override String BuildColumnDefinition(SqlColumnDefinition col) {
			StringBuilder buf = new StringBuilder();
			buf.Append(this.QuoteName(col.ColumnName));
			buf.Append(" ").Append(DialectUtilities.AppendDataType(col.DataType, col.ColumnSize, col.Scale));
			if (!StringHelper.IsNullOrEmpty(col.COLLATE))
				buf.Append(" COLLATE ").Append(col.COLLATE).Append(" ");
			if (!col.IsNullable)
				buf.Append(" NOT NULL");
			if (col.IsUnique)
				buf.Append(" UNIQUE");
			if (!StringHelper.IsNullOrEmpty(col.AutoIncrement))
				buf.Append(" IDENTITY");
			if (!StringHelper.IsNullOrEmpty(col.DefaultValue))
				buf.Append(" DEFAULT ").Append(col.DefaultValue);
			return buf.ToString();
		}

		public override SqlColumnDefinition ParseColumnDefinition(SqlTokenizer s) {
			return DialectUtilities.ParseColumnDefinition(s, null, this);
		}

		public override String BuildTableConstraint(SqlCollection<SqlColumnDefinition> columns) {
			StringBuilder buf = new StringBuilder();
			foreach (SqlColumnDefinition column in columns) {
				if (column.IsKey) {
					if (buf.Length > 0) {
						buf.Append(", ");
					}
					buf.Append(this.QuoteName(column.ColumnName));
				}
			}
			if (buf.Length > 0) {
				_ = buf.Insert(0, "PRIMARY KEY(");
				_ = buf.Append(")");

				return buf.ToString();
			} else {
				return base.BuildTableConstraint(columns);
			}
		}
		public override String WriteTerm(SqlExpression expr) {
			if (expr is SqlConstantColumn) {
				SqlConstantColumn col = (SqlConstantColumn)expr;
				if (col.GetExpr() is SqlValueExpression) {
					SqlValueExpression value = (SqlValueExpression)col.GetExpr();
					if (value.IsParameter() && value.GetParameterName().StartsWith("@@")) {
						return value.GetParameterName(); // no quote to system variables
					}
				}
			} else if (expr is SqlFormulaColumn) {
				SqlFormulaColumn col = (SqlFormulaColumn)expr;
				if (StringHelper.IsKeyMatch(col.GetColumnName(), "NEGATE")) {
					SqlBuilder builder = SqlBuilder.CreateBuilder(this);
					builder.SetBuildOptions(Options);
					return DialectUtilities.BuildNegateColumn(col, builder);
				}
			}
			return null;
		}
		private static RebuildOptions Options = RebuildOptions.SQL;

		/// <summary>
		/// Escapes the name with brackets, then applies the static SQL rebuild options to quote it.
		/// </summary>
		private String QuoteName(String S) {
			return Options.QuoteIdentifierWithDot(EncodeIdentifier(S, "[", "]"));
		}
	}
}
