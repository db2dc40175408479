/*
 * Manages one data-store connection: its name-value settings, opening and closing,
 * credential-token resolution, and catalog, schema, table, column, index and procedure metadata.
 * Open logs its outcome inside a metadata scope, and on failure calls Close2 before rethrowing.
 * Metadata calls either ask the data access layer or, when the store supports neither multiple
 * catalogs/schemas nor is a real database, build one entry from the connection's own catalog and
 * schema names. User-defined view catalogs and schemas are merged into those single entries. Most
 * lookups share the connectionProperties map, and CachingEnabled gates both closing work and which
 * properties can still be changed.
 */
using System;

namespace SqlNormalization {
    public partial class DataConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, ILogSink {
        /// <summary>
        /// Static lock object shared by every instance; it is public, so outside code can take the
        /// same lock.
        /// </summary>
        public static object SyncRoot = new object();
        private static long instanceCounter = 0;
        /// <summary>
        /// Bitwise OR of nine ConnectionPermissions flags, kept as one default mask.
        /// </summary>
        public static uint DefaultFlags = (ConnectionPermissions.M | ConnectionPermissions.p | ConnectionPermissions.o | ConnectionPermissions.g | ConnectionPermissions.D | ConnectionPermissions.S | ConnectionPermissions.W | ConnectionPermissions.r | ConnectionPermissions.N);
        /// <summary>
        /// Starts null and is shared by all instances, guarded separately by CacheLock.
        /// </summary>
        private static KeyedMap<string, bool> flagCache = null;
        private static object CacheLock = new object();
        private static object ProfileLock = new object();
        private static bool isInitialized = false;
        protected internal CacheConnection CommandBuilderInstance;
        protected internal ConnectionSettings2 ChangeNotifier;
        private ProviderHost ProviderHostInstance;
        private EvdeFen.Sql.IDataAccess dataAccess;
        private EvdeFen.Sql.Dialect dialect;
        private EvdeFen.Sql.ILogger logger;
        private string UserName;
        private string Password;
        private CacheSession CacheSessionInstance;
        private BulkRowsTable Session;
        private DataAccessFactory CacheAccessInstance;
        private EvdeFen.Sql.ITransformEvents transformEvents;
        private EvdeFen.Sql.RebuildOptions RebuildOptions;
        private PropertyBag CacheSettingsInstance;
        private uint PendingWaitId;
        private StatementFormulaContext ResultBufferInstance;
        private SqlFunctionResolver ResultSetFactoryInstance;
        private ValueConverter2 TokenStore;
        private ValueConverter2 CredentialStore;
        private ValueConverter2 OAuthStore;
        private IHandlerRegistry TracerInstance;
        private ExtensionSet extensions;
        private ColumnCollection MetaResultInstance;
        private EvdeFen.Sql.ITableTypeExtension tableTypeExtension;
        private EvdeFen.Sql.SourceDataTimeFormats SourceTimeFormats;
        private string CatalogName;
        private string SchemaName;
        private string ServerHost;
        private string CatalogOverride;
        private string SchemaOverride;
        private string ConnectionLabel;
        private string[] SupportedTokenStores;
        /// <summary>
        /// Static, so a factory set through SetTokenStoreFactory applies to every connection in the
        /// process.
        /// </summary>
        private static TokenStoreFactory2 TokenStoreFactory;
        private CredentialStore ProviderOptions;
        /// <summary>
        /// Static handler set through SetFactory; GetFactory hands it out only while this
        /// instance's IsLoaded is true.
        /// </summary>
        private static RefreshHandler DefaultFactory;
        private bool IsLoaded;
        private AtomicCounter StatementCacheInstance;
        private CacheStore ColumnCacheInstance;
        private DataAccessCache OptionsInstance;
        private PseudoColumnSet ContextInstance;
        private ILogSink Owner;
        private CertificateHandler PoolInstance;
        private ConnectionContext2 EventSinkInstance;
        /// <summary>
        /// Static and readonly, so one map of factory arrays keyed by string serves all instances.
        /// </summary>
        private static readonly KeyedMap<string, IFactory[]> TypeCache = new KeyedMap<string, IFactory[]>();

        /// <summary>
        /// Chains to the named constructor with a null name, so every field set there is also set
        /// here.
        /// </summary>
        public DataConnection() : this((string)null) {
        }

        public int CommandTimeout = -1;
        /// <summary>
        /// Connection properties (name-value pairs).
        /// </summary>
        protected internal KeyedMap<string, object> connectionProperties = new KeyedMap<string, object>();
        protected internal ProviderOptions ConnectionSettings = new ProviderOptions();
        /// <summary>
        /// Each instance gets its own generated identifier at construction time.
        /// </summary>
        private string ApplicationName = IdGenerator.GenerateId();
        private string QueryIdPrefix = "Q-Id";
        private string UserConnection = null;
        private bool CachingEnabled = false;
        private LogOptions MetadataCacheInstance = null;
        private IPrinter SchemaCacheInstance = null;
        private IKeyLister TableCacheInstance = null;
        private IConnectionInfo PoolCountersInstance = null;
        private bool IsDisposed = false;
        internal MetaCache DefaultIsolation = MetaCache.l;
        internal MetaCache FallbackIsolation = MetaCache.F;
        private bool IsMetadataLoaded = false;
        /// <summary>
        /// Matches one or more consecutive whitespace characters.
        /// </summary>
        private System.Text.RegularExpressions.Regex WhitespaceRegex = new System.Text.RegularExpressions.Regex("\\s+");

        /// <summary>
        /// Initializes a new connection with the given name.
        /// </summary>
        public DataConnection(string name) {
            // Holds this instance's unique id, returned by GetRawProperty and GetPropertyValue for
            // the "_userconnection" name, which never needs to be stored in connectionProperties.
            UserConnection = NextUniqueId();
            CommandBuilderInstance = new CacheConnection(this);
            ResultSetFactoryInstance = new SqlFunctionResolver((ConnectionBase)this);
            ResultBufferInstance = null;
            ConnectionSettings.SetName(name);
            ChangeNotifier = new ConnectionSettings2();
            // uint.MaxValue is the starting value of the pending wait id.
            PendingWaitId = uint.MaxValue;
            ContextInstance = null;
            // Starts with the default logger; Close2 later puts the default logger back in place.
            logger = DefaultLogger.m();
            StatementCacheInstance = new AtomicCounter();
        }

