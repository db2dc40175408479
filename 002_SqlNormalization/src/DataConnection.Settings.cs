/*
 * Exposes one DataConnection's settings, services and transaction control. Most getters read a
 * connection property, a database option or a field, and many create a helper on first use and
 * store it in a field for later calls. Transaction and auto-commit calls go to the data access
 * object from GetDataAccess2, and their exceptions are wrapped with the CORE error source.
 * Database options come from the options extension when there is one and otherwise from the
 * provider's defaults, and a family of typed readers converts them. The class also builds
 * connection strings for caching, logging and OAuth, and picks a batch operation manager for
 * insert, update, delete and upsert statements.
 */
namespace SqlNormalization {
    using System;
    using System.Reflection;

    public partial class DataConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, ILogSink {

        /// <summary>
        /// Only a CodedException is turned into defaultValue. Any other exception from reading or
        /// parsing the property reaches the caller.
        /// </summary>
        public int GetIntProperty(string name, int defaultValue) {
            try { return StringHelper.ParseInt(this.GetConnectionProperty(name), defaultValue); }
            catch (CodedException) { return defaultValue; }
        }

        /// <summary>
        /// This setter and IsReadOnly share the IsMetadataLoaded field, so a value stored here is
        /// what IsReadOnly returns.
        /// </summary>
        public void SetReadOnly(bool value) { IsMetadataLoaded = value; }

        public bool IsReadOnly() { return IsMetadataLoaded; }

        /// <summary>
        /// The state is always stored first. A uOj logger is then given the state through its v
        /// method. Otherwise the logger is rebuilt only when CachingEnabled is set, and if neither
        /// holds the state is only stored.
        /// </summary>
        public void SetTransactionState(LogOptions state) {
            MetadataCacheInstance = state;
            if (this.logger is uOj) { ((uOj)this.logger).v(state); }
            else if (CachingEnabled) {
                InitializeLogger();
            }
        }

        /// <summary>
        /// Every exception is swallowed, so a logging failure never reaches the caller. The enabled
        /// check comes before the module is tagged with connection, thread and query ids, so
        /// disabled messages cost no extra work. A null module is passed on untagged.
        /// </summary>
        public void LogMessage(int level, EvdeFen.Sql.ILogModule module, string message, params object[] args) {
            try {
                EvdeFen.Sql.ILogger lg = GetLogger();
                if (lg != null && lg.IsEnabled(level, module)) {
                    if (module != null) {
                        module = module.WithConnId(UserConnection).WithThreadId(StringHelper.P()).WithQryId(QueryIdPrefix);
                    }
                    lg.Log(level, module, message, args);
                }
            } catch (Exception) { }
        }

        /// <summary>
        /// Returns the same QueryIdPrefix that LogMessage attaches to each tagged module.
        /// </summary>
        public string GetQueryId() {
            return QueryIdPrefix;
        }

        public void SetQueryId(string id) {
            QueryIdPrefix = id;
        }

        /// <summary>
        /// This method and the transaction methods below share one shape. GetDataAccess2 may throw
        /// its own wrapped error before the try block runs. Any exception from the data access call
        /// is rewrapped with ErrorSource.CORE.
        /// </summary>
        public bool IsAutoCommitEnabled() {
            EvdeFen.Sql.IDataAccess da = GetDataAccess2();
            try { return da.GetAutoCommit(); } 
            catch (Exception e) { throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE); }
        }

