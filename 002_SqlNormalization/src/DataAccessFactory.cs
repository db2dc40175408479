using System;

namespace SqlNormalization
{
    internal class DataAccessFactory
    {
        /// <summary>
        /// Parent connection handed to every ConnectionAdapter2 this factory creates.
        /// CreateDataAccessFromConnection also reads _userconnection from it and logs through its
        /// logger.
        /// </summary>
        protected internal EvdeFen.Sql.IDataConnection Connection;

        /// <summary>
        /// Keyed by the string from BuildKey, so two calls share one instance only when the
        /// provider name and every parameter pair produce the same key. The map also serves as the
        /// lock object for GetOrCreateDataAccess and DisconnectAll.
        /// </summary>
        private KeyedMap<string, EvdeFen.Sql.IRealDbDataAccess> cache = new KeyedMap<string, EvdeFen.Sql.IRealDbDataAccess>();

        public DataAccessFactory(EvdeFen.Sql.IDataConnection connection)
        {
            this.Connection = connection;
        }

        public EvdeFen.Sql.IRealDbDataAccess GetOrCreateDataAccess(string providerName, PropertyBag parameters)
        {
            KeyedMap<string, EvdeFen.Sql.IRealDbDataAccess> result = null;
            string key = DataAccessFactory.BuildKey(providerName, parameters);
            bool lockTaken = false;
            EvdeFen.Sql.IRealDbDataAccess result2;
            bool flag2;
            try
            {
                EvdeFen.Sql.IRealDbDataAccess realDb;
                // The lock object is kept in a local and lockTaken records whether Enter
                // succeeded, so the finally block exits the same monitor, and only if it was
                // entered.
                System.Threading.Monitor.Enter(result = this.cache, ref lockTaken);
                // ContainsKey chooses between returning the existing entry and creating a new one.
                // Because the check and the insert happen inside one lock, two callers with the
                // same key cannot both create an instance.
                flag2 = this.cache.ContainsKey(key);
                if (flag2)
                {
                    result2 = this.cache.v(key);
                }
                else
                {
                    realDb = this.CreateDataAccess(providerName, parameters);
                    // Connect runs while the lock is held, so other callers of this method and of
                    // DisconnectAll wait until it finishes. If CreateDataAccess or Connect throws,
                    // v is never called with the key, nothing is cached, the lock is released in
                    // finally and the exception reaches the caller.
                    realDb.Connect();
                    this.cache.v(key, realDb);
                    result2 = realDb;
                }
            }
            finally
            {
                // flag2 is reused here as "lock not taken", so Exit runs only when Enter set
                // lockTaken.
                flag2 = !lockTaken;
                if (!flag2)
                {
                    System.Threading.Monitor.Exit(result);
                }
            }
            return result2;
        }

