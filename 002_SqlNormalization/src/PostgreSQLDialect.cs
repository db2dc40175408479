/*
 * Adds PostgreSQL rules to the shared SQL dialect. Parse recognizes a COPY ... FROM statement and
 * gives it to other parsing by returning null for anything else. The Build methods render ALTER
 * TABLE actions, column definitions and primary keys, and ParseAlterAction reads ALTER TABLE
 * actions. Identifiers are escaped by EncodeIdentifier with double quotes and then wrapped through
 * the RebuildOptions in Options. ParseAlterAction and BuildAlterAction mirror each other for ADD,
 * ALTER, DROP and RENAME, so a change to one form usually needs the matching change in the other.
 */
using System;
using System.Data.CData.Sql;
using System.Text;


namespace SqlNormalization {
	// PostgreSQL SQL Dialect.
	internal class PostgreSqlDialect : Dialect {
		/// <summary>
		/// Only peeks at the first token, so a non-COPY statement leaves the tokenizer untouched
		/// when null is returned.
		/// </summary>
		public override SqlStatement Parse(SqlTokenizer s) {
			SqlToken tkn = s.LookaheadToken2();
			if (tkn.Kind == SqlToken.KW && tkn.Equals("COPY")) {
				s.NextToken(); // consume 'COPY' token

				SqlTable sqlTable1 = SqlTableParser.uu(s, this);
				string tableName = sqlTable1.GetName();
				if (StringHelper.IsNullOrEmpty(tableName)) {
					throw s.MalformedSql(ResourceText.S("Expected table name but statement ended prematurely."));
				}
				// Rebuilds the table from catalog, schema and name alone, so any other details on
				// the parsed table are not carried into the columns.
				SqlTable table = SqlTable.CreateBuilder(sqlTable1.GetCatalog(), sqlTable1.GetSchema(), tableName).Build();

				SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
				if (s.LookaheadToken2().Equals("(")) {
					s.NextToken(); // consume '('
					// Reads column names up to the closing parenthesis and skips separating
					// commas. Quoted names keep their original quote characters, so COPY t (a,
					// "B") yields the columns a and "B".
					do {
						tkn = s.NextToken();
						if (tkn.Equals(",")) {
							// ignore ','
							tkn = s.NextToken();
						}
						string name = (tkn.WasQuoted) ? tkn.OpenQuote + tkn.Value + tkn.CloseQuote : tkn.Value;
						columns.Add(new SqlGeneralColumn(table, name));
					} while (!s.LookaheadToken2().Equals(")"));
					s.NextToken(); // consume ')'
				} else {
					// Without a column list the statement targets every column through a wildcard.
					columns.Add(new SqlWildcardColumn(table));
				}

				s.EnsureNextToken("FROM");

				string input = s.GetInputText();
				int pIdx = s.CurrentPosition();
				// The file name is cut from the raw input text, not from tokens, so its characters
				// are kept exactly as written between the two single quotes.
				StringBuilder filename = new StringBuilder();
				// If no quote follows FROM, or the closing quote is missing, the statement is
				// reported as malformed.
				while (pIdx < input.Length && input[pIdx] != '\'') { pIdx++; } // find the beginning of the file name
				if (pIdx >= input.Length) throw s.MalformedSql(ResourceText.S("Expected quoted file name after FROM."));
				pIdx++; // consume the open quote
				while (pIdx < input.Length && input[pIdx] != '\'') {
					filename.Append(input[pIdx]);
					pIdx++;
				} // get the file name without quote
				if (pIdx >= input.Length) throw s.MalformedSql(ResourceText.S("Expected closing quote of file name."));
				pIdx++; // consume the close quote
				// Moves the tokenizer to just past the closing quote so that token reading resumes
				// after the file name.
				s.Backtrack(pIdx);
				tkn = s.LookaheadToken2();
				if (tkn.Equals("WITH")) {
					s.NextToken(); // ignore 'WITH' token
				}

				pIdx = s.CurrentPosition();
				// Whatever follows the file name and an optional WITH is kept as raw option text
				// and is not parsed into tokens.
				string options = StringSlicer.n(input, pIdx);
				// The remaining tokens are drained so the tokenizer ends at EOF, since the options
				// were already captured as text.
				while (!s.EOF()) { s.NextToken(); } // move to the end

				return new SqlCopyFromStatement(
					table,
					columns,
					filename.ToString(),
					options,
					this
				);
			} else {
				return null;
			}
		}

