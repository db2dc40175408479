/*
 * Serves canned metadata and query results in place of a live database, keyed by a mock name taken
 * from the connection string. GetOrCreate reads that name and gets one shared instance per
 * lowercased name from the static instances map, then attaches the current connection to it. Tests
 * fill the public fields and ResultSets, and the overridden lookups return those values instead of
 * querying. Connection, transaction and dialect hooks do nothing or return null, while several
 * calls are written to DataAccessLog. Span is a plain start/end pair.
 */
namespace SqlNormalization
{
    using System;

   internal class TestDataAccess : RealDbDataAccess
    {
        private string name;
        public ResultBuffer Records;
        public EvdeFen.Sql.ColumnInfo[] Columns;
        public EvdeFen.Sql.TableInfo[] Tables;
        public EvdeFen.Sql.PrimaryKeyInfo[] PrimaryKeys;
        public EvdeFen.Sql.RealDbOption DbOptions;
        private bool autoCommit;

        static public TestDataAccess SetCustomDialect(string mockName)
        {
            string key = mockName.ToLower();

            // Lookup is case-insensitive because the key is lowercased, but a new instance keeps
            // the caller's original casing in name.
            if (!instances.ContainsKey(key))
            {
                // A null connection is passed here; GetOrCreate attaches the real one afterwards.
                TestDataAccess access = new TestDataAccess(null);
                access.name = mockName;
                instances.v(mockName.ToLower(), access);
                return access;
            }
            else
            {
                return instances.v(key);
            }

        }

        static public TestDataAccess GetOrCreate(EvdeFen.Sql.IDataConnection connection)
        {
            // The key comes from the mockname entry, so every connection naming the same mock gets
            // the same shared instance.
            string key = GetMockName(connection).ToLower();
            TestDataAccess access = SetCustomDialect(key);
            if (access == null)
            {
                access = new TestDataAccess(connection);
                access.name = key;
                instances.v(key.ToLower(), access);
            }

            // This is set on every call, so the most recent connection replaces any earlier one on
            // the shared instance.
            access.dataConnection = connection;
            return access;
        }

        /// <summary>
        /// Keys are exact original query texts, matched by ExecuteQuery with no normalization.
        /// </summary>
        public KeyedMap<string, EvdeFen.Sql.IResultSet> ResultSets = new KeyedMap<string, EvdeFen.Sql.IResultSet>();

        protected internal TestDataAccess(EvdeFen.Sql.IDataConnection connection) : base(connection)
        {
            this.DbOptions = new EvdeFen.Sql.RealDbOption();
            this.DbOptions.IsEvdeFenDriver = true;
            // By default there is one primary key, on column id of table account, until a test
            // replaces the array.
            this.PrimaryKeys = new EvdeFen.Sql.PrimaryKeyInfo[] { new EvdeFen.Sql.PrimaryKeyInfo(1, "testKey", null, null, "account", "id", null) };
            this.DbOptions.SqlCap = new string[] { "CREATE", "ALTER", "DROP", "INSERT", "UPDATE", "DELETE", "MERGE", "BULKINSERT", "BULKUPDATE", "BULKDELETE", "ORDERBY", "LIMIT" };
            // Auto-commit starts on; only SetAutoCommit changes it, and the transaction methods
            // ignore it.
            this.autoCommit = true;
        }

        public override void Connect()
        {
        }

        public override void ValidateOpenConnection()
        {
        }

        public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column)
        {
            // The column argument is not logged, and the preset Columns array is returned for any
            // filter.
            DataAccessLog.Log("getColumns", new object[]
            {
                catalog,
                schema,
                table
            });
            return this.Columns;
        }

        public virtual EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
        {
            return this.PrimaryKeys;
        }

        public override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, string[] types)
        {
            return this.Tables;
        }

        public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, int timeout)
        {
            // The original query text is used both for the log entry and as the ResultSets key.
            string query = statement.GetQuery().GetQuery().GetOriginal();
            DataAccessLog.Log("executeQuery", new object[]
            {
                statement.GetQuery().GetQuery().GetOriginal(),
                parameters
            });

            if (this.ResultSets.ContainsKey(query))
            {
                return this.ResultSets.v(query);
            }
            else
            {
                // A query with no registered result gives null rather than an empty result set.
                return null;
            }
        }

        public override string GetProviderName()
        {
            return "TestDataAccess";
        }

        protected internal override string BuildConnectionString(KeyedMap<string, string> properties)
        {
            return null;
        }

        protected internal override ConnectionTypeInfo CreateSqlDialect(string provider, string version, KeyedMap<string, string> properties)
        {
            return null;
        }

        protected internal override DataAccessOptions2 CreateCapabilities()
        {
            return null;
        }

        public override EvdeFen.Sql.RealDbOption GetRealDbOptions()
        {
            return this.DbOptions;
        }

        public override string GetDataAccessName()
        {
            return null;
        }

        public override ResultBuffer TransferRows(EvdeFen.Sql.IResultSet resultSet, EvdeFen.Sql.SqlTable table, LoadOptions options)
        {
            // Rows are read to the end and discarded; the returned buffer is always the preset
            // Records, whatever the result set held.
            while (resultSet.Next())
            {
            }
            return this.Records;
        }

        public override void CancelQuery(EvdeFen.Sql.IDataStatement statement)
        {
            // The cancel is logged before base handling, so the entry is recorded even if the base
            // call throws.
            DataAccessLog.Log("cancelQuery", new object[] { statement.GetQuery().GetQuery().GetOriginal() });
            base.CancelQuery(statement);
        }

        public override void SetAutoCommit(bool value)
        {
            this.autoCommit = value;
        }

        public override bool GetAutoCommit()
        {
            return this.autoCommit;
        }

        public override void BeginTransaction()
        {
        }

        public override void CommitTransaction()
        {
        }

        protected internal override string[] LoadSchemaProperties()
        {
            // Both schema properties come back as null entries.
            return new string[2];
        }

        public static bool IsTestName(string value)
        {
            // Null or empty input gives false without calling Qg.
            return !StringHelper.IsNullOrEmpty(value) && StringHelper.Qg(value, "test");
        }

        private static string GetMockName(EvdeFen.Sql.IDataConnection connection)
        {
            string mockName = null;
            try
            {
                string connectionString = connection.GetConnectionProperty("connectionstring");
                ConnectionStringParser parser = new ConnectionStringParser(connectionString);
                ConnectionStringEntry entry;
                // Every entry is read, so if mockname appears more than once the last value wins,
                // lowercased.
                while ((entry = parser.ReadNextEntry()) != null)
                {
                    if (StringHelper.IsKeyMatch("mockname", entry.p))
                    {
                        mockName = entry.C.ToLower();
                    }
                }
            }
            catch (System.Exception)
            {
            }
            return mockName;
        }

        /// <summary>
        /// Shared by all callers for the whole process; entries are added but never removed.
        /// </summary>
        private static KeyedMap<string, TestDataAccess> instances = new KeyedMap<string, TestDataAccess>();
    }

    /// <summary>
    /// Holds a start and end position as given; nothing checks that start is not after end.
    /// </summary>
    internal class Span
    {
        internal int Start;

        internal int End;

        internal Span(int start, int end)
        {
            this.Start = start;
            this.End = end;
        }
    }
}
