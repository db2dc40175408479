/*
 * Works out column metadata for the columns of a parsed SQL statement and passes each result to a
 * caller's IJoinVisitor through ResolveColumn. Table references are collected lazily from the FROM
 * list and the joins of the leftmost select, following unions. Common table expressions are
 * substituted for table names that match them. Column lists come from nested queries, nested
 * joins, table-valued functions or a connection metadata query. Nested queries are resolved by
 * cloning the resolver and pointing the clone at the inner statement; all clones share one
 * ColumnCache, so base tables loaded by one are found by the others. Name lookups go through
 * LookupListBase lists, which search with loose false and then, unless CacheFirst is set, a second
 * time with loose true.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization {
	public sealed class SqlColumnResolver {
		private IDataConnection connection;
		private IDataMetadata dataMetadata;
		private SqlStatement statement;
		
		/// <summary>
		/// Bit set of ResolveFlags values, copied into each lookup list and clone when it is
		/// created, so lists built earlier keep the old value.
		/// </summary>
		private int flags;
		private MetaInfoReader metaInfoReader;
		private FormulaEvaluationContext evaluationContext;
		private SqlColumnResolver parentResolver;
		/// <summary>
		/// Shared by reference with every clone made by CloneResolver; replaced only by
		/// SetStatement.
		/// </summary>
		private ColumnCache columnCache;
		/// <summary>
		/// Built on first use by GetTableAliases and cleared by SetStatement; clones start without
		/// one.
		/// </summary>
		private TableAliasList tableAliases;
		
		public SqlColumnResolver(IDataConnection connection, SqlStatement query) {
			this.connection = connection;
			statement = query;
			
			columnCache = new ColumnCache();
			flags = 0;
		}

		private SqlColumnResolver() {
			columnCache = new ColumnCache();
			flags = 0;
		}

		/// <summary>
		/// Replaces all flags at once. CacheFirst only switches the cache to the single-pass search
		/// if it is set before the cache's first Store, because the entry list takes its flags when
		/// it is created; clearing the flag later does not switch the cache back.
		/// </summary>
		public void SetFlags(int types) {
			flags = types;
			
			if ((flags & ResolveFlags.CacheFirst) > 0) {
				columnCache.SetUseFirst(true);
			}
		}
		
		public SqlStatement GetStatement() {
			return statement;
		}
		
		/// <summary>
		/// Starts a fresh cache and drops the alias list, so both are rebuilt for the new
		/// statement. The new cache has useFirst false even when flags include CacheFirst, until
		/// SetFlags is called again.
		/// </summary>
		public void SetStatement(SqlStatement query) {
			statement = query;
			
			columnCache = new ColumnCache();
			tableAliases = null;
		}
		
		/// <summary>
		/// Dispatches on the runtime kind of the column. Each branch either reports ColumnInfo
		/// values to the visitor along with this resolver's meta info reader, or throws a driver
		/// exception.
		/// </summary>
		public void ResolveColumn(SqlColumn column, IJoinVisitor visitor) {
			// A wildcard without a table qualifier expands to every column of every aliased table,
			// in alias-list order. A qualified wildcard expands only the table whose alias
			// matches.
			if (column is SqlWildcardColumn) {
				SqlTable table = column.GetTable();
				if (table == null) {
					TableAliasList joins = GetTableAliases();
					for (int i = 0; i < joins.ItemCount(); i++) {
						SqlTable join = joins.GetAt(i);
						
						ColumnInfoList columns = GetTableColumns(join, true);
						foreach(ColumnInfo column_info in columns) {
							visitor.AddColumnInfo(GetMetaInfoReader(), join, column, column_info);
						}
					}
				}
				else {
					TableAliasList joins = GetTableAliases();
					// Find returns null for an unknown alias, which is reported as an error.
					SqlTable join = joins.Find(table.GetAlias());
					if (join == null) {
						throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Unable to find the table '{0}'.", new object[] { table.GetAlias() });
					}
					
					ColumnInfoList columns = GetTableColumns(join, true);
					foreach(ColumnInfo column_info in columns) {
						visitor.AddColumnInfo(GetMetaInfoReader(), join, column, column_info);
					}
				}
			}
			else if (column is SqlGeneralColumn) {
				// A null qualifier makes FindTable use the statement's own main table, so an
				// unqualified column binds to that table and not to any joined table.
				SqlTable table = FindTable((column.GetTable() == null ? null : column.GetTable().GetAlias()));
				if (table == null) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Unable to find the table '{0}'.", new object[] { (column.GetTable() == null ? null : column.GetTable().GetAlias()) });
				}
				
				// include_dual_table is false here, so single columns never take the dual-table
				// branch in LoadColumns.
				ColumnInfoList columns = GetTableColumns(table, false);
				ColumnInfo column_info = columns.Find(column.GetColumnName());
				
				if (column_info == null) {
					// The one-element array lets the visitor answer back: if OnColumnsVisited sets
					// handling[0] to true, the error is not thrown and AddColumnInfo is still
					// called, with a null column info.
					bool[] handling = new bool[] { false };
					
					CodedException error = DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithSource(ErrorSource.CORE)
						.WithMessage("Unable to find the column '{0}' in the table '{1}'.", column.GetColumnName(), table.GetFullName())
						.WithProperty("exception.code", "COLUMN_NOT_FOUND").Build());
					visitor.OnColumnsVisited(GetMetaInfoReader(), table, column, error, handling);
					if (handling[0] == false) {
						throw error;
					}
				}
				
				visitor.AddColumnInfo(GetMetaInfoReader(), table, column, column_info);
			}
			else if (column is SqlFormulaColumn || column is SqlConstantColumn || column is SqlOperationColumn || column is SqlDistinctFromColumn) {
				// Expressions that are not table columns get their type from the connection's
				// default options, evaluated against this resolver's evaluation context. The
				// ColumnInfo is built from the column's name and alias plus the computed size,
				// precision and scale, with the data type converted to its signed form. The
				// visitor receives no table for it.
				ColumnMapping type = ((DataConnection) connection).GetDefaultOptions().XM(column);
				
				FormulaEvaluationContext context = GetEvaluationContext();
				ResultDataType type_info = type.XU(context);

				ColumnInfo column_info = new ColumnInfo(-1, null, null, null, null, column.GetColumnName(), column.GetAlias(), UnsignedDataTypes.ConvertToSignedDataType(type_info.DataType), -1, type_info.ColumnSize, type_info.Precision, type_info.Scale, false, false, false, true, true, false, false, null, null, null);
				
				visitor.AddColumnInfo(GetMetaInfoReader(), null, column, column_info);
			}
			else if (column is SqlSubQueryColumn) {
				// The subquery is resolved by a clone pointed at the inner query that shares this
				// resolver's column cache. A scalar subquery must yield exactly one meta info, so
				// zero entries, several entries or a null list all raise an error.
				SqlSubQueryExpression expression = (SqlSubQueryExpression) ((SqlSubQueryColumn) column).GetExpr();

				SqlColumnResolver context = CloneResolver();
				context.statement = expression.GetQuery();

				ItemCollection<MetaInfo> columns = context.GetMetaInfoReader().GetMetaInfos();

				ColumnInfo column_info;
				if (columns != null && columns.GetCount() == 1) {
					column_info = columns.ItemAt(0);
				}
				else {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Unable to find the sub query column '{0}' in the table.", new object[] { column.GetColumnName() });
				}
				
				visitor.AddColumnInfo(GetMetaInfoReader(), null, column, column_info);
			}
			else {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Not Support the column type.", new object[0]);
			}
		}
		
		/// <summary>
		/// Reports the statement's table references to the collector through a
		/// TableReferenceVisitor; this resolver's own state is not used or changed.
		/// </summary>
		public void VisitStatement(SqlStatement query, IJoinListener collector) {
			TableReferenceVisitor metadata = new TableReferenceVisitor(collector);
			metadata.VisitStatement(query);
		}
		
		/// <summary>
		/// Example: for WITH t AS (SELECT a FROM b) SELECT * FROM t AS x, table t is replaced by a
		/// new table named t that carries the CTE query and alias x, so GetTableColumns later takes
		/// its nested-query path. Only the first matching CTE is used. Nested queries and nested
		/// joins pass through unchanged, and a null table gives null.
		/// </summary>
		private static SqlTable ResolveCommonTable(SqlCollection<SqlCommonTableExpression> withs, SqlTable join) {
			SqlTable ret;
			
			if (join == null) {
				ret = null;
			}
			else {
				ret = join;
				
				if (withs != null && join.IsNestedQueryTable() == false && join.IsNestedJoinTable() == false) {
					for (int i = 0; i < withs.Size(); i++) {
						SqlCommonTableExpression with = withs.Get(i);
						
						if (StringHelper.IsKeyMatch(join.GetName(), with.GetName())) {
							ret = SqlTable.CreateBuilder(with.GetName()).SetQuery(with.GetQuery()).SetAlias(join.GetAlias()).Build();
							break;
						}
					}
				}
			}
			
			return ret;
		}
		
		/// <summary>
		/// Built once per statement. A union is followed down its left side to the first select;
		/// that select's FROM tables come first, then each join's table in join order, skipping
		/// joins without a table. Only that select's WITH clause is applied. Any statement other
		/// than a select at the bottom throws.
		/// </summary>
		private TableAliasList GetTableAliases() {
			if (tableAliases == null) {
				tableAliases = new TableAliasList(flags);
				
				SqlStatement query = statement;
				while (query is SqlSelectUnionStatement) {
					query = ((SqlSelectUnionStatement) query).GetLeft();
				}
				
				if (query is SqlSelectStatement) {
					tableAliases.AddAll(ResolveTables((SqlSelectStatement) query));
				}
				else {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Not Support.", new object[0]);
				}
				
				if (query.IsJoinQuery()) {
					SqlCollection<SqlJoin> joins = ((SqlQueryStatement) query).GetJoins();
					for (int i = 0; i < joins.Size(); i++) {
						SqlTable join = joins.Get(i).GetTable();
						if (join != null) {
							tableAliases.Add(ResolveCommonTable(query.GetWithClause(), join));
						}
					}
				}
			}
			
			return tableAliases;
		}
		
		/// <summary>
		/// Returns the select's own table collection unchanged when it has no CTEs; otherwise
		/// returns a new collection of the same size with each table passed through
		/// ResolveCommonTable.
		/// </summary>
		private SqlCollection<SqlTable> ResolveTables(SqlSelectStatement select) {
			SqlCollection<SqlTable> tables = select.GetTables();
			SqlCollection<SqlCommonTableExpression> withs = select.GetWithClause();
			
			SqlCollection<SqlTable> ret;
			
			if (withs != null && withs.Size() > 0) {
				ret = new SqlCollection<SqlTable>(tables.Size());
				
				for (int i = 0; i < tables.Size(); i++) {
					ret.Add(ResolveCommonTable(withs, tables.Get(i)));
				}
			}
			else {
				ret = tables;
			}
			
			return ret;
		}
		
		/// <summary>
		/// Checks the shared cache first. On a miss, the columns come from the dual-table helpers,
		/// from dataMetadata when it is set, or from the connection's GetColumns2. The result is
		/// then stored under this table.
		/// </summary>
		private ColumnInfo[] LoadColumns(SqlTable join, bool include_dual_table) {
			ColumnInfo[] v = columnCache.Lookup(join);
			
			if (v == null) {
				if (include_dual_table == true && StringHelper.Qc(connection.GetConnectionProperty("IncludeDualTable"), false) && ColumnFactory.B(join.GetCatalog(), join.GetSchema(), join.GetName())) {
					v = ColumnFactory.y(join.GetCatalog(), join.GetSchema(), join.GetName());
				}
				else {
					String catalog = join.GetCatalog();
					String schema = join.GetSchema();
					String name = join.GetName();
					
					// With QuoteNames set and ColumnFactory.u returning false for the name, both
					// schema and name go through StringHelper.pd before the lookup. The catalog is
					// never altered, and the cache entry is still keyed by the original table.
					if ((flags & ResolveFlags.QuoteNames) > 0 && ColumnFactory.u(name) == false) {
						schema = StringHelper.pd(schema);
						name = StringHelper.pd(name);
					}
					
					if (dataMetadata != null) {
						v = dataMetadata.GetColumnMetadata(catalog, schema, name);
					}
					else {
						ConnectionFlags type = new ConnectionFlags();
						type.UseCache = false;
						type.ValidateInput = true;
						type.TrackChanges = true;
						type.AllowRetry = false;
						type.CompressOutput = true;
						
						v = ((DataConnection) connection).GetColumns2(catalog, schema, name, type);
					}
				}
				
				columnCache.Store(join, v);
			}
			
			return v;
		}
		
		/// <summary>
		/// Chooses the column source by table kind in a fixed order: a nested query wins over a
		/// nested join, which wins over a table-valued function, and anything else is treated as a
		/// base table. The list uses this resolver's flags, so Find on it follows the same search
		/// passes.
		/// </summary>
		private ColumnInfoList GetTableColumns(SqlTable join, bool include_dual_table) {
			ColumnInfoList columns = new ColumnInfoList(flags);
			
			SqlStatement query = join.GetQuery();
			if (query != null) {
				SqlQueryStatement nested = (SqlQueryStatement) join.GetQuery();
				// The clone shares the column cache, so base tables loaded inside the subquery are
				// found again by the outer resolver.
				SqlColumnResolver context = CloneResolver();
				context.statement = nested;
				
				ItemCollection<MetaInfo> metadata = context.GetMetaInfoReader().GetMetaInfos();
				for (int i = 0; i < metadata.Count; i++) {
					MetaInfo info = metadata[i];
					
					// Each subquery column is rebuilt with the outer table's alias and the
					// column's alias from the subquery, and its type details are copied from the
					// meta info.
					columns.Add(new ColumnInfo(-1, null, null, join.GetAlias(), info.GetColumnAlias(), info.GetDataType(), info.GetBinaryDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetIsDbGenerated(), info.GetIsOwnedByDB(), info.GetIsHidden(), info.GetIsNullable(), info.GetIsReadonly(), false, info.GetIsAutoIncrement(), info.GetDescription(), info.GetReference(), InfoUtilities.GetExtraInfo(info)));
				}
				
				// Pivot columns are appended after the subquery's own columns, so AddPivotColumns
				// can look up the value column and the unpivot source columns in the same list.
				if (join.GetPivot() != null) {
					AddPivotColumns(join.GetPivot(), columns);
				}
			}
			else if (join.GetNestedJoin() != null) {
				columns.AddRange(LoadColumns(join.GetNestedJoin(), include_dual_table));
			}
			else if (join.IsFunctionValueTable()) {
				columns.AddRange(ValuesResultSet.Create(join.GetTableValueFunction()).GetMetadata());
			}
			else {
				columns.AddRange(LoadColumns(join, include_dual_table));
			}
			
			return columns;
		}
		
		/// <summary>
		/// For PIVOT, each plain column in the pivot list becomes a new column typed like the value
		/// column; if the value column is a plain column not found in the list, nothing is added.
		/// For UNPIVOT, two columns are appended: the value column, typed like the first listed
		/// column, and the pivot column, which gets fixed type and size values.
		/// </summary>
		private void AddPivotColumns(SqlPIVOT pivot, ColumnInfoList columns) {
			if (PIVOTType.PIVOT == pivot.GetType()) {
				SqlColumn value_column = pivot.GetValueColumn();
				
				ColumnInfo column_info = null;
				if (value_column is SqlGeneralColumn) {
					SqlGeneralColumn general_column = (SqlGeneralColumn) value_column;
					
					column_info = columns.Find(general_column.GetColumnName());
				}
				else {
					// A computed value column is typed with a formula context whose metadata is
					// the column list gathered so far, rather than with this resolver's evaluation
					// context.
					ColumnMapping type = ((DataConnection) connection).GetDefaultOptions().XM(value_column);
					
					StatementFormulaContext context = new StatementFormulaContext((DataConnection) connection, null, columns.ToArray());
					ResultDataType type_info = type.XU(context);

					column_info = new ColumnInfo(-1, null, null, null, null, value_column.GetColumnName(), value_column.GetAlias(), UnsignedDataTypes.ConvertToSignedDataType(type_info.DataType), -1, type_info.ColumnSize, type_info.Precision, type_info.Scale, false, false, false, true, true, false, false, null, null, null);
				}
				
				if (column_info != null) {
					SqlExpression[] expressions = pivot.GetColumnList();
					for (int i = 0; i < expressions.Length; i++) {
						SqlExpression expression = expressions[i];
						
						if (expression is SqlGeneralColumn) {
							SqlGeneralColumn general_column = (SqlGeneralColumn) expression;
							
							columns.Add(new ColumnInfo(-1, column_info.GetCatalogName(), column_info.GetSchemaName(), column_info.GetTableName(), column_info.GetTableAlias(), general_column.GetColumnName(), general_column.GetAlias(), column_info.GetDataType(), -1, column_info.GetColumnSize(), column_info.GetPrecision(), column_info.GetScale(), false, false, false, true, true, false, false, null, null, null));
						}
					}
				}
			}
			else if (PIVOTType.UNPIVOT == pivot.GetType()) {
				ColumnInfo column_info = null;
				
				SqlExpression[] expressions = pivot.GetColumnList();
				if (expressions != null && expressions.Length > 0) {
					if (expressions[0] is SqlGeneralColumn) {
						column_info = columns.Find(((SqlGeneralColumn) expressions[0]).GetColumnName());
					}
				}
				
				SqlColumn value_column = pivot.GetValueColumn();
				
				// column_info stays null when the list is empty or the first entry is not a plain
				// column or is not found, and an error is raised then.
				if (column_info == null) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Unable to find the unpivot column in the table.", new object[0]);
				}
				columns.Add(new ColumnInfo(-1, column_info.GetCatalogName(), column_info.GetSchemaName(), column_info.GetTableName(), column_info.GetTableAlias(), value_column.GetColumnName(), value_column.GetAlias(), column_info.GetDataType(), -1, column_info.GetColumnSize(), column_info.GetPrecision(), column_info.GetScale(), false, false, false, true, true, false, false, null, null, null));
				
				SqlColumn pivot_column = pivot.GetPivotColumn();
				
				columns.Add(new ColumnInfo(-1, column_info.GetCatalogName(), column_info.GetSchemaName(), column_info.GetTableName(), column_info.GetTableAlias(), pivot_column.GetColumnName(), pivot_column.GetAlias(), 16, -1, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null));
			}
		}
		
		/// <summary>
		/// A null alias means the statement's single main table, with CTE substitution when a WITH
		/// clause exists. A non-null alias is searched in this resolver's alias list, and without a
		/// parentResolver a miss returns null.
		/// </summary>
		private SqlTable FindTable(String alias) {
			SqlTable ret;
			
			if (alias == null) {
				SqlTable table = statement.GetTable();
				SqlCollection<SqlCommonTableExpression> withs = statement.GetWithClause();
				
				if (withs != null && table != null) {
					ret = ResolveCommonTable(withs, table);
				}
				else {
					ret = table;
				}
			}
			else {
				ret = null;
				
				SqlColumnResolver resolver = this;
				while (resolver != null) {
					SqlTable table = resolver.GetTableAliases().Find(alias);
					if (table != null || parentResolver == null) {
						ret = table;
						break;
					}
					
					resolver = parentResolver;
				}
			}
			
			return ret;
		}
		
		/// <summary>
		/// Created once and then reused, so it keeps the statement that was current at its first
		/// use; SetStatement does not reset it.
		/// </summary>
		private FormulaEvaluationContext GetEvaluationContext() {
			if (evaluationContext == null) {
				evaluationContext = new ResolverEvaluationContext(this, (ConnectionBase) connection, statement);
			}
			
			return evaluationContext;
		}
		
		private MetaInfoReader GetMetaInfoReader() {
			if (metaInfoReader == null) {
				metaInfoReader = new MetaInfoReader(this);
			}
			
			return metaInfoReader;
		}
		
		/// <summary>
		/// Copies the connection, statement and flags, and shares the column cache by reference.
		/// The alias list, meta info reader and evaluation context stay null, so the clone rebuilds
		/// them for whichever statement the caller assigns next.
		/// </summary>
		public SqlColumnResolver CloneResolver() {
			SqlColumnResolver ret = new SqlColumnResolver();
			ret.connection = connection;
			ret.statement = statement;
			ret.columnCache = columnCache;
			ret.flags = flags;
			return ret;
		}

		/// <summary>
		/// Bit values that can be combined in SetFlags. Lookup lists test only the CacheFirst bit,
		/// so any value without that bit gives the two-pass search.
		/// </summary>
		public static class ResolveFlags {
			public static readonly int CacheFirst = 1;
			public static readonly int CacheLast = 2;
			public static readonly int QuoteNames = 4;
		}
		
		/// <summary>
		/// Holds column arrays per table in insertion order. The entry list is created on the first
		/// Store, with CacheFirst or CacheLast chosen from useFirst at that moment.
		/// </summary>
		internal sealed class ColumnCache {
			private TableEntryList entries;
			private bool useFirst = false;
			
			public ColumnCache() {
			}
			
			public void SetUseFirst(bool loading) {
				useFirst = loading;
			}
			
			/// <summary>
			/// Appends without checking for an existing entry, so Lookup returns the earliest entry
			/// that matches.
			/// </summary>
			public void Store(SqlTable join, ColumnInfo[] columns) {
				if (entries == null) {
					entries = new TableEntryList((useFirst) ? ResolveFlags.CacheFirst : ResolveFlags.CacheLast);
				}
				
				TableColumnEntry metadata = new TableColumnEntry();
				metadata.Table = join;
				metadata.Columns = columns;
				entries.Add(metadata);
			}
			
			/// <summary>
			/// Returns null both when nothing has been stored yet and when no entry matches.
			/// </summary>
			public ColumnInfo[] Lookup(SqlTable join) {
				ColumnInfo[] columns;
				
				if (entries == null) {
					columns = null;
				}
				else {
					TableColumnEntry metadata = entries.Find(join);
					if (metadata != null) {
						columns = metadata.Columns;
					}
					else {
						columns = null;
					}
				}
				
				return columns;
			}
		}
		
		internal sealed class TableColumnEntry {
			public SqlTable Table;
			public ColumnInfo[] Columns;
		}
		
		/// <summary>
		/// Forwards everything to a StatementFormulaContext except GetMetadata. That method asks
		/// the owning resolver's meta info reader, so column references inside formulas resolve
		/// against the same tables, and it returns null for formula columns.
		/// </summary>
		internal sealed class ResolverEvaluationContext : FormulaEvaluationContext {
			private SqlColumnResolver resolver;
			private StatementFormulaContext context;
			
			public ResolverEvaluationContext(SqlColumnResolver resolver, ConnectionBase connection, SqlStatement query) {
				this.resolver = resolver;
				context = new StatementFormulaContext(connection, query, null);
			}
			
			public override IDataConnection GetConnection() {
				return context.GetConnection();
			}
			
			public override IValueConverter GetConverter() {
				return context.GetConverter();
			}
			
			public override IValueConverter GetClientConverter() {
				return context.GetClientConverter();
			}
			
			public override ICoreTypeConverter GetInvariantTypeConverter() {
				return context.GetInvariantTypeConverter();
			}
			
			public override IValueComparer GetComparer() {
				return context.GetComparer();
			}
			
			public override ColumnInfo GetMetadata(SqlColumn expression) {
				ColumnInfo ret;
				
				if (expression is SqlFormulaColumn) {
					ret = null;
				}
				else {
					ret = resolver.GetMetaInfoReader().GetMetaInfo(expression);
				}
				
				return ret;
			}
			
			public override IFunction GetFunction(SqlFormulaColumn expression) {
				return context.GetFunction(expression);
			}
			
			public override Boolean GetAcceptSourceDateTimeString() {
				return _acceptSourceDateTimeString;
			}
			
			public override KeyedMap<String, Object> GetPreEvaluateValues() {
				return _preEvaluateValues;
			}
		}
		
		internal abstract class LookupListBase<TItem, TKey> : ItemCollection<TItem> where TItem : class {
			protected ItemCollection<TItem> items;
			protected int flags;
			
			protected abstract Boolean Matches(TItem item, TKey key, Boolean loose);
			
			protected LookupListBase(int type) {
				flags = type;
				items = new ItemCollection<TItem>();
			}
			
			/// <summary>
			/// Example: with flags 0, Find("T1") scans all items with loose false and returns the
			/// first hit; only if none matches does it scan again with loose true. With CacheFirst
			/// set, the second scan never runs. Returns null when nothing matches, including on an
			/// empty list.
			/// </summary>
			public TItem Find(TKey key) {
				if ((flags & SqlColumnResolver.ResolveFlags.CacheFirst) > 0) {
					for (int i = 0; i < ItemCount(); i++) {
						TItem value = this.GetAt(i);
						
						if (Matches(value, key, false)) {
							return value;
						}
					}
				}
				else {
					for (int i = 0; i < ItemCount(); i++) {
						TItem value = this.GetAt(i);
						
						if (Matches(value, key, false)) {
							return value;
						}
					}
					for (int i = 0; i < ItemCount(); i++) {
						TItem value = this.GetAt(i);
						
						if (Matches(value, key, true)) {
							return value;
						}
					}
				}
				
				return default(TItem);
			}
			
			/// <summary>
			/// A null array adds nothing. Items are appended in array order through Add, so
			/// duplicates are kept.
			/// </summary>
			public void AddRange(TItem[] values) {
				if (values != null) {
					for (int i = 0; i < values.Length; i++) {
						Add(values[i]);
					}
				}
			}
			
			public int ItemCount() {
				return Count;
			}
			
			public TItem GetAt(int index) {
				return this[index];
			}
		}
		
		internal sealed class TableAliasList : LookupListBase<SqlTable, String> {
			public TableAliasList(int type) : base(type) {
			}

			/// <summary>
			/// A table that wraps a nested join is matched by the nested join's alias rather than
			/// its own.
			/// </summary>
			protected override Boolean Matches(SqlTable table, String alias, Boolean loose) {
				String join_alias;
				if (table.GetNestedJoin() != null) {
					join_alias = table.GetNestedJoin().GetAlias();
				}
				else {
					join_alias = table.GetAlias();
				}
				
				Boolean ret;
				if (loose) {
					ret = StringHelper.IsKeyMatch(join_alias, alias);
				}
				else {
					ret = StringHelper.QY(join_alias, alias);
				}
				
				return ret;
			}
		}
		
		internal sealed class ColumnInfoList : LookupListBase<ColumnInfo, String> {
			public ColumnInfoList(int type) : base(type) {
			}

			protected override Boolean Matches(ColumnInfo column, String name, Boolean loose) {
				Boolean ret;
				if (loose) {
					ret = StringHelper.IsKeyMatch(column.GetColumnName(), name);
				}
				else {
					ret = StringHelper.QY(column.GetColumnName(), name);
				}
				
				return ret;
			}
		}
		
		internal sealed class TableEntryList : LookupListBase<TableColumnEntry, SqlTable> {
			public TableEntryList(int type) : base(type) {
			}

			/// <summary>
			/// The stored entry's catalog and schema constrain the match only when they are
			/// non-null, and the name must always match. Example: an entry stored for a table whose
			/// catalog and schema are both null matches a lookup for that name under any catalog
			/// and schema.
			/// </summary>
			protected override Boolean Matches(TableColumnEntry entry, SqlTable table, Boolean loose) {
				Boolean f;
				if (loose) {
					if (entry.Table.GetCatalog() != null && !StringHelper.IsKeyMatch(entry.Table.GetCatalog(), table.GetCatalog())) {
						f = false;
					}
					else if (entry.Table.GetSchema() != null && !StringHelper.IsKeyMatch(entry.Table.GetSchema(), table.GetSchema())) {
						f = false;
					}
					else {
						f = StringHelper.IsKeyMatch(entry.Table.GetName(), table.GetName());
					}
				}
				else {
					if (entry.Table.GetCatalog() != null && !StringHelper.QY(entry.Table.GetCatalog(), table.GetCatalog())) {
						f = false;
					}
					else if (entry.Table.GetSchema() != null && !StringHelper.QY(entry.Table.GetSchema(), table.GetSchema())) {
						f = false;
					}
					else {
						f = StringHelper.QY(entry.Table.GetName(), table.GetName());
					}
				}
				
				return f;
			}
		}
	}
}