        /// <summary>
        /// Retrieves the catalog name for this connection.
        /// </summary>
        public string GetCatalogName() {
            // A non-null override wins even when it is an empty string; only null falls through to
            // the computed name.
            if (CatalogOverride != null) {
                return CatalogOverride;
            }
            // The CachingEnabled state is passed along, so the computed catalog name can depend on
            // whether caching is active.
            return GetCatalogName3(CachingEnabled);
        }

        /// <summary>
        /// Retrieves the schema name for this connection.
        /// </summary>
        public string GetSchemaName() {
            if (SchemaOverride != null) {
                return SchemaOverride;
            }
            return GetSchemaName3(CachingEnabled);
        }

        public bool IsCachingActive() {
            return CachingEnabled;
        }

        /// <summary>
        /// Removes the connection properties whose names start with the given prefix, or all of them when the prefix is empty.
        /// </summary>
        protected internal void RemoveMatchingProperties(string prefix) {
            // Walks the key holder of connectionProperties and removes matches from the same map
            // as it goes.
            IValueHolder keys = connectionProperties.f();
            while (keys.pr()) {
                string key = (string)keys.pE();
                // A null or empty prefix removes every key, and the match is the
                // culture-sensitive, case-sensitive String.StartsWith. For example, prefix "cache"
                // removes "cachedriver" but not "CacheDriver". ListPropertyNames matches through
                // StringHelper.StartsWithPrefix instead.
                if (StringHelper.IsNullOrEmpty(prefix) || key.StartsWith(prefix)) {
                    connectionProperties.u(key);
                }
            }
        }

        /// <summary>
        /// Opens the connection to the data store.
        /// </summary>
        public virtual void Open() {
            // The using block disposes the ".connect" scope on both the success and failure paths,
            // after which LogAuthSettings and the optional verification run outside it.
            using (MetadataScope span = MetadataScopeFactory.v.m(ProductInfo.S + ".connect")) {
                span.c();
                string edition = "";
                // Adds " Edition: [name]." to both the success and failure log lines only when the
                // connection was given a name.
                if (!StringHelper.IsNullOrEmpty(ConnectionSettings.GetName())) {
                    edition = " " + MessageFormatter.L("Edition: [{0}].", new object[] { ConnectionSettings.GetName() });
                }

                try {
                    // All real opening work happens here, using the settings object returned by
                    // GetSettings().L().
                    InitializeConnection(GetSettings().L());
                } catch (Exception ex) {
                    // The failure path writes its diagnostics first: version, the logging form of
                    // the connection string and two environment variables. Only then does it tear
                    // down.
                    LogMessage(0, LogModule.InfoConnect, "Failed to open {0} connection. Version: [{1}].{2}", new object[] { "PowerBIXMLA", "25.0.9539.0", edition });
                    LogMessage(0, LogModule.InfoConnect, "Connection String: {0}", new object[] { GetLogConnectionString() });
                    LogEnvironmentVariable("EVDEFEN_LOG_FILE");
                    LogEnvironmentVariable("EVDEFEN_LOG_VERBOSITY");
                    // Closes before rethrowing, so a failed Open does not leave resources held.
                    // The original exception is then wrapped with the CORE error source.
                    Close2();
                    throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.CORE);
                }

                // The success message is formatted with MessageFormatter first and then passed
                // with an empty argument array, so LogMessage receives a finished string.
                LogMessage(1, LogModule.InfoConnect, MessageFormatter.L("Opened {0} connection. Version: {1}. Git: {2}.", new object[] { "PowerBIXMLA", "25.0.9539.0", "5a45a13b73d08eb97750a8acd12daf1e77ccd44b" }) + edition, new object[0]);
                LogMessage(1, LogModule.InfoConnect, MessageFormatter.L("Connection String: {0}", new object[] { GetLogConnectionString() }), new object[0]);
                LogEnvironmentVariable("EVDEFEN_LOG_FILE");
                LogEnvironmentVariable("EVDEFEN_LOG_VERBOSITY");
                // Logs each string returned by StringHelper.d(3) as its own info line.
                string[] lines = StringHelper.d(3);
                for (int i = 0; i < lines.Length; i++) {
                    LogMessage(1, LogModule.InfoConnect, lines[i], new object[0]);
                }
            }
            // Runs after the scope is disposed, so authentication settings are logged outside the
            // ".connect" span.
            LogAuthSettings();
            // When ConnectOnOpen is true, a test round trip runs now, so bad credentials or
            // addresses fail Open itself instead of the first query. An unparseable value counts
            // as false (see GetBoolProperty).
            if (GetBoolProperty("ConnectOnOpen", false)) {
                VerifyConnection();
            }
        }