        public virtual EvdeFen.Sql.IRealDbDataAccess CreateDataAccess(string providerName, PropertyBag parameters)
        {
            string ns = null;
            string str = (string)parameters.I("connectionstring");
            bool flag = StringHelper.StartsWithPrefix(str, "pooling://", true);
            if (flag)
            {
                ns = providerName;
                int num = str.IndexOf("/", "pooling://".Length);
                bool flag2 = num > -1;
                if (flag2)
                {
                    providerName = StringSlicer.n(str, "pooling://".Length, num);
                    str = StringSlicer.n(str, num + 1);
                }
                else
                {
                    // When no "/" follows the prefix, only n with the prefix length is used for
                    // the provider name, and str keeps its pooling form.
                    providerName = StringSlicer.n(str, "pooling://".Length);
                }
                // The new str is handed to parameters.H under the key it was read from, before the
                // adapter below is built over the same bag.
                parameters.H("connectionstring", str);
            }
            // The adapter shares this bag by reference and uses the factory's Connection as its
            // inner connection for logging.
            EvdeFen.Sql.IDataConnection dataConnection = new ConnectionAdapter2(parameters, this.Connection);
            // Declared as RealDbDataAccess, so every class chosen below must convert implicitly to
            // it. It is returned as IRealDbDataAccess.
            RealDbDataAccess realDb;
            // The checks run in this order, and the first one that returns true picks the class;
            // later checks are not evaluated. A name that several checks would accept therefore
            // gets the earliest match, and a new provider added to the chain takes effect only if
            // no earlier check already accepts its names.
            flag = SqlServerDataAccess.c(providerName);
            if (flag)
            {
                realDb = new SqlServerDataAccess(dataConnection);
            }
            else
            {
                flag = OracleDatabase.GetParameterDirection(providerName);
                if (flag)
                {
                    // Oracle instances get storesuppercaseidentifiers set to "true" unless the bag
                    // already has that key, so a value given by the caller, even "false", is kept.
                    flag = !parameters.ContainsKey("storesuppercaseidentifiers");
                    if (flag)
                    {
                        parameters.H("storesuppercaseidentifiers", "true");
                        // A fresh adapter is built over the same bag after the key is added, and
                        // the provider name is also passed to OracleDatabase, unlike most
                        // branches.
                        dataConnection = new ConnectionAdapter2(parameters, this.Connection);
                    }
                    realDb = new OracleDatabase(dataConnection, providerName);
                }
                else
                {
                    flag = CacheDriverChecker.d(providerName);
                    if (flag)
                    {
                        realDb = new CacheDriverChecker(dataConnection);
                    }
                    else
                    {
                        flag = MySqlDataAccess.IsMySqlDriverName(providerName);
                        if (flag)
                        {
                            realDb = new MySqlDataAccess(dataConnection);
                        }
                        else
                        {
                            flag = PostgreSqlProvider.IsPostgreSqlName(providerName);
                            if (flag)
                            {
                                realDb = new PostgreSqlProvider(dataConnection);
                            }
                            else
                            {
                                flag = RedshiftDataAccess.IsRedshiftConnection(providerName);
                                if (flag)
                                {
                                    realDb = new RedshiftDataAccess(dataConnection);
                                }
                                else
                                {
                                    // global:: makes the lookup start at the global namespace. The
                                    // unqualified AlloyDbDataAccess further down is resolved from
                                    // SqlNormalization outward first, so the two names can refer
                                    // to different types with their own checks.
                                    flag = global::AlloyDbDataAccess.A(providerName);
                                    if (flag)
                                    {
                                        realDb = new global::AlloyDbDataAccess(dataConnection);
                                    }
                                    else
                                    {
                                        flag = Db2MetadataProvider.IsDb2Provider(providerName);
                                        if (flag)
                                        {
                                            realDb = new Db2MetadataProvider(dataConnection);
                                        }
                                        else
                                        {
                                            flag = PostgreSqlDataAccess.H(providerName);
                                            if (flag)
                                            {
                                                realDb = new PostgreSqlDataAccess(dataConnection);
                                            }
                                            else
                                            {
                                                // As with the AlloyDB branches,
                                                // global::RedshiftDataAccess starts lookup at the
                                                // global namespace, while the unqualified
                                                // RedshiftDataAccess above resolves from
                                                // SqlNormalization outward, so the two can be
                                                // distinct types.
                                                flag = global::RedshiftDataAccess.x(providerName);
                                                if (flag)
                                                {
                                                    realDb = new global::RedshiftDataAccess(dataConnection);
                                                }
                                                else
                                                {
                                                    flag = Db2DataAccess.m(providerName);
                                                    if (flag)
                                                    {
                                                        realDb = new Db2DataAccess(dataConnection);
                                                    }
                                                    else
                                                    {
                                                        flag = VerticaDataAccess.v(providerName);
                                                        if (flag)
                                                        {
                                                            realDb = new VerticaDataAccess(dataConnection);
                                                        }
                                                        else
                                                        {
                                                            flag = SqlAnywhereDataAccess.H(providerName);
                                                            if (flag)
                                                            {
                                                                realDb = new SqlAnywhereDataAccess(dataConnection);
                                                            }
                                                            else
                                                            {
                                                                // This branch passes a literal provider string to Qg
                                                                // instead of using a static check on the class it
                                                                // creates.
                                                                flag = StringHelper.Qg(providerName, "System.Data.CData.Snowflake");
                                                                if (flag)
                                                                {
                                                                    realDb = new SnowflakeDialect(dataConnection);
                                                                }
                                                                else
                                                                {
                                                                    flag = SingleStoreProvider.IsSingleStoreType(providerName);
                                                                    if (flag)
                                                                    {
                                                                        realDb = new SingleStoreProvider(dataConnection);
                                                                    }
                                                                    else
                                                                    {
                                                                        flag = MariaDbProvider.IsMariaDbName(providerName);
                                                                        if (flag)
                                                                        {
                                                                            realDb = new MariaDbProvider(dataConnection);
                                                                        }
                                                                        else
                                                                        {
                                                                            flag = OracleDataAccess.IsOracleProvider(providerName);
                                                                            if (flag)
                                                                            {
                                                                                realDb = new OracleDataAccess(dataConnection);
                                                                            }
                                                                            else
                                                                            {
                                                                                flag = SqlServerProvider.IsProviderName(providerName);
                                                                                if (flag)
                                                                                {
                                                                                    realDb = new SqlServerProvider(dataConnection);
                                                                                }
                                                                                else
                                                                                {
                                                                                    flag = TeradataDataAccess.IsTeradataConnection(providerName);
                                                                                    if (flag)
                                                                                    {
                                                                                        realDb = new TeradataDataAccess(dataConnection);
                                                                                    }
                                                                                    else
                                                                                    {
                                                                                        flag = CouchbaseDataAccess.G(providerName);
                                                                                        if (flag)
                                                                                        {
                                                                                            realDb = new CouchbaseDataAccess(dataConnection);
                                                                                        }
                                                                                        else
                                                                                        {
                                                                                            flag = SalesforceDialect.IsSalesforceConnection(providerName);
                                                                                            if (flag)
                                                                                            {
                                                                                                realDb = new SalesforceDialect(dataConnection);
                                                                                            }
                                                                                            else
                                                                                            {
                                                                                                flag = SynapseDataAccess.IsSynapseProvider(providerName);
                                                                                                if (flag)
                                                                                                {
                                                                                                    realDb = new SynapseDataAccess(dataConnection);
                                                                                                }
                                                                                                else
                                                                                                {
                                                                                                    flag = CsvDataAccess.c(providerName);
                                                                                                    if (flag)
                                                                                                    {
                                                                                                        realDb = new CsvDataAccess(dataConnection);
                                                                                                    }
                                                                                                    else
                                                                                                    {
                                                                                                        flag = XmlDataAccess.S(providerName);
                                                                                                        if (flag)
                                                                                                        {
                                                                                                            realDb = new XmlDataAccess(dataConnection);
                                                                                                        }
                                                                                                        else
                                                                                                        {
                                                                                                            flag = ApacheKafkaProvider.IsKafkaName(providerName);
                                                                                                            if (flag)
                                                                                                            {
                                                                                                                realDb = new ApacheKafkaProvider(dataConnection);
                                                                                                            }
                                                                                                            else
                                                                                                            {
                                                                                                                flag = GoogleBigQueryProvider.IsGoogleBigQueryName(providerName);
                                                                                                                if (flag)
                                                                                                                {
                                                                                                                    realDb = new GoogleBigQueryProvider(dataConnection);
                                                                                                                }
                                                                                                                else
                                                                                                                {
                                                                                                                    flag = AlloyDbDataAccess.IsAlloyDbName(providerName);
                                                                                                                    if (flag)
                                                                                                                    {
                                                                                                                        realDb = new AlloyDbDataAccess(dataConnection);
                                                                                                                    }
                                                                                                                    else
                                                                                                                    {
                                                                                                                        flag = SybaseProvider.IsSybaseProvider(providerName);
                                                                                                                        if (flag)
                                                                                                                        {
                                                                                                                            realDb = new SybaseProvider(dataConnection);
                                                                                                                        }
                                                                                                                        else
                                                                                                                        {
                                                                                                                            flag = ElasticDataAccess.G(providerName);
                                                                                                                            if (flag)
                                                                                                                            {
                                                                                                                                realDb = new ElasticDataAccess(dataConnection);
                                                                                                                            }
                                                                                                                            else
                                                                                                                            {
                                                                                                                                flag = JiraDataAccess.A(providerName);
                                                                                                                                if (flag)
                                                                                                                                {
                                                                                                                                    realDb = new JiraDataAccess(dataConnection);
                                                                                                                                }
                                                                                                                                else
                                                                                                                                {
                                                                                                                                    flag = DynamicsCrmProvider.IsDynamicsCrmName(providerName);
                                                                                                                                    if (flag)
                                                                                                                                    {
                                                                                                                                        realDb = new DynamicsCrmProvider(dataConnection);
                                                                                                                                    }
                                                                                                                                    else
                                                                                                                                    {
                                                                                                                                        flag = CouchbaseSyncDataAccess.IsCouchbaseProvider(providerName);
                                                                                                                                        if (flag)
                                                                                                                                        {
                                                                                                                                            realDb = new CouchbaseSyncDataAccess(dataConnection);
                                                                                                                                        }
                                                                                                                                        else
                                                                                                                                        {
                                                                                                                                            flag = SapHanaDialect.IsSapHanaConnection(providerName);
                                                                                                                                            if (flag)
                                                                                                                                            {
                                                                                                                                                realDb = new SapHanaDialect(dataConnection);
                                                                                                                                            }
                                                                                                                                            else
                                                                                                                                            {
                                                                                                                                                // Any name still unmatched that starts with
                                                                                                                                                // "System.Data.CData." stops here with
                                                                                                                                                // BaseDataAccess, so such names never reach the CSV,
                                                                                                                                                // test or fallback checks. The comparison is
                                                                                                                                                // case-sensitive and culture-sensitive, and a null
                                                                                                                                                // providerName throws NullReferenceException if the
                                                                                                                                                // chain gets this far.
                                                                                                                                                flag = providerName.StartsWith("System.Data.CData.");
                                                                                                                                                if (flag)
                                                                                                                                                {
                                                                                                                                                    realDb = new BaseDataAccess(dataConnection);
                                                                                                                                                }
                                                                                                                                                else
                                                                                                                                                {
                                                                                                                                                    flag = CsvRealDbAccess.SupportsNativeDataType(providerName);
                                                                                                                                                    if (flag)
                                                                                                                                                    {
                                                                                                                                                        // This is the only class in the chain that also
                                                                                                                                                        // receives the parameter bag directly, besides the
                                                                                                                                                        // adapter.
                                                                                                                                                        realDb = new CsvRealDbAccess(dataConnection, parameters);
                                                                                                                                                    }
                                                                                                                                                    else
                                                                                                                                                    {
                                                                                                                                                        flag = TestDataAccess.IsTestName(providerName);
                                                                                                                                                        if (flag)
                                                                                                                                                        {
                                                                                                                                                            // This is the only branch that goes through
                                                                                                                                                            // GetOrCreate instead of calling a constructor.
                                                                                                                                                            realDb = TestDataAccess.GetOrCreate(dataConnection);
                                                                                                                                                        }
                                                                                                                                                        else
                                                                                                                                                        {
                                                                                                                                                            // Every name that no earlier check accepts ends up
                                                                                                                                                            // here.
                                                                                                                                                            realDb = new FallbackDataAccess(dataConnection);
                                                                                                                                                        }
                                                                                                                                                    }
                                                                                                                                                }
                                                                                                                                            }
                                                                                                                                        }
                                                                                                                                    }
                                                                                                                                }
                                                                                                                            }
                                                                                                                        }
                                                                                                                    }
                                                                                                                }
                                                                                                            }
                                                                                                        }
                                                                                                    }
                                                                                                }
                                                                                            }
                                                                                        }
                                                                                    }
                                                                                }
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            flag = ns != null;
            if (flag)
            {
                realDb.SetCustomDialect(ns);
            }
            return realDb;
        }

        /// <summary>
        /// Builds a data access object from an existing ADO.NET connection. It takes the connection
        /// string and the runtime type name, maps the type name to a provider name and calls
        /// CreateDataAccess. It returns null, after logging at level 2 when a logger exists, if the
        /// connection string is null or empty, if the type name is empty, or if no provider name
        /// can be worked out.
        /// </summary>
        public virtual EvdeFen.Sql.IDataAccess CreateDataAccessFromConnection(System.Data.Common.DbConnection connection, PropertyBag parameters)
        {
            string ns = null;
            string providerName = null;
            // The user connection id comes from the factory's parent connection, not from the
            // connection argument.
            string userConnectionId = this.Connection.GetConnectionProperty("_userconnection");
            bool flag = StringHelper.IsNullOrEmpty(userConnectionId);
            // A missing id becomes "" and is only logged, so processing continues. providerName
            // has just been set to "", so the logged ConnectionType is blank.
            if (flag)
            {
                userConnectionId = "";
                providerName = "";
                flag = this.Connection != null && this.Connection.GetLogger() != null;
                if (flag)
                {
                    this.Connection.GetLogger().Log(2, LogModule.InfoConnect.WithConnId(userConnectionId).WithCode("RealDbDataContextFactory"), "Retrieving the userConnectionId is failed. ConnectionType:" + providerName, new object[0]);
                }
            }
            // A null connection argument, or a ConnectionString getter that throws, lands in the
            // catch block. ns then stays null, so the check below logs and returns null instead of
            // throwing.
            try
            {
                ns = connection.ConnectionString;
                providerName = connection.GetType().FullName;
            }
            catch (Exception)
            {
                flag = this.Connection != null && this.Connection.GetLogger() != null;
                if (flag)
                {
                    this.Connection.GetLogger().Log(2, LogModule.InfoConnect.WithConnId(userConnectionId).WithCode("RealDbDataContextFactory"), "Creating the RealDb data context is failed.", new object[0]);
                }
            }
            flag = StringHelper.IsNullOrEmpty(ns);
            EvdeFen.Sql.IDataAccess dataAccess;
            if (flag)
            {
                flag = this.Connection != null && this.Connection.GetLogger() != null;
                if (flag)
                {
                    this.Connection.GetLogger().Log(2, LogModule.InfoConnect.WithConnId(userConnectionId).WithCode("RealDbDataContextFactory"), "The connection string is null or empty.", new object[0]);
                }
                dataAccess = null;
            }
            else
            {
                flag = StringHelper.IsNullOrEmpty(providerName);
                if (flag)
                {
                    flag = this.Connection != null && this.Connection.GetLogger() != null;
                    if (flag)
                    {
                        this.Connection.GetLogger().Log(2, LogModule.InfoConnect.WithConnId(userConnectionId).WithCode("RealDbDataContextFactory"), "The providerName is not found. Connection Type: " + providerName, new object[0]);
                    }
                    dataAccess = null;
                }
                else
                {
                    // The connection string is handed to parameters.H under connectionstring
                    // before the provider name is mapped, so the bag receives it even when mapping
                    // fails below.
                    parameters.H("connectionstring", ns);
                    string mappedName = null;
                    // ConnectionTypeMap holds pairs: even indexes are connection class names, and
                    // the following odd index is the provider name to use. The loop steps by 2 and
                    // stops at the first pair IsKeyMatch accepts, so an earlier pair wins over a
                    // later duplicate.
                    for (int i = 0; i < DataAccessFactory.ConnectionTypeMap.Length; i += 2)
                    {
                        flag = StringHelper.IsKeyMatch(providerName, DataAccessFactory.ConnectionTypeMap[i]);
                        if (flag)
                        {
                            mappedName = DataAccessFactory.ConnectionTypeMap[i + 1];
                            break;
                        }
                    }
                    // When no pair matches, the namespace of the connection type is used instead.
                    // For example, "A.B.CConnection" has its last "." at index 3 and gives "A.B".
                    // A name with no "." or with "." only at index 0 gives no namespace, so the
                    // method returns null.
                    flag = StringHelper.IsNullOrEmpty(mappedName);
                    if (flag)
                    {
                        int num = providerName.LastIndexOf(".");
                        flag = num > 0;
                        if (flag)
                        {
                            mappedName = providerName.Substring(0, num);
                        }
                    }
                    flag = StringHelper.IsNullOrEmpty(mappedName);
                    if (flag)
                    {
                        flag = this.Connection != null && this.Connection.GetLogger() != null;
                        if (flag)
                        {
                            this.Connection.GetLogger().Log(2, LogModule.InfoConnect.WithConnId(userConnectionId).WithCode("RealDbDataContextFactory"), "Retrieving the ProviderName is failed. ConnectionType:" + providerName, new object[0]);
                        }
                        dataAccess = null;
                    }
                    else
                    {
                        // The id and the mapped provider name are handed to parameters.H under
                        // lower-case keys, matching the lower-casing that
                        // ConnectionAdapter2.GetConnectionProperty applies on lookup.
                        parameters.H("userconnectionid", userConnectionId);
                        parameters.H("providername", mappedName);
                        // Unlike GetOrCreateDataAccess, this path neither caches the new object
                        // nor calls Connect on it.
                        dataAccess = this.CreateDataAccess(mappedName, parameters);
                    }
                }
            }
            return dataAccess;
        }

        /// <summary>
        /// Disconnects every cached object and empties the cache, holding the same lock as
        /// GetOrCreateDataAccess so no entry is added while this runs.
        /// </summary>
        public void DisconnectAll()
        {
            KeyedMap<string, EvdeFen.Sql.IRealDbDataAccess> result = null;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(result = this.cache, ref lockTaken);
                // Each key from the f() holder is cast to string, its entry is taken with v, and
                // that entry is disconnected.
                IValueHolder enumerator = this.cache.f();
                while (enumerator.pr())
                {
                    string providerName = (string)enumerator.pE();
                    EvdeFen.Sql.IDataAccess realDb = this.cache.v(providerName);
                    try
                    {
                        // An exception from one Disconnect is swallowed, so the remaining objects
                        // are still disconnected and the cache is still cleared.
                        realDb.Disconnect();
                    }
                    catch (Exception)
                    {
                    }
                }
                // After Clear, the next GetOrCreateDataAccess call for any key creates and
                // connects a new instance.
                this.cache.Clear();
            }
            finally
            {
                bool flag2 = !lockTaken;
                if (!flag2)
                {
                    System.Threading.Monitor.Exit(result);
                }
            }
        }

        /// <summary>
        /// Builds the cache key from the provider name, then every parameter as key='value'; in the
        /// order pk returns the keys, joined by ";" when both parts are present, and passes the
        /// result through fb. providerName may be null or empty, and parameters may be null.
        /// </summary>
        private static string BuildKey(string providerName, PropertyBag parameters)
        {
            SqlTextBuilder stringBuilder = new SqlTextBuilder();
            bool flag = !StringHelper.IsNullOrEmpty(providerName);
            if (flag)
            {
                stringBuilder.Append(providerName);
            }
            SqlTextBuilder stringBuilder2 = new SqlTextBuilder();
            bool flag2 = parameters != null;
            if (flag2)
            {
                // Parameter keys are gathered from the bag's y() holder into a collection, and
                // each must be a string for the cast to succeed.
                EvdeFen.Sql.ItemCollection<string> hashSet = new EvdeFen.Sql.ItemCollection<string>();
                IValueHolder enumerator = parameters.y();
                while (enumerator.pr())
                {
                    hashSet.Add((string)enumerator.pE());
                }
                foreach (string keyString in StringHelper.pk(hashSet.ToArray()))
                {
                    // Each value is cast to string, so a non-string value in the bag throws
                    // InvalidCastException here.
                    stringBuilder2.Append(keyString).Append("='").Append((string)parameters.I(keyString)).Append("';");
                }
            }
            // The ";" separator is appended only when both builders report a positive P(). With
            // only one part present, the key is that part on its own.
            bool flag4 = stringBuilder2.P() > 0;
            if (flag4)
            {
                bool flag5 = stringBuilder.P() > 0;
                if (flag5)
                {
                    stringBuilder.Append(";");
                }
                stringBuilder.Append(stringBuilder2.ToString());
            }
            return StringHelper.fb(stringBuilder.ToString());
        }

        /// <summary>
        /// Flat list of pairs: a connection class full name, followed by the provider name it maps
        /// to. The Oracle.DataAccess.Client pair appears twice with the same value, and the lookup
        /// loop only ever reaches its first occurrence.
        /// </summary>
        private static readonly string[] ConnectionTypeMap = new string[] { "System.Data.SqlClient.SqlConnection", "System.Data.SqlClient", "Microsoft.Data.SqlClient.SqlConnection", "Microsoft.Data.SqlClient", "Oracle.DataAccess.Client.OracleConnection", "Oracle.DataAccess.Client", "System.Data.OracleClient.OracleConnection", "System.Data.OracleClient", "Oracle.DataAccess.Client.OracleConnection", "Oracle.DataAccess.Client", "Oracle.ManagedDataAccess.Client.OracleConnection", "Oracle.ManagedDataAccess.Client", "System.Data.SQLite.SQLiteConnection", "System.Data.SQLite", "System.Data.CData.MySQL.MySQLConnection", "System.Data.CData.MySQL", "System.Data.CData.MariaDB.MariaDBConnection", "System.Data.CData.MariaDB", "System.Data.CData.AzureSynapse.AzureSynapseConnection", "System.Data.CData.AzureSynapse", "System.Data.CData.AlloyDB.AlloyDBConnection", "System.Data.CData.AlloyDB", "System.Data.CData.SingleStore.SingleStoreConnection", "System.Data.CData.SingleStore", "System.Data.CData.PostgreSQL.PostgreSQLConnection", "System.Data.CData.PostgreSQL", "System.Data.CData.Redshift.RedshiftConnection", "System.Data.CData.Redshift", "IBM.Data.DB2.DB2Connection", "IBM.Data.DB2", "System.Data.CData.DB2.DB2Connection", "System.Data.CData.DB2", "Vertica.Data.VerticaClient.VerticaConnection", "Vertica.Data.VerticaClient", "Sap.Data.SQLAnywhere.SAConnection", "Sap.Data.SQLAnywhere", "System.Data.CData.ApacheKafka.ApacheKafkaConnection", "System.Data.CData.ApacheKafka", "System.Data.CData.Dynamics365.Dynamics365Connection", "System.Data.CData.Dynamics365", "System.Data.CData.CDS.CDSConnection", "System.Data.CData.CDS", "System.Data.CData.GoogleBigQuery.GoogleBigQueryConnection", "System.Data.CData.GoogleBigQuery", "System.Data.CData.DynamicsCRM.DynamicsCRMConnection", "System.Data.CData.DynamicsCRM", "System.Data.CData.CouchbaseSync.CouchbaseSyncConnection", "System.Data.CData.CouchbaseSync", "System.Data.CData.SAPHANA.SAPHANAConnection", "System.Data.CData.SAPHANA" };
    }
}
