/*
 * Runs a query against a cache data source: an access object supplied through SetDataAccess, or
 * else a cache connection the statement opens itself in NormalizeStatement. SELECT statements get
 * column metadata for each source table, have wildcards expanded and are normalized. Listed helper
 * functions are then reduced to their plain column arguments, and a clone gets a row limit and the
 * cache schema before it is executed. The result is wrapped so that ServerFormulaMapper builds
 * mappings for those functions and SchemaColumnResolver ties output columns back to the expanded
 * select list. Other statements run as parsed. NormalizeStatement must run before OpenResultSet,
 * since it supplies serverOptions and the cache connection.
 */
namespace SqlNormalization {
    using System;
    using EvdeFen.Sql;


    internal class CachedQuery : StatementBase {

        /// <summary>
        /// Filled from the connection in NormalizeStatement; ExecuteSelect reads its row-limit
        /// settings, so it is null before that call.
        /// </summary>
        private QueryOptions serverOptions;

        /// <summary>
        /// Opened by this statement only when no access object was supplied; CloseStatement
        /// disconnects and clears it.
        /// </summary>
        private IDataAccess cacheAccess;

        /// <summary>
        /// Supplied from outside and preferred over cacheAccess; this class never disconnects it.
        /// </summary>
        private IDataAccess dataAccess;

        /// <summary>
        /// The wildcard-expanded, normalized query built in ExecuteSelect, kept as the reference
        /// list for metadata reading, column resolution and the cursor wrapper.
        /// </summary>
        private SqlParser expandedParser;

        /// <summary>
        /// Built once by GetDependencies and reused afterwards, even when it ended up empty; keys
        /// are lower-cased table names.
        /// </summary>
        private KeyedMap<string, ColumnCollection> dependencies;

        private bool readMetadata = true;

        public CachedQuery() {
            // Ignore.
        }

        /// <summary>
        /// Must be called before NormalizeStatement, or a separate cache connection is opened as
        /// well.
        /// </summary>
        public void SetDataAccess(IDataAccess access) {
            dataAccess = access;
        }

        public override void CloseStatement() {
            if (cacheAccess != null) {
                cacheAccess.Disconnect();
            }
            cacheAccess = null;
            base.CloseStatement();
        }

        /// <summary>
        /// Source tables with no catalog or schema take the connection's cache catalog and schema.
        /// Tables for which the lookup returns no columns are left out, so the map can be empty.
        /// Example: SELECT * FROM Orders looks up Orders in the cache catalog and schema and stores
        /// its columns under "orders".
        /// </summary>
        public override KeyedMap<string, ColumnCollection> GetDependencies() {
            if (dependencies == null) {
                KeyedMap<string, ColumnCollection> map = new KeyedMap<string, ColumnCollection>();
                SqlCollection<SqlTable> tables = SqlUtilities.GetSourceTables(Parser.GetStatement());
                foreach (SqlTable table in tables) {
                    string catalog = table.GetCatalog();
                    string schema = table.GetSchema();
                    string name = table.GetName();
                    if (catalog == null) {
                        catalog = base.Connection.GetCacheCatalog();
                    }
                    if (schema == null) {
                        schema = base.Connection.GetCacheSchema();
                    }
                    ColumnInfo[] columns = GetActiveDataAccess().GetColumns(catalog, schema, name, null);
                    if (columns != null && columns.Length > 0) {
                        map.v(table.GetName().ToLower(), new ColumnCollection(columns));
                    }
                }
                dependencies = map;
            }
            return dependencies;
        }