        /// <summary>
        /// Closes the active connection and releases its resources.
        /// </summary>
        public virtual void Close2() {
            using (MetadataScope span = MetadataScopeFactory.v.m(ProductInfo.S + ".disconnect")) {
                try {
                    // Disconnect and ReleaseResources run only while CachingEnabled is true;
                    // otherwise Close2 just logs and resets the logger.
                    if (CachingEnabled) {
                        Disconnect();
                        ReleaseResources();
                    }
                } catch (Exception ex) {
                    LogMessage(1, LogModule.InfoConnect, "Failed to close {0} connection. {1}", new object[] { "PowerBIXMLA", StringHelper.GetMessage(ex) });
                    throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.CORE);
                }

                LogMessage(1, LogModule.InfoConnect, MessageFormatter.L("Closed {0} connection", new object[] { "PowerBIXMLA" }), new object[0]);
                // A logger bound to the connection is given its bD() call before being replaced by
                // the default logger. This means messages logged after closing still have a sink.
                if (logger != null) {
                    if (logger is ConnectionBoundCollection) {
                        ((ConnectionBoundCollection)logger).bD();
                    }
                    logger = DefaultLogger.m();
                }
            }
        }

        /// <summary>
        /// Tests the connection to the data store.
        /// </summary>
        public virtual void VerifyConnection() {
            // Uses a data access with logging attached; a failed test is logged at level 2 and
            // rethrown with the CORE error source.
            EvdeFen.Sql.IDataAccess access = CreateLoggedDataAccess();
            try {
                access.TestConnection();
            } catch (Exception ex) {
                logger.Log(2, LogModule.InfoGeneral, ex);
                throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.CORE);
            }
        }

        /// <summary>
        /// Resets the first retrying data access in the chain.
        /// </summary>
        public void ReleaseCustomTokens() {
            // Follows the GetNext chain from GetDataAccess2 and stops after calling u() on the
            // first RetryingDataAccess found. Any exception during the walk is wrapped with the
            // CORE error source.
            EvdeFen.Sql.IDataAccess access = GetDataAccess2();
            try {
                while (access.GetNext() != null) {
                    if (access is RetryingDataAccess) {
                        ((RetryingDataAccess)access).u();
                        break;
                    }
                    access = access.GetNext();
                }
            } catch (Exception ex) {
                throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.CORE);
            }
        }

        private bool IsExternalToken(string value) {
            return !StringHelper.IsNullOrEmpty(value) && StringHelper.StartsWithPrefix(value, "externalToken://", true);
        }

        private string ResolveExternalToken() {
            string sourceName = null;
            string token = null;
            // The custom token store list is a flat array of pairs, with the property name at each
            // odd index. For example, {"s1","PropA","s2","PropB"} checks PropA and PropB.
            string[] stores = GetDbOptionStrings(EvdeFen.Sql.DbOptions.CustomTokenStores);
            if (stores != null) {
                // Custom store values are read with GetStringProperty (stored settings only),
                // while the two fixed locations below use GetConnectionProperty.
                for (int i = 0; i < stores.Length; i += 2) {
                    string propertyName = stores[i + 1];
                    string value = GetStringProperty(propertyName);
                    if (IsExternalToken(value)) {
                        if (StringHelper.IsNullOrEmpty(token)) {
                            sourceName = propertyName;
                            token = value;
                        } else if (!token.Equals(value)) {
                            throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.OAUTH, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "externalToken:// properties '{0}' and '{1}' have different values", new object[] { sourceName, propertyName });
                        }
                    }
                }
            }
            // credentialslocation and then OAuthSettingsLocation go through the same first-wins,
            // must-match rule as the custom stores.
            string credentials = GetConnectionProperty("credentialslocation");
            if (IsExternalToken(credentials)) {
                if (StringHelper.IsNullOrEmpty(token)) {
                    sourceName = "credentialslocation";
                    token = credentials;
                } else if (!token.Equals(credentials)) {
                    throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.OAUTH, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "externalToken:// properties '{0}' and '{1}' have different values", new object[] { sourceName, "credentialslocation" });
                }
            }
            string oauth = GetConnectionProperty("OAuthSettingsLocation");
            if (IsExternalToken(oauth)) {
                if (StringHelper.IsNullOrEmpty(token)) {
                    sourceName = "OAuthSettingsLocation";
                    token = oauth;
                } else if (!token.Equals(oauth)) {
                    throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.OAUTH, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "externalToken:// properties '{0}' and '{1}' have different values", new object[] { sourceName, "OAuthSettingsLocation" });
                }
            }
            return StringHelper.NullToEmpty(token, "");
        }

        private CredentialStore BuildTokenStore() {
            KeyedMap<string, string> locations = new KeyedMap<string, string>();
            // Same pair layout as in ResolveExternalToken. The even entry is the key in the map,
            // and the connection property named by the odd entry supplies the location.
            string[] stores = GetDbOptionStrings(EvdeFen.Sql.DbOptions.CustomTokenStores);
            if (stores != null) {
                // Pairs whose property is unset or empty are left out of the map entirely.
                for (int i = 0; i < stores.Length; i += 2) {
                    string value = GetConnectionProperty(stores[i + 1]);
                    if (!StringHelper.IsNullOrEmpty(value)) {
                        locations.v(stores[i], value);
                    }
                }
            }
            // The two fixed locations are added under the keys "credentials" and "oauth", after
            // the custom stores.
            string credentials = GetConnectionProperty("credentialslocation");
            if (!StringHelper.IsNullOrEmpty(credentials)) {
                locations.v("credentials", credentials);
            }
            string oauth = GetConnectionProperty("OAuthSettingsLocation");
            if (!StringHelper.IsNullOrEmpty(oauth)) {
                locations.v("oauth", oauth);
            }
            // The map of store keys to locations is handed, together with this connection, to a
            // new uny.
            return new uny(this, locations);
        }

        /// <summary>
        /// Returns the token store set for this connection.
        /// </summary>
        public CredentialStore GetProviderOptions() {
            return ProviderOptions;
        }

        public IParameterMapper GetFactory() {
            // Returns the shared static handler only once this connection is loaded; before that
            // it returns null.
            return IsLoaded ? DefaultFactory : null;
        }

        public static void SetTokenStoreFactory(TokenStoreFactory2 factory) {
            TokenStoreFactory = factory;
        }

        public static void SetFactory(RefreshHandler handler) {
            DefaultFactory = handler;
        }

        /// <summary>
        /// Lists the installed providers of the default kind.
        /// </summary>
        public static ItemCollection<ValidationContext> CreateProfileList() {
            // An empty default provider gives an empty list without calling LoadProfiles.
            string provider = ProviderRegistry.GetDefaultProvider();
            if (StringHelper.IsNullOrEmpty(provider)) {
                return new ItemCollection<ValidationContext>();
            }
            return LoadProfiles(provider);
        }

        /// <summary>
        /// Lists the installed providers matching a keyword.
        /// </summary>
        public static ItemCollection<ValidationContext> LoadProfiles(string keyword) {
            // A null or empty keyword is replaced with "ado" before the provider lookup.
            if (StringHelper.IsNullOrEmpty(keyword)) {
                keyword = "ado";
            }
            ItemCollection<ValidationContext> profiles = new ItemCollection<ValidationContext>();
            // When no provider matches, the empty list is returned.
            ProviderInfo info = global::SqlNormalization.ConnectionSettings2.FindProvider(keyword);
            if (info == null) {
                return profiles;
            }
            // Each info.v() call advances to the next provider row, and info.c(n) reads column n
            // of that row.
            while (info.v()) {
                string flagValue = info.c(6);
                string sizeValue = info.c(11);
                string maxValue = info.c(10);
                string enabledValue = info.c(8);
                // Rows whose enabled column does not parse as true (default false) are skipped
                // before any other column is used.
                if (!StringHelper.QD(enabledValue, false)) {
                    continue;
                }
                bool flag = false;
                // A failed flag parse is swallowed and leaves flag false.
                if (!StringHelper.IsNullOrEmpty(flagValue)) {
                    try {
                        flag = StringHelper.Qc(flagValue, false);
                    } catch (Exception) {
                    }
                }
                // size keeps 255 when its column is empty or parsing throws.
                int size = 255;
                if (!StringHelper.IsNullOrEmpty(sizeValue)) {
                    try {
                        size = StringHelper.ParseInt(sizeValue, 255);
                    } catch (Exception) {
                    }
                }
                // max starts at 65535 and keeps it when its column is empty or parsing throws.
                int max = 65535;
                if (!StringHelper.IsNullOrEmpty(maxValue)) {
                    try {
                        max = StringHelper.ParseInt(maxValue, 255);
                    } catch (Exception) {
                    }
                }
                // The constructor arguments take columns in the order 0, 7, 1, 2, 3, 5, 4, 15, 16,
                // 17, followed by the three parsed values.
                profiles.Add(new ValidationContext(info.c(0), info.c(7), info.c(1), info.c(2), info.c(3), info.c(5), info.c(4), info.c(15), info.c(16), info.c(17), flag, size, max));
            }
            return profiles;
        }

        /// <summary>
        /// Returns the installed providers matching a keyword, sorted.
        /// </summary>
        public static ValidationContext[] GetProfileArray(string keyword) {
            ItemCollection<ValidationContext> profiles = LoadProfiles(keyword);
            if (profiles == null || profiles.GetCount() == 0) {
                return new ValidationContext[0];
            }
            // Sorts in place with the ValidationContext.v comparison before copying out the array.
            profiles.SortWith(new System.Comparison<ValidationContext>(ValidationContext.v));
            return profiles.ToArrayOf(typeof(ValidationContext));
        }

        /// <summary>
        /// Retrieves the list of available catalogs.
        /// </summary>
        public EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
            EvdeFen.Sql.CatalogInfo[] catalogs;
            // Catalogs come from the data access layer when the store supports multiple catalogs
            // or the settings mark it as a real database. Otherwise one catalog is built locally.
            if (GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false) || ConnectionSettings.IsRealDb()) {
                catalogs = GetDataAccess().GetCatalogs();
                if (StringHelper.IsNullOrEmpty(ChangeNotifier.BrowsableCatalogs)) {
                    return catalogs;
                }
                // BrowsableCatalogs is a comma-separated list, and a catalog is kept when
                // StringHelper.IsKeyMatch accepts it against one of the listed names.
                string[] browsable = StringHelper.SplitList(ChangeNotifier.BrowsableCatalogs, ",");
                CatalogCollection filtered = new CatalogCollection();
                // Each catalog is tested against every browsable name, and filtered.n is called
                // for every match.
                foreach (EvdeFen.Sql.CatalogInfo catalog in catalogs) {
                    foreach (string name in browsable) {
                        if (StringHelper.IsKeyMatch(name, catalog.GetCatalogName())) {
                            filtered.n(catalog);
                        }
                    }
                }
                return filtered.v();
            }

            // Loads the settings this connection holds into ChangeNotifier before reading
            // ReturnCatalog, UpperCaseIdentifiers and the other flags below.
            ChangeNotifier.Load(this);
            // With ReturnCatalog false, no catalogs are listed at all, not even user-defined ones.
            if (!ChangeNotifier.ReturnCatalog) {
                return new EvdeFen.Sql.CatalogInfo[0];
            }
            // The single local catalog takes its name from GetCatalogName, so a CatalogOverride
            // shows up here.
            catalogs = new EvdeFen.Sql.CatalogInfo[] { new EvdeFen.Sql.CatalogInfo(GetCatalogName(), null) };
            EvdeFen.Sql.CatalogInfo[] userCatalogs = null;
            // User-defined views are only looked at for non-real databases with a configured views
            // path.
            if (!ConnectionSettings.IsRealDb() && !StringHelper.IsNullOrEmpty(GetUserDefinedViewsPath())) {
                UserViewProxy proxy = new UserViewProxy(this, null);
                // An object stored under UserDefinedViewsStore is registered through reflection
                // before the JSON provider, which is always registered when a path exists.
                if (GetPropertyValue("UserDefinedViewsStore") != null) {
                    object store = GetPropertyValue("UserDefinedViewsStore");
                    proxy.RegisterHandler(new ReflectiveViewProvider(this, store));
                }
                proxy.RegisterHandler(JsonViewProvider.GetInstance(this, GetUserDefinedViewsPath()));
                if (proxy.HasActiveHandler()) {
                    userCatalogs = proxy.BuildCatalogs();
                }
            }
            if (userCatalogs == null) {
                return catalogs;
            }
            // Merges by catalog name, keeping the local catalog first. For example, local "Main"
            // plus user catalogs "Main" and "Extra" gives "Main", "Extra".
            CatalogCollection merged = new CatalogCollection(catalogs);
            foreach (EvdeFen.Sql.CatalogInfo catalog in userCatalogs) {
                if (merged.IndexOfName(catalog.GetCatalogName()) == -1) {
                    merged.n(catalog);
                }
            }
            return merged.v();
        }

        /// <summary>
        /// Retrieves the list of available schemas within the specified catalog.
        /// </summary>
        public EvdeFen.Sql.SchemaInfo[] GetSchemas(string a) {
            return GetSchemas(a, false);
        }

        /// <summary>
        /// Retrieves the list of available schemas within the specified catalog.
        /// </summary>
        public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalogName, bool includeHidden) {
            string catalog = catalogName;
            // Without metadata query filter support, a null or empty catalog argument falls back
            // to the connection's catalog name.
            if (!GetDbOptionFlag(EvdeFen.Sql.DbOptions.SupportMetaQueryFilter)) {
                if (StringHelper.IsNullOrEmpty(catalog) && !StringHelper.IsNullOrEmpty(GetCatalogName())) {
                    catalog = GetCatalogName();
                }
            }

            EvdeFen.Sql.SchemaInfo[] schemas;
            if (GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false) || ConnectionSettings.IsRealDb()) {
                // With BrowsableCatalogs set, schemas are fetched catalog by catalog from
                // ReadCatalogs and concatenated, instead of in one call.
                if (!StringHelper.IsNullOrEmpty(ChangeNotifier.BrowsableCatalogs)) {
                    SchemaCollection all = new SchemaCollection();
                    foreach (EvdeFen.Sql.CatalogInfo catalogInfo in ReadCatalogs(catalog, includeHidden)) {
                        all.B(GetDataAccess().GetSchemas(catalogInfo.GetCatalogName()));
                    }
                    schemas = all.H();
                } else {
                    schemas = GetDataAccess().GetSchemas(catalog);
                }
                // BrowsableSchemas filters the same way as BrowsableCatalogs, matching on schema
                // name only.
                if (StringHelper.IsNullOrEmpty(ChangeNotifier.BrowsableSchemas)) {
                    return schemas;
                }
                string[] browsable = StringHelper.SplitList(ChangeNotifier.BrowsableSchemas, ",");
                SchemaCollection filtered = new SchemaCollection();
                foreach (EvdeFen.Sql.SchemaInfo schemaInfo in schemas) {
                    foreach (string name in browsable) {
                        if (StringHelper.IsKeyMatch(name, schemaInfo.GetSchemaName())) {
                            filtered.n(schemaInfo);
                        }
                    }
                }
                return filtered.H();
            }

            // For the local path, ChangeNotifier is loaded before its flags are read, as in
            // GetCatalogs.
            ChangeNotifier.Load(this);
            string schema = GetSchemaName();
            // When UpperCaseIdentifiers is set, the schema name is passed through StringHelper.fc
            // before use.
            schema = ChangeNotifier.UpperCaseIdentifiers ? StringHelper.fc(schema) : schema;
            // One synthetic schema entry is built, with its catalog and schema parts set to null
            // when ReturnCatalog or ReturnSchema is off.
            schemas = new EvdeFen.Sql.SchemaInfo[] { new EvdeFen.Sql.SchemaInfo(ChangeNotifier.ReturnCatalog ? catalog : null, ChangeNotifier.ReturnSchema ? schema : null, null) };
            EvdeFen.Sql.SchemaInfo[] userSchemas = null;
            if (!ConnectionSettings.IsRealDb() && !StringHelper.IsNullOrEmpty(GetUserDefinedViewsPath())) {
                UserViewProxy proxy = new UserViewProxy(this, null);
                if (GetPropertyValue("UserDefinedViewsStore") != null) {
                    object store = GetPropertyValue("UserDefinedViewsStore");
                    proxy.RegisterHandler(new ReflectiveViewProvider(this, store));
                }
                proxy.RegisterHandler(JsonViewProvider.GetInstance(this, GetUserDefinedViewsPath()));
                if (proxy.HasActiveHandler()) {
                    userSchemas = proxy.BuildSchemas();
                }
            }
            if (userSchemas == null) {
                return schemas;
            }
            // User schemas are added only when no existing entry has the same catalog and schema
            // pair.
            SchemaCollection merged = new SchemaCollection(schemas);
            foreach (EvdeFen.Sql.SchemaInfo schemaInfo in userSchemas) {
                if (merged.IndexOfSchema(schemaInfo.GetCatalogName(), schemaInfo.GetSchemaName()) == -1) {
                    merged.n(schemaInfo);
                }
            }
            return merged.H();
        }

        /// <summary>
        /// Retrieves the list of available tables.
        /// </summary>
        public virtual EvdeFen.Sql.TableInfo[] GetTables(string catalogPattern, string schemaPattern, string tablePattern) {
            // Tables and views share GetTables2 and identical flags; they differ only in passing
            // GetTableTypes or GetViewTypes.
            ExecutionFlags a = new ExecutionFlags();
            a.EnableStreaming = false;
            a.TrimValues = true;
            a.LogQueries = false;
            a.ReadOnly = false;
            EvdeFen.Sql.ITableTypeExtension s = GetTableTypeExtension();
            return GetTables2(catalogPattern, schemaPattern, tablePattern, s.GetTableTypes(), a);
        }

        /// <summary>
        /// Retrieves the list of available views.
        /// </summary>
        public virtual EvdeFen.Sql.TableInfo[] GetViews(string catalogPattern, string schemaPattern, string tablePattern) {
            ExecutionFlags a = new ExecutionFlags();
            a.EnableStreaming = false;
            a.TrimValues = true;
            a.LogQueries = false;
            a.ReadOnly = false;
            EvdeFen.Sql.ITableTypeExtension s = GetTableTypeExtension();
            return GetTables2(catalogPattern, schemaPattern, tablePattern, s.GetViewTypes(), a);
        }

        /// <summary>
        /// Retrieves the list of available tables and views of any type.
        /// </summary>
        public virtual EvdeFen.Sql.TableInfo[] GetTablesWithoutTypes(string a, string s, string ac) {
            // Passes null for the type list and sets TrimValues false, unlike GetTables and
            // GetViews.
            ExecutionFlags ae = new ExecutionFlags();
            ae.EnableStreaming = false;
            ae.TrimValues = false;
            ae.LogQueries = false;
            ae.ReadOnly = false;
            return GetTables2(a, s, ac, null, ae);
        }

        /// <summary>
        /// Retrieves the columns of the matching tables and views.
        /// </summary>
        public virtual EvdeFen.Sql.ColumnInfo[] GetColumns(string catalogPattern, string schemaPattern, string tablePattern) {
            // These fixed flags differ from GetColumnSetFiltered, which sets UseCache true and
            // ValidateInput false.
            ConnectionFlags a = new ConnectionFlags();
            a.UseCache = false;
            a.ValidateInput = true;
            a.TrackChanges = true;
            a.AllowRetry = false;
            return GetColumns2(catalogPattern, schemaPattern, tablePattern, a);
        }

        /// <summary>
        /// Retrieves the indexes of the matching tables and views.
        /// </summary>
        public virtual EvdeFen.Sql.IndexInfo[] GetIndexes2(string catalogPattern, string schemaPattern, string tablePattern) {
            ExtendedTableFlags a = new ExtendedTableFlags();
            a.IsOpen = false;
            a.IsClosed = false;
            a.IsPending = false;
            a.IsBusy = false;
            return ReadIndexes(catalogPattern, schemaPattern, tablePattern, a);
        }

        /// <summary>
        /// Retrieves the primary key columns of the matching tables.
        /// </summary>
        public virtual EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalogPattern, string schemaPattern, string tablePattern) {
            SelectFlags a = new SelectFlags();
            // Passes a SelectFlags with every field at its default value.
            return GetPrimaryKeys(catalogPattern, schemaPattern, tablePattern, a);
        }

        /// <summary>
        /// Lists the stored procedures.
        /// </summary>
        public virtual EvdeFen.Sql.SpInfo[] GetProcedures(string catalogPattern, string schemaPattern, string spNamePattern) {
            JoinFlags a = new JoinFlags();
            a.IncludeNulls = false;
            a.IncludeCount = true;
            a.UseIndex = false;
            a.IsOrdered = false;
            return GetProcedures3(catalogPattern, schemaPattern, spNamePattern, a);
        }

        /// <summary>
        /// Retrieves the parameters and result columns of the matching stored procedures.
        /// </summary>
        public virtual EvdeFen.Sql.SpParameterInfo[] GetProcedureColumns(string catalogPattern, string schemaPattern, string spNamePattern) {
            // GetProcedureColumns and GetProcedureParameters differ only in IsPrimary, which is
            // true here and false there.
            GroupFlags a = new GroupFlags();
            a.IsNullable = false;
            a.IsUnique = true;
            a.IsPrimary = true;
            a.IsComputed = false;
            return ReadProcedureParameters(catalogPattern, schemaPattern, spNamePattern, a);
        }

        /// <summary>
        /// Retrieves the parameters of the matching stored procedures.
        /// </summary>
        public virtual EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalogPattern, string schemaPattern, string spNamePattern) {
            GroupFlags a = new GroupFlags();
            a.IsNullable = false;
            a.IsUnique = true;
            a.IsPrimary = false;
            a.IsComputed = false;
            return ReadProcedureParameters(catalogPattern, schemaPattern, spNamePattern, a);
        }

        /// <summary>
        /// Reads through ReadProcedures with ColumnFlags, a separate path from GetProcedures and
        /// its JoinFlags.
        /// </summary>
        public virtual EvdeFen.Sql.SpInfo[] GetProcedureInfos(string catalogPattern, string schemaPattern, string moduleNamePattern) {
            ColumnFlags a = new ColumnFlags();
            a.IsVisible = false;
            a.IsEditable = true;
            a.IsHidden = false;
            return ReadProcedures(catalogPattern, schemaPattern, moduleNamePattern, a);
        }

        /// <summary>
        /// Reads through ReadFunctionParameters rather than ReadProcedureParameters.
        /// </summary>
        public virtual EvdeFen.Sql.SpParameterInfo[] GetProcedureParameterInfos(string catalogPattern, string schemaPattern, string moduleNamePattern) {
            TableFlags a = new TableFlags();
            a.IsActive = false;
            a.IsEnabled = true;
            a.IsDeleted = false;
            return ReadFunctionParameters(catalogPattern, schemaPattern, moduleNamePattern, a);
        }

        /// <summary>
        /// Gets the matching tables.
        /// </summary>
        public TableCollection GetParameterSet(string a, string s, string ac) {
            return GetTableSet(a, s, ac, false);
        }

        /// <summary>
        /// Gets the matching tables, with the option to ignore hidden tables.
        /// </summary>
        public TableCollection GetTableSet(string a, string s, string ac, bool ae) {
            ExecutionFlags af = new ExecutionFlags();
            // Two flags come from this connection's options, but SortTables is read from
            // DataProvider.OptionBuilder's configuration, with both defaulting to true.
            af.EnableStreaming = GetDbOptionBool(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
            af.TrimValues = ae;
            af.LogQueries = DataProvider.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);
            try {
                EvdeFen.Sql.ITableTypeExtension ak = GetTableTypeExtension();
                return new TableCollection(GetTables2(a, s, ac, ak.GetTableTypes(), af));
            } catch (Exception al) {
                throw DriverErrors.ToOmExceptionFromSource(al, EvdeFen.Sql.ErrorSource.METADATA);
            }
        }

        /// <summary>
        /// Gets the matching views.
        /// </summary>
        public TableCollection GetViewSetOrdered(string a, string s, string ac) {
            return GetViewSet(a, s, ac, false);
        }

        /// <summary>
        /// Gets the matching views, with the option to ignore hidden views.
        /// </summary>
        public TableCollection GetViewSet(string a, string s, string ac, bool ae) {
            ExecutionFlags af = new ExecutionFlags();
            af.EnableStreaming = GetDbOptionBool(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
            af.TrimValues = ae;
            af.LogQueries = DataProvider.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true);
            try {
                EvdeFen.Sql.ITableTypeExtension ak = GetTableTypeExtension();
                return new TableCollection(GetTables2(a, s, ac, ak.GetViewTypes(), af));
            } catch (Exception al) {
                throw DriverErrors.ToOmExceptionFromSource(al, EvdeFen.Sql.ErrorSource.METADATA);
            }
        }

        /// <summary>
        /// The false argument goes to GetProcedures2, mirroring the "hidden" switch of the table
        /// and view sets.
        /// </summary>
        public ProcedureCollection GetColumnSet(string a, string s, string ac) {
            return GetProcedures2(a, s, ac, false);
        }

        /// <summary>
        /// Gets the parameters and result columns of the matching stored procedures.
        /// </summary>
        public ProcedureParameterCollection GetParameterSetWithDefaults(string a, string s, string ac) {
            // Sets IsNullable true and IsUnique false, unlike GetProcedureColumns, and includes
            // result columns via IsPrimary true.
            GroupFlags ae = new GroupFlags();
            ae.IsNullable = true;
            ae.IsUnique = false;
            ae.IsPrimary = true;
            try {
                return new ProcedureParameterCollection(ReadProcedureParameters(a, s, ac, ae));
            } catch (Exception af) {
                throw DriverErrors.ToOmExceptionFromSource(af, EvdeFen.Sql.ErrorSource.METADATA);
            }
        }

        /// <summary>
        /// Gets the parameters of the matching stored procedures.
        /// </summary>
        public ProcedureParameterCollection GetParameterSetPlain(string a, string s, string ac) {
            // Identical to GetParameterSetWithDefaults except that IsPrimary is false.
            GroupFlags ae = new GroupFlags();
            ae.IsNullable = true;
            ae.IsUnique = false;
            ae.IsPrimary = false;
            try {
                return new ProcedureParameterCollection(ReadProcedureParameters(a, s, ac, ae));
            } catch (Exception af) {
                throw DriverErrors.ToOmExceptionFromSource(af, EvdeFen.Sql.ErrorSource.METADATA);
            }
        }

        public ColumnCollection GetProcedureSet(string a, string s, string ac) {
            return GetColumnSetFiltered(a, s, ac, true);
        }

        /// <summary>
        /// Gets the columns of the matching tables.
        /// </summary>
        public ColumnCollection GetColumnSetFiltered(string a, string s, string ac, bool ae) {
            // A non-null table pattern is passed through ColumnFactory.n before the lookup; null
            // stays null.
            ac = ac != null ? ColumnFactory.n(ac) : ac;
            ConnectionFlags af = new ConnectionFlags();
            af.UseCache = true;
            af.ValidateInput = false;
            af.TrackChanges = ae;
            try {
                return new ColumnCollection(GetColumns2(a, s, ac, af));
            } catch (Exception ak) {
                throw DriverErrors.ToOmExceptionFromSource(ak, EvdeFen.Sql.ErrorSource.METADATA);
            }
        }

        public BulkRowsTable GetSessionConnection() {
            // With no stored Session, each call returns a new BulkRowsTable that is not saved, so
            // two calls give two different objects.
            if (Session == null) {
                return new BulkRowsTable(this);
            }
            return Session;
        }

        /// <summary>
        /// Returns a data access to the cache database.
        /// </summary>
        public EvdeFen.Sql.IRealDbDataAccess CreateCacheAccess(bool createNew) {
            // The factory is created once per connection and reused, so cached data accesses live
            // as long as this object.
            if (CacheAccessInstance == null) {
                CacheAccessInstance = new DataAccessFactory(this);
            }
            // Both the cache provider and the cache connection string must be non-empty, or a
            // CORE_CONNECTION_CONFIG error is thrown before any settings are built.
            string provider = GetLinkedCache().GetCacheProvider();
            if (StringHelper.IsNullOrEmpty(provider)) {
                throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.CORE, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "No driver for the cache database was configured. Set this with the CacheDriver property.", new object[0]);
            }
            string cacheConnection = GetLinkedCache().GetCacheConnectionString();
            if (StringHelper.IsNullOrEmpty(cacheConnection)) {
                throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.CORE, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "The connection string to the cache was not configured. Set this with the CacheConnection property.", new object[0]);
            }
            // Collects the settings for the cache data access from the server info, selected
            // connection properties and this connection's id.
            PropertyBag settings = new PropertyBag();
            QueryOptions options = GetServerInfo();
            // string.Concat turns each value into text; for instance, a bool becomes "True" or
            // "False".
            SetOrRemoveEntry(settings, "storegmtdatetime", string.Concat(options.cun));
            SetOrRemoveEntry(settings, "datetimestringformat", GetConnectionProperty("DateTimeStringFormat"));
            SetOrRemoveEntry(settings, "booleanasbit", GetConnectionProperty("BooleanAsBit"));
            SetOrRemoveEntry(settings, "ignoretypeerrors", GetConnectionProperty("ignoretypeerrors"));
            SetOrRemoveEntry(settings, "verbosity", GetConnectionProperty("Verbosity"));
            SetOrRemoveEntry(settings, "providername", provider);
            SetOrRemoveEntry(settings, "connectionstring", cacheConnection);
            SetOrRemoveEntry(settings, "commandtimeout", string.Concat(options.cua));
            SetOrRemoveEntry(settings, "tablenamemaxsize", string.Concat(options.cud));
            SetOrRemoveEntry(settings, "replaceinvaliddateswithnull", string.Concat(options.cue));
            SetOrRemoveEntry(settings, "bytespercharacter", string.Concat(options.Y));
            SetOrRemoveEntry(settings, "userconnectionid", GetConnectionId());
            // The CaseSensitive option becomes "True" or "False" under the key
            // "storevalueascaesensitive".
            SetOrRemoveEntry(settings, "storevalueascaesensitive", string.Concat(GetDbOptionBool(EvdeFen.Sql.DbOptions.CaseSensitive, false)));
            // The lowercase and uppercase identifier entries are set only when options.mW and
            // options.mC are true, respectively.
            if (options.mW) {
                SetOrRemoveEntry(settings, "storeslowercaseidentifiers", string.Concat(options.cuj));
            }
            if (options.mC) {
                SetOrRemoveEntry(settings, "storesuppercaseidentifiers", string.Concat(options.cui));
            }
            SetOrRemoveEntry(settings, "schema", GetCacheSchema());
            // createNew true always asks the factory for a new data access; false lets it return
            // an existing one for the same provider and settings.
            if (createNew) {
                return CacheAccessInstance.CreateDataAccess(provider, settings);
            }
            return CacheAccessInstance.GetOrCreateDataAccess(provider, settings);
        }

        /// <summary>
        /// Returns the output columns of the statement, grouped by table.
        /// </summary>
        public KeyedMap<string, ColumnCollection> ExecuteStatementCache(EvdeFen.Sql.SqlStatement a) {
            return ExecuteCachedStatement(a, GetPseudoColumns());
        }

        /// <summary>
        /// Returns the output columns of the statement, grouped by table.
        /// </summary>
        public virtual KeyedMap<string, ColumnCollection> ExecuteCachedStatement(EvdeFen.Sql.SqlStatement statement, PseudoColumnSet pseudoColumns) {
            // A null statement gives an empty map and nothing is collected.
            if (statement == null) {
                return new KeyedMap<string, ColumnCollection>();
            }
            KeyedMap<string, ColumnCollection> columns = new KeyedMap<string, ColumnCollection>();
            // CollectTableColumns fills the map in place, with null as its third argument at this
            // top-level call.
            CollectTableColumns(statement, columns, null, pseudoColumns);
            return columns;
        }

        public CacheSession GetCacheSession() {
            // Created lazily and kept until ResetCacheSession clears it; the next call then builds
            // a fresh session.
            if (CacheSessionInstance == null) {
                CacheSessionInstance = new CacheSession(this);
            }
            return CacheSessionInstance;
        }

        public void ResetCacheSession() {
            CacheSessionInstance = null;
        }

        /// <summary>
        /// Gets the names of all the properties set in the connection.
        /// </summary>
        public ItemCollection<string> ListConnectionPropertyNames() {
            return ListPropertyNames(null);
        }

        /// <summary>
        /// Gets the names of the properties set in the connection.
        /// </summary>
        /// <param name="prefix">If specified, only names starting with it are returned.</param>
        public ItemCollection<string> ListPropertyNames(string prefix) {
            ItemCollection<string> names = new ItemCollection<string>();
            IValueHolder keys = connectionProperties.f();
            while (keys.pr()) {
                string name = (string)keys.pE();
                // A null prefix returns every name, and null names are kept even when a prefix is
                // given.
                if (prefix != null && name != null && !StringHelper.StartsWithPrefix(name, prefix, true)) {
                    continue;
                }
                names.Add(name);
            }
            return names;
        }

        /// <summary>
        /// Sets the specified connection property.
        /// </summary>
        /// <param name="name">Property to set.</param>
        /// <param name="value">New value of the connection property.</param>
        public void SetConnectionProperty(string name, string value) {
            // While caching is active, names not starting with "_" are ignored with no error, so
            // only underscore names can still be changed.
            if (IsCachingActive() && name != null && !name.StartsWith("_")) {
                return;
            }
            // The "_modify_" marker is stripped after that check. For example, "_modify_Timeout"
            // gets past the guard while caching is active and then stores "Timeout".
            if (name.StartsWith("_modify_")) {
                name = name.Substring("_modify_".Length);
            }
            SetProperty(name, value);
        }

        /// <summary>
        /// Returns the connection property matching the name, when it is a string.
        /// </summary>
        public string GetConnectionProperty(string name) {
            // Goes through GetPropertyValue, so computed names like "_defaultlocation" resolve
            // here; any non-string value comes back as null.
            object value = GetPropertyValue(name);
            return value is string ? (string)value : null;
        }

        /// <summary>
        /// Returns the stored connection setting matching the name, when it is a string.
        /// </summary>
        public string GetStringProperty(string name) {
            // Uses GetRawProperty, which knows "_userconnection" but not "_defaultlocation"; any
            // non-string value comes back as null.
            object value = GetRawProperty(name);
            return value is string ? (string)value : null;
        }

        /// <summary>
        /// Returns the stored connection setting matching the name.
        /// </summary>
        public object GetRawProperty(string name) {
            // The map lookup uses the key produced by StringHelper.fH, while the special-name test
            // below uses the name as given.
            string key = StringHelper.fH(name);
            if (connectionProperties.ContainsKey(key)) {
                return connectionProperties.v(key);
            }
            // "_userconnection" is answered from the instance id only when no stored property
            // already uses that key.
            if (StringHelper.Qg("_userconnection", name)) {
                return UserConnection;
            }
            return null;
        }

        /// <summary>
        /// Returns the connection property matching the name, including the computed ones.
        /// </summary>
        public object GetPropertyValue(string name) {
            string key = StringHelper.fH(name);
            if (connectionProperties.ContainsKey(key)) {
                return connectionProperties.v(key);
            }
            if (StringHelper.Qg("_userconnection", name)) {
                return UserConnection;
            }
            // Apart from "_userconnection", "_defaultlocation" is the only name computed here;
            // every other missing name gives null.
            if (!StringHelper.Qg("_defaultlocation", name)) {
                return null;
            }
            // The default location starts from the Location property.
            string location = GetConnectionProperty("Location");
            if (location == null || location.Length == 0) {
                try {
                    // With Location unset or empty, the path comes from a LogFile built on
                    // GetRootSource(). If that throws, the null or empty value is returned.
                    location = new LogFile(GetRootSource()).S();
                } catch (Exception) {
                }
            } else if (location.StartsWith("file://")) {
                location = StringHelper.n(location);
            }
            return location;
        }

        /// <summary>
        /// Returns the boolean value of a connection property, or the default when it is not set or invalid.
        /// </summary>
        public bool GetBoolProperty(string name, bool defaultValue) {
            try {
                // Only CodedException from the parse falls back to the default; any other
                // exception still propagates to the caller.
                return StringHelper.Qc(GetConnectionProperty(name), defaultValue);
            } catch (CodedException) {
                return defaultValue;
            }
        }
    }
}
