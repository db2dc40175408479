/*
 * Carries out a parsed SQL UPDATE either as written or by first reading the identifying key values
 * of the affected rows and then rewriting the change as key-targeted updates. NormalizeStatement
 * validates the statement and picks an execution mode through GetInsertMethod, and OpenResultSet
 * then dispatches on that mode. Mode 1 loads the fetched rows and the new values into a session
 * temp table and issues one UPDATE from it, while mode 2 issues one parameterized UPDATE ... WHERE
 * key = @n per row. When a SET value refers to another column or a formula, the "referenced"
 * variants read those source values next to the keys and bind them as parameters. The
 * hasColumnReferences flag only changes in GetInsertMethod, so OpenResultSet follows the choice
 * made there.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlTypes;

using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization {
	/// <summary>
	/// The hook names (GetInsertMethod, BuildInsertFromTemp, IsBulkInsertMode) come from the base
	/// class, but each override here produces update behavior.
	/// </summary>
	class SqlUpdateCommand : InsertCommand3 {
		/// <summary>
		/// Extra-info key read from column metadata in GetInsertMethod; a column whose value under
		/// this key parses as true may appear in the WHERE clause next to the key columns and still
		/// allow the direct path.
		/// </summary>
		public static string IsValidInWhereKey = "IsValidInWhere";

		/// <summary>
		/// Set to true by GetInsertMethod when a SET value is a plain column or a formula, and
		/// never reset; OpenResultSet reads it to pick the referenced read and update variants.
		/// </summary>
		bool hasColumnReferences = false;
		/// <summary>
		/// Lazily filled cache for GetDeleteColumns; it stays null until first requested.
		/// </summary>
		SqlCollection<SqlColumn> deleteColumns = null;

		public SqlUpdateCommand()
			: base() {
			// The update-specific option key; UpdateRowsInBulk reads its text to decide whether a
			// single fetched row still goes through the temp table.
			InsertOptimizationOption = DbOptions.UpdateOptimizationBehavior;
		}

		public override IResultSet OpenResultSet() {
			IResultSet l, n;

			// Mode 0 runs the statement unchanged, mode 1 goes through the bulk temp table, and
			// any other value (2 from GetInsertMethod) runs one UPDATE per fetched row.
			if (ExecutionMode == 0) {
				n = RunQuery();
			}
			else {
				// l is the reader of rows to update; the bulk and per-key methods consume it, and
				// the finally block closes it even when they throw.
				l = null;
				try {
					if (hasColumnReferences) {
						// ReadReferencedRows returns source values first and key values after
						// them, and both referenced update methods depend on that column order.
						l = ReadReferencedRows();
						if (ExecutionMode == 1) {
							n = UpdateReferencedRowsInBulk(l);
						}
						else {
							n = UpdateReferencedRowsByKey(l, null);
						}
					}
					else {
						l = ReadKeyRows();
						if (ExecutionMode == 1) {
							n = UpdateRowsInBulk(l);
						}
						else {
							n = UpdateRowsByKey(l, null);
						}
					}
				}
				finally {
					if (l != null) {
						l.Close();
					}
				}
			}

			return n;
		}

		public override void ApplyPassThrough() {
			base.ApplyPassThrough();
			// After the base handling, an UPDATE statement also adds the Update permission when
			// pass-through is allowed.
			if (AllowPassThrough && Parser.GetUpdate() != null) {
				SetOption(ConnectionPermissions.Update, "UPDATE");
			}
		}

		public override void NormalizeStatement() {
			string[] allowedOperations;

			// When this connection setting is true the whole normalization is skipped and
			// ExecutionMode keeps its current value.
			if (!Connection.GetBoolSetting()) {
				BindParameters();
				// Rewrites can replace the parsed statement, so the target table is read again
				// from the new one.
				if (ApplyRewrites()) {
					TargetTable = GetTable3();
				}

				if (!Connection.GetSettings().IsCastConversion() && UseFilters) {
					CheckTableCapabilities();
				}

				// The validation list defaults to {"ReadOnly"}; GetDependencies must fill
				// DependencyMap before ValidateUpdateColumns reads it.
				allowedOperations = Connection.GetDbOptionStringsOr(DbOptions.UpdateColumnValidation, new string[]{"ReadOnly"});
				if (!Connection.GetSettings().IsCastConversion() && allowedOperations != null && allowedOperations.Length > 0) {
					GetDependencies();
					ValidateUpdateColumns(Connection, Parser.GetUpdate(), DependencyMap, allowedOperations);
				}

				// When non-key columns are not allowed in WHERE, ColumnChangeChecker may replace
				// the parser and no execution mode is resolved in this branch; otherwise
				// ResolveInsertMethod sets it.
				if (!Connection.GetBoolProperty("AllowNonKeyColumnInWhereClause", true)) {
					GetDependencies();
					if (new ColumnChangeChecker(DependencyMap, GetTable3(), true).Modify(Parser)) {
						ReplaceParser(Parser);
					}
				}
				else {
					ExecutionMode = ResolveInsertMethod();
				}
			}
		}

		public override bool ApplyRewrites() {
			bool l;

			l = base.ApplyRewrites();

			return l;
		}

		public override void Normalize(SqlParser l) {
			base.Normalize(l);
		}

		/// <summary>
		/// True only for an UPDATE whose statement carries an embedded select; GetTargetTable uses
		/// the same test.
		/// </summary>
		protected internal override bool IsTempTableMode() {
			bool m;

			m = Parser != null && Parser.GetUpdate() != null && Parser.GetUpdate().GetSelect() != null;

			return m;
		}

		/// <summary>
		/// Returns the embedded select's table, or null when there is no parser, no UPDATE or no
		/// select.
		/// </summary>
		protected internal override SqlTable GetTargetTable() {
			SqlQueryStatement m;
			SqlTable n;

			if (Parser != null && Parser.GetUpdate() != null && Parser.GetUpdate().GetSelect() != null) {
				m = Parser.GetUpdate().GetSelect();
				n = m.GetTable();
			}
			else {
				n = null;
			}

			return n;
		}

		protected internal override bool IsBulkInsertMode() {
			bool n;

			// True when the batch mode option matches "General" or the statement's bulk operation
			// kinds list BULK_UPDATE.
			n = StringHelper.IsKeyMatch("General", Connection.GetDbOptionText(DbOptions.BatchOperationMode)) || StringHelper.ListContains(Connection.GetBulkOperationKinds(Parser.GetStatement()), "BULK_UPDATE");

			return n;
		}

		/// <summary>
		/// Builds "UPDATE &lt;target&gt; (&lt;set columns&gt;, [k1], ...) (SELECT &lt;same list&gt;
		/// FROM &lt;temp table&gt;)"; one column list is used in both places so each temp column
		/// lines up with its target column. A metadata column is named by its alias when it has
		/// one, else by its name.
		/// </summary>
		protected internal override string BuildInsertFromTemp(SqlCollection<SqlColumn> n, ColumnInfo[] o) {
			SqlBuilder p;
			StringBuilder q;
			string l;
			string m;

			p = SqlBuilder.CreateBuilder();
			l = p.BuildColumns(n);
			q = new StringBuilder(l);
			foreach (ColumnInfo i in o) {
				q.Append(", [").Append(!StringHelper.IsNullOrEmpty(i.GetColumnAlias()) ? i.GetColumnAlias() : i.GetColumnName()).Append("]");
			}
			l = q.ToString();

			q.Remove(0, q.Length);
			m = p.BuildTable(TargetTable);
			q.Append("UPDATE ").Append(m).Append(" (").Append(l).Append(") (")
				.Append("SELECT ").Append(l).Append(" FROM ").Append(p.BuildTable(SqlUtilities.BuildTempTable(TargetTable)))
				.Append(")");

			return q.ToString();
		}

		/// <summary>
		/// Chooses the execution mode: 0 runs the statement as written, 1 uses the temp table, 2
		/// updates row by row. Each early return of 0 leaves the statement to run directly.
		/// </summary>
		protected internal override int GetInsertMethod(IDataMetadata l, SqlStatement m) {
			IQueryEvaluationResult queryEvaluation;

			SqlUpdateStatement updateStatement;
			SqlCollection<SqlColumn> columns;

			// With no target table name there is nothing to key rows against, so the statement
			// runs directly.
			if (TargetTable == null || StringHelper.IsNullOrEmpty(TargetTable.GetName())) {
				return 0;
			}

			if (Connection.GetDbOptionBool(DbOptions.AllowUpdatesWithoutKey, false)) {
				// With updates without a key allowed, an IN anywhere in the criteria forces the
				// direct path unless "in" is listed as an option.
				if (!Connection.IsOptionListed("in") && HasInCriteria(m.GetCriteria())) {
					return 0;
				}
			}

			queryEvaluation = Connection.GetQueryEvaluation().CanExecuteCUD(new SQLQuery(Parser, Attempt, null, null));
			// When the query evaluation reports it can run the whole statement, no row-wise
			// rewrite is used.
			if (ResultInfo.Complete == queryEvaluation.GetResultInfo()) {
				return 0;
			}

			updateStatement = Parser.GetUpdate();
			if (updateStatement != null) {
				columns = updateStatement.GetColumns();
				if (columns != null) {
					// Scans SET values in order and stops at the first column or formula
					// reference; a subquery value seen before that returns 0, one seen after it is
					// not examined here.
					for (int i = 0; i < columns.Size(); i++) {
						SqlColumn column = columns.Get(i);
						SqlExpression valueExpr = column.GetValueExpr();
						if (valueExpr is SqlGeneralColumn || valueExpr is SqlFormulaColumn) {
							hasColumnReferences = true;
							break;
						}
						else if (valueExpr is SqlSubQueryExpression) {
							return 0;
						}
					}
				}
			}

			SqlCollection<SqlColumn> columnsToUpdate = GetDeleteColumns();
			SqlCollection<SqlColumn> whereKeyColumns = new SqlCollection<SqlColumn>();
			// Collects the columns whose metadata flags them as valid in WHERE, so
			// IsKeyEqualityCriteria accepts them besides the key columns.
			foreach (ColumnInfo columnInfo in GetColumnMetadata(l)) {
				string columnName = columnInfo.GetColumnName();
				if (StringHelper.ToBoolean(columnInfo.GetExtraInfo(IsValidInWhereKey), false)) {
					whereKeyColumns.Add(new SqlGeneralColumn(columnName, columnName));
				}
			}

			SqlConditionNode criteria = m.GetCriteria();
			// A WHERE made only of AND-ed equalities on key or flagged columns runs directly, but
			// only after RequireKeyCriteria checks that every key column is constrained.
			if (!hasColumnReferences && IsKeyEqualityCriteria(criteria, columnsToUpdate, whereKeyColumns)) {
				GetDependencies();
				RequireKeyCriteria(Parser.GetUpdate(), DependencyMap);
				return 0;
			}

			// Batch mode "General" always returns 2 here, so IsBulkInsertMode below can only be
			// true through the BULK_UPDATE listing.
			if (StringHelper.IsKeyMatch("General", Connection.GetDbOptionText(DbOptions.BatchOperationMode))) {
				return 2;
			}

			if (IsBulkInsertMode()) {
				return 1;
			}

			return 2;
		}

		protected internal override int GetResultFlags() {
			// Zero means "not computed yet"; if the computed flags are themselves zero, they are
			// computed again on every call.
			if (ResultFlags == 0) {
				ResultFlags = BatchUpdateValidator.GetUpdateOptionFlags(Connection, 2);
			}

			return ResultFlags;
		}

		/// <summary>
		/// Resolves the identifying columns once through the session's IColumnResolver extension
		/// and caches them; a null result is asked for again on the next call.
		/// </summary>
		protected internal virtual SqlCollection<SqlColumn> GetDeleteColumns() {
			IColumnResolver resolver;
			if (deleteColumns == null) {
				resolver = (IColumnResolver)Session.ResolveExtension(typeof(IColumnResolver));
				deleteColumns = resolver.BuildColumns(Session, GetMetadata(), GetParser().GetStatement());
			}

			return deleteColumns;
		}

		/// <summary>
		/// Produces the UPDATE text with the given SET columns and no criteria, so a caller can
		/// append its own WHERE clause; UpdateRowsByKey uses it as the per-row prefix.
		/// </summary>
		protected internal virtual string BuildDeleteSql(SqlCollection<SqlColumn> n) {
			SqlUpdateStatement o = GetParser().GetUpdate();
			SqlBuilder l = SqlBuilder.CreateBuilder();
			l.SetUpdateStatement(o);
			l.SetUpdateColumns(n);
			l.SetCriteria(null);
			return l.Build();
		}

		/// <summary>
		/// Builds "SELECT &lt;columns&gt; FROM ..." with the statement's own WHERE, reading from
		/// the UPDATE's FROM clause tables when present and from the target table otherwise.
		/// </summary>
		protected internal virtual string BuildSelectSql(SqlCollection<SqlColumn> l) {
			SqlConditionNode p;
			SqlSelectStatement o;
			SqlUpdateStatement r;
			SqlBuilder q;
			string m;

			// An empty column list means no key to identify rows, which ends the operation with an
			// error.
			if (l.Size() == 0) {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "This update, delete or upsert operation requires a primary key.");
			}

			p = GetParser().GetStatement().GetCriteria();
			o = new SqlSelectStatement(null);
			o.SetColumns(l);

			r = Parser.GetUpdate();
			if (r != null && r.GetFromClause() != null && r.GetFromClause().Size() > 0) {
				o.SetTables(r.GetFromClause());
			}
			else {
				o.SetTable(TargetTable);
			}

			if (p != null) {
				o.SetCriteria(p);
			}

			q = SqlBuilder.CreateBuilder();
			q.SetStatement(o);

			m = q.Build();

			return m;
		}

		/// <summary>
		/// Walks AND/OR nodes recursively and reports whether any leaf comparison uses IN; other
		/// node types count as no IN.
		/// </summary>
		private bool HasInCriteria(SqlExpression l) {
			if (l is SqlCondition) {
				SqlCondition n = (SqlCondition)l;
				if (HasInCriteria(n.GetLeft()) || HasInCriteria(n.GetRight())) {
					return true;
				}
			}
			else if (l is SqlCriteria) {
				SqlCriteria n = (SqlCriteria)l;
				if (n.GetOperator() == ComparisonType.IN) {
					return true;
				}
			}

			return false;
		}

		private IResultSet ReadKeyRows() {
			QueryPlan m;

			// The plan may avoid a read of the source entirely when the keys can be taken from the
			// WHERE clause; see CreateKeyQueryPlan.
			m = CreateKeyQueryPlan();
			return ExecuteParsed(m.Parser(), m.Parameters());
		}
		private IResultSet ReadReferencedRows() {
			string m;

			// The select list is the SET values that are column or formula references, in SET
			// order, followed by every key column qualified by the table that owns it.
			SqlCollection<SqlColumn> n = new SqlCollection<SqlColumn>();

			SqlCollection<SqlColumn> columns = Parser.GetStatement().GetColumns();
			for (int i = 0; i < columns.Size(); i++) {
				SqlExpression expr = columns.Get(i).GetValueExpr();
				if (expr is SqlGeneralColumn) {
					n.Add((SqlGeneralColumn)expr);
				}
				else if (expr is SqlFormulaColumn) {
					n.Add((SqlFormulaColumn)expr);
				}
			}

			ColumnInfo[] columnInfo = GetColumnMetadata(GetMetadata());
			foreach (ColumnInfo j in columnInfo) {
				string columnName = j.GetColumnName();
				if (j.GetIsKey()) {
					SqlTable fromTables = FindOwningTable(j);
					// A key column whose table is found in neither the FROM clause nor the target
					// table ends the read with an error.
					if (fromTables == null) {
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "The table [{0}] does not exist.", j.GetTableName());
					}
					n.Add(new SqlGeneralColumn(fromTables, columnName, columnName));
				}
			}

			m = BuildSelectSql(n);
			// Runs with the statement's own parameters, since BuildSelectSql keeps the original
			// WHERE clause.
			return ExecuteParsed(SqlParser.Parse(m), Parameters);
		}
		private SqlTable FindOwningTable(ColumnInfo columnInfo) {
			// With a FROM clause the first table that holds the column wins; without one only the
			// target table and its joins are searched.
			SqlCollection<SqlTable> l = Parser.GetUpdate().GetFromClause();
			if (l != null && l.Size() > 0) {
				for (int i = 0; i < l.Size(); i++) {
					SqlTable byTable = FindTable(l.Get(i), columnInfo);
					if (byTable != null) {
						return byTable;
					}
				}
			}
			else {
				return FindTable(TargetTable, columnInfo);
			}

			return null;
		}
		/// <summary>
		/// Matches the table by name first, then searches its join chain and then its nested join,
		/// depth first.
		/// </summary>
		private SqlTable FindTable(SqlTable table, ColumnInfo columnInfo) {
			SqlTable bytable;
			if (table == null) {
				return null;
			}

			if (StringHelper.IsKeyMatch(table.GetName(), columnInfo.GetTableName())) {
				return table;
			}

			SqlJoin join = table.GetJoin();
			if ((join != null) && (join.GetTable() != null)) {
				bytable = FindTable(join.GetTable(), columnInfo);
				if (bytable != null) {
					return bytable;
				}
			}

			if (table.GetNestedJoin() != null) {
				bytable = FindTable(table.GetNestedJoin(), columnInfo);
				if (bytable != null) {
					return bytable;
				}
			}

			return null;
		}

		private QueryPlan CreateKeyQueryPlan() {
			// Chooses how the identifying key rows are produced; every branch that cannot take
			// them from the WHERE clause falls through to a select with the original criteria.
			SqlCollection<SqlColumn> l = GetDeleteColumns();
			SqlConditionNode m = Parser.GetStatement().GetCriteria();
			if (m != null) {
				// Example: with key id, WHERE id IN (1, 2, 3) becomes a derived table of those
				// values, and WHERE id IN (SELECT ...) a query over the subquery. An IN on a
				// non-key column, with more than one key, or with any other right side falls
				// through to the select.
				if ((m is SqlCriteria && ((SqlCriteria)m).GetLeft() is SqlGeneralColumn && ((SqlCriteria)m).GetOperator() == ComparisonType.IN)) {
					SqlCriteria o = (SqlCriteria)m;
					SqlGeneralColumn p = (SqlGeneralColumn)o.GetLeft();
					if (l.Size() == 1 && StringHelper.IsKeyMatch(p.GetColumnName(), l.Get(0).GetColumnName())) {
						string columnName = l.Get(0).GetColumnName();
						SqlExpression m2 = o.GetRight();
						if (m2 is SqlExpressionList) {
							SqlCollection<SqlExpression> expressions = new SqlCollection<SqlExpression>();
							foreach (SqlExpression item in ((SqlExpressionList)m2).GetExprList()) {
								expressions.Add(item);
							}

							return CreateValuesPlan(l, expressions);
						}
						if (m2 is SqlSubQueryExpression) {
							return CreateSubQueryPlan((SqlSubQueryExpression)m2, columnName);
						}
					}
				}
				else if ((m is SqlCriteria && ((SqlCriteria)m).GetOperator() == ComparisonType.EQUAL) || m is SqlCondition) {
					SqlCollection<SqlExpression> expressions = CollectKeyValues(m, l);
					if (expressions != null) {
						return CreateValuesPlan(l, expressions);
					}
				}
			}

			string sql = BuildSelectSql(l);
			return new QueryPlan(SqlParser.Parse(sql), Parameters);
		}
		/// <summary>
		/// Builds SELECT &lt;key columns&gt; FROM a VALUES-derived table under the target table's
		/// alias, so the key rows come from literals in the WHERE clause; the key names become the
		/// derived table's column names.
		/// </summary>
		private QueryPlan CreateValuesPlan(SqlCollection<SqlColumn> l, SqlCollection<SqlExpression> m) {
			SqlSelectStatement n = new SqlSelectStatement(null);

			SqlCollection<SqlExpression> columns = new SqlCollection<SqlExpression>();
			foreach (SqlColumn column in l) {
				columns.Add(new SqlGeneralColumn(column.GetColumnName()));
			}

			SqlTableValues values = new SqlTableValues("VALUES_DERIVED_TABLE", TargetTable.GetAlias(), m, columns);
			SqlTable table = SqlTable.CreateBuilder(TargetTable.GetCatalog(), TargetTable.GetSchema(), "VALUES_DERIVED_TABLE").SetAlias(TargetTable.GetAlias()).SetJoin(null).SetNestedJoin(null).SetQuery(null).SetTableValueFunction(values).Build();

			n.SetTable(table);
			n.SetColumns(l);

			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetStatement(n);
			return new QueryPlan(SqlParser.Parse(builder.Build()), Parameters);
		}
		private QueryPlan CreateSubQueryPlan(SqlSubQueryExpression l, string m) {
			SqlQueryStatement n = l.GetQuery();
			// The subquery must select at least one column; only its first column is used as the
			// key value.
			SqlCollection<SqlColumn> o = l.GetQuery().GetColumns();
			if (o == null || o.Size() == 0) {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "There should be at least one column for the IN criteria.");
			}

			SqlSelectStatement p = new SqlSelectStatement(null);
			SqlCollection<SqlColumn> q = new SqlCollection<SqlColumn>();
			// The one output column is built from the first subquery column's alias together with
			// the key column name, and the subquery is wrapped as a nested table aliased with the
			// target table's name.
			q.Add(new SqlGeneralColumn(o.Get(0).GetAlias(), m));
			p.SetColumns(q);

			SqlTable r = SqlTable.CreateNestedQueryBuilder(n).SetAlias(TargetTable.GetName()).Build();
			p.SetTable(r);

			// Only parameters the subquery itself uses are carried over, looked up by name among
			// the statement's parameters.
			QueryParameterCollection subQueryParameters = new QueryParameterCollection();
			SqlCollection<SqlValueExpression> parameterList = n.GetParameterList();
			if (parameterList != null) {
				foreach (SqlValueExpression param in parameterList) {
					if (!param.IsParameter()) {
						continue;
					}

					QueryParameter queryParameter = ConnectionHelpers.FindParameterByName(Parameters, param.GetParameterName());
					if (queryParameter == null) {
						// An unbound parameter is an error unless the session allows user
						// variables, in which case it is left out.
						if (!Session.GetBoolProperty("AllowUserVariables", false)) {
							throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "Unable to bind the parameter: {0}.", param.GetParameterName());
						}
					}
					else {
						subQueryParameters.Add(queryParameter);
					}
				}
			}

			return new QueryPlan(SqlParser.Parse(SqlBuilder.CreateBuilder().Build(p)), subQueryParameters);
		}
		/// <summary>
		/// Applies only to an UPDATE or DELETE carrying an embedded select; every key column of its
		/// table must then appear somewhere in the WHERE clause, or status 405 is raised.
		/// </summary>
		private static void RequireKeyCriteria(SqlStatement l, KeyedMap<string, ColumnCollection> m) {
			if (l == null || m == null) {
				return;
			}

			if (!(l is SqlUpdateStatement && ((SqlUpdateStatement)l).GetSelect() != null) && !(l is SqlDeleteStatement && ((SqlDeleteStatement)l).GetSelect() != null)) {
				return;
			}

			if (l is SqlUpdateStatement || l is SqlDeleteStatement) {
				// Key columns come from the dependency map under the lowercased table name;
				// criteria column names are compared ignoring case.
				ColumnCollection h = m.Get(l.GetTableName().ToLower());
				if (l.GetCriteria() != null) {
					HashSet<string> criteriaColumns = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
					ItemCollection<SqlColumn> dimensions = ColumnCollector.CollectColumns(l.GetCriteria());
					if (dimensions != null) {
						using (ItemEnumerator<SqlColumn> items = dimensions.GetItemEnumerator()) {
							while (items.MoveNext()) {
								criteriaColumns.Add(items.Current.GetColumnName());
							}
						}
					}
					int keyCount = 0;
					bool allKeys = true;
					for (int i = 0; i < h.GetCount(); i++) {
						if (h.IsKeyAt(i)) {
							keyCount++;
							string key = h.ColumnNameAt(i);
							if (!criteriaColumns.Contains(key)) {
								allKeys = false;
								break;
							}
						}
					}

					// Example: keys (a, b) with WHERE a = 1 fails on b; a table with no key
					// columns fails too, as does a missing WHERE clause.
					if (keyCount == 0 || !allKeys) {
						throw StatusErrors.Create(405);
					}
				}
				else {
					throw StatusErrors.Create(405);
				}
			}
		}
		/// <summary>
		/// Skipped when the UPDATE carries an embedded select. Each SET column is checked only for
		/// the checks named in allowedOperations; the read-only check can be switched off by the
		/// allowreadonlycolumnsinupdate connection property.
		/// </summary>
		private static void ValidateUpdateColumns(DataConnection a, SqlUpdateStatement u, KeyedMap<string, ColumnCollection> c, string[] allowedOperations) {
			if (u == null || c == null) {
				return;
			}

			if (u.GetSelect() != null) {
				return;
			}

			ColumnCollection m = c.Get(u.GetTableName().ToLower());
			if (m != null) {
				bool containsReadOnly = StringHelper.IndexOf(allowedOperations, "ReadOnly") > -1;
				bool containsNullable = StringHelper.IndexOf(allowedOperations, "Nullable") > -1;
				bool containsNotExists = StringHelper.IndexOf(allowedOperations, "NotExists") > -1;
				foreach (SqlColumn column in u.GetColumns()) {
					bool columnFounded = m.ContainsName(column.GetColumnName());
					if (containsReadOnly && columnFounded && m.IsReadonlyOf(column.GetColumnName()) && !a.GetBoolProperty("allowreadonlycolumnsinupdate", false)) {
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "Column [{0}] could not be updated. This column is read-only.", column.GetColumnName());
					}

					if (containsNullable && columnFounded && !m.IsNullableOf(column.GetColumnName())) {
						SqlExpression valueExpr = column.GetValueExpr();
						// A constant is always evaluated, while a formula or value expression is
						// evaluated only when IsEvaluatable; the result is compared by reference
						// with the shared null instance.
						if (valueExpr is SqlConstantColumn && column.GetValueExpr().Evaluate() == SqlValue.GetNullValueInstance()) {
							throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "Column [{0}] could not be updated. This column can`t be null.", column.GetColumnName());
						}

						if (valueExpr is SqlFormulaColumn && column.GetValueExpr().IsEvaluatable() && column.GetValueExpr().Evaluate() == SqlValue.GetNullValueInstance()) {
							throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "Column [{0}] could not be updated. This column can`t be null.", column.GetColumnName());
						}

						if (valueExpr is SqlValueExpression && column.GetValueExpr().IsEvaluatable() && column.GetValueExpr().Evaluate() == SqlValue.GetNullValueInstance()) {
							throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "Column [{0}] could not be updated. This column can`t be null.", column.GetColumnName());
						}
					}

					// With NotExists listed, a SET column missing from the table's metadata is
					// rejected.
					if (containsNotExists && !columnFounded) {
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "Column [{0}] could not be updated. This column doesn't exist.", column.GetColumnName());
					}
				}
			}
		}

		/// <summary>
		/// True when every AND/OR node in the tree uses the given operator; leaves and a null node
		/// count as true, so a single comparison passes.
		/// </summary>
		private static bool UsesOnlyOperator(SqlExpression l, SqlLogicalOperator m) {
			if (l is SqlCondition) {
				SqlCondition p = (SqlCondition)l;
				if (p.GetLogicOp() != m) {
					return false;
				}

				if (!UsesOnlyOperator(p.GetLeft(), m) || !UsesOnlyOperator(p.GetRight(), m)) {
					return false;
				}
			}

			return true;
		}
		/// <summary>
		/// True when every leaf comparison uses the given operator; AND/OR nodes are only descended
		/// into, and other node types pass.
		/// </summary>
		private static bool UsesOnlyComparison(SqlExpression l, ComparisonType m) {
			if (l is SqlCondition) {
				SqlCondition n = (SqlCondition)l;
				if (!UsesOnlyComparison(n.GetLeft(), m) || !UsesOnlyComparison(n.GetRight(), m)) {
					return false;
				}
			}
			else if (l is SqlCriteria) {
				SqlCriteria n = (SqlCriteria)l;
				if (n.GetOperator() != m) {
					return false;
				}
			}

			return true;
		}
		/// <summary>
		/// Turns the WHERE clause into rows of key values, one expression list per row with one
		/// slot per key column. It returns the rows only when each has exactly that many slots and
		/// none is empty, else null.
		/// </summary>
		private static SqlCollection<SqlExpression> CollectKeyValues(SqlConditionNode l, SqlCollection<SqlColumn> m) {
			SqlCollection<SqlExpression> result = new SqlCollection<SqlExpression>();

			if (CollectKeyValueRows(l, m, result)) {
				bool incomplete = true;
				foreach (SqlExpression item in result) {
					SqlExpression[] exprList = ((SqlExpressionList)item).GetExprList();
					if (exprList.Length != m.Size()) {
						incomplete = false;
						break;
					}

					foreach (SqlExpression value in exprList) {
						if (value == null) {
							incomplete = false;
							break;
						}
					}

					if (!incomplete) {
						break;
					}
				}

				if (incomplete) {
					return result;
				}
			}

			return null;
		}
		/// <summary>
		/// Fills rows in o. A leaf must be "column = value" in either order on a key column and
		/// writes the value into the last row's slot; AND keeps filling the same row, OR starts a
		/// new row per side. Example with keys (a, b): (a=1 AND b=2) OR (a=3 AND b=4) gives [1,2]
		/// and [3,4].
		/// </summary>
		private static bool CollectKeyValueRows(SqlConditionNode l, SqlCollection<SqlColumn> m, SqlCollection<SqlExpression> o) {
			if (l == null || o == null) {
				return false;
			}

			if (l is SqlCriteria) {
				SqlCriteria n = (SqlCriteria)l;
				if (n.GetOperator() != ComparisonType.EQUAL) {
					return false;
				}

				SqlColumn dim;
				SqlExpression value;
				if (n.GetLeft() is SqlGeneralColumn && n.GetRight() is SqlValueExpression) {
					dim = (SqlColumn)n.GetLeft();
					value = n.GetRight();
				}
				else if (n.GetRight() is SqlGeneralColumn && n.GetLeft() is SqlValueExpression) {
					dim = (SqlColumn)n.GetRight();
					value = n.GetLeft();
				}
				else {
					return false;
				}

				// A column that is not a key leaves this loop without a match and the method
				// returns false.
				for (int i = 0; i < m.Size(); i++) {
					if (StringHelper.IsKeyMatch(m.Get(i).GetColumnName(), dim.GetColumnName())) {
						if (o.Size() == 0) {
							o.Add(new SqlExpressionList(new SqlExpression[m.Size()]));
						}

						SqlExpression[] newValues = ((SqlExpressionList)o.Get(o.Size() - 1)).GetExprList();
						// A second equality on the same key in one row, such as a=1 AND a=2, makes
						// the rows unusable.
						if (newValues[i] != null) {
							return false;
						}

						newValues[i] = value;

						return true;
					}
				}
			}
			else if (l is SqlCondition) {
				SqlCondition n = (SqlCondition)l;
				if (n.GetLogicOp() == SqlLogicalOperator.And) {
					bool aCriteria = false;
					SqlExpression left = n.GetLeft();
					if (left is SqlCondition && ((SqlCondition)left).GetLogicOp() == SqlLogicalOperator.And) {
						aCriteria = true;
					}
					else if (left is SqlCriteria) {
						aCriteria = true;
					}

					bool bCondition = false;
					SqlExpression right = n.GetRight();
					if (right is SqlCondition && ((SqlCondition)right).GetLogicOp() == SqlLogicalOperator.And) {
						bCondition = true;
					}
					else if (right is SqlCriteria) {
						bCondition = true;
					}

					// Both sides must be leaves or AND nodes; an OR nested under AND stops
					// collection.
					if (aCriteria && bCondition) {
						return CollectKeyValueRows((SqlConditionNode)left, m, o) && CollectKeyValueRows((SqlConditionNode)right, m, o);
					}

					return false;
				}

				// Each side that is a leaf or AND gets a fresh row; a side that is itself an OR
				// leaves its result false, so nested ORs stop collection.
				if (n.GetLogicOp() == SqlLogicalOperator.Or) {
					SqlExpression left = n.GetLeft();
					bool aResult = false;
					if (left is SqlCondition && ((SqlCondition)left).GetLogicOp() == SqlLogicalOperator.And) {
						o.Add(new SqlExpressionList(new SqlExpression[m.Size()]));
						aResult = CollectKeyValueRows((SqlConditionNode)left, m, o);
					}
					else if (left is SqlCriteria) {
						o.Add(new SqlExpressionList(new SqlExpression[m.Size()]));
						aResult = CollectKeyValueRows((SqlConditionNode)left, m, o);
					}

					bool bResult = false;
					SqlExpression right = n.GetRight();
					if (right is SqlCondition && ((SqlCondition)right).GetLogicOp() == SqlLogicalOperator.And) {
						o.Add(new SqlExpressionList(new SqlExpression[m.Size()]));
						bResult = CollectKeyValueRows((SqlConditionNode)right, m, o);
					}
					else if (right is SqlCriteria) {
						o.Add(new SqlExpressionList(new SqlExpression[m.Size()]));
						bResult = CollectKeyValueRows((SqlConditionNode)right, m, o);
					}

					return (aResult && bResult);
				}
			}

			return false;
		}
		/// <summary>
		/// True when the WHERE clause is only AND-ed equalities, names every key column, and uses
		/// no column outside the keys and the IN WHERE-flagged columns. Example: keys {id}, WHERE
		/// id = 5 AND status = 'x' fails unless status is flagged.
		/// </summary>
		private bool IsKeyEqualityCriteria(SqlConditionNode l, SqlCollection<SqlColumn> m, SqlCollection<SqlColumn> n) {
			if (!UsesOnlyOperator(l, SqlLogicalOperator.And)) {
				return false;
			}

			if (!UsesOnlyComparison(l, ComparisonType.EQUAL)) {
				return false;
			}

			// With no key columns known, the operator checks alone decide.
			if (m.Size() == 0) {
				return true;
			}

			// Allowed names, lowercased, from both the key columns and the flagged columns.
			KeyedMap<string, SqlColumn> o = new KeyedMap<string, SqlColumn>();

			foreach (SqlColumn column in m) {
				o.Put(column.GetColumnName().ToLower(), column);
			}

			foreach (SqlColumn column in n) {
				o.Put(column.GetColumnName().ToLower(), column);
			}

			ItemCollection<SqlColumn> dimensions = ColumnCollector.CollectColumns(l);
			if (dimensions == null || dimensions.GetCount() == 0) {
				return false;
			}

			KeyedMap<string, SqlColumn> p = new KeyedMap<string, SqlColumn>();
			using (ItemEnumerator<SqlColumn> items = dimensions.GetItemEnumerator()) {
				while (items.MoveNext()) {
					SqlColumn item = items.Current;
					string key = item.GetColumnName();
					p.Put(key.ToLower(), item);
				}
			}
			// Every key column must be constrained by the criteria.
			foreach (SqlColumn item in m) {
				if (!p.ContainsKey(item.GetColumnName().ToLower())) {
					return false;
				}
			}

			// And every criteria column must be an allowed one.
			IValueHolder indexCol = p.GetKeys();
			while (indexCol.HasNext()) {
				string item = (string)indexCol.Next();
				if (!o.ContainsKey(item)) {
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Returns the temp table's columns: first the target columns being set, then the
		/// row-identifying columns, each group in metadata order. Identifying columns come from the
		/// extension's column list when it yields any, else from the metadata key flags.
		/// </summary>
		private ColumnInfo[] GetBulkColumns(SqlCollection<SqlColumn> l, ColumnInfo[] m) {
			ItemCollection<ColumnInfo> n = new ItemCollection<ColumnInfo>();
			ItemCollection<ColumnInfo> o = new ItemCollection<ColumnInfo>();
			HashSet<string> whereKeys = new HashSet<string>();
			SqlCollection<SqlColumn> deletedWhereColumns = new SqlCollection<SqlColumn>();

			// UPDATE asks IColumnResolver and DELETE asks IColumnSource; a missing extension or
			// null list leaves the set empty so the key flags are used.
			if (GetParser().GetStatementType() == StatementType.UPDATE) {
				IColumnResolver metaData = (IColumnResolver)Session.ResolveExtension(typeof(IColumnResolver));
				if (metaData != null) {
					SqlCollection<SqlColumn> tmp = metaData.BuildColumns(Session, GetMetadata(), GetParser().GetStatement());

					if (tmp != null) {
						deletedWhereColumns = tmp;
					}
				}
			}
			else if (GetParser().GetStatementType() == StatementType.DELETE) {
				IColumnSource metaData = (IColumnSource)Session.ResolveExtension(typeof(IColumnSource));
				if (metaData != null) {
					SqlCollection<SqlColumn> tmp = metaData.GetNonKeyColumns(Session, GetMetadata(), GetParser().GetStatement());
					if (tmp != null) {
						deletedWhereColumns = tmp;
					}
				}
			}

			if (deletedWhereColumns.Size() > 0) {
				foreach (SqlColumn column in deletedWhereColumns) {
					whereKeys.Add(StringHelper.NormalizeKey(column.GetColumnName()));
				}
			}

			foreach (ColumnInfo columnInfo in m) {
				// A column in the identifying set goes only into the key group, even when it is
				// also being set.
				if (whereKeys.Count == 0 ? columnInfo.GetIsKey() : whereKeys.Contains(StringHelper.NormalizeKey(columnInfo.GetColumnName()))) {
					o.Add(columnInfo);
				}
				else if (l != null) {
					foreach (SqlColumn column in l) {
						string columnName = column.GetColumnName();
						if (StringSlicer.EqualsIgnoreCase(columnName, columnInfo.GetColumnName())) {
							n.Add(columnInfo);
							break;
						}
					}
				}
			}

			n.AddAll(o);
			return n.ToArrayOf(typeof(ColumnInfo));
		}

		/// <summary>
		/// Fills the column-to-position map and the constant values for the SET columns (positions
		/// 0..n-1), then maps each fetched metadata column by alias or name to the following
		/// positions; the caller appends those row values per row.
		/// </summary>
		private void FillValueMap(SqlCollection<SqlColumn> l, ColumnInfo[] m, PropertyBag n, DataTypeList o) {
			int coll = 0;

			if (l != null) {
				ValueConverter2 o1 = Connection.GetViewCommands();
				foreach (SqlColumn column in l) {
					SqlExpression columnExpr = column.GetValueExpr();
					if (columnExpr is SqlSubQueryExpression) {
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.BULK, "SubQuery is not supported in a Update statement.");
					}

					SqlValue value = column.EvaluateValue();
					// A NULL value goes through the empty-value option, and a value that cannot be
					// evaluated becomes the literal text "NULL".
					if (value != null) {
						if (SqlValueType.NULL == value.GetValueType()) {
							o.Add(BatchUpdateValidator.ApplyEmptyValueOption(null, GetResultFlags()));
						}
						else {
							o.Add(o1.ConvertToString(value.GetOriginalValue()));
						}
					}
					else {
						o.Add("NULL");
					}

					n.Put(column.GetColumnName().ToLower(), coll++);
				}
			}

			if (m != null) {
				foreach (ColumnInfo column in m) {
					n.Put(!StringHelper.IsNullOrEmpty(column.GetColumnAlias()) ? column.GetColumnAlias() : column.GetColumnName(), coll++);
				}
			}
		}

		/// <summary>
		/// Like FillValueMap, but values are written by SET position and column or formula
		/// references leave their slot null, for the fetched source values to fill. Key columns are
		/// mapped by name, not alias.
		/// </summary>
		private void FillReferenceValueMap(SqlCollection<SqlColumn> l, ColumnInfo[] m, PropertyBag n, DataTypeList o) {
			int coll = 0;

			if (l != null) {
				ValueConverter2 o1 = Connection.GetViewCommands();
				for (int i = 0; i < l.Size(); i++) {
					SqlColumn column = l.Get(i);
					n.Put(column.GetColumnName().ToLower(), coll++);

					if (!(column.GetValueExpr() is SqlGeneralColumn) && !(column.GetValueExpr() is SqlFormulaColumn)) {
						SqlValue value = column.EvaluateValue();
						if (value != null) {
							if (SqlValueType.NULL == value.GetValueType()) {
								o.SetAt(i, BatchUpdateValidator.ApplyEmptyValueOption(null, GetResultFlags()));
							}
							else {
								o.SetAt(i, o1.ConvertToString(value.GetOriginalValue()));
							}
						}
						else {
							o.SetAt(i, "NULL");
						}
					}
				}
			}

			if (m != null) {
				foreach (ColumnInfo column in m) {
					n.Put(column.GetColumnName(), coll++);
				}
			}
		}

		/// <summary>
		/// Drops SET columns whose name matches, ignoring case, the alias of a key column; returns
		/// null when nothing is left, so callers treat an empty list and a fully removed list
		/// alike.
		/// </summary>
		private SqlCollection<SqlColumn> RemoveKeyColumns(SqlCollection<SqlColumn> l, ColumnInfo[] m) {
			if (l == null) {
				return null;
			}

			SqlCollection<SqlColumn> newKeys = new SqlCollection<SqlColumn>();
			foreach (SqlColumn column in l) {
				string columnName = column.GetColumnName();
				bool isKey = false;
				foreach (ColumnInfo columnInfo in m) {
					isKey = columnInfo.GetIsKey() && StringSlicer.EqualsIgnoreCase(columnName, columnInfo.GetColumnAlias());

					if (isKey) {
						break;
					}
				}

				if (isKey) {
					continue;
				}

				newKeys.Add(column);
			}

			return newKeys.Size() == 0 ? null : newKeys;
		}

		/// <summary>
		/// Bulk path: copies each fetched row, after the constant SET values, into a session temp
		/// table, then updates the target from it. The finally block always drops the temp table
		/// and resets the session connection.
		/// </summary>
		private IResultSet UpdateRowsInBulk(IResultSet l) {
			BulkRowsTable p = Connection.GetSessionConnection();
			try {
				ColumnInfo[] metadata = l.GetMetadata();
				SqlCollection<SqlColumn> columnToUpdate = GetParser().GetStatement().GetColumns();
				// Unless the data source allows key updates, an UPDATE that sets any key column,
				// or sets nothing once keys are removed, is rejected.
				if (!Connection.GetDbOptionBool(DbOptions.AllowUpdateKeys, false)) {
					int count = columnToUpdate.Size();
					columnToUpdate = RemoveKeyColumns(columnToUpdate, metadata);

					if (GetParser().GetStatementType() == StatementType.UPDATE && (columnToUpdate == null || count != columnToUpdate.Size())) {
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.BULK, "Unable to update the key column, the data source does not allow it to be updated.");
					}
				}

				ColumnInfo[] columns = GetBulkColumns(columnToUpdate, Connection.GetColumns(TargetTable.GetCatalog(), TargetTable.GetSchema(), TargetTable.GetName()));

				p.CreateTable(TargetTable, columns);
				ValueConverter2 o = Connection.GetViewCommands();

				PropertyBag indexMap = new PropertyBag();
				DataTypeList columnMetadata = new DataTypeList();
				// indexMap and the constant values are built once and cloned for every row.
				FillValueMap(columnToUpdate, metadata, indexMap, columnMetadata);

				ItemCollection<object> whereKeys = new ItemCollection<object>();
				int j;
				// whereKeys keeps only the raw values of the last row read, for the single-row
				// case below.
				for (j = 0; l.Next(); j++) {
					whereKeys.Clear();

					IPropertyBag rowMetaData = BulkCopyRequestFactory.Create();
					rowMetaData.SetBatchMode(true);
					DataTypeList r2 = (DataTypeList)columnMetadata.Clone();
					for (int i = 0; i < l.GetColumnCount(); i++) {
						object obj3 = l.GetValue(i);
						whereKeys.Add(obj3);

						string value = o.ConvertToString(obj3);
						r2.Add(value);
					}

					rowMetaData.SetColumnIndex(indexMap);
					rowMetaData.SetValues(r2);
					p.InsertRows(TargetTable, rowMetaData);
				}
				// No matching rows gives a result with a row count of 0 and no UPDATE.
				if (j == 0) {
					return new ResultSetBuilder(Connection, null).WithRowCount(0).GetResultSet();
				}

				// One row is sent through UpdateRowsByKey with the values saved in whereKeys,
				// since the reader is already exhausted; only when the option text matches BULK
				// does even a single row use the temp table.
				bool whereKeysIsNull = StringHelper.IsKeyMatch(Connection.GetDbOptionText(InsertOptimizationOption), "BULK");
				if (j == 1 && !whereKeysIsNull) {
					p.DropTable(TargetTable);

					return UpdateRowsByKey(l, whereKeys);
				}
				else {
					return base.ReadBulkResult(SqlParser.Parse(BuildInsertFromTemp(columnToUpdate, metadata)), null);
				}
			}
			finally {
				p.DropTable(TargetTable);
				p.Reset();
			}
		}

		/// <summary>
		/// Bulk path for SET values that reference columns: the fetched source values fill the
		/// empty slots left by FillReferenceValueMap, the keys follow, and one row found always
		/// goes through UpdateReferencedRowsByKey.
		/// </summary>
		private IResultSet UpdateReferencedRowsInBulk(IResultSet l) {
			BulkRowsTable p = Connection.GetSessionConnection();
			try {
				ColumnInfo[] columnInfo = Connection.GetColumns(TargetTable.GetCatalog(), TargetTable.GetSchema(), TargetTable.GetName());
				ColumnInfo[] whereColumns = GetKeyColumns(columnInfo);
				SqlCollection<SqlColumn> columns4update = GetParser().GetStatement().GetColumns();
				if (!Connection.GetDbOptionBool(DbOptions.AllowUpdateKeys, false)) {
					int count = columns4update.Size();
					columns4update = RemoveKeyColumns(columns4update, whereColumns);

					if (GetParser().GetStatementType() == StatementType.UPDATE && (columns4update == null || count != columns4update.Size())) {
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.BULK, "Unable to update the key column, the data source does not allow it to be updated.");
					}
				}
				ColumnInfo[] columns = GetBulkColumns(columns4update, columnInfo);
				p.CreateTable(TargetTable, columns);
				ValueConverter2 op = Connection.GetViewCommands();

				PropertyBag indexMap = new PropertyBag();
				DataTypeList metaData = new DataTypeList();
				metaData.SetCapacity(columns4update.Size() + whereColumns.Length);
				// Capacity covers every SET column plus every key column, matching the slots
				// FillReferenceValueMap and the row loop fill.
				FillReferenceValueMap(columns4update, whereColumns, indexMap, metaData);
				ItemCollection<object> whereKeys = new ItemCollection<object>();
				int j;
				for (j = 0; l.Next(); j++) {
					whereKeys.Clear();

					IPropertyBag rowMetaData = BulkCopyRequestFactory.Create();
					rowMetaData.SetBatchMode(true);
					DataTypeList r2 = (DataTypeList)metaData.Clone();
					// i walks the slots and v the row values; each value goes into the next slot
					// that is still null. Example: SET a=b, c=5, d=e with one key gives slots
					// [null, "5", null, null], and a row's three values land in slots 0, 2 and 3.
					for (int i = 0, v = 0; v < l.GetColumnCount(); i++, v++) {
						object obj = l.GetValue(v);
						whereKeys.Add(obj);

						string value = op.ConvertToString(obj);
						while (r2.GetAt(i) != null) {
							i++;
						}

						r2.SetAt(i, BatchUpdateValidator.ApplyEmptyValueOption(value, GetResultFlags()));
					}

					rowMetaData.SetColumnIndex(indexMap);
					rowMetaData.SetValues(r2);
					p.InsertRows(TargetTable, rowMetaData);
				}

				if (j == 0) {
					return new ResultSetBuilder(Connection, null).WithRowCount(0).GetResultSet();
				}

				if (j == 1) {
					p.DropTable(TargetTable);

					return UpdateReferencedRowsByKey(l, whereKeys);
				}

				return base.ReadBulkResult(SqlParser.Parse(BuildInsertFromTemp(columns4update, whereColumns)), null);
			}
			finally {
				p.DropTable(TargetTable);
				p.Reset();
			}
		}
		/// <summary>
		/// Keeps only the columns flagged as keys, in their order.
		/// </summary>
		private ColumnInfo[] GetKeyColumns(ColumnInfo[] l) {
			ColumnCollection m = new ColumnCollection();

			for (int i = 0; i < l.Length; i++) {
				ColumnInfo columnInfo = l[i];
				if (columnInfo.GetIsKey()) {
					m.AddItem(columnInfo);
				}
			}

			return m.ToArray();
		}

		/// <summary>
		/// Per-key path: one UPDATE per fetched row, each with a WHERE built from that row's
		/// values. Failures do not stop the loop; each outcome is written to the session's
		/// last-result table and the first exception is rethrown at the end.
		/// </summary>
		private IResultSet UpdateRowsByKey(IResultSet l, ItemCollection<object> m) {
			int n = 0;

			ColumnInfo[] o = l.GetMetadata();
			SqlCollection<SqlColumn> columns = GetParser().GetStatement().GetColumns();
			if (!Connection.GetDbOptionBool(DbOptions.AllowUpdateKeys, false)) {
				int count = columns.Size();
				columns = RemoveKeyColumns(columns, o);

				if (GetParser().GetStatementType() == StatementType.UPDATE && (columns == null || count != columns.Size())) {
					throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "Unable to update the key column, the data source does not allow it to be updated.");
				}
			}

			String updatePrefix = BuildDeleteSql(columns);

			QueryParameterCollection dbParams = Parameters;
			ItemCollection<object[]> r2 = new ItemCollection<object[]>();
			// A row already read by UpdateRowsInBulk is passed in m and goes first, since the
			// reader has moved past it.
			if (m != null && m.GetCount() > 0) {
				r2.Add(m.ToArray());
			}
			while (l.Next()) {
				object[] values = new object[o.Length];
				for (int i = 0; i < o.Length; i++) {
					values[i] = l.GetValue(i);
				}

				r2.Add(values);
			}

			GetParameters2();

			Exception exception = null;
			for (int i = 0; i < r2.GetCount(); i++) {
				SqlTextBuilder updateCommand = new SqlTextBuilder(updatePrefix).Append(" WHERE ");
				QueryParameterCollection queryParameters = new QueryParameterCollection();
				// New parameters are numbered after the statement's own. Example: 2 existing
				// parameters and row (7, null) on id, region give "[t].[id]=@3 AND [t].[region] IS
				// NULL" with @3 = 7.
				int parameterIndex = dbParams.Size() + 1;

				foreach (QueryParameter param in dbParams) {
					queryParameters.Add(param);
				}

				// Columns are qualified with the target's alias when set, else its name,
				// bracket-escaped.
				String alias = "";
				if (!StringHelper.IsNullOrEmpty(TargetTable.GetAlias())) {
					alias = "[" + IdentifierQuoter.Escape(TargetTable.GetAlias(), "[", "]") + "].";
				}
				else if (!StringHelper.IsNullOrEmpty(TargetTable.GetName())) {
					alias = "[" + IdentifierQuoter.Escape(TargetTable.GetName(), "[", "]") + "].";
				}
				object[] values2 = r2.ItemAt(i);
				for (int j = 0; j < l.GetColumnCount(); j++) {
					object obj = values2[j];

					if (j > 0) {
						updateCommand.Append(" AND ");
					}

					updateCommand.Append(alias);
					updateCommand.Append("[").Append(IdentifierQuoter.Escape(o[j].GetColumnAlias(), "[", "]")).Append("]");

					if (obj == null) {
						updateCommand.Append(" IS NULL");
						continue;
					}

					String parameter = (parameterIndex++).ToString();
					QueryParameter param3 = new QueryParameter(parameter, o[j].GetDataType(), obj);
					queryParameters.Add(param3);
					updateCommand.Append("=").Append($"@{parameter}");
				}

				string sql = updateCommand.ToString();

				IResultSet actualResultSet = null;
				Exception ex = null;
				int n2 = 0;
				try {
					actualResultSet = ExecuteParsed(SqlParser.Parse(sql), queryParameters);
					n2 = actualResultSet.GetRowsAffected();

					// A negative affected count adds 0 to the total.
					n += n2 < 0 ? 0 : n2;
				}
				catch (Exception ex2) {
					ex = ex2;

					if (exception == null) {
						exception = ex;
					}
				}
				finally {
					if (actualResultSet != null) {
						actualResultSet.Close();
					}
				}

				// Status row: success flag, error code, error message, an empty field and the
				// affected count, in that order.
				BulkRowsTable bulkError = Connection.GetSessionConnection();
				DataTypeList e2 = new DataTypeList();
				if (ex == null) {
					e2.Add("true");
					e2.Add((string)null);
					e2.Add((string)null);
					e2.Add((string)null);
					e2.Add(StringHelper.ToInvariantString(n2));
				}
				else {
					e2.Add("false");
					e2.Add((ex is CodedException ? DriverErrors.GetFirstErrorCode((CodedException)ex) : null));
					e2.Add(DriverErrors.GetErrorMessage(null, ex));
					e2.Add((string)null);
					e2.Add(StringHelper.ToInvariantString(n2));
				}

				ItemCollection<ColumnInfo> names = bulkError.GetResultColumns();
				// Extra result columns are filled, when rows were affected, from the first row
				// cached in the session, matched by column name; otherwise they are null.
				for (int j = e2.GetCount(); j < names.GetCount(); j++) {
					String value = null;

					if (n2 > 0 && o != null && o.Length > 0) {
						ItemCollection<IPropertyBag> list = Connection.GetCacheSession().GetRows();
						if (list != null && list.GetCount() > 0) {
							IPropertyBag metaData = list.ItemAt(0);
							for (int k = 0; k < o.Length; k++) {
								if (StringHelper.IsKeyMatch(o[k].GetColumnName(), names.ItemAt(j).GetColumnName())) {
									value = metaData.GetValue(o[k].GetColumnName());
									break;
								}
							}
						}
					}

					e2.Add(value);
				}

				bulkError.UpdateRows(BulkRowsTable.LastResultTable, e2);
			}

			// The cache session is marked modified before any saved exception is rethrown.
			Connection.GetCacheSession().SetModified(true);
			if (exception != null) {
				throw exception;
			}

			return new ResultSetBuilder(Connection, null).WithRowCount(n).GetResultSet();
		}
		/// <summary>
		/// Per-key path for SET values that reference columns: each such value becomes a parameter
		/// placeholder, and each fetched row supplies those values first and its key values after
		/// them. Unlike UpdateRowsByKey, an exception stops the loop at once.
		/// </summary>
		private IResultSet UpdateReferencedRowsByKey(IResultSet l, ItemCollection<object> m) {
			ColumnInfo[] columnInfo = Connection.GetColumns(TargetTable.GetCatalog(), TargetTable.GetSchema(), TargetTable.GetName());
			ColumnInfo[] whereColumns = GetKeyColumns(columnInfo);

			SqlCollection<SqlColumn> columns = GetParser().GetStatement().GetColumns();
			if (!Connection.GetDbOptionBool(DbOptions.AllowUpdateKeys, false)) {
				int count = columns.Size();
				columns = RemoveKeyColumns(columns, whereColumns);

				if (GetParser().GetStatementType() == StatementType.UPDATE && (columns == null || count != columns.Size())) {
					throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "Unable to update the key column, the data source does not allow it to be updated.");
				}
			}

			ColumnCollection columnInfo2 = new ColumnCollection(columnInfo);
			ColumnCollection actualColumnInfo = new ColumnCollection();
			QueryParameterCollection queryParameters = Parameters;

			int parameterIndex = queryParameters.Size() + 1;
			SqlCollection<SqlColumn> sqlColumns = new SqlCollection<SqlColumn>();

			// Example: 1 existing parameter and SET a=b, c=5, d=e give placeholders @2 for a and
			// @3 for d, while c keeps its constant; each placeholder takes the type of the target
			// column being set.
			for (int i = 0; i < columns.Size(); i++) {
				SqlColumn column = columns.Get(i);
				if (column.GetValueExpr() is SqlGeneralColumn || column.GetValueExpr() is SqlFormulaColumn) {
					SqlValueExpression valueExpr = new SqlValueExpression($"@{parameterIndex}", null);
					parameterIndex++;

					SqlGeneralColumn newColumn = new SqlGeneralColumn(column.GetTable(), column.GetColumnName(), column.GetAlias(), valueExpr, column.HasAlias());
					sqlColumns.Add(newColumn);

					// A SET column missing from the target table's metadata is an error.
					int tmpIndex = columnInfo2.IndexOfColumn(column.GetColumnName(), column.GetColumnName());
					if (tmpIndex == -1) {
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.QUERY, "The column [{0}] does not exist.", column.GetColumnName());
					}
					actualColumnInfo.AddItem(columnInfo2.GetItemAt(tmpIndex));
				}
				else {
					sqlColumns.Add(column);
				}
			}

			SqlBuilder builder = SqlBuilder.CreateBuilder();
			SqlUpdateStatement updatePrefixCmd = new SqlUpdateStatement(null);
			updatePrefixCmd.SetTable(TargetTable);
			updatePrefixCmd.SetColumns(sqlColumns);
			string updatePrefix = builder.Build(updatePrefixCmd);

			// actualColumnInfo now lists placeholder columns first and key columns after them,
			// matching the order of each fetched row.
			for (int i = 0; i < whereColumns.Length; i++) {
				actualColumnInfo.AddItem(whereColumns[i]);
			}

			int records = 0;
			ItemCollection<object[]> r2 = new ItemCollection<object[]>();
			if (m != null && m.GetCount() > 0) {
				r2.Add(m.ToArray());
			}
			while (l.Next()) {
				object[] values = new object[l.GetMetadata().Length];
				for (int i = 0; i < l.GetMetadata().Length; i++) {
					values[i] = l.GetValue(i);
				}

				r2.Add(values);
			}

			for (int i = 0; i < r2.GetCount(); i++) {
				SqlTextBuilder updateCommand = new SqlTextBuilder(updatePrefix).Append(" WHERE ");
				QueryParameterCollection queryParameters2 = new QueryParameterCollection();
				int currentParameterIndex = queryParameters.Size() + 1;
				// count2 is the number of placeholders: 4 - 1 - 1 = 2 in the example above.
				int count2 = parameterIndex - queryParameters.Size() - 1;
				foreach (QueryParameter param in queryParameters) {
					queryParameters2.Add(param);
				}

				object[] values2 = r2.ItemAt(i);

				// The first count2 row values bind the placeholders in order, so a row (bval,
				// eval, 9) gives @2 = bval and @3 = eval.
				for (int j = 0; j < count2; j++) {
					object obj2 = values2[j];

					int tmp = currentParameterIndex++;
					string parameter = tmp.ToString();
					QueryParameter param3 = new QueryParameter(parameter, actualColumnInfo.GetItemAt(j).GetDataType(), obj2);
					queryParameters2.Add(param3);
				}

				// The remaining values build the WHERE on key columns, qualified by table name
				// when known, with the next parameter numbers: @4 = 9 in the example, and NULL
				// values become IS NULL.
				for (int j = count2; j < l.GetColumnCount(); j++) {
					object obj2 = values2[j];

					if (j > count2) {
						updateCommand.Append(" AND ");
					}

					if (!StringHelper.IsNullOrEmpty(actualColumnInfo.GetItemAt(j).GetTableName())) {
						updateCommand.Append("[").Append(IdentifierQuoter.Escape(actualColumnInfo.GetItemAt(j).GetTableName(), "[", "]")).Append("].");
					}
					updateCommand.Append("[").Append(IdentifierQuoter.Escape(actualColumnInfo.GetItemAt(j).GetColumnName(), "[", "]")).Append("]");

					if (obj2 == null) {
						updateCommand.Append(" IS NULL");
					}
					else {
						int tmp = currentParameterIndex++;
						string parameter = tmp.ToString();
						QueryParameter param4 = new QueryParameter(parameter, actualColumnInfo.GetItemAt(j).GetDataType(), obj2);
						queryParameters2.Add(param4);
						updateCommand.Append("=").Append($"@{parameter}");
					}
				}

				string sql = updateCommand.ToString();

				IResultSet actualResultSet = null;
				try {
					actualResultSet = ExecuteParsed(SqlParser.Parse(sql), queryParameters2);
					records += actualResultSet.GetRowsAffected();
				}
				finally {
					if (actualResultSet != null) {
						actualResultSet.Close();
					}
				}
			}
			return new ResultSetBuilder(Connection, null).WithRowCount(records).GetResultSet();
		}

		/// <summary>
		/// Holds a parsed statement together with the parameters it runs with.
		/// </summary>
		internal sealed class QueryPlan {
			SqlParser parser;
			QueryParameterCollection parameters;

			public QueryPlan(SqlParser l, QueryParameterCollection m) {
				parser = l;
				parameters = m;
			}

			public SqlParser Parser() {
				return parser;
			}

			public QueryParameterCollection Parameters() {
				return parameters;
			}
		}
	}
}