        /// <summary>
        /// After the base step, a null parser fails with "&lt;NULL&gt;" in the message, and a
        /// SELECT whose statement did not parse fails with the original text.
        /// </summary>
        public override void ApplyPassThrough() {
            base.ApplyPassThrough();
            if (AllowPassThrough) {
                SetOption(ConnectionPermissions.r, "CACHE QUERY");
            }
            if (Parser == null) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Invalid query [{0}].", "<NULL>");
            }
            if (Parser.GetStatementType() == StatementType.SELECT && Parser.GetStatement() == null) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Invalid query [{0}].", Parser.GetOriginal());
            }
        }

        /// <summary>
        /// Creates and connects the cache access only once, and only when neither access object
        /// exists yet.
        /// </summary>
        public override void NormalizeStatement() {
            serverOptions = base.Connection.GetServerInfo();
            if (dataAccess == null && cacheAccess == null) {
                cacheAccess = base.Connection.CreateCacheAccess(true);
                cacheAccess.Connect();
            }
        }

        public override IResultSet OpenResultSet() {
            IResultSet resultSet;
            // Only a parsed SqlSelectStatement takes the rewrite path; everything else is sent
            // directly.
            if ((object)Parser.GetSelect() is SqlSelectStatement) {
                resultSet = ExecuteSelect();
            } else {
                resultSet = ExecuteDirect();
            }
            return resultSet;
        }

        /// <summary>
        /// After base processing, the cache session receives the statement's table, parser and
        /// result set.
        /// </summary>
        protected internal override IResultSet ProcessResultSet(IResultSet resultSet) {
            resultSet = base.ProcessResultSet(resultSet);
            CacheSession session = base.Connection.GetCacheSession();
            session.e(GetTable3(), Parser, resultSet);
            return resultSet;
        }

        /// <summary>
        /// The parser is sent unchanged together with the current Attempt value.
        /// </summary>
        private IResultSet ExecuteDirect() {
            CurrentStatement = GetActiveDataAccess().CreateStatement(new SQLQuery(Parser, Attempt, (string)null, (string)null));
            return GetActiveDataAccess().ExecuteQuery(CurrentStatement, base.Parameters, base.ExecutionFlags);
        }

        private IResultSet ExecuteSelect() {
            GetDependencies();
            // An empty map means no source table yielded columns, so there is nothing to expand
            // wildcards against.
            if (dependencies == null || dependencies.S() == 0) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unable to get schema.", new object[0]);
            }

            expandedParser = WildcardExpander.RewriteParserWithMetadata(Parser, dependencies, null);
            SqlParser.Normalize(expandedParser, (IDataConnection)base.Connection, NormalizationOption.BuildNormalizationOption(new string[] { "FormulaAlias" }));
            // Example: SELECT JSON_EXTRACT(doc, '$.a') FROM t sends only doc, because non-column
            // arguments are dropped.
            SqlParser stripped = ExtractFunctionArguments(expandedParser);
            // stripped keeps the unmodified plain-column list that the resolver matches against;
            // only the clone gets the limit and schema changes.
            SqlParser query = (SqlParser)stripped.Clone();
            query = ApplyRowLimit(query, serverOptions.cud, serverOptions.W);
            query = ApplyCacheSchema(query, base.Connection.GetCacheSchema());
            CurrentStatement = GetActiveDataAccess().CreateStatement(new SQLQuery(query, 1, null, null));
            IResultSet resultSet = GetActiveDataAccess().ExecuteQuery(CurrentStatement, base.Parameters, base.ExecutionFlags);
            ColumnInfo[] metaColumns = null;
            // A failure to read metadata is swallowed, leaving metaColumns null so that resolution
            // relies on the result set's own metadata.
            if (readMetadata) {
                try {
                    MetaInfoReader reader = new MetaInfoReader((IDataConnection)base.Connection, expandedParser.GetStatement());
                    metaColumns = ((ColumnInfo[]) reader.GetMetaInfos().ToArrayOf(typeof(ColumnInfo)));
                } catch (Exception) {
                }
            }
            ServerFormulaMapper mapper = new ServerFormulaMapper();
            SchemaColumnResolver resolver = new SchemaColumnResolver(expandedParser.GetStatement().GetColumns(), stripped.GetStatement().GetColumns(), metaColumns, resultSet.GetMetadata());
            return new ResultSetBuilder(base.Connection, resultSet).WithCursorWrapper(mapper, resolver, expandedParser.GetStatement(), true).GetResultSet();
        }

        /// <summary>
        /// Returns null when neither an access object was supplied nor NormalizeStatement has run.
        /// </summary>
        private IDataAccess GetActiveDataAccess() {
            return dataAccess == null ? cacheAccess : dataAccess;
        }

        /// <summary>
        /// Builds a new select list in the original order. Columns and unlisted formulas are copied
        /// as they are. A formula whose name matches a listed function is replaced by its
        /// column-type parameters, so it disappears entirely if it has none.
        /// </summary>
        private static SqlParser ExtractFunctionArguments(SqlParser parser) {
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            foreach (SqlColumn column in parser.GetStatement().GetColumns()) {
                if (column is SqlFormulaColumn) {
                    SqlFormulaColumn formula = (SqlFormulaColumn)column;
                    string name = formula.GetColumnName();
                    SqlCollection<SqlExpression> parameters = formula.GetParameters();
                    bool keep = true;
                    for (int i = 0; i < JsonFunctionNames.Length; i++) {
                        if (StringHelper.IsKeyMatch(JsonFunctionNames[i], name)) {
                            foreach (SqlExpression parameter in parameters) {
                                if (parameter is SqlColumn) {
                                    columns.Add((SqlColumn)parameter);
                                }
                            }
                            keep = false;
                        }
                    }
                    if (keep) {
                        columns.Add(column);
                    }
                } else {
                    columns.Add(column);
                }
            }
            // Works on a clone, so the caller's parser keeps its helper functions.
            SqlParser copy = (SqlParser)parser.Clone();
            copy.GetStatement().SetColumns(columns);
            return copy;
        }

        /// <summary>
        /// The query is changed only when limit is positive or flag is false. Example: limit 0 with
        /// flag true returns the same instance untouched.
        /// </summary>
        private static SqlParser ApplyRowLimit(SqlParser parser, int limit, bool flag) {
            bool modify = limit > 0 || !flag;
            if (modify) {
                parser = (SqlParser)parser.Clone();
                RowLimitModifier modifier = new RowLimitModifier();
                modifier.P(limit);
                modifier.y(!flag);
                modifier.Modify(parser);
            }
            return parser;
        }

        /// <summary>
        /// A null or empty schema returns the same instance; otherwise a modified clone is
        /// returned.
        /// </summary>
        private static SqlParser ApplyCacheSchema(SqlParser parser, string schema) {
            bool empty = StringHelper.IsNullOrEmpty(schema);
            if (!empty) {
                parser = (SqlParser)parser.Clone();
                CacheSyncOptions options = new CacheSyncOptions();
                options.A(7);
                options.f(null);
                options.P(schema);
                options.Modify(parser);
            }
            return parser;
        }

        internal static readonly IFunctionResolver FunctionResolver = new StubFunctionResolver();

        /// <summary>
        /// Shared by all three classes for case-matched lookups; ServerFormulaMapper uses the first
        /// entry that matches.
        /// </summary>
        public static readonly string[] JsonFunctionNames = new string[] { "JSON_EXTRACT", "JSON_AVG", "JSON_COUNT", "JSON_MAX", "JSON_MIN", "JSON_SUM", "XML_EXTRACT", "EXPR" };
    }


    /// <summary>
    /// Constants yield no mapping. Listed functions get their arguments translated recursively;
    /// JSON_EXTRACT, JSON_COUNT, JSON_SUM, JSON_MIN and JSON_MAX become ExpressionFunction mappings
    /// under the column's own name, and the other listed names become FunctionColumn mappings.
    /// Unlisted formulas get a DummyFunctionColumn.
    /// </summary>
    internal sealed class ServerFormulaMapper : ExpressionBuilder {

        protected internal override ColumnMapping TranslateConstant(SqlConstantColumn column) {
            return null;
        }

        protected internal override ColumnMapping TranslateFormula(SqlFormulaColumn column) {
            string name = column.GetColumnName();
            SqlCollection<SqlExpression> parameters = column.GetParameters();
            for (int i = 0; i < CachedQuery.JsonFunctionNames.Length; i++) {
                if (StringHelper.IsKeyMatch(CachedQuery.JsonFunctionNames[i], name)) {
                    ItemCollection<ColumnMapping> arguments = new ItemCollection<ColumnMapping>(parameters.Size());
                    for (int j = 0; j < parameters.Size(); j++) {
                        arguments.Add(Translate(parameters.Get(j)));
                    }
                    ColumnMapping mapping;
                    if (StringHelper.IsKeyMatch("JSON_EXTRACT", name) || StringHelper.IsKeyMatch("JSON_COUNT", name) || StringHelper.IsKeyMatch(
                        "JSON_SUM", name) || StringHelper.IsKeyMatch("JSON_MIN", name) || StringHelper.IsKeyMatch("JSON_MAX", 
                        name)) {
                        mapping = new ExpressionFunction(column, name, arguments);
                    } else {
                        mapping = new FunctionColumn(column, CachedQuery.JsonFunctionNames[i], arguments);
                    }
                    return mapping;
                }
            }
            return new DummyFunctionColumn();
        }

        /// <summary>
        /// Placeholder with no column, name or arguments; its function is a SimpleFunction named
        /// "Dummy".
        /// </summary>
        internal sealed class DummyFunctionColumn : FunctionColumn {

            public DummyFunctionColumn()
                : base(null, null, null) {
            }

            public override IFunction GetFunction(FormulaEvaluationContext context) {
                return new SimpleFunction("Dummy", 0, 0, 0);
            }
        }
    }


    /// <summary>
    /// Links each expanded query column to its position in the plain-column list sent to the
    /// server, and through that position to the result columns, with optional metadata indexed like
    /// the expanded list.
    /// </summary>
    internal sealed class SchemaColumnResolver : ColumnResolver {

        private SqlCollection<SqlColumn> queryColumns;

        private SqlCollection<SqlColumn> sourceColumns;

        private ColumnInfo[] resultColumns;

        private ColumnInfo[] metaColumns;

        public SchemaColumnResolver(SqlCollection<SqlColumn> queryColumns, SqlCollection<SqlColumn> sourceColumns, ColumnInfo[] metaColumns, ColumnInfo[] 
            resultColumns)
            : base() {
            this.queryColumns = queryColumns;
            this.sourceColumns = sourceColumns;
            this.resultColumns = resultColumns;
            this.metaColumns = metaColumns;
        }

        public override ColumnInfo FindColumnInfo(SqlTable table, SqlColumn column) {
            // A column not present in the expanded select list, or one with neither a result
            // column nor metadata, gets no info.
            int index = this.queryColumns.IndexOf(column);
            int sourceIndex = index > -1 ? FindSourceIndex(this.queryColumns.Get(index)) : -1;
            ColumnInfo resultColumn, sourceInfo;
            SqlColumn queryColumn;
            string name, alias;
            ColumnInfo info;
            // Example: expanded [id, JSON_EXTRACT(doc, '$.a')] and stripped [id, doc]. The second
            // column has index 1 and reaches doc at source index 1, so resultColumns[1] supplies
            // the fallback name and alias.
            if (index > -1 && (sourceIndex > -1 || metaColumns != null)) {
                // Without a source match, metaColumns[index] stands in for the result column.
                resultColumn = sourceIndex > -1 ? resultColumns[sourceIndex] : metaColumns[index];
                // The column info that is passed on prefers metadata when any was read.
                sourceInfo = metaColumns == null ? resultColumn : metaColumns[index];
                queryColumn = this.queryColumns.Get(index);
                name = queryColumn.GetColumnName() == null ? resultColumn.GetColumnName() : queryColumn.GetColumnName();
                alias = queryColumn.GetAlias() == null ? resultColumn.GetColumnAlias() : queryColumn.GetAlias();
                info = MetaInfo.CreateFrom(index, queryColumn.GetTableName(), null, name, alias, sourceInfo);
            } else {
                info = null;
            }
            return info;
        }

        private int FindSourceIndex(SqlColumn queryColumn) {
            // A stripped helper function is located through its first plain column argument.
            int position = this.sourceColumns.IndexOf(queryColumn);
            if (position < 0 && queryColumn is SqlFormulaColumn) {
                foreach (SqlExpression parameter in ((SqlFormulaColumn)queryColumn).GetParameters()) {
                    if (parameter is SqlColumn) {
                        return this.sourceColumns.IndexOf((SqlColumn)parameter);
                    }
                }
            }
            return position;
        }
    }


    /// <summary>
    /// Resolves and looks up no functions and ignores registrations; only the server-side check has
    /// logic.
    /// </summary>
    internal sealed class StubFunctionResolver : IFunctionResolver {

        public IFunction ResolveFunction(SqlFormulaColumn column, bool flag) {
            return null;
        }

        public IFunction Lookup(string name, int count, string owner) {
            return null;
        }

        public void Register(IFunction function) {
            // Ignore.
        }

        /// <summary>
        /// Listed helper functions report false and every other formula reports true.
        /// </summary>
        public bool IsServerSideFunction(SqlTable table, SqlFormulaColumn column, bool flag) {
            for (int i = 0; i < CachedQuery.JsonFunctionNames.Length; i++) {
                if (StringHelper.IsKeyMatch(column.GetColumnName(), CachedQuery.JsonFunctionNames[i])) {
                    bool result = false;
                    return result;
                }
            }
            return true;
        }
    }
}