		/// <summary>
		/// Returns the name escaped but not wrapped: each occurrence of the close character is
		/// doubled, so a"b becomes a""b. An empty open or close string returns the name unchanged.
		/// If either one is null, double quotes are used.
		/// </summary>
		public override string EncodeIdentifier(string name, string open, string close) {
			if (StringHelper.IsNullOrEmpty(name)) {
				return name;
			}
			if ((open != null && open.Length == 0) || (close != null && close.Length == 0)) {
				return name;
			}
			if (open == null || close == null) {
				open = "\"";
				close = "\"";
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
		/// A quoted identifier keeps its exact text, while an unquoted one is passed through
		/// StringHelper.fb.
		/// </summary>
		public override string ParseIdentifierName(SqlToken tkn) {
			if (tkn.WasQuoted) {
				return tkn.Value;
			} else {
				return StringHelper.fb(tkn.Value);
			}
		}

		/// <summary>
		/// Each supported option requires exactly one column definition and produces only the
		/// action clause with a leading space, for example " DROP COLUMN IF EXISTS" followed by the
		/// quoted name. Other options and non-table actions fall through to the base dialect.
		/// </summary>
		public override string BuildAlterAction(AlterAction action) {
			if (action is AlterTableAction) {
				AlterTableAction alterTableAction = (AlterTableAction)action;
				SqlCollection<SqlColumnDefinition> cols = alterTableAction.GetColumnDefinitions();
				SqlAlterOptions opt = alterTableAction.GetAlterOption();
				if (opt == SqlAlterOptions.ADD_COLUMN) {
					if (cols.Size() != 1) {
						throw new CodedException("PostgreSqlDialect", "Add column action must have one column definition.");
					}
					StringBuilder buf = new StringBuilder();
					buf.Append(" ADD COLUMN");
					buf.Append(" ").Append(BuildColumnDefinition(cols.Get(0)));

					return buf.ToString();
				} else if (opt == SqlAlterOptions.ALTER_COLUMN) {
					if (cols.Size() != 1) {
						throw new CodedException("PostgreSqlDialect", "Drop column action must have one column definition.");
					}
					StringBuilder buf = new StringBuilder();
					buf.Append(" ALTER COLUMN");
					SqlColumnDefinition col = cols.Get(0);
					buf.Append(" ").Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(col.ColumnName, "\"", "\"")));
					buf.Append(" SET DATA TYPE ").Append(DialectUtilities.AppendDataType(col.DataType, col.ColumnSize, col.Scale));

					return buf.ToString();
				} else if (opt == SqlAlterOptions.DROP_COLUMN) {
					if (cols.Size() != 1) {
						throw new CodedException("PostgreSqlDialect", "Drop column action must have one column definition.");
					}
					StringBuilder buf = new StringBuilder();
					buf.Append(" DROP COLUMN");
					if (alterTableAction.HasIfExistsForColumn()) {
						buf.Append(" IF EXISTS");
					}
					SqlColumnDefinition col = cols.Get(0);
					buf.Append(" ").Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(col.ColumnName, "\"", "\"")));

					return buf.ToString();
				} else if (opt == SqlAlterOptions.RENAME_TABLE) {
					// RENAME_TABLE and RENAME_COLUMN depend on the action's concrete rename type,
					// which ParseAlterAction creates.
					ReNameTableAction opt2 = (ReNameTableAction)alterTableAction;
					StringBuilder buf = new StringBuilder();
					buf.Append(" RENAME TO");
					buf.Append(" ").Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(opt2.GetNameToTable().GetName(), "\"", "\"")));