        public void SetAutoCommitMode(bool autoCommit) {
            EvdeFen.Sql.IDataAccess da = GetDataAccess2();
            try { da.SetAutoCommit(autoCommit); } 
            catch (Exception e) { throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE); } 
        }

        /// <summary>
        /// Starting, committing and rolling back are single calls on the shared data access object,
        /// so they all act on the same instance.
        /// </summary>
        public void StartTransaction() {
            EvdeFen.Sql.IDataAccess da = GetDataAccess2();
            try { da.BeginTransaction(); } 
            catch (Exception e) { throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE); }
        }

        public void CommitChanges() {
            EvdeFen.Sql.IDataAccess da = GetDataAccess2();
            try { da.CommitTransaction(); } 
            catch (Exception e) { throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE); }
        }

        public void RollbackChanges() {
            EvdeFen.Sql.IDataAccess da = GetDataAccess2();
            try { da.RollbackTransaction(); } 
            catch (Exception e) { throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE); }
        }

        public void ApplyIsolationLevel(int level) {
            EvdeFen.Sql.IDataAccess da = GetDataAccess2();
            try { da.SetIsolationLevel(level); }
            catch (Exception e) { throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE); }
        }

        public ProviderOptions GetSettings() { return ConnectionSettings; }

        /// <summary>
        /// When caching is on, the stored dialect field is returned. Otherwise CreateDialect runs
        /// on every call.
        /// </summary>
        public EvdeFen.Sql.Dialect GetDialect() {
            EvdeFen.Sql.Dialect d;
            if (CachingEnabled) { d = dialect; } 
            else { d = CreateDialect(); }
            return d;
        }

        /// <summary>
        /// Creation is lazy and attempted once per null state. On failure the error is logged and
        /// thrown to the caller, and the next call tries again.
        /// </summary>
        public virtual EvdeFen.Sql.IDataAccess GetDataAccess2() {
            if (dataAccess == null) {
                // A failure is logged at level 1 before it is rethrown. dataAccess stays null, so
                // no half-built object is stored.
                try { dataAccess = CreateDataAccess(); } 
                catch (Exception e) { LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(e)); throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE); }
            }
            return dataAccess;
        }

        public virtual EvdeFen.Sql.IDataAccess CreateDataAccess() {
            // The option is chosen in two steps. The "supportenhancedsql" property decides when
            // set. When it is absent, the SupportEnhancedSql database option decides, and that
            // falls back to true. With nothing configured the result is true, which selects
            // EnhancedQuery.
            return this.CreateDataAccessWith(
                this.GetBoolProperty("supportenhancedsql", 
                this.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportEnhancedSql, true)) ?
                    EvdeFen.Sql.DataAccessOptions.EnhancedQuery : 
                    EvdeFen.Sql.DataAccessOptions.Default
            );
        }

        public virtual EvdeFen.Sql.IDataAccess CreateLoggedDataAccess() {
            // The result is not stored. Each call builds a new proxy around the shared data access
            // object. Wrapping happens only for a non-real database that has a user-defined views
            // path.
            EvdeFen.Sql.IDataAccess da = GetDataAccess2();
            if (!ConnectionSettings.IsRealDb() && !StringHelper.IsNullOrEmpty(GetUserDefinedViewsPath())) {
                da = new UserViewProxy(this, da);        
                // The reflective provider, when a store is configured, is registered before the
                // JSON file provider.
                if (this.GetPropertyValue("UserDefinedViewsStore") != null) {
                    object viewsStore = this.GetPropertyValue("UserDefinedViewsStore");
                    ((UserViewProxy)da).RegisterHandler(new ReflectiveViewProvider(this, viewsStore));
                }
                ((UserViewProxy)da).RegisterHandler(JsonViewProvider.GetInstance(this, this.GetUserDefinedViewsPath()));
            }
            return da;
        }

        public EvdeFen.Sql.IDataAccess CreateDataAccessWith(EvdeFen.Sql.DataAccessOptions options) {
            // When the settings name a type, the options argument is ignored and the type is built
            // directly.
            System.Type dataAccessType = GetSettings().GetValueType();
            if (dataAccessType != null) {
                ConstructorInfo[] constructors = dataAccessType.GetConstructors();
                for (int i = 0; i < constructors.Length; i++) {
                    ConstructorInfo ctor = constructors[i];
                    ParameterInfo[] cpi = ctor.GetParameters();
                    // The first constructor taking one parameter whose type is IDataConnection, or
                    // implements it, receives this connection. If no constructor matches,
                    // Activator needs a public parameterless one.
                    if (cpi.Length == 1 && typeof(EvdeFen.Sql.IDataConnection).IsAssignableFrom(cpi[0].ParameterType)) {
                        return (EvdeFen.Sql.IDataAccess)ctor.Invoke(new object[] { this });
                    }
                }
                return (EvdeFen.Sql.IDataAccess)Activator.CreateInstance(dataAccessType);
            } else {
                // Without a configured type, the provider builds the data access object and the
                // options are passed on.
                return DataProvider.CreateDataAccess(this, options);
            }
        }

        public string GetConnectionId() { return UserConnection; }

        public SqlFunctionResolver CreateEvaluator() {
            // Creates a new resolver on each call, all sharing ResultSetFactoryInstance.
            return new SqlFunctionResolver(this, ResultSetFactoryInstance);
        }

        public EvdeFen.Sql.IFunctionResolver GetFunctionResolver(EvdeFen.Sql.SqlStatement sqlStmt) {
            EvdeFen.Sql.IFunctionResolver f;
            // A null statement gets the shared factory itself. Any other statement gets a resolver
            // made for that statement.
            if (sqlStmt == null) { f = ResultSetFactoryInstance; }
            else { f = ResultSetFactoryInstance.CreateForStatement(sqlStmt); }
            return f;
        }

        public ProviderHost GetMetadataProvider() {
            // The host is resolved once and then kept. ResolveExtension maps ProviderHost to the
            // extensions' Dialect slot. When that slot is empty, a ConnectionForwarder bound to
            // this connection is used.
            if (ProviderHostInstance == null) {
                ProviderHostInstance = (ProviderHost)this.ResolveExtension(typeof(ProviderHost));
                if (ProviderHostInstance == null) {
                    ProviderHostInstance = new ConnectionForwarder();
                    ((ConnectionForwarder)ProviderHostInstance).SetConnection(this);
                }
            }
            return ProviderHostInstance;
        }

        public EvdeFen.Sql.ITableTypeExtension GetTableTypeExtension() {
            // Resolved once and kept. A TableTypeProvider is used when no extension supplies one.
            if (tableTypeExtension == null) {
                tableTypeExtension = (EvdeFen.Sql.ITableTypeExtension)this.ResolveExtension(typeof(EvdeFen.Sql.ITableTypeExtension));
                if (tableTypeExtension == null) {
                    tableTypeExtension = new TableTypeProvider();
                }
            }
            return tableTypeExtension;
        }

        public EvdeFen.Sql.ILogger GetLogger() {
            // A null logger, or the DefaultLogger.m() instance, is replaced with a uOF only when
            // SchemaCacheInstance exists. Without it, the current logger is returned as is, even
            // if null. The verbosity and connection id ("NO_ID" when null) are read once, when the
            // replacement is made.
            if ((logger == null || logger == DefaultLogger.m()) && SchemaCacheInstance != null) { logger = new uOF(SchemaCacheInstance, GetVerbosity(), this.GetConnectionId() == null ? "NO_ID" : this.GetConnectionId()); }
            return logger;
        }

        public ConnectionContext2 GetDialectHints() { return EventSinkInstance; }

        public ValueConverter2 GetTableCommands() {
            if (CredentialStore == null) {
                // Built once, using the current culture. The logger is handed over through EL only
                // at creation, so a later logger change is not passed on.
                CredentialStore = ValueConverter2.L(this);
                CredentialStore.gS(ConnectionSettings.GetCurrentCulture());
                CredentialStore.EL(GetLogger());
            }
            return CredentialStore;
        }

        public ValueConverter2 GetViewCommands() {
            if (TokenStore == null) {
                // Same pattern as GetTableCommands, but the converter is made by d and given
                // GetCulture rather than GetCurrentCulture.
                TokenStore = ValueConverter2.d(this);
                TokenStore.gS(ConnectionSettings.GetCulture());
                TokenStore.EL(GetLogger());
            }
            return TokenStore;
        }

        public ValueConverter2 GetProcCommands() {
            if (OAuthStore == null) {
                // Unlike the two converters above, this one gets no culture and no logger.
                OAuthStore = ValueConverter2.cbf.H();
            }
            return OAuthStore;
        }

        public IConnectionInfo GetSchemaCache() { return PoolCountersInstance; }

        public void RegisterFunction(EvdeFen.Sql.IFunction fd) {
            // The function is added to the shared factory, which is also what
            // GetFunctionResolver(null) returns.
            ResultSetFactoryInstance.AddUserFunction(fd);
        }

        public EvdeFen.Sql.IQueryEvaluation GetQueryEvaluation() {
            // The option must hold a System.Type or null, because any other value makes the cast
            // throw. The type needs a parameterless constructor for Activator.
            System.Type qevalType = (System.Type)this.GetDbOption(EvdeFen.Sql.DbOptions.QueryEvaluation);
            EvdeFen.Sql.IQueryEvaluation eval = qevalType == null ? null : (EvdeFen.Sql.IQueryEvaluation)Activator.CreateInstance(qevalType);
            if (eval == null) eval = new QueryEvaluator();

            // Case sensitivity wraps the evaluator, and SetConnection is then called on the outer
            // wrapper, not the inner one.
            if (GetExtensionInfo().CaseSensitive) { eval = new CacheCompatibilityEvaluator(eval); }

            eval.SetConnection(this);

            return eval;
        }

        public EvdeFen.Sql.ITransformEvents GetTransformEvents() { return transformEvents; }

        public void SetTransformEvents(EvdeFen.Sql.ITransformEvents value) { transformEvents = value; }

        /// <summary>
        /// The value is stored in CatalogName.
        /// </summary>
        public void SetConnectionString(string s) { CatalogName = s; }

        /// <summary>
        /// The value is stored in SchemaName.
        /// </summary>
        public void SetCatalogOverride(string s) { SchemaName = s; }

        public string BuildConnectionString() {
            // The result is kept in ServerHost, and the string is built only while that field is
            // null or empty. An empty result therefore causes a rebuild on the next call.
            if (StringHelper.IsNullOrEmpty(ServerHost)) {
                KeyBuilder vL = new KeyBuilder();
                SqlTextBuilder spb = new SqlTextBuilder();
                IValueHolder iter = connectionProperties.f();
                try {
                    while (iter.pr()) {
                        string k = (string)iter.pE();
                        if (StringHelper.IsNullOrEmpty(k)) continue;
                        // Skipped are public, sensitive and cache-key properties, plus keys that
                        // IsKeyMatch pairs with "URL" or "URI".
                        if (this.IsPublicProperty(k) || IsSensitiveProperty(k) || IsCacheKeyProperty(k) || StringHelper.IsKeyMatch(k, "URL") || StringHelper.IsKeyMatch(k, "URI"))
                            continue;
                        object v = connectionProperties.v(k);
                        // Only non-empty string values are kept. For example, with User="a" and
                        // Port set to the integer 5, only "User=a;" is written.
                        if (!(v is string) || StringHelper.IsNullOrEmpty((string)v)) continue;
                        spb.Append(k).Append("=").Append((string)v).Append(";");
                        vL.P(k);
                        vL.P((string)v);
                    }
                    // After every "key=value;" pair, the value returned by vL.P() is appended
                    // once.
                    ServerHost = spb.Append(vL.P()).ToString();
                } catch (Exception re) {
                    throw DriverErrors.ToOmExceptionFromSource(re, EvdeFen.Sql.ErrorSource.CORE);
                }
            }
            return ServerHost;
        }

        public void SetInterceptor(IKeyLister hc) {
            // SetInterceptor and GetInterceptor share the TableCacheInstance field.
            TableCacheInstance = hc;
        }

        public IKeyLister GetInterceptor() {
            return TableCacheInstance;
        }

        public IHandlerRegistry GetResultCache() {
            if (TracerInstance == null) {
                // Created on first use, with whatever GetLogger returns at that moment.
                TracerInstance = new ConcurrentStatementCache(GetLogger());
            }
            return TracerInstance;
        }

        public EvdeFen.Sql.SourceDataTimeFormats GetTimeFormats() {
            if (SourceTimeFormats == null) {
                // Both strings read the SourceDatetimeStringFormat option. When it is set, both
                // get the same value. When it is unset, each falls back to its own default.
                string fromSrc = this.GetDbOptionString(EvdeFen.Sql.DbOptions.SourceDatetimeStringFormat, EvdeFen.Sql.SqlValue.DEFAULTDATETIMEFORMATS.DateTimeFormat);
                string fromParam = this.GetDbOptionString(EvdeFen.Sql.DbOptions.SourceDatetimeStringFormat, EvdeFen.Sql.QueryParameter.DEFAULTDATETIMEFORMATS.DateTimeFormatForQueryParameter);
                // The date and time formats stay null when their options are unset or are not
                // string values.
                string date = this.GetDbOptionString(EvdeFen.Sql.DbOptions.SourceDateStringFormat, null);
                string time = this.GetDbOptionString(EvdeFen.Sql.DbOptions.SourceTimeStringFormat, null);
                // Built once, so option changes made later are not seen.
                SourceTimeFormats = new EvdeFen.Sql.SourceDataTimeFormats(fromSrc, fromParam, date, time);
            }
            return SourceTimeFormats;
        }

        public EvdeFen.Sql.FormulaEvaluationContext GetFormulaContext() {
            if (ResultBufferInstance == null) {
                // Created once, with null for both statement-related arguments.
                ResultBufferInstance = new StatementFormulaContext(this, null, null);
            }
            return ResultBufferInstance;
        }

        public EvdeFen.Sql.NormalizationOption GetNormalizationOptions() {
            // Read on every call. A null option passes through the cast, but any value that is not
            // a string array throws.
            string[] n = (string[])this.GetDbOption(EvdeFen.Sql.DbOptions.NormalizationOptions);
            return EvdeFen.Sql.NormalizationOption.BuildNormalizationOption(n);
        }

        public ILogSettings GetDefaultOptions() {
            return ExpressionBuilder.Default;
        }

        internal DataConnection.ConnectionSettings2 GetExtensionInfo() {
            // Load is called on each access before the settings object is returned. The other
            // ChangeNotifier readers below follow the same order.
            this.ChangeNotifier.Load(this);
            return ChangeNotifier;
        }

        public CacheConnection GetLinkedCache() { return CommandBuilderInstance; }

        public EvdeFen.Sql.RebuildOptions GetRebuildOptions() {
            if (RebuildOptions == null) {
                // Starts from SQLite.Clone() and is kept after the first call.
                RebuildOptions = EvdeFen.Sql.RebuildOptions.SQLite.Clone();
                string b = this.GetDbOptionString(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, null);
                string e = this.GetDbOptionString(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, null);
                // The pattern is set only when both quotes are set. For example, "[" and "]" give
                // "[{0}]".
                if (b != null && e != null) {
                    RebuildOptions.SetIdentifierQuotePattern(b + "{0}" + e);
                }
            }
            return RebuildOptions;
        }

        public int GetTimeout() {
            // Returns 15 when parsing fails for any reason, missing property included. For
            // example, "30" gives 30 and "abc" gives 15.
            int tm = 15;
            try { tm = ValueParser.ParseInt(this.GetStringProperty("Timeout")); } catch (Exception) { }
            return tm;
        }

        public string GetLocationPath() {
            string df = this.GetConnectionProperty("Location");
            // An unset or empty Location gives "" rather than null.
            if (StringHelper.IsNullOrEmpty(df)) {
                return "";
            } else {
                string up = StringHelper.xM(df);
                // n is applied only when xM's result matches "file". xj always runs after that,
                // and a null result becomes "".
                if (StringHelper.IsKeyMatch("file", up)) {
                    df = StringHelper.n(df);
                }
                df = StringHelper.xj(df);
                return (df == null) ? "" : df;
            }
        }

        public string GetUserDefinedViewsPath() {
            // The result is kept in ConnectionLabel. An explicit UserDefinedViews property wins.
            // Otherwise the name UserDefinedViews.json is combined with the location path. When
            // neither exists the field stays null, so the lookup runs again on every call.
            if (ConnectionLabel == null) {
                ConnectionLabel = this.GetConnectionProperty("UserDefinedViews");
                if (StringHelper.IsNullOrEmpty(ConnectionLabel)) {
                    string fil = this.GetLocationPath();
                    if (StringHelper.IsNullOrEmpty(fil)) { ConnectionLabel = null; }
                    else {
                        ConnectionLabel = StringHelper.O(fil, "UserDefinedViews.json");
                    }
                }
            }
            return ConnectionLabel;
        }

        public bool GetBoolSetting() {
            this.ChangeNotifier.Load(this);
            // An unset QueryPassthrough reads as false.
            if (ChangeNotifier.QueryPassthrough.HasValue) {
                return ChangeNotifier.QueryPassthrough.Value;
            }
            return false;
        }

        public int GetVerbosity() {
            try {
                // Calls with the strict check off, so an invalid value is clamped instead of
                // rejected. Any exception still results in 1.
                return this.ResolveVerbosity(false);
            } catch (Exception) {
                return 1;
            }
        }

        private int ResolveVerbosity(bool checkConnProp) {
            // The result is stored in ExtraColumnSize, so the environment and property are read
            // only until a value is set.
            if (!this.ChangeNotifier.ExtraColumnSize.HasValue) {
                // The EVDEFEN_LOG_VERBOSITY environment variable is checked first. The connection
                // property is read only when the variable is unset or empty.
                string verbosityStr = ConnectionHelpers.GetEnvironmentVariableOrDefault("EVDEFEN_LOG_VERBOSITY", null, null);
                if (StringHelper.IsNullOrEmpty(verbosityStr)) {
                    verbosityStr = GetConnectionProperty("Verbosity");
                }
                // Throws only when the strict check is requested and fI rejects a non-empty value.
                if (checkConnProp && !StringHelper.IsNullOrEmpty(verbosityStr) && !StringHelper.fI(verbosityStr)) {
                    throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.CONNECTION, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "Invalid Verbosity value: {0}, acceptable values for Verbosity are 1,2,3,4,5", new object[] { verbosityStr });
                }
                // ParseInt's result, with 1 as its default, is clamped to 1..5. For example, 9
                // becomes 5, and 0 or -2 become 1.
                this.ChangeNotifier.ExtraColumnSize = Math.Min(Math.Max(StringHelper.ParseInt(verbosityStr, 1), 1), 5);
            }
            return this.ChangeNotifier.ExtraColumnSize.Value;
        }

        public bool IsFeatureEnabled() {
            this.ChangeNotifier.Load(this);  
            // An unset Offline value reads as false.
            if (ChangeNotifier.Offline.HasValue) {
                return ChangeNotifier.Offline.Value;
            }
            return false;
        }

        public ConnectionCapabilities CreateBuilder() {
            // Creates a new capabilities object on each call.
            return new ConnectionCapabilities(this);
        }

        public object ResolveExtension(System.Type service) {
            // Matching uses exact type equality. A base type or subtype of a listed service gets
            // null, as does any unlisted type or a connection with no extensions.
            if (extensions == null) { 
                return null; 
            }
            if (service == typeof(EvdeFen.Sql.IDataTypeExtension)) {
                return extensions.DataTypeExtension;
            } else if (service == typeof(EvdeFen.Sql.IProviderOptionsExtension)) {
                return extensions.OptionsExtension;
            } else if (service == typeof(EvdeFen.Sql.IFunctionResolver)) {
                return extensions.FunctionResolver;
            } else if (service == typeof(ExternalBulkInfoProvider)) {
                return extensions.Formatter;
            } else if (service == typeof(EvdeFen.Sql.ITableTypeExtension)) {
                return extensions.TableTypeExtension;
            } else if (service == typeof(IColumnResolver)) {
                return extensions.Transformer;
            } else if (service == typeof(IColumnSource)) {
                return extensions.Validator;
            } else if (service == typeof(ProviderHost)) {
                return extensions.Dialect;
            }
            return null;
        }

        public void FlushPending() {
            // Begin is called only when the data access chain holds at least one visitor.
            ITableVisitor pg = this.GetTableCollection();
            if (pg != null) { pg.Begin(); }
        }

        public void CreateTable(string catalog, string schema, string table) {
            // Empty catalog or schema values fall back to the connection's own. The table is only
            // announced to the visitors, and nothing else is done with it.
            string cg = StringHelper.IsNullOrEmpty(catalog) ? this.GetCatalogName() : catalog;
            string sm = StringHelper.IsNullOrEmpty(schema) ? this.GetSchemaName() : schema;
            ITableVisitor pg = this.GetTableCollection();
            if (pg != null) {
                pg.NotifyTableVisited(EvdeFen.Sql.SqlTable.CreateBuilder(cg, sm, table).Build());
            }
        }

        public ITableVisitor GetTableCollection() {
            // Walks the chain through GetNext, from head to tail. A CachingDataAccess contributes
            // its meta cache instead of itself. Other links count only if they implement
            // ITableVisitor. Null is returned when none qualify, and a new composite is made on
            // each call.
            EvdeFen.Sql.IDataAccess db = GetDataAccess();
            ItemCollection<ITableVisitor> pgs = new ItemCollection<ITableVisitor>();
            while (db != null) {
                if (db is CachingDataAccess) {
                    pgs.Add(((CachingDataAccess)db).GetMetaCache());
                } else if (db is ITableVisitor) {
                    pgs.Add((ITableVisitor)db);
                }
                db = db.GetNext();
            }
            return pgs.GetCount() == 0 ? null : new CompositeListener(pgs);
        }

        public EvdeFen.Sql.IDataTypeExtension GetDataTypeExtension() {
            // These three extension getters return null when no extensions are set.
            if (extensions == null) {
                return null;
            }
            return extensions.DataTypeExtension;
        }

        public ExternalBulkInfoProvider GetProviderExtension() {
            if (extensions == null) {
                return null;
            }
            return extensions.Formatter;
        }

        public CapabilityProvider GetMetadataExtension() {
            if (extensions == null) {
                return null;
            }
            return extensions.Mapper;
        }

        public string GetQualifiedLocation() {
            string catalog;
            // Without multiple schema support the plain location is used. With it, the location is
            // also used when the schema is null, matches "PowerBIXMLA", or matches
            // CustomizedDefaultSchemaName. Any other schema is combined with the location through
            // W.
            if (!this.GetDbOptionFlag(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas)) {
                catalog = this.GetLocationPath();
            } else {
                string schema = this.GetSchemaName();
                if (schema == null || StringHelper.IsKeyMatch(schema, "PowerBIXMLA") || StringHelper.IsKeyMatch(schema, this.GetConnectionProperty("CustomizedDefaultSchemaName"))) {
                    catalog = this.GetLocationPath();
                } else {
                    catalog = StringHelper.W(this.GetLocationPath(), schema, false);
                }
            }
            return catalog;
        }

        internal string GetSchemaName4() {
            // Returns "" when multiple schemas are not allowed. The result can be null if both
            // "schema" and "profile" are unset.
            if (this.GetDbOptionFlag(EvdeFen.Sql.DbOptions.AllowMultipleSchemas)) {
                string s = GetConnectionProperty("schema");
                if (s == null || s.Length <= 0) {
                    string profile = GetConnectionProperty("profile");
                    // A profile that QQ matches against ".apip" is reduced through Q and Qy. If
                    // that throws, the raw profile is used instead.
                    if (StringHelper.QQ(profile, ".apip", true)) {
                        try { s = StringHelper.Qy(StringHelper.Q(profile), ".apip", ""); } catch (Exception) { s = profile; }
                    } else {
                        s = profile;
                    }
                }
                return s;
            } else {
                return "";
            }
        }

        internal string GetCustomSchema() {
            this.ChangeNotifier.Load(this);
            // Returns "" instead of null.
            return ChangeNotifier.LogFile != null ? ChangeNotifier.LogFile : "";
        }

        public string GetOwnerName() {
            this.ChangeNotifier.Load(this);  
            // Returns "" when LogModules is null or empty.
            return !StringHelper.IsNullOrEmpty(ChangeNotifier.LogModules) ? ChangeNotifier.LogModules : "";
        }

        public bool IsUpperCaseIdentifiers() {
            return GetBoolProperty("UpperCaseIdentifiers", false);
        }

        internal void LoadSettingSections() {
            // The sections are applied in this order, so a key set by more than one section is set
            // last by the later one. Each value must be a string or the cast throws.
            if (connectionProperties.ContainsKey("other")) {
                ApplySettingSection((string)connectionProperties.v("other"));
            }
            if (connectionProperties.ContainsKey("applicationsettings")) {
                ApplySettingSection((string)connectionProperties.v("applicationsettings"));
            }
            if (connectionProperties.ContainsKey("profilesettings")) {
                ApplySettingSection((string)connectionProperties.v("profilesettings"));
            }
        }

        internal void ApplySettingSection(string str) {
            // The using block disposes of the enumerator even when SetProperty throws partway
            // through.
            using (ItemEnumerator<ConnectionStringEntry> items = ConnectionHelpers.ParseNameValuePairs(str).GetItemEnumerator()) {
                while (items.MoveNext()) {
                    ConnectionStringEntry item = items.Current;
                    SetProperty(item.p, item.e());
                }
            }
        }

        internal string GetEnvironmentName() {
            return ApplicationName;
        }

        public void LogEnvironmentVariable(string k) {
            string v = ConnectionHelpers.GetEnvironmentVariableOrDefault(k, null, null);
            // Only variables with a non-empty value are logged.
            if (!StringHelper.IsNullOrEmpty(v)) {
                LogMessage(1, LogModule.InfoConnect, MessageFormatter.L("Environment Variable: {0}={1}", new object[] { k, v }));
            }
        }

        public string GetFullConnectionString() {
            // A new builder is made on each call, with fixed option flags 8193.
            DataConnection.ConnectionStringBuilder labelSrc = new DataConnection.ConnectionStringBuilder(this);
            int csFlags1 = 8193;
            labelSrc.SetOptions(csFlags1);
            return labelSrc.Build3();
        }

        public string GetLogConnectionString() {
            return BuildLogConnectionString(null);
        }

        public string BuildLogConnectionString(string connStrGivenBySource) {
            // This setting overrides everything else and returns the fixed text.
            if (this.GetBoolProperty("HideConnectionStringInLog", false)) {
                return "***connection string masked***";
            }
            // Masking defaults to on. The four extra flags raise 8449 to 13617.
            bool maskSensitive = this.GetBoolProperty("MaskSensitiveConnectionProperties", true);
            int csFlags1 = 8449;
            if (maskSensitive) {
                csFlags1 |= 32;
                csFlags1 |= 16;
                csFlags1 |= 1024;
                csFlags1 |= 4096;
            }
            // When the caller supplies a source connection string, the builder is made from it.
            // Otherwise it is made from this connection.
            DataConnection.ConnectionStringBuilder labelSrc = connStrGivenBySource == null ? new DataConnection.ConnectionStringBuilder(this) : new DataConnection.ConnectionStringBuilder(this, connStrGivenBySource);
            labelSrc.SetOptions(csFlags1);
            return labelSrc.Build3();
        }

        public string GetOAuthConnectionString() {
            DataConnection.ConnectionStringBuilder olbLabelSrc = new DataConnection.ConnectionStringBuilder(this);
            int csFlags1 = 2817;
            olbLabelSrc.SetOptions(csFlags1);
            // The keys from ExcludedKeys are left out only when initiateoauth matches "OFF".
            if (StringHelper.IsKeyMatch("OFF", GetConnectionProperty("initiateoauth"))) {
                string[] vSKIPK = SqlNormalization.ConnectionSettings2.ExcludedKeys();
                foreach (string vSKI in vSKIPK) {
                    olbLabelSrc.AddExcludedKey(vSKI);
                }
            }
            return olbLabelSrc.Build3();
        }

        public string GetRootSource() {
            // Delegates to CommandBuilderInstance, which must be set.
            return CommandBuilderInstance.GetAssemblyDatabasePath();
        }

        public TableCollection GetMetadata(string catalogName, string schemaName, string tableName, bool onlyAcceptablePseudoColName) {
            ExecutionFlags o = new ExecutionFlags();
            // Tables are listed before views in the combined collection. Query logging is off and
            // strict mode is on. Any failure is rewrapped with the METADATA source.
            o.EnableStreaming = GetDbOptionBool(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
            o.TrimValues = onlyAcceptablePseudoColName;
            o.LogQueries = false;
            o.StrictMode = true;
            try {
                TableCollection mr = new TableCollection();
                mr.B(this.GetTableInfos(catalogName, schemaName, tableName, o));
                mr.B(this.GetViews2(catalogName, schemaName, tableName, o));
                return mr;
            } catch (Exception e) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.METADATA);
            }
        }

        public object GetDbOption(EvdeFen.Sql.DbOptions option) {
            EvdeFen.Sql.IProviderOptionsExtension iProviderOptionsExt;
            // An options extension takes over completely. Even a null from it is returned, without
            // falling back to the provider's defaults.
            if (extensions != null) {
                iProviderOptionsExt = extensions.OptionsExtension;
                if (iProviderOptionsExt != null) {
                    return iProviderOptionsExt.GetConfig(option);
                }
            }
            return DataProvider.OptionBuilder.GetConfigAsObject(option);
        }

        public string GetDbOptionText(EvdeFen.Sql.DbOptions option) {
            // Returns "" where GetDbOptionString would otherwise return its default.
            return this.GetDbOptionString(option, "");
        }

        public string GetDbOptionString(EvdeFen.Sql.DbOptions option, string defaultValue) {
            object val = this.GetDbOption(option);
            string ret;
            // A string array is joined with "," through Qh. Any other type, such as a boolean,
            // gives defaultValue.
            if (val is string) {
                ret = (string)val;
            } else if (val is string[]) {
                ret = StringHelper.Qh(",", (string[])val, true); 
            } else {
                ret = defaultValue;
            }            
            return ret;
        }

        public string[] GetDbOptionStrings(EvdeFen.Sql.DbOptions option) {
            // A new empty array is made on each call, so callers never share the default.
            return this.GetDbOptionStringsOr(option, new string[0]);
        }

        public string[] GetDbOptionStringsOr(EvdeFen.Sql.DbOptions option, string[] defaultValue) {
            object val = this.GetDbOption(option);
            string[] ret;
            // Only a string array counts. A single string gives defaultValue.
            if (val is string[]) {
                ret = (string[])val;
            } else {
                ret = defaultValue;
            }            
            return ret;
        }

        public bool GetDbOptionFlag(EvdeFen.Sql.DbOptions option) {
            return this.GetDbOptionBool(option, false);
        }

        public bool GetDbOptionBool(EvdeFen.Sql.DbOptions option, bool defaultValue) {
            object val = GetDbOption(option);
            bool ret;
            // Only a boxed Boolean counts. The string "true" gives defaultValue.
            if (val is Boolean) {
                ret = (Boolean)val;
            } else {
                ret = defaultValue;
            }            
            return ret;
        }

        public int GetDbOptionInt(EvdeFen.Sql.DbOptions option, int defaultValue) {
            object val = this.GetDbOption(option);
            int ret;
            // Only a boxed Int32 counts. A long or the string "5" gives defaultValue.
            if (val is Int32) {
                ret = (Int32)val;
            } else {
                ret = defaultValue;
            }            
            return ret;
        }

        public object GetDbOptionValue(EvdeFen.Sql.DbOptions option) {
            return this.GetDbOption(option);
        }

        public object GetDbOptionObject(EvdeFen.Sql.DbOptions option, object defaultValue) {
            object val = this.GetDbOption(option);
            // Unlike the typed readers, any non-null value of any type is returned.
            return val == null ? defaultValue : val;
        }

        public KeyedMap<string, string> GetSchemaCacheMap() {
            // Returns null when no PoolCountersInstance is set.
            return (PoolCountersInstance != null) ? PoolCountersInstance.gY() : null;
        }

        public bool IsKnownOption(string mName) {
            // Uses double-checked locking. The map is filled completely before it is assigned, so
            // other threads see either null or the full set, and it is built only once.
            if (flagCache == null) {
                lock (CacheLock) { 
                    if (flagCache == null) {
                        KeyedMap<string, bool> newOption = new KeyedMap<string, bool>();
                        string[] initializeProps = StringHelper.u(SqlNormalization.ConnectionSettings2.SupportedFeatures(), true, ",", true);
                        if (initializeProps != null) {
                            foreach (string i in initializeProps) {
                                newOption.v(i, true);
                            }
                        }
                        flagCache = newOption;
                    }
                }
            }
            // Checks membership only. Every stored value is true.
            return flagCache.ContainsKey(mName);
        }

        public bool IsOptionListed(string mName) {
            // Lookup goes through QB over the ComparisonOperators list.
            return StringHelper.QB(SqlNormalization.ConnectionSettings2.ComparisonOperators(), mName);
        }

        public DataConnection GetConnection() {
            return this;
        }

        public EvdeFen.Sql.IBatchOperationMgr CreateBatchOperation(EvdeFen.Sql.SqlStatement sqlSingletonStmt) {
            EvdeFen.Sql.IBatchOperationMgr opMgr;
            // LogByFlags is called with the permission for the statement kind before any manager
            // is chosen. Statements of other kinds skip this step.
            if (sqlSingletonStmt is EvdeFen.Sql.SqlInsertStatement) {
                LogByFlags(ConnectionPermissions.p, "INSERT");
            } else if (sqlSingletonStmt is EvdeFen.Sql.SqlUpdateStatement) {
                LogByFlags(ConnectionPermissions.o, "UPDATE");
            } else if (sqlSingletonStmt is EvdeFen.Sql.SqlDeleteStatement) {
                LogByFlags(ConnectionPermissions.D, "DELETE");
            } else if (sqlSingletonStmt is EvdeFen.Sql.SqlUpsertStatement) {
                LogByFlags(ConnectionPermissions.g, "UPSERT");
            }
            // "General" batch mode always uses BatchOperationTracker and ignores the bulk
            // settings.
            if (StringHelper.IsKeyMatch("General", this.GetDbOptionText(EvdeFen.Sql.DbOptions.BatchOperationMode))) {
                opMgr = new BatchOperationTracker(this);
            } else {
                // Bulk mode needs the matching kind. For example, an update with only
                // "BULK_INSERT" listed gets uwE. A null or empty list also gives uwE.
                string[] bulkOps = GetBulkOperationKinds(sqlSingletonStmt);
                bool doBulk = false;
                if (bulkOps != null && bulkOps.Length > 0) {
                    if (sqlSingletonStmt is EvdeFen.Sql.SqlInsertStatement) {
                        if (StringHelper.QB(bulkOps, "BULK_INSERT")) {
                            doBulk = true;
                        }
                    } else if (sqlSingletonStmt is EvdeFen.Sql.SqlUpdateStatement) {
                        if (StringHelper.QB(bulkOps, "BULK_UPDATE")) {
                            doBulk = true;
                        }
                    } else if (sqlSingletonStmt is EvdeFen.Sql.SqlDeleteStatement) {
                        if (StringHelper.QB(bulkOps, "BULK_DELETE")) {
                            doBulk = true;
                        }
                    } else if (sqlSingletonStmt is EvdeFen.Sql.SqlUpsertStatement) {
                        if (StringHelper.QB(bulkOps, "BULK_UPSERT")) {
                            doBulk = true;
                        }                        
                    }
                }
                if (doBulk) {
                    opMgr = new BatchOperationManager(this);
                } else {
                    opMgr = new uwE(this);
                }                
            }
            // Only managers that implement IBatchWriter receive update option flags, for keys 1
            // and 2.
            if (opMgr is IBatchWriter) {
                ((IBatchWriter)opMgr).qa(1, BatchUpdateValidator.GetUpdateOptionFlags(this, 1));
                ((IBatchWriter)opMgr).qa(2, BatchUpdateValidator.GetUpdateOptionFlags(this, 2));
            }
            return opMgr;
        }

        public string[] GetBulkOperationKinds(EvdeFen.Sql.SqlStatement sqlSingletonStmt) {
            string[] bulkOps = null;
            CapabilityProvider srver = GetMetadataExtension();
            // With a metadata extension, a statement that has no table gives null. Without an
            // extension, the list comes from IsKnownOption flags and is never null, though it may
            // be empty.
            if (srver != null) {
                if (sqlSingletonStmt != null && sqlSingletonStmt.GetTable() != null) {
                    EvdeFen.Sql.SqlTable boTbl = sqlSingletonStmt.GetTable();
                    string boCatalog = boTbl.GetCatalog();
                    // An empty catalog or schema is read from the connection property whose name
                    // is given by the CatalogProperty or SchemaProperty option.
                    if (StringHelper.IsNullOrEmpty(boCatalog)) {
                        string catalogPropName = GetDbOptionString(EvdeFen.Sql.DbOptions.CatalogProperty, null);
                        if (!StringHelper.IsNullOrEmpty(catalogPropName)) {
                            boCatalog = GetConnectionProperty(catalogPropName);
                        }
                    }
                    string boSchema = boTbl.GetSchema();
                    if (StringHelper.IsNullOrEmpty(boSchema)) {
                        string schemaPropName = GetDbOptionString(EvdeFen.Sql.DbOptions.SchemaProperty, null);
                        if (!StringHelper.IsNullOrEmpty(schemaPropName)) {
                            boSchema = GetConnectionProperty(schemaPropName);
                        }
                    }
                    // An IMetaProvider also receives the connection and the statement. Other
                    // providers receive only the names.
                    if (srver is IMetaProvider) {
                        bulkOps = ((IMetaProvider)srver).bM(this, sqlSingletonStmt, boCatalog, boSchema, boTbl.GetName());
                    } else {
                        bulkOps = srver.Dk(boCatalog, boSchema, boTbl.GetName());
                    }
                }
            } else {
                ItemCollection<string> _bulkOps = new ItemCollection<string>();
                if (IsKnownOption("bulkinsert")) {
                    _bulkOps.Add("BULK_INSERT");
                }
                if (IsKnownOption("bulkupdate")) {
                    _bulkOps.Add("BULK_UPDATE");
                }
                if (IsKnownOption("bulkdelete")) {
                    _bulkOps.Add("BULK_DELETE");
                }
                if (IsKnownOption("bulkupsert")) {
                    _bulkOps.Add("BULK_UPSERT");
                }
                bulkOps = _bulkOps.ToArray();                
            }
            return bulkOps;
        }

        /// <summary>
        /// Returns the PendingWaitId field.
        /// </summary>
        public uint GetConnectionFlags() { return PendingWaitId; }

        /// <summary>
        /// These three methods only pass their arguments to ConnectionHelpers.
        /// </summary>
        public bool HasFlag(uint opt) {
            return ConnectionHelpers.HasConstraint(this, opt);
        }

        public void SetEnvironmentValue(string key, string value) {
            ConnectionHelpers.RequireConstraints(this, key, value);
        }

        public void LogByFlags(uint det, string detailStr) {
            ConnectionHelpers.RequireConstraint(this, det, detailStr);
        }

        public PseudoColumnSet GetPseudoColumns() {
            // Parsed once from PseudoColumns. If Parse returns null, parsing runs again on the
            // next call.
            if (ContextInstance == null) {
                string v = GetConnectionProperty("PseudoColumns");
                ContextInstance = PseudoColumnSet.Parse(v);
            }
            return ContextInstance;
        }

        public void SetParentConnection(ILogSink progress1) {
            Owner = progress1;
        }

        public void SaveSettings(string table, int num, string event1, bool fatalError) {
            // Does nothing when no parent has been set through SetParentConnection.
            if (Owner != null) {
                Owner.SaveSettings(table, num, event1, fatalError);
            }
        }

        public MetaCache GetPrimaryCache() {
            return DefaultIsolation;
        }

        public MetaCache GetSecondaryCache() {
            return FallbackIsolation;
        }
    }
}