					return buf.ToString();
				} else if (opt == SqlAlterOptions.RENAME_COLUMN) {
					ReNameColumnAction opt2 = (ReNameColumnAction)alterTableAction;
					StringBuilder buf = new StringBuilder();
					buf.Append(" RENAME COLUMN");
					buf.Append(" ").Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(opt2.GetSrcColumn().GetColumnName(), "\"", "\"")));
					buf.Append(" TO ").Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(opt2.GetNameToColumn().GetColumnName(), "\"", "\"")));

					return buf.ToString();
				}
			}
			return base.BuildAlterAction(action);
		}

		/// <summary>
		/// Looks ahead before consuming, so that unrecognized actions reach the base parser with
		/// the tokenizer unchanged.
		/// </summary>
		public override AlterAction ParseAlterAction(SqlTokenizer s) {
			SqlToken tkn = s.LookaheadToken2();
			if (tkn.Equals("ADD")) {
				SqlCollection<SqlColumnDefinition> sqlColumnDefinitionList = new SqlCollection<SqlColumnDefinition>();

				s.NextToken();
				tkn = s.LookaheadToken2();
				// ADD CONSTRAINT reads a named constraint. A bare PRIMARY, UNIQUE or CHECK reads
				// an unnamed one. Anything else is an added column, with COLUMN optional.
				if (tkn.Equals("CONSTRAINT")) {
					s.NextToken();
					SqlTable table = SqlTableParser.uv(s, this);
					TableConstraint constraint = SqlTableParser.uX(s, new SqlAlterTableStatement(this));
					return new AddConstraintAction(table, constraint);
				} else if (tkn.Equals("PRIMARY") || tkn.Equals("UNIQUE") || tkn.Equals("CHECK")) {
					TableConstraint constraint = SqlTableParser.uX(s, new SqlAlterTableStatement(this));
					return new AddConstraintAction(constraint);
				} else {
					if (tkn.Equals("COLUMN")) {
						_ = s.NextToken(); // ignore 'COLUMN'
					}
					sqlColumnDefinitionList.Add(ParseColumnDefinition(s));
					return new AddColumnAction(sqlColumnDefinitionList, false, false);
				}
			} else if (tkn.Equals("ALTER")) {
				s.NextToken(); // consume 'ALTER'
				// Accepts both ALTER COLUMN x and ALTER x. After the name it accepts SET DATA TYPE
				// or TYPE, and returns null for SET without DATA or when TYPE is missing.
				tkn = s.NextToken();
				if (tkn.Equals("COLUMN")) {
					tkn = s.NextToken(); // read column name
				}
				SqlCollection<SqlColumnDefinition> columns = new SqlCollection<SqlColumnDefinition>();
				SqlColumnDefinition col = new SqlColumnDefinition();
				col.ColumnName = DialectUtilities.ParseIdentifierName(tkn, this);
				tkn = s.LookaheadToken2();
				if (tkn.Equals("SET")) {
					s.NextToken(); // consume 'SET'
					tkn = s.LookaheadToken2();
					if (tkn.Equals("DATA")) {
						s.NextToken(); // consume 'DATA'
						tkn = s.LookaheadToken2();
					} else {
						return null; // fail to parse
					}
				}
				if (tkn.Equals("TYPE")) {
					s.NextToken(); // consume 'TYPE'
					DataTypeDefinition typ = DialectUtilities.ParseDataType(s, null);

					// For numeric(10,2) the factors are [10, 2], so ColumnSize becomes 10 and
					// Scale becomes 2; a type without factors leaves both unset.
					col.DataType = typ.GetDataType();
					// The first type factor is kept as the column size. A scale given as a
					// second factor is kept as the column scale.
					if (typ.GetFactors().Length >= 1)
						col.ColumnSize = typ.GetFactors()[0];
					if (typ.GetFactors().Length >= 2)
						col.Scale = typ.GetFactors()[1];
				} else {
					return null; // fail to parse
				}
				columns.Add(col);

				return new AlterColumnAction(columns);
			} else if (tkn.Equals("DROP")) {
				s.NextToken(); // consume 'DROP'
				// COLUMN is checked before IF, so DROP COLUMN IF EXISTS x and DROP IF EXISTS x
				// both set ifExists.
				tkn = s.NextToken();
				if (tkn.Equals("COLUMN")) {
					tkn = s.NextToken(); // read column name
				}
				bool ifExists = false;
				if (tkn.Equals("IF")) {
					s.EnsureNextToken("EXISTS"); // consume 'EXISTS'
					tkn = s.NextToken(); // read column name
					ifExists = true;
				}

				SqlCollection<SqlColumnDefinition> columns = new SqlCollection<SqlColumnDefinition>();
				SqlColumnDefinition col = new SqlColumnDefinition();
				col.ColumnName = DialectUtilities.ParseIdentifierName(tkn, this);
				columns.Add(col);

				return new DropColumnAction(columns, ifExists);
			} else if (tkn.Equals("RENAME")) {
				s.NextToken(); // consume 'RENAME'
				tkn = s.LookaheadToken2();
				// RENAME TO renames the table. Otherwise an optional COLUMN, a source column, TO
				// and a new name give a column rename.
				if (tkn.Equals("TO")) {
					s.NextToken(); // consume 'TO'
					tkn = s.NextToken();
					string name = DialectUtilities.ParseIdentifierName(tkn, this);

					return new ReNameTableAction(SqlTable.CreateBuilder(name).Build());
				} else {
					if (tkn.Equals("COLUMN")) {
						s.NextToken(); // consume 'COLUMN'
					}
					SqlGeneralColumn srcColumn = SqlTableParser.uF(s, this);
					s.EnsureNextToken("TO"); // consume 'TO'
					tkn = s.NextToken();
					string name = DialectUtilities.ParseIdentifierName(tkn, this);

					return new ReNameColumnAction(srcColumn, new SqlGeneralColumn(name));
				}
			} else {
				return base.ParseAlterAction(s);
			}
		}

		/// <summary>
		/// An auto-increment column replaces its type with serial for integer or bigserial for
		/// bigint, and any other type throws. The default value is appended verbatim.
		/// </summary>
		public override string BuildColumnDefinition(SqlColumnDefinition col) {
			StringBuilder buf = new StringBuilder();
			buf.Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(col.ColumnName, "\"", "\"")));
			if (StringHelper.IsNullOrEmpty(col.AutoIncrement)) {
				buf.Append(" ").Append(DialectUtilities.AppendDataType(col.DataType, col.ColumnSize, col.Scale));
			} else {
				if (StringHelper.IsKeyMatch(col.DataType, "integer")) {
					buf.Append(" serial");
				} else if (StringHelper.IsKeyMatch(col.DataType, "bigint")) {
					buf.Append(" bigserial");
				} else {
					throw new CodedException("PostgreSQLDialect", "The datatype \""+col.DataType+"\" does not support auto increment.");
				}
			}
			if (!StringHelper.IsNullOrEmpty(col.DefaultValue)) {
				buf.Append(" DEFAULT ").Append(col.DefaultValue);
			}
			return buf.ToString();
		}

		/// <summary>
		/// Joins the quoted key columns into one clause, so key columns id and code give PRIMARY
		/// KEY( followed by both quoted names separated by a comma. With no key columns the base
		/// dialect decides.
		/// </summary>
		public override string BuildTableConstraint(SqlCollection<SqlColumnDefinition> columns) {
			StringBuilder buf = new StringBuilder();
			foreach (SqlColumnDefinition column in columns) {
				if (column.IsKey) {
					if (buf.Length > 0) {
						buf.Append(", ");
					}
					buf.Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(column.ColumnName, "\"", "\"")));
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

		public override SqlColumnDefinition ParseColumnDefinition(SqlTokenizer s) {
			return DialectUtilities.ParseColumnDefinition(s, null, this);
		}

		/// <summary>
		/// Formula columns named NEGATE are rendered by a builder that uses this dialect's own
		/// options. Every other term goes to the base dialect.
		/// </summary>
		public override string WriteTerm(SqlExpression expr) {
			if (expr is SqlFormulaColumn) {
				SqlFormulaColumn col = (SqlFormulaColumn)expr;
				if (StringHelper.IsKeyMatch(col.GetColumnName(), "NEGATE")) {
					SqlBuilder builder = SqlBuilder.CreateBuilder(this);
					builder.SetBuildOptions(Options);
					return DialectUtilities.BuildNegateColumn(col, builder);
				}
			}
			return base.WriteTerm(expr);
		}

		protected internal RebuildOptions Options = RebuildOptions.PostgreSQL;
	}
}
