/*
 * Keeps database metadata (catalogs, schemas, tables, procedures, functions, their parameters,
 * columns and indexes) in six tables of a separate cache database, and answers metadata reads from
 * them. Each Get method queries its data table first. When that returns no rows, it reads the
 * status table to tell a recorded empty result (returned as an empty array) from one never stored
 * (returned as null). Each Save method replaces data rows and the matching status row inside one
 * transaction on a write access that has auto-commit turned off. InitializeCache must run before
 * anything else, because it sets the key that GetLock uses and creates any missing cache tables.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// Metadata store backed by the cache database. Every public read follows the same steps:
    /// acquire a read access, normalize catalog and schema, run a query, then release the access in
    /// a finally block. Every public save follows its own fixed steps: acquire a write access,
    /// begin a transaction, lock the status table and the data table, delete the old rows, insert
    /// the new ones, update the status, unlock, then commit. Any failure along the way is logged,
    /// rolled back and rethrown.
    /// </summary>
    internal sealed class CacheMetadataStore : MetadataStoreBase {
        /// <summary>
        /// Holds one status string per scope, keyed by catalog, schema, object, level (such as
        /// "ROOT", "CATALOG", "SCHEMA", "TABLE", "PROCEDURE", "FUNCTION") and kind. Save methods
        /// write "F" after a non-empty save and "E" after an empty one. GetStatus and
        /// GetGlobalStatus read it back.
        /// </summary>
        private readonly StatusTable statusTable;
        /// <summary>
        /// One table holds catalogs, schemas, tables, procedures and functions together. This is
        /// why SaveCatalogs, SaveSchemas, SaveTables, SaveProcedures and SaveFunctions all lock the
        /// status table together with this one.
        /// </summary>
        private readonly CatalogMetaDataProvider objectsTable;
        /// <summary>
        /// Column rows. WriteColumns writes them for both SaveColumns and ClearCache, and
        /// GetColumns reads them.
        /// </summary>
        private readonly ColumnsTable columnsTable;
        /// <summary>
        /// Parameter rows for procedures. Function parameters are kept apart, in funcParamsTable.
        /// </summary>
        private readonly SpParamsTable spParamsTable;
        /// <summary>
        /// Parameter rows for functions, written by WriteFunctionParameters and read by
        /// GetFunctionParameters.
        /// </summary>
        private readonly FuncParamsTable funcParamsTable;
        /// <summary>
        /// Index rows, written by WriteIndexes and read by GetIndexes.
        /// </summary>
        private readonly IndexesTable indexesTable;

        /// <summary>
        /// Catalog of the cache database, taken from the "cachecatalog" connection property. All
        /// six table names are built inside this catalog and cacheSchema.
        /// </summary>
        private String cacheCatalog;
        private String cacheSchema;

        /// <summary>
        /// Shared read access, used only when pooling is off. It is created lazily by
        /// AcquireReadAccess and stays open until DisconnectAll.
        /// </summary>
        private IRealDbDataAccess readAccess;

        /// <summary>
        /// Shared write access, used only when pooling is off. CreateWriteAccess builds it with
        /// auto-commit off, so every change must go through an explicit transaction and commit.
        /// </summary>
        private IRealDbDataAccess writeAccess;

        /// <summary>
        /// Lock locator, fetched from Registry on the first GetLock or GetEntryLock call and then
        /// kept. The value of metadataKey at that first call decides which locator this store uses.
        /// </summary>
        private ConnectionLocator locator;

        /// <summary>
        /// Key built in InitializeCache from the connection string. It selects the locator in
        /// Registry and is passed to Registry.Release by DisconnectAll. It is null until
        /// InitializeCache runs.
        /// </summary>
        protected internal String metadataKey;

        /// <summary>
        /// Read from "CacheDbHasPoolingEnabled", false by default. When true, every acquire opens a
        /// new access and every release disconnects it. When false, one read access and one write
        /// access are shared and kept open.
        /// </summary>
        private bool poolingEnabled;

        /// <summary>
        /// p1 is the connection whose properties configure the cache. p2 is an optional prefix for
        /// the cache table names. Nothing is connected here: the accesses stay null until the first
        /// acquire, and the tables are only checked or created in InitializeCache.
        /// </summary>
        public CacheMetadataStore(ConnectionBase p1, String p2) : base(p1) {
            cacheCatalog = base.Connection.GetConnectionProperty("cachecatalog");
            cacheSchema = base.Connection.GetConnectionProperty("cacheschema");

            poolingEnabled = base.Connection.GetBoolProperty("CacheDbHasPoolingEnabled", false);

            // An empty or null p2 gives no prefix. For example, p2 = "dev" gives "dev_", so the
            // status table becomes "dev_sys_metadata_status" inside cacheCatalog and cacheSchema.
            String strs = StringHelper.IsNullOrEmpty(p2) ? "" : p2 + "_";
            // Each wrapper keeps the SqlTable built here, and Save methods hand it to LockTables
            // through GetTable, so the names fixed now are the ones locked and queried later.
            this.statusTable = new StatusTable(SqlTable.CreateBuilder(cacheCatalog, cacheSchema, strs + "sys_metadata_status").Build());
            this.columnsTable = new ColumnsTable(SqlTable.CreateBuilder(cacheCatalog, cacheSchema, strs + "sys_metadata_columns").Build());
            this.objectsTable = new CatalogMetaDataProvider(SqlTable.CreateBuilder(cacheCatalog, cacheSchema, strs + "sys_metadata_objects").Build());
            this.indexesTable = new IndexesTable(SqlTable.CreateBuilder(cacheCatalog, cacheSchema, strs + "sys_metadata_indexes").Build());
            this.spParamsTable = new SpParamsTable(SqlTable.CreateBuilder(cacheCatalog, cacheSchema, strs + "sys_metadata_spparams").Build());
            this.funcParamsTable = new FuncParamsTable(SqlTable.CreateBuilder(cacheCatalog, cacheSchema, strs + "sys_metadata_funcparams").Build());
            
            // Both shared accesses start unset, so no connection to the cache database is made
            // until AcquireReadAccess or AcquireWriteAccess is first called.
            this.readAccess = null;
            this.writeAccess = null;
        }

        /// <summary>
        /// Returns an access for reading. With pooling on, it returns a new connected access, which
        /// the caller must hand to ReleaseReadAccess so it gets disconnected. With pooling off, it
        /// returns the single shared instance, created on first use.
        /// </summary>
        private IRealDbDataAccess AcquireReadAccess() {
            IRealDbDataAccess realDbDataAccess;

            if (poolingEnabled) {
                realDbDataAccess = base.Connection.CreateCacheAccess(true);
                realDbDataAccess.Connect();
                // This option is set only on the pooled path. The shared instance created below is
                // connected without it.
                realDbDataAccess.SetRetrieveColumnsOptions(RealDbDataAccess.TraceLogLevel);
                return realDbDataAccess;
            };

            // Double-checked creation. The unlocked test skips the lock once the field is set, and
            // the test inside the lock stops two threads that both saw null from each creating an
            // access.
            if (this.readAccess == null)
            {
                // GetLock resolves through metadataKey, so on this path InitializeCache must
                // already have set that key. The same "ROOT" lock guards the shared write access
                // and DisconnectAll.
                lock (GetLock("ROOT", null, null, null))
                {
                    if (this.readAccess == null)
                    {
                        this.readAccess = base.Connection.CreateCacheAccess(true);
                        this.readAccess.Connect();
                    }
                }
            }
            return this.readAccess;
        }

        /// <summary>
        /// Ends a read started by AcquireReadAccess. Only pooled accesses are disconnected. The
        /// shared instance is left open for later readers, so callers can always call this in a
        /// finally block whatever the mode.
        /// </summary>
        private void ReleaseReadAccess(IRealDbDataAccess p1)
        {
            if (poolingEnabled) {
                p1.Disconnect();
            }
        }

        /// <summary>
        /// Returns an access with auto-commit off for use in transactions. Pooled mode creates a
        /// new one each call. Non-pooled mode lazily creates one shared instance under the "ROOT"
        /// lock, using the same double-checked pattern as AcquireReadAccess.
        /// </summary>
        private IRealDbDataAccess AcquireWriteAccess() {
            IRealDbDataAccess lp;

            if (poolingEnabled)
            {
                lp = this.CreateWriteAccess();
            }
            else
            {
                // If CreateWriteAccess throws, the field stays null and the exception reaches the
                // caller, so the next call tries to create it again.
                if (this.writeAccess == null)
                {
                    lock (GetLock("ROOT", null, null, null))
                    {
                        if (this.writeAccess == null)
                        {
                            this.writeAccess = this.CreateWriteAccess();
                        }
                    }
                }
                lp = this.writeAccess;
            }
            return lp;
        }

        /// <summary>
        /// Opens a new access to the cache database, requires transaction support, and turns
        /// auto-commit off. Each step wraps or raises a driver error on failure. The finally block
        /// disconnects a half-set-up access, so a failed creation never leaves an open connection
        /// behind.
        /// </summary>
        private IRealDbDataAccess CreateWriteAccess() {
            Exception exception;
            
            IRealDbDataAccess realDbDataAccess = null;
            // Stays true until every check has passed. Any throw before the reset below leaves it
            // true, so the finally block disconnects the access.
            bool flag = true;

            try
            {
                try
                {
                    realDbDataAccess = base.Connection.CreateCacheAccess(true);
                    realDbDataAccess.Connect();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    // Connection failures are wrapped as METADATA driver errors. At this point
                    // realDbDataAccess may already be set, and the finally block still disconnects
                    // it.
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while connect to the write realDb.", new object[0]);
                }

                // Save methods rely on BeginTransaction, CommitTransaction and RollbackTransaction
                // to replace rows and status together, so a cache database without transactions is
                // rejected here.
                if (!realDbDataAccess.GetRealDbOptions().SupportTransaction)
                {
                    String str = "The realDB doesn't support transaction! The metadata cache failed!";
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, str, new object[0]);
                    }
                    throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.METADATA, str, new object[0]);
                }

                try
                {
                    // With auto-commit off, deletes and inserts only take effect at
                    // CommitTransaction, and a rollback in a Save method undoes the whole save.
                    realDbDataAccess.SetAutoCommit(false);
                }
                catch (Exception exception2)
                {
                    exception = exception2;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Unable to disable the auto-commit feature.", new object[0]);
                }

                // Success path: clearing the flag hands ownership of the open access to the
                // caller, so the finally block no longer disconnects it.
                flag = false;
                return realDbDataAccess;
            }
            finally
            {
                // Runs for both return and throw. It disconnects only when setup failed after the
                // access object was created.
                if (flag && realDbDataAccess != null)
                {
                    realDbDataAccess.Disconnect();
                }
            }
        }

        /// <summary>
        /// Ends a write started by AcquireWriteAccess. It disconnects pooled accesses and keeps the
        /// shared one open. Save methods call it from finally blocks after commit or rollback.
        /// </summary>
        private void ReleaseWriteAccess(IRealDbDataAccess p1)
        {
            if (poolingEnabled) {
                p1.Disconnect();
            }
        }

        /// <summary>
        /// Must precede all other use. It builds metadataKey, which GetLock needs, and then makes
        /// sure all six cache tables exist. Table creation happens inside EnsureCacheTables under
        /// its own transaction.
        /// </summary>
        public override void InitializeCache() {
            base.InitializeCache();
            KeyBuilder keyBuilder = new KeyBuilder();
            // The cast requires the connection to be a DataConnection, or an InvalidCastException
            // is thrown. Stores whose connections give the same connection string end up with the
            // same key, and so with the same locator in the static Registry.
            keyBuilder.Append(((DataConnection)base.Connection).GetOAuthConnectionString());
            this.metadataKey = keyBuilder.Build();
            // Locking on this instance means two InitializeCache calls on the same store cannot
            // run the table check at the same time.
            lock (this)
            {
                IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
                try
                {
                    // The status table is listed first, so a missing status table is found and
                    // queued for creation before the data tables.
                    this.EnsureCacheTables(realDbDataAccess, new CacheTable[] { this.statusTable, this.objectsTable, this.columnsTable, this.spParamsTable, this.funcParamsTable, this.indexesTable });
                }
                finally
                {
                    this.ReleaseReadAccess(realDbDataAccess);
                }
            }
        }

        /// <summary>
        /// Closes the shared read and write accesses under the "ROOT" lock and releases this
        /// store's key in Registry. Pooled stores return right away, because they keep no open
        /// access between calls.
        /// </summary>
        public override void DisconnectAll()
        {
            if (poolingEnabled)
            {
                // Registry.Release is also skipped on this path, so the key stays registered for
                // pooled stores.
                return;
            }
            if (this.readAccess != null)
            {
                lock (GetLock("ROOT", null, null, null))
                {
                    // The field keeps its reference after disconnect. It is not set back to null
                    // here.
                    this.readAccess.Disconnect();
                }
            }
            if (this.writeAccess != null) {
                lock (GetLock("ROOT", null, null, null))
                {
                    this.writeAccess.Disconnect();
                }
            }
            // Drops this store's entry by key. This needs metadataKey to have been set by
            // InitializeCache.
            Registry.Release(this.metadataKey);
        }

        /// <summary>
        /// p1 to p3 name the catalog, schema and table. p4 picks the level and p5 the kind. "ROOT"
        /// empties all six tables. "TABLE" with p5 "*", "INDEXES" or "COLUMNS" clears that table's
        /// rows and status. Any other p5 commits an empty transaction. A null p5 at "TABLE" throws
        /// "Not Support.", and a null p4 throws on Equals. Both throws happen inside the try, so
        /// the transaction is rolled back.
        /// </summary>
        public override void ClearCache(String p1, String p2, String p3, String p4, String p5)
        {
            // A write access is used because every branch deletes rows, and the deletes become
            // permanent only at the commit below.
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    try
                    {
                        realDbDataAccess.BeginTransaction();
                    }
                    catch (Exception exception1)
                    {
                        exception = exception1;
                        throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                    }
                    if (p4.Equals("ROOT"))
                    {
                        // At "ROOT", each of the six tables is emptied in turn, each query being
                        // closed in its own finally block. Everything sits in one transaction, so
                        // a failure on any table rolls back the earlier deletes too.
                        MetadataQuery sqlTable = this.statusTable.DeleteAllQuery();
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                        sqlTable = this.objectsTable.DeleteAllQuery();
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                        sqlTable = this.columnsTable.DeleteAllQuery();
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                        sqlTable = this.indexesTable.DeleteAllQuery();
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }

                        sqlTable = this.spParamsTable.DeleteAllQuery();
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }

                        sqlTable = this.funcParamsTable.DeleteAllQuery();
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                    }
                    else
                    {
                        if (p4.Equals("TABLE"))
                        {
                            if (p5 == null)
                            {
                                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.METADATA, "Not Support.", new object[0]);
                            }
                            if (p5.Equals("*"))
                            {
                                // Passing null arrays makes WriteColumns and WriteIndexes delete
                                // the rows and the status row for this table without inserting
                                // anything. Afterwards, GetColumns and GetIndexes return null for
                                // it rather than an empty array.
                                this.WriteColumns(realDbDataAccess, p1, p2, p3, null);
                                this.WriteIndexes(realDbDataAccess, p1, p2, p3, null);
                            }
                            else if (p5.Equals("INDEXES"))
                            {
                                this.WriteIndexes(realDbDataAccess, p1, p2, p3, null);
                            }
                            else if (p5.Equals("COLUMNS"))
                            {
                                this.WriteColumns(realDbDataAccess, p1, p2, p3, null);
                            }
                        }
                    }
                    // Commits all deletes together. This is also reached when p5 names no known
                    // kind, in which case nothing was changed.
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception2)
                {
                    // The log text is the same for every branch. The original exception is
                    // rethrown with "throw;", which keeps its stack trace, after a rollback
                    // attempt whose own failure is only logged.
                    exception = exception2;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert IndexInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception3)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Delegates to the "ROOT" branch of ClearCache. The "*" argument is not read on that
        /// branch, so all six tables are emptied.
        /// </summary>
        public override void ClearAllCache() {
            this.ClearCache(null, null, null, "ROOT", "*");
        }

        /// <summary>
        /// Returns the cached catalogs when rows exist. When none do, it returns an empty array if
        /// status is "E" and null otherwise. Status is read either from the global "Catalogs" entry
        /// or from the "ROOT"/"CATALOG" entry, depending on the full-metadata option.
        /// </summary>
        public override CatalogInfo[] GetCatalogs() {
            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                CatalogInfo[] catalogInfoArray;
                MetadataQuery sqlTable = this.objectsTable.GetCatalogQuery();
                try
                {
                    IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                    catalogInfoArray = this.objectsTable.ReadCatalogs(resultSet);
                }
                finally
                {
                    sqlTable.Close();
                }
                CatalogInfo[] catalogInfoArray1 = catalogInfoArray;
                // Both null and a zero-length array count as no rows, so the status check decides
                // between an empty result and an unknown one.
                if (catalogInfoArray == null || !(catalogInfoArray1.Length > 0))
                {
                    String str = null;
                    // With the full-metadata option for "Catalogs", status is looked up through
                    // GetGlobalStatus with no catalog or schema scope. Otherwise the "ROOT" level
                    // entry is read directly.
                    if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Catalogs"))
                    {
                        str = GetGlobalStatus(realDbDataAccess, "Catalogs", null, null);
                    }
                    else
                    {
                        str = GetStatus(realDbDataAccess, null, null, null, "ROOT", "CATALOG");
                    }
                    // Only "E" turns an empty row set into a known empty answer. A null status, or
                    // any other value, leaves the result unknown, and null is returned.
                    if (StringHelper.IsKeyMatch("E", str))
                    {
                        return new CatalogInfo[0];
                    }
                    return null;
                }
                else
                {
                    return catalogInfoArray1;
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Unlike GetCatalogs, this reads status before any rows. A null status returns null, "E"
        /// returns an empty array, and "F" runs the schema query for catalog p1. Any other value
        /// returns null without querying.
        /// </summary>
        public override SchemaInfo[] GetSchemas(string p1)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                String str = null;
                // The full-metadata option reads one global "CATALOG"/"SCHEMA" status for every
                // catalog. Otherwise the status row scoped to catalog p1 is used.
                if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Schemas"))
                {
                    str = GetGlobalStatus(realDbDataAccess, "Schemas", null, null);
                }
                else
                {
                    str = GetStatus(realDbDataAccess, p1, null, null, "CATALOG", "SCHEMA");
                }
                if (str == null)
                {
                    return null;
                }
                else if (StringHelper.IsKeyMatch("E", str))
                {
                    return new SchemaInfo[0];
                }
                else if (StringHelper.IsKeyMatch("F", str))
                {
                    // Reached only for "F". The rows are returned as read, so an "F" with no
                    // matching rows returns whatever ReadSchemas gives for an empty set.
                    MetadataQuery sqlTable = this.objectsTable.GetSchemaQuery(p1);
                    SchemaInfo[] schemaInfoArray;
                    try
                    {
                        IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                        SchemaInfo[] schemaInfoArray1 = this.objectsTable.ReadSchemas(resultSet);
                        schemaInfoArray = schemaInfoArray1;
                    }
                    finally
                    {
                        sqlTable.Close();
                    }

                    return schemaInfoArray;
                }
                else
                {
                    return null;
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// p4 lists the table types. When it is null, the defaults from TableTypes are used. Status
        /// is merged across every type. When every type has status, the merged value picks "F"
        /// (query rows), "E" (empty array) or null. When any type lacks status, only a named table
        /// is looked up directly.
        /// </summary>
        public override TableInfo[] GetTables(string catalog, string schema, string table, string[] p4)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                // Normalizing first makes status and row lookups use the same catalog and schema
                // form that the Save methods normalize before writing status.
                catalog = NormalizeCatalog(catalog);
                schema = this.NormalizeSchema(schema);
                if (p4 == null)
                {
                    p4 = TableTypes.GetDefaults();
                }
                String str = null;
                // Loops over the types and combines their status with MergeStatus. Example: types
                // {TABLE, VIEW} with status "E" then "F" give "E", then "F". With "F" then null,
                // the result is null and the loop stops early.
                for (int i = 0; i < p4.Length; i++)
                {
                    String str1 = this.GetStatus(realDbDataAccess, catalog, schema, null, "SCHEMA", p4[i]);
                    str = CacheMetadataStore.MergeStatus(str, str1);
                    if (str == null)
                    {
                        break;
                    }
                }
                if (str == null)
                {
                    // Even without complete status for the schema, a single named table may
                    // already be in the cache, for example after SaveTableInfo, so rows are
                    // queried directly for it.
                    if (table != null)
                    {
                        MetadataQuery sqlTable = this.objectsTable.GetTableQuery(catalog, schema, table, p4);
                        TableInfo[] tableInfoArray;
                        try
                        {
                            IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                            TableInfo[] tableInfoArray1 = this.objectsTable.ReadTables(resultSet);
                            // A direct lookup that finds nothing returns null, not an empty array,
                            // so the caller treats the table as not cached.
                            if (tableInfoArray1 == null || !(tableInfoArray1.Length > 0))
                            {
                                return null;
                            }
                            else
                            {
                                tableInfoArray = tableInfoArray1;
                            }
                        }
                        finally
                        {
                            sqlTable.Close();
                        }

                        return tableInfoArray;
                    }
                    else
                    {
                        return null;
                    }
                }
                else if (StringHelper.IsKeyMatch("F", str))
                {
                    // Every requested type has status and at least one is "F", so the rows are
                    // read and returned even if the query matches none.
                    MetadataQuery sqlTable = this.objectsTable.GetTableQuery(catalog, schema, table, p4);
                    try
                    {
                        return this.objectsTable.ReadTables(sqlTable.Execute(realDbDataAccess));
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                }
                else if (StringHelper.IsKeyMatch("E", str))
                {
                    // Every requested type was saved with an empty result, so an empty array is
                    // returned without running a query.
                    return new TableInfo[0];
                }
                else
                {
                    return null;
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Rows first: any procedure rows found are returned. When none are found, status "E" gives
        /// an empty array and anything else gives null. Status comes from the global "Procedures"
        /// entry when the full-metadata option is set, and from the "SCHEMA"/"PROCEDURE" entry of
        /// this catalog and schema otherwise.
        /// </summary>
        public override SpInfo[] GetProcedures(string catalog, string schema, string procedure)
        {

            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                catalog = NormalizeCatalog(catalog);
                schema = this.NormalizeSchema(schema);
                // The procedure argument goes only into the row query. The status lookup below is
                // per schema and ignores it.
                MetadataQuery sqlTable = this.objectsTable.GetProcedureQuery(catalog, schema, procedure);
                SpInfo[] spInfoArray;
                try
                {
                    IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                    spInfoArray = this.objectsTable.ReadProcedures(resultSet);
                }
                finally
                {
                    sqlTable.Close();
                }
                SpInfo[] spInfoArray1 = spInfoArray;
                if (!(spInfoArray1 == null || !(spInfoArray1.Length > 0)))
                {
                    return spInfoArray1;
                }
                else
                {
                    String str = null;
                    if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Procedures"))
                    {
                        str = GetGlobalStatus(realDbDataAccess, "Procedures", null, null);
                    }
                    else
                    {
                        str = GetStatus(realDbDataAccess, catalog, schema, null, "SCHEMA", "PROCEDURE");
                    }
                    if (!StringHelper.IsKeyMatch("E", str))
                    {
                        return null;
                    }
                    else
                    {
                        return new SpInfo[0];
                    }
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Same steps as GetProcedures, using function rows and the "Functions" option or the
        /// "SCHEMA"/"FUNCTION" status entry. Rows found are returned, "E" gives an empty array, and
        /// anything else gives null.
        /// </summary>
        public override SpInfo[] GetFunctions(string catalog, string schema, string function)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                catalog = NormalizeCatalog(catalog);
                schema = this.NormalizeSchema(schema);
                MetadataQuery sqlTable = this.objectsTable.GetFunctionQuery(catalog, schema, function);
                SpInfo[] spInfoArray;
                try
                {
                    IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                    spInfoArray = this.objectsTable.ReadFunctions(resultSet);
                }
                finally
                {
                    sqlTable.Close();
                }
                SpInfo[] spInfoArray1 = spInfoArray;
                if (!(spInfoArray1 == null || !(spInfoArray1.Length > 0)))
                {
                    return spInfoArray1;
                }
                else
                {
                    String str = null;
                    if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Functions"))
                    {
                        str = GetGlobalStatus(realDbDataAccess, "Functions", null, null);
                    }
                    else
                    {
                        str = GetStatus(realDbDataAccess, catalog, schema, null, "SCHEMA", "FUNCTION");
                    }
                    if (!StringHelper.IsKeyMatch("E", str))
                    {
                        return null;
                    }
                    else
                    {
                        return new SpInfo[0];
                    }
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Returns the column rows for one table. When none are found, status "F" returns the array
        /// as read, "E" returns an empty array, and anything else returns null. Status is global
        /// under the "Columns" option, and otherwise scoped to this table at the "TABLE"/"COLUMNS"
        /// level.
        /// </summary>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                catalog = NormalizeCatalog(catalog);
                schema = this.NormalizeSchema(schema);
                MetadataQuery sqlTable = this.columnsTable.GetColumnsQuery(catalog, schema, table);
                ColumnInfo[] columnInfoArray;
                try
                {
                    IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                    columnInfoArray = this.columnsTable.ReadColumns(resultSet);
                }
                finally
                {
                    sqlTable.Close();
                }
                ColumnInfo[] columnInfoArray1 = columnInfoArray;
                if (!(columnInfoArray1 == null || !(columnInfoArray1.Length > 0)))
                {
                    return columnInfoArray1;
                }
                else
                {
                    String str = null;
                    if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Columns"))
                    {
                        str = GetGlobalStatus(realDbDataAccess, "Columns", null, null);
                    }
                    else
                    {
                        str = GetStatus(realDbDataAccess, catalog, schema, table, "TABLE", "COLUMNS");
                    }
                    // The "F" check comes first. When it matches, columnInfoArray1, which here is
                    // either null or empty, is returned unchanged.
                    if (!StringHelper.IsKeyMatch("F", str))
                    {
                        if (!StringHelper.IsKeyMatch("E", str))
                        {
                            return null;
                        }
                        else
                        {
                            return new ColumnInfo[0];
                        }
                    }
                    else
                    {
                        return columnInfoArray1;
                    }
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// p1 to p3 are catalog, schema and procedure. Parameter rows are returned when found.
        /// Otherwise, status at the "PROCEDURE"/"PROCEDUREPARAMETERS" level for that procedure
        /// decides: "E" gives an empty array, anything else gives null. The global lookup is chosen
        /// by the "Procedures" option.
        /// </summary>
        public override SpParameterInfo[] GetProcedureParameters(String p1, String p2, String p3)
        {

            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                p1 = NormalizeCatalog(p1);
                p2 = this.NormalizeSchema(p2);
                MetadataQuery sqlTable = this.spParamsTable.GetParametersQuery(p1, p2, p3);
                SpParameterInfo[] spParameterInfoArray;
                try
                {
                    IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                    spParameterInfoArray = this.spParamsTable.ReadParameters(resultSet);
                }
                finally
                {
                    sqlTable.Close();
                }
                SpParameterInfo[] spParameterInfoArray1 = spParameterInfoArray;
                if (!(spParameterInfoArray1 == null || !(spParameterInfoArray1.Length > 0)))
                {
                    return spParameterInfoArray1;
                }
                else
                {
                    String str = null;
                    if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Procedures"))
                    {
                        str = GetGlobalStatus(realDbDataAccess, "Procedures", null, null);
                    }
                    else
                    {
                        str = GetStatus(realDbDataAccess, p1, p2, p3, "PROCEDURE", "PROCEDUREPARAMETERS");
                    }
                    if (!StringHelper.IsKeyMatch("E", str))
                    {
                        return null;
                    }
                    else
                    {
                        return new SpParameterInfo[0];
                    }
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            } 
        }

        /// <summary>
        /// Same steps as GetProcedureParameters, but it uses funcParamsTable and the
        /// "FUNCTION"/"FUNCTIONPARAMETERS" status level. The global lookup is chosen by the
        /// "Functions" option.
        /// </summary>
        public override SpParameterInfo[] GetFunctionParameters(String p1, String p2, String p3)
        {

            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                p1 = NormalizeCatalog(p1);
                p2 = this.NormalizeSchema(p2);
                MetadataQuery sqlTable = this.funcParamsTable.GetParametersQuery(p1, p2, p3);
                SpParameterInfo[] spParameterInfoArray;
                try
                {
                    IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                    spParameterInfoArray = this.funcParamsTable.ReadParameters(resultSet);
                }
                finally
                {
                    sqlTable.Close();
                }
                SpParameterInfo[] spParameterInfoArray1 = spParameterInfoArray;
                if (!(spParameterInfoArray1 == null || !(spParameterInfoArray1.Length > 0)))
                {
                    return spParameterInfoArray1;
                }
                else
                {
                    String str = null;
                    if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Functions"))
                    {
                        str = GetGlobalStatus(realDbDataAccess, "Functions", null, null);
                    }
                    else
                    {
                        str = GetStatus(realDbDataAccess, p1, p2, p3, "FUNCTION", "FUNCTIONPARAMETERS");
                    }
                    if (!StringHelper.IsKeyMatch("E", str))
                    {
                        return null;
                    }
                    else
                    {
                        return new SpParameterInfo[0];
                    }
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            } 
        }

        /// <summary>
        /// p1 to p3 are catalog, schema and table. Index rows are returned when found. Otherwise,
        /// the "TABLE"/"INDEXES" status, or the global "Indexes" status under the full-metadata
        /// option, decides: "E" gives an empty array, anything else gives null.
        /// </summary>
        public override IndexInfo[] GetIndexes(String p1, String p2, String p3)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireReadAccess();
            try
            {
                p1 = NormalizeCatalog(p1);
                p2 = this.NormalizeSchema(p2);
                MetadataQuery sqlTable = this.indexesTable.GetIndexesQuery(p1, p2, p3);
                IndexInfo[] indexInfoArray;
                try
                {
                    IResultSet resultSet = sqlTable.Execute(realDbDataAccess);
                    indexInfoArray = this.indexesTable.ReadIndexes(resultSet);
                }
                finally
                {
                    sqlTable.Close();
                }
                IndexInfo[] indexInfoArray1 = indexInfoArray;
                if (!(indexInfoArray1 == null || !(indexInfoArray1.Length > 0)))
                {
                    return indexInfoArray1;
                }
                else
                {
                    String str = null;
                    if (ConnectionHelpers.HasFullMetadataOption(base.Connection, "Indexes"))
                    {
                        str = GetGlobalStatus(realDbDataAccess, "Indexes", null, null);
                    }
                    else
                    {
                        str = GetStatus(realDbDataAccess, p1, p2, p3, "TABLE", "INDEXES");
                    }
                    if (!StringHelper.IsKeyMatch("E", str))
                    {
                        return null;
                    }
                    else
                    {
                        return new IndexInfo[0];
                    }
                }
            }
            finally
            {
                this.ReleaseReadAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Always an empty array whatever the arguments, which matches SavePrimaryKeys storing
        /// nothing.
        /// </summary>
        public override PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
        {
            return new PrimaryKeyInfo[0];
         }

        /// <summary>
        /// Always an empty array for every type value, which matches SaveForeignKeys storing
        /// nothing.
        /// </summary>
        public override ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int type)
        {
            return new ForeignKeyInfo[0];
         }

        /// <summary>
        /// Replaces every cached catalog row and the "ROOT"/"CATALOG" status in one transaction.
        /// The status becomes "F" when p1 has entries, and "E" when p1 is null or empty.
        /// </summary>
        public override void SaveCatalogs(CatalogInfo[] p1)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> listUU = new ItemCollection<SqlTable>();
                    listUU.Add(this.statusTable.GetTable());
                    listUU.Add(this.objectsTable.GetTable());
                    // Locks the status and objects tables. If locking throws, the exception is
                    // caught and only kept in a local, so the save continues and still depends on
                    // the transaction alone.
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(listUU, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }

                    // The delete runs whether or not new catalogs follow, so saving an empty array
                    // clears every earlier catalog row.
                    MetadataQuery sqlTable = this.objectsTable.DeleteCatalogQuery();
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    if (p1 != null && p1.Length > 0)
                    {
                        // Inserts run only through the batch interface. They happen only when the
                        // access implements IBatchOperationMgr.
                        SqlParser sqlParser = this.objectsTable.CatalogInsertParser();
                        if (realDbDataAccess is EvdeFen.Sql.IBatchOperationMgr)
                        {
                            // The same four parameter objects are refilled for every row before
                            // AddBatch. p0 gets a row number, p1 the name, p2 the serialized
                            // object, and p3 the timestamp.
                            QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                            QueryParameter queryParameter1 = new QueryParameter("p1", 16, null);
                            QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                            // The timestamp is taken once, so every row in this batch carries the
                            // same time.
                            QueryParameter queryParameter3 = new QueryParameter("p3", 6, DateValue.Now());
                            QueryParameterCollection queryParameterCollections = new QueryParameterCollection(4);
                            queryParameterCollections.Add(queryParameter);
                            queryParameterCollections.Add(queryParameter1);
                            queryParameterCollections.Add(queryParameter2);
                            queryParameterCollections.Add(queryParameter3);
                            EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)realDbDataAccess;
                            ValueConverter4 converter = new ValueConverter4();
                            for (int i = 0; i < p1.Length; i++)
                            {
                                // Row numbers start at 1. For three catalogs, p0 gets 1, 2 and 3.
                                queryParameter.SetValue((object)(1 + i));
                                queryParameter1.SetValue((object)p1[i].GetCatalogName());
                                queryParameter2.SetValue((object)converter.Serialize(p1[i]));
                                iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                            }
                            // ClearBatch runs in the finally block, so a failed ExecuteBatch does
                            // not leave queued rows on the access. This matters when that access
                            // is the shared non-pooled one.
                            try
                            {
                                iBatchOperationMgr.ExecuteBatch();
                            }
                            finally
                            {
                                iBatchOperationMgr.ClearBatch();
                            }
                        }
                    }

                    // Removes the earlier root-level status entry so that the single insert below
                    // leaves exactly one current value.
                    ItemCollection<String> listUU1 = new ItemCollection<String>();
                    listUU1.Add("Catalogs");
                    sqlTable = this.statusTable.DeleteStatusQuery(null, null, null, "ROOT", listUU1);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    // Example: p1 with two catalogs gives "F", and p1 null or with length 0 gives
                    // "E". GetCatalogs returns an empty array only for "E".
                    String str = p1 != null && p1.Length > 0 ? "F" : "E";
                    sqlTable = this.statusTable.InsertStatusQuery(null, null, null, "ROOT", "CATALOG", str);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    // Unlock failures are swallowed, so the commit below still runs. Any table
                    // locks then end with the transaction.
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    // Rows and status become visible together here. Any earlier failure goes to
                    // the catch block, and a rollback undoes both.
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    // Logs, tries a rollback (a rollback failure is only logged), then rethrows
                    // the original error to the caller.
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert CatalogInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// p1 is the catalog. Replaces that catalog's schema rows and its "CATALOG"/"SCHEMA" status
        /// in one transaction. The status is "F" for a non-empty p2 and "E" for a null or empty
        /// one.
        /// </summary>
        public override void SaveSchemas(String p1, SchemaInfo[] p2)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> lockedTables = new ItemCollection<SqlTable>();
                    lockedTables.Add(this.statusTable.GetTable());
                    lockedTables.Add(this.objectsTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(lockedTables, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }

                    // The delete uses the catalog exactly as passed, while the status scope below
                    // may be normalized or dropped.
                    MetadataQuery sqlTable = this.objectsTable.DeleteSchemaQuery(p1);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    if (p2 != null && p2.Length > 0)
                    {
                        SqlParser sqlParser = this.objectsTable.SchemaInsertParser();
                        if (realDbDataAccess is EvdeFen.Sql.IBatchOperationMgr)
                        {
                            // Five reused parameters: the row number, catalog name, schema name,
                            // serialized schema object, and one timestamp shared by the batch.
                            QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                            QueryParameter queryParameter1 = new QueryParameter("p1", 16, null);
                            QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                            QueryParameter queryParameter3 = new QueryParameter("p3", 16, null);
                            QueryParameter queryParameter4 = new QueryParameter("p4", 6, DateValue.Now());
                            QueryParameterCollection queryParameterCollections = new QueryParameterCollection(5);
                            queryParameterCollections.Add(queryParameter);
                            queryParameterCollections.Add(queryParameter1);
                            queryParameterCollections.Add(queryParameter2);
                            queryParameterCollections.Add(queryParameter3);
                            queryParameterCollections.Add(queryParameter4);
                            EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)realDbDataAccess;
                            ValueConverter4 converter = new ValueConverter4();
                            for (int i = 0; i < p2.Length; i++)
                            {
                                queryParameter.SetValue((object)(1 + i));
                                queryParameter1.SetValue((object)p2[i].GetCatalogName());
                                queryParameter2.SetValue((object)p2[i].GetSchemaName());
                                queryParameter3.SetValue((object)converter.Serialize(p2[i]));
                                iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                            }
                            try
                            {
                                iBatchOperationMgr.ExecuteBatch();
                            }
                            finally
                            {
                                iBatchOperationMgr.ClearBatch();
                            }
                        }
                    }
                    // With the full-metadata option "Schema", status is kept globally with a null
                    // catalog. Otherwise it is scoped to the normalized catalog.
                    if (!ConnectionHelpers.HasFullMetadataOption(base.Connection, "Schema"))
                    {
                        p1 = NormalizeCatalog(p1);
                    }
                    else
                    {
                        p1 = null;
                    }
                    ItemCollection<String> listUU = new ItemCollection<String>();
                    listUU.Add("SCHEMA");
                    sqlTable = this.statusTable.DeleteStatusQuery(p1, null, null, "CATALOG", listUU);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    // "F" for at least one schema. "E" for null or none, which GetSchemas turns
                    // into an empty array.
                    String str = p2 != null && p2.Length > 0 ? "F" : "E";
                    sqlTable = this.statusTable.InsertStatusQuery(p1, null, null, "CATALOG", "SCHEMA", str);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert CatalogInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// catalog, schema and table scope the rows to replace. p4 lists table types and p5 holds
        /// the new rows. Rows are replaced for any scope. Per-type status rows are written only
        /// when table is null, meaning a whole schema was saved.
        /// </summary>
        public override void SaveTables(string catalog, string schema, string table, string[] p4, TableInfo[] p5)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> listUU = new ItemCollection<SqlTable>();
                    listUU.Add(this.statusTable.GetTable());
                    listUU.Add(this.objectsTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(listUU, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }
                    // The table types in p4 go to the delete as passed, including null. The
                    // defaults are only substituted later, for the status step.
                    MetadataQuery sqlTable = this.objectsTable.DeleteTableQuery(catalog, schema, table, p4);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    if (p5 != null && p5.Length > 0)
                    {
                        // A bulk copy is tried first, with a batch size of 4000 and a timeout of
                        // 1800 as set here. When CreateBulkCopy returns null, the code falls back
                        // to batched inserts.
                        LoadOptions ky = new LoadOptions();
                        ky.BatchSize = 4000;
                        ky.Timeout = 1800;
                        IRealDbBulkCopy realDbBulkCopy = realDbDataAccess.CreateBulkCopy(ky.Timeout, ky.BatchSize);
                        if (realDbBulkCopy != null)
                        {
                            try
                            {
                                // Enlisting the bulk copy in the access's transaction lets the
                                // commit or rollback below cover these rows together with the
                                // delete and the status.
                                realDbBulkCopy.SetTransaction(realDbDataAccess.GetDbTransaction());
                                realDbBulkCopy.SetDestinationTable(this.objectsTable.GetTable());
                                // ToDataTable turns p5 into the rows for the objects table, which
                                // SetDestinationTable named just before.
                                realDbBulkCopy.WriteToServer(this.objectsTable.ToDataTable(p5));
                            }
                            finally
                            {
                                realDbBulkCopy.Close();
                            }
                        }
                        else
                        {
                            // Fallback path. Ten reused parameters carry the row number, names,
                            // type, properties, remark, hidden flag, serialized object and one
                            // shared timestamp.
                            SqlParser sqlParser = this.objectsTable.TableInsertParser();
                            if (realDbDataAccess is EvdeFen.Sql.IBatchOperationMgr)
                            {
                                QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                                QueryParameter queryParameter1 = new QueryParameter("p1", 16, null);
                                QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                                QueryParameter queryParameter3 = new QueryParameter("p3", 16, null);
                                QueryParameter queryParameter4 = new QueryParameter("p4", 16, null);
                                QueryParameter queryParameter5 = new QueryParameter("p5", 16, null);
                                QueryParameter queryParameter6 = new QueryParameter("p6", 16, null);
                                QueryParameter queryParameter7 = new QueryParameter("p7", 3, null);
                                QueryParameter queryParameter8 = new QueryParameter("p8", 16, null);
                                QueryParameter queryParameter9 = new QueryParameter("p9", 6, DateValue.Now());
                                QueryParameterCollection queryParameterCollections = new QueryParameterCollection(10);
                                queryParameterCollections.Add(queryParameter);
                                queryParameterCollections.Add(queryParameter1);
                                queryParameterCollections.Add(queryParameter2);
                                queryParameterCollections.Add(queryParameter3);
                                queryParameterCollections.Add(queryParameter4);
                                queryParameterCollections.Add(queryParameter5);
                                queryParameterCollections.Add(queryParameter6);
                                queryParameterCollections.Add(queryParameter7);
                                queryParameterCollections.Add(queryParameter8);
                                queryParameterCollections.Add(queryParameter9);
                                EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)realDbDataAccess;
                                ValueConverter4 converter = new ValueConverter4();
                                for (int i = 0; i < p5.Length; i++)
                                {
                                    // Row numbers start at 1. The other values come straight from
                                    // each TableInfo.
                                    queryParameter.SetValue((object)(1 + i));
                                    queryParameter1.SetValue((object)p5[i].GetCatalogName());
                                    queryParameter2.SetValue((object)p5[i].GetSchemaName());
                                    queryParameter3.SetValue((object)p5[i].GetTableName());
                                    queryParameter4.SetValue((object)p5[i].GetTableType());
                                    queryParameter5.SetValue((object)p5[i].GetProperties());
                                    queryParameter6.SetValue((object)p5[i].GetRemark());
                                    queryParameter7.SetValue((object)p5[i].GetIsHidden());
                                    queryParameter8.SetValue((object)converter.Serialize(p5[i]));
                                    iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                                }
                                try
                                {
                                    if (p5.Length > 0)
                                    {
                                        iBatchOperationMgr.ExecuteBatch();
                                    }
                                }
                                finally
                                {
                                    iBatchOperationMgr.ClearBatch();
                                }
                            }
                        }
                    }
                    // A save for one named table, such as the one from SaveTableInfo, changes rows
                    // only. Schema-level status is left as it was.
                    if (table == null)
                    {
                        String str = NormalizeCatalog(catalog);
                        String str1 = this.NormalizeSchema(schema);
                        if (p4 == null)
                        {
                            // Null types fall back to the same defaults that GetTables uses, so
                            // the status rows written here line up with what GetTables reads.
                            p4 = TableTypes.GetDefaults();
                        }
                        ItemCollection<String> listUU1 = new ItemCollection<String>();
                        for (int i = 0; i < p4.Length; i++)
                        {
                            listUU1.Add(p4[i]);
                        }
                        // Deletes the status rows of every listed type at once, before the
                        // per-type inserts.
                        sqlTable = this.statusTable.DeleteStatusQuery(str, str1, null, "SCHEMA", listUU1);
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                        // A null p5 leaves the schema without status for these types, so GetTables
                        // then returns null for them.
                        if (p5 != null)
                        {
                            // One value for all types. Example: p4 = {TABLE, VIEW} with three rows
                            // gives "F" for TABLE and "F" for VIEW.
                            String str2 = p5.Length > 0 ? "F" : "E";
                            for (int i = 0; i < p4.Length; i++)
                            {
                                sqlTable = this.statusTable.InsertStatusQuery(str, str1, null, "SCHEMA", p4[i], str2);
                                try
                                {
                                    sqlTable.Execute(realDbDataAccess);
                                }
                                finally
                                {
                                    sqlTable.Close();
                                }
                            }
                        }
                    }
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert TableInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// p1 to p3 are catalog, schema and procedure, and p4 holds the rows. Procedure rows are
        /// always replaced. Schema-level "PROCEDURE" status is updated only when p3 is null.
        /// </summary>
        public override void SaveProcedures(String p1, String p2, String p3, SpInfo[] p4)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> lockedTables = new ItemCollection<SqlTable>();
                    lockedTables.Add(this.statusTable.GetTable());
                    lockedTables.Add(this.objectsTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(lockedTables, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }

                    MetadataQuery sqlTable = this.objectsTable.DeleteProcedureQuery(p1, p2, p3);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    if (p4 != null && p4.Length > 0)
                    {
                        // Batched insert with eight reused parameters: the row number from 1,
                        // catalog, schema, name, type, description, serialized object, and one
                        // timestamp for all rows.
                        SqlParser sqlParser = this.objectsTable.ProcedureInsertParser();
                        if (realDbDataAccess is EvdeFen.Sql.IBatchOperationMgr)
                        {
                            QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                            QueryParameter queryParameter1 = new QueryParameter("p1", 16, null);
                            QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                            QueryParameter queryParameter3 = new QueryParameter("p3", 16, null);
                            QueryParameter queryParameter4 = new QueryParameter("p4", 16, null);
                            QueryParameter queryParameter5 = new QueryParameter("p5", 16, null);
                            QueryParameter queryParameter6 = new QueryParameter("p6", 16, null);
                            QueryParameter queryParameter7 = new QueryParameter("p7", 6, DateValue.Now());
                            QueryParameterCollection queryParameterCollections = new QueryParameterCollection(10);
                            queryParameterCollections.Add(queryParameter);
                            queryParameterCollections.Add(queryParameter1);
                            queryParameterCollections.Add(queryParameter2);
                            queryParameterCollections.Add(queryParameter3);
                            queryParameterCollections.Add(queryParameter4);
                            queryParameterCollections.Add(queryParameter5);
                            queryParameterCollections.Add(queryParameter6);
                            queryParameterCollections.Add(queryParameter7);
                            EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)realDbDataAccess;
                            ValueConverter4 converter = new ValueConverter4();
                            for (int i = 0; i < p4.Length; i++)
                            {
                                queryParameter.SetValue((object)(1 + i));
                                queryParameter1.SetValue((object)p4[i].GetCatalogName());
                                queryParameter2.SetValue((object)p4[i].GetSchemaName());
                                queryParameter3.SetValue((object)p4[i].GetProcedureName());
                                queryParameter4.SetValue((object)p4[i].GetProcedureType());
                                queryParameter5.SetValue((object)p4[i].GetDescription());
                                queryParameter6.SetValue((object)converter.Serialize(p4[i]));
                                iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                            }
                            try
                            {
                                iBatchOperationMgr.ExecuteBatch();
                            }
                            finally
                            {
                                iBatchOperationMgr.ClearBatch();
                            }
                        }
                    }
                    // A save for one named procedure leaves the schema status as it was.
                    if (p3 == null)
                    {
                        String str1;
                        String str2;
                        // Without the "Procedures" full-metadata option, status is scoped to the
                        // normalized catalog and schema. With it, both are null, giving one global
                        // status row.
                        if (!ConnectionHelpers.HasFullMetadataOption(base.Connection, "Procedures"))
                        {
                            str1 = NormalizeCatalog(p1);
                            str2 = this.NormalizeSchema(p2);
                        }
                        else
                        {
                            str1 = null;
                            str2 = null;
                        }
                        ItemCollection<String> listUU = new ItemCollection<String>();
                        listUU.Add("PROCEDURE");
                        sqlTable = this.statusTable.DeleteStatusQuery(str1, str2, null, "SCHEMA", listUU);
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                        // "F" when at least one procedure was saved, "E" otherwise. GetProcedures
                        // returns an empty array only for "E".
                        String str = p4 != null && p4.Length > 0 ? "F" : "E";
                        sqlTable = this.statusTable.InsertStatusQuery(str1, str2, null, "SCHEMA", "PROCEDURE", str);
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                    }
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert TableInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// p1 to p3 are catalog, schema and function, and p4 holds the rows. Row replacement and
        /// status update are split into WriteFunctions and WriteFunctionStatus. Both run inside
        /// this method's transaction and table locks, so both take effect together at commit.
        /// </summary>
        public override void SaveFunctions(String p1, String p2, String p3, SpInfo[] p4)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> lockedTables = new ItemCollection<SqlTable>();
                    lockedTables.Add(this.statusTable.GetTable());
                    lockedTables.Add(this.objectsTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(lockedTables, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }
                    // Rows come before status, so the status row is written only after the delete
                    // and insert have succeeded.
                    this.WriteFunctions(realDbDataAccess, p1, p2, p3, p4);
                    this.WriteFunctionStatus(realDbDataAccess, p1, p2, p3, p4);
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert TableInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// p1 to p3 name the table and p4 holds its columns. Only the status and columns tables are
        /// locked. WriteColumns does the delete, insert and status work inside this transaction.
        /// </summary>
        public override void SaveColumns(String p1, String p2, String p3, ColumnInfo[] p4)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> listUU = new ItemCollection<SqlTable>();
                    listUU.Add(this.statusTable.GetTable());
                    listUU.Add(this.columnsTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(listUU, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }

                    this.WriteColumns(realDbDataAccess, p1, p2, p3, p4);
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert ColumnInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// p1 to p3 are catalog, schema and procedure, and p4 holds the parameter rows. Rows are
        /// replaced, and then the "PROCEDURE"/"PROCEDUREPARAMETERS" status row is removed. A new
        /// "E" row is written only when p4 is an empty array.
        /// </summary>
        public override void SaveProcedureParameters(String p1, String p2, String p3, SpParameterInfo[] p4)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> lockedTables = new ItemCollection<SqlTable>();
                    lockedTables.Add(this.statusTable.GetTable());
                    lockedTables.Add(this.spParamsTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(lockedTables, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }

                    MetadataQuery sqlTable = this.spParamsTable.DeleteParametersQuery(p1, p2, p3);
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    if (p4 != null && p4.Length > 0)
                    {
                        // Eighteen reused parameters, ending with one timestamp shared by the
                        // batch.
                        SqlParser sqlParser = this.spParamsTable.InsertParser();
                        if (realDbDataAccess is EvdeFen.Sql.IBatchOperationMgr)
                        {
                            QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                            QueryParameter queryParameter1 = new QueryParameter("p1", 11, null);
                            QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                            QueryParameter queryParameter3 = new QueryParameter("p3", 16, null);
                            QueryParameter queryParameter4 = new QueryParameter("p4", 16, null);
                            QueryParameter queryParameter5 = new QueryParameter("p5", 16, null);
                            QueryParameter queryParameter6 = new QueryParameter("p6", 16, null);
                            QueryParameter queryParameter7 = new QueryParameter("p7", 11, null);
                            QueryParameter queryParameter8 = new QueryParameter("p8", 11, null);
                            QueryParameter queryParameter9 = new QueryParameter("p9", 11, null);
                            QueryParameter queryParameter10 = new QueryParameter("p10", 11, null);
                            QueryParameter queryParameter11 = new QueryParameter("p11", 11, null);
                            QueryParameter queryParameter12 = new QueryParameter("p12", 3, null);
                            QueryParameter queryParameter13 = new QueryParameter("p13", 3, null);
                            QueryParameter queryParameter14 = new QueryParameter("p14", 16, null);
                            QueryParameter queryParameter15 = new QueryParameter("p15", 16, null);
                            QueryParameter queryParameter16 = new QueryParameter("p16", 16, null);
                            QueryParameter queryParameter17 = new QueryParameter("p17", 6, DateValue.Now());
                            QueryParameterCollection queryParameterCollections = new QueryParameterCollection(18);
                            queryParameterCollections.Add(queryParameter);
                            queryParameterCollections.Add(queryParameter1);
                            queryParameterCollections.Add(queryParameter2);
                            queryParameterCollections.Add(queryParameter3);
                            queryParameterCollections.Add(queryParameter4);
                            queryParameterCollections.Add(queryParameter5);
                            queryParameterCollections.Add(queryParameter6);
                            queryParameterCollections.Add(queryParameter7);
                            queryParameterCollections.Add(queryParameter8);
                            queryParameterCollections.Add(queryParameter9);
                            queryParameterCollections.Add(queryParameter10);
                            queryParameterCollections.Add(queryParameter11);
                            queryParameterCollections.Add(queryParameter12);
                            queryParameterCollections.Add(queryParameter13);
                            queryParameterCollections.Add(queryParameter14);
                            queryParameterCollections.Add(queryParameter15);
                            queryParameterCollections.Add(queryParameter16);
                            queryParameterCollections.Add(queryParameter17);
                            EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)realDbDataAccess;
                            ValueConverter4 converter = new ValueConverter4();
                            for (Int32 i = 0; i < p4.Length; i++)
                            {
                                SpParameterInfo spParameterInfo = p4[i];
                                // p0 is the position in p4, starting at 1, while p1 is the ordinal
                                // the parameter info itself reports. The two are set separately.
                                queryParameter.SetValue((object)(1 + i));
                                queryParameter1.SetValue((object)spParameterInfo.GetOrdinal());
                                queryParameter2.SetValue((object)spParameterInfo.GetId());
                                queryParameter3.SetValue((object)spParameterInfo.GetCatalogName());
                                queryParameter4.SetValue((object)spParameterInfo.GetSchemaName());
                                queryParameter5.SetValue((object)spParameterInfo.GetProcedureName());
                                queryParameter6.SetValue((object)spParameterInfo.GetParameterName());
                                queryParameter7.SetValue((object)spParameterInfo.GetParamType());
                                queryParameter8.SetValue((object)spParameterInfo.GetDataType());
                                queryParameter9.SetValue((object)spParameterInfo.GetColumnSize());
                                queryParameter10.SetValue((object)spParameterInfo.GetPrecision());
                                queryParameter11.SetValue((object)spParameterInfo.GetScale());
                                queryParameter12.SetValue((object)spParameterInfo.GetIsNullable());
                                queryParameter13.SetValue((object)spParameterInfo.GetIsRequired());
                                queryParameter14.SetValue((object)spParameterInfo.GetDataTypeName());
                                queryParameter15.SetValue((object)spParameterInfo.GetDescription());
                                queryParameter16.SetValue((object)converter.Serialize(spParameterInfo));
                                iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                            }
                            try
                            {
                                iBatchOperationMgr.ExecuteBatch();
                            }
                            finally
                            {
                                iBatchOperationMgr.ClearBatch();
                            }
                        }
                    }
                    // Status rows use the normalized catalog and schema. The row delete above used
                    // p1 and p2 exactly as passed.
                    String str = NormalizeCatalog(p1);
                    String str1 = this.NormalizeSchema(p2);
                    // With the "SPParameters" full-metadata option, the status delete and insert
                    // use null scope, so one global row covers all procedures.
                    Boolean flag = ConnectionHelpers.HasFullMetadataOption(base.Connection, "SPParameters");
                    if (flag)
                    {
                        sqlTable = this.statusTable.DeleteObjectStatusQuery(null, null, null, "PROCEDURE", new String[] { "PROCEDUREPARAMETERS" });
                    }
                    else
                    {
                        sqlTable = this.statusTable.DeleteObjectStatusQuery(str, str1, p3, "PROCEDURE", new String[] { "PROCEDUREPARAMETERS" });
                    }
                    try
                    {
                        sqlTable.Execute(realDbDataAccess);
                    }
                    finally
                    {
                        sqlTable.Close();
                    }
                    // Reset so the block below runs only when an insert was chosen.
                    sqlTable = null;
                    // Only an explicitly empty array records "E". A non-empty p4 leaves no status
                    // row, so GetProcedureParameters relies on the rows it finds, and a null p4
                    // leaves the procedure with no result recorded.
                    if (p4 != null && p4.Length == 0)
                    {
                        if (flag)
                        {
                            sqlTable = this.statusTable.InsertStatusQuery(null, null, null, "PROCEDURE", "PROCEDUREPARAMETERS", "E");
                        }
                        else
                        {
                            sqlTable = this.statusTable.InsertStatusQuery(str, str1, p3, "PROCEDURE", "PROCEDUREPARAMETERS", "E");
                        }
                    }
                    // Runs only when the branch above chose an insert.
                    if (sqlTable != null)
                    {
                        try
                        {
                            sqlTable.Execute(realDbDataAccess);
                        }
                        finally
                        {
                            sqlTable.Close();
                        }
                    }
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert SpParameterInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }            
        }

        /// <summary>
        /// p1 to p3 are catalog, schema and function, and p4 holds the parameter rows. The work is
        /// split between WriteFunctionParameters (rows) and WriteFunctionParameterStatus (status),
        /// and both commit or roll back together with this transaction.
        /// </summary>
        public override void SaveFunctionParameters(String p1, String p2, String p3, SpParameterInfo[] p4)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> lockedTables = new ItemCollection<SqlTable>();
                    lockedTables.Add(this.statusTable.GetTable());
                    lockedTables.Add(this.funcParamsTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(lockedTables, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }
                    this.WriteFunctionParameters(realDbDataAccess, p1, p2, p3, p4);
                    this.WriteFunctionParameterStatus(realDbDataAccess, p1, p2, p3, p4);
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert SpParameterInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
             }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Replaces one table's index rows and index status through WriteIndexes. Only the status
        /// and indexes tables are locked.
        /// </summary>
        public override void SaveIndexes(String catalog, String schema, String table, IndexInfo[] indexInfos)
        {
            IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
            try
            {
                Exception exception;

                try
                {
                    realDbDataAccess.BeginTransaction();
                }
                catch (Exception exception1)
                {
                    exception = exception1;
                    throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.METADATA, exception, "Error while beginning transaction", new object[0]);
                }
                try
                {
                    ItemCollection<SqlTable> listUU = new ItemCollection<SqlTable>();
                    listUU.Add(this.statusTable.GetTable());
                    listUU.Add(this.indexesTable.GetTable());
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).LockTables(listUU, RealDbDataAccess.ModeTwoAlt);
                    }
                    catch (Exception exception2)
                    {
                        exception = exception2;
                    }
                    this.WriteIndexes(realDbDataAccess, catalog, schema, table, indexInfos);
                    try
                    {
                        ((RealDbDataAccess)realDbDataAccess).UnlockTables();
                    }
                    catch (Exception exception3)
                    {
                        exception = exception3;
                    }
                    realDbDataAccess.CommitTransaction();
                }
                catch (Exception exception4)
                {
                    exception = exception4;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(1, LogModule.MetaStorage, "Error while insert IndexInfo into the cache database. " + StringHelper.GetMessage(exception), new object[0]);
                    }
                    try
                    {
                        realDbDataAccess.RollbackTransaction();
                    }
                    catch (Exception exception5)
                    {
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, "Error while rollback transaction. " + StringHelper.GetMessage(exception), new object[0]);
                        }
                    }
                    throw;
                }
            }
            finally
            {
                this.ReleaseWriteAccess(realDbDataAccess);
            }
        }

        /// <summary>
        /// Stores nothing. GetPrimaryKeys always answers with an empty array.
        /// </summary>
        public override void SavePrimaryKeys(string catalog, string schema, string table, PrimaryKeyInfo[] primaryKeyInfos)
        {
        }

        /// <summary>
        /// Stores nothing. GetForeignKeys always answers with an empty array.
        /// </summary>
        public override void SaveForeignKeys(string catalog, string schema, string table, int type, ForeignKeyInfo[] foreignKeyInfos)
        {
        }

        /// <summary>
        /// Returns NumericBounds.Zero whatever the connection properties are. The expire time
        /// derived from "DbCacheExpireTime" is given to each cache table in EnsureCacheTables
        /// instead.
        /// </summary>
        public override long GetExpireTicks() {
            return NumericBounds.Zero;
        }
        
        /// <summary>
        /// Returns the lock object that the shared locator gives for the given scope. The locator
        /// is looked up once by metadataKey and then reused, so InitializeCache should run first
        /// for the lookup to use the right key.
        /// </summary>
        public override Object GetLock(String p1, String p2, String p3, String p4)
        {
            Object obj;
            if (this.locator == null)
            {
                // The lookup goes through the static Registry, so stores whose key is equal use
                // the same lookup.
                this.locator = Registry.GetLocator(this.metadataKey);
            }
            obj = this.locator.GetLock(p1, p2, p3, p4);
            return obj;
        }

        /// <summary>
        /// Same lazy lookup as GetLock, but it returns the locator's entry-level lock for the given
        /// scope.
        /// </summary>
        public override Object GetEntryLock(String p1, String p2, String p3, String p4)
        {
            Object obj;
            if (this.locator == null)
            {
                this.locator = Registry.GetLocator(this.metadataKey);
            }
            obj = this.locator.GetEntryLock(p1, p2, p3, p4);
            return obj;
        }

        /// <summary>
        /// Adds one table only when a lookup does not already find it. GetTables with a table name
        /// and one type either finds the row or returns null or empty. In that case SaveTables
        /// writes just this row, and with a non-null table name it leaves schema status as it was.
        /// </summary>
        public override void SaveTableInfo(TableInfo p1)
        {
            // The type is read from p1 itself, so the check and the save below cover exactly that
            // one type.
            TableInfo[] tableInfoArray = this.GetTables(p1.GetCatalogName(), p1.GetSchemaName(), p1.GetTableName(), new String[] { p1.GetTableType() });
            TableInfo[] tableInfoArray1 = tableInfoArray;
            if (tableInfoArray == null || !(tableInfoArray1.Length > 0))
            {
                this.SaveTables(p1.GetCatalogName(), p1.GetSchemaName(), p1.GetTableName(), new String[] { p1.GetTableType() }, new TableInfo[] { p1 });
                return;
            }
        }

        /// <summary>
        /// Saves p2 as the columns of table p1 only when GetColumns finds none. When the table
        /// already has cached columns, p2 is ignored.
        /// </summary>
        public override void SaveColumnInfo(SqlTable p1, ColumnInfo[] p2)
        {
            ColumnInfo[] columnInfoArray = this.GetColumns(p1.GetCatalog(), p1.GetSchema(), p1.GetName());
            ColumnInfo[] columnInfoArray1 = columnInfoArray;
            if (columnInfoArray == null || !(columnInfoArray1.Length > 0))
            {
                this.SaveColumns(p1.GetCatalog(), p1.GetSchema(), p1.GetName(), p2);
                return;
            }
        }

        /// <summary>
        /// Combines status across table types. A null p2 gives null, and "F" in either value wins.
        /// Traces: (null,"E") gives "E", ("E","E") gives "E", ("F","E") gives "F", ("E","F") gives
        /// "F". Any other p2 returns p1, so at the first step, where p1 is null, it gives null and
        /// GetTables stops its loop.
        /// </summary>
        private static String MergeStatus(String p1, String p2)
        {
            String obj;

            if (p2 == null)
            {
                return null;
            }
            else if (p2.Equals("E"))
            {
                // "E" becomes the result only at the start. Later, "E" falls through and keeps p1,
                // so an earlier "F" survives.
                if (p1 == null)
                {
                    obj = "E";
                    return obj;
                }
            }

            if (p2.Equals("F"))
            {
                obj = "F";
            }
            else
            {
                obj = p1;
            }
            return obj;
        }

        /// <summary>
        /// p1 is an access whose transaction the caller owns, and p2 to p4 are catalog, schema and
        /// table. Deletes the table's column rows, inserts p5 by bulk copy or batch, then rewrites
        /// the "TABLE"/"COLUMNS" status. With a null p5, rows and status are only removed.
        /// </summary>
        private void WriteColumns(IRealDbDataAccess p1, String p2, String p3, String p4, ColumnInfo[] p5)
        {
            MetadataQuery sqlTable = this.columnsTable.DeleteColumnsQuery(p2, p3, p4);
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
            // Nothing is inserted for a null or empty p5. The difference between the two shows up
            // only in the status step.
            if (p5 != null && p5.Length > 0)
            {
                LoadOptions ky = new LoadOptions();
                ky.BatchSize = 4000;
                ky.Timeout = 1800;
                // Same limits as SaveTables: batch size 4000 and a timeout of 1800. A null result
                // switches to the batched insert.
                IRealDbBulkCopy realDbBulkCopy = p1.CreateBulkCopy(ky.Timeout, ky.BatchSize);
                if (realDbBulkCopy != null)
                {
                    try
                    {
                        // Enlisting the bulk copy in the caller's transaction keeps these rows
                        // under that transaction's commit or rollback.
                        realDbBulkCopy.SetTransaction(p1.GetDbTransaction());
                        realDbBulkCopy.SetDestinationTable(this.columnsTable.GetTable());
                        realDbBulkCopy.WriteToServer(this.columnsTable.ToDataTable(p5));
                    }
                    finally
                    {
                        realDbBulkCopy.Close();
                    }
                }
                else
                {
                    SqlParser sqlParser = this.columnsTable.InsertParser();
                    if (p1 is EvdeFen.Sql.IBatchOperationMgr)
                    {
                        // Twenty-one reused parameters, ending with one timestamp shared by the
                        // batch.
                        QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                        QueryParameter queryParameter1 = new QueryParameter("p1", 16, null);
                        QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                        QueryParameter queryParameter3 = new QueryParameter("p3", 16, null);
                        QueryParameter queryParameter4 = new QueryParameter("p4", 16, null);
                        QueryParameter queryParameter5 = new QueryParameter("p5", 11, null);
                        QueryParameter queryParameter6 = new QueryParameter("p6", 11, null);
                        QueryParameter queryParameter7 = new QueryParameter("p7", 11, null);
                        QueryParameter queryParameter8 = new QueryParameter("p8", 11, null);
                        QueryParameter queryParameter9 = new QueryParameter("p9", 11, null);
                        QueryParameter queryParameter10 = new QueryParameter("p10", 3, null);
                        QueryParameter queryParameter11 = new QueryParameter("p11", 3, null);
                        QueryParameter queryParameter12 = new QueryParameter("p12", 3, null);
                        QueryParameter queryParameter13 = new QueryParameter("p13", 3, null);
                        QueryParameter queryParameter14 = new QueryParameter("p14", 3, null);
                        QueryParameter queryParameter15 = new QueryParameter("p15", 3, null);
                        QueryParameter queryParameter16 = new QueryParameter("p16", 3, null);
                        QueryParameter queryParameter17 = new QueryParameter("p17", 16, null);
                        QueryParameter queryParameter18 = new QueryParameter("p18", 16, null);
                        QueryParameter queryParameter19 = new QueryParameter("p19", 16, null);
                        QueryParameter queryParameter20 = new QueryParameter("p20", 6, DateValue.Now());
                        QueryParameterCollection queryParameterCollections = new QueryParameterCollection(21);
                        queryParameterCollections.Add(queryParameter);
                        queryParameterCollections.Add(queryParameter1);
                        queryParameterCollections.Add(queryParameter2);
                        queryParameterCollections.Add(queryParameter3);
                        queryParameterCollections.Add(queryParameter4);
                        queryParameterCollections.Add(queryParameter5);
                        queryParameterCollections.Add(queryParameter6);
                        queryParameterCollections.Add(queryParameter7);
                        queryParameterCollections.Add(queryParameter8);
                        queryParameterCollections.Add(queryParameter9);
                        queryParameterCollections.Add(queryParameter10);
                        queryParameterCollections.Add(queryParameter11);
                        queryParameterCollections.Add(queryParameter12);
                        queryParameterCollections.Add(queryParameter13);
                        queryParameterCollections.Add(queryParameter14);
                        queryParameterCollections.Add(queryParameter15);
                        queryParameterCollections.Add(queryParameter16);
                        queryParameterCollections.Add(queryParameter17);
                        queryParameterCollections.Add(queryParameter18);
                        queryParameterCollections.Add(queryParameter19);
                        queryParameterCollections.Add(queryParameter20);
                        EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)p1;
                        ValueConverter4 converter = new ValueConverter4();
                        for (int i = 0; i < p5.Length; i++)
                        {
                            ColumnInfo columnInfo = p5[i];
                            // Unlike the other writers, p0 here takes the column's own ordinal
                            // rather than a running row number.
                            queryParameter.SetValue((object)columnInfo.GetOrdinal());
                            queryParameter1.SetValue((object)columnInfo.GetCatalogName());
                            queryParameter2.SetValue((object)columnInfo.GetSchemaName());
                            queryParameter3.SetValue((object)columnInfo.GetTableName());
                            queryParameter4.SetValue((object)columnInfo.GetColumnName());
                            queryParameter5.SetValue((object)columnInfo.GetColumnSize());
                            queryParameter6.SetValue((object)columnInfo.GetPrecision());
                            queryParameter7.SetValue((object)columnInfo.GetScale());
                            queryParameter8.SetValue((object)columnInfo.GetDataType());
                            queryParameter9.SetValue((object)columnInfo.GetBinaryDataType());
                            queryParameter10.SetValue((object)columnInfo.GetIsDbGenerated());
                            queryParameter11.SetValue((object)columnInfo.GetIsOwnedByDB());
                            queryParameter12.SetValue((object)columnInfo.GetIsHidden());
                            queryParameter13.SetValue((object)columnInfo.GetIsNullable());
                            queryParameter14.SetValue((object)columnInfo.GetIsReadonly());
                            queryParameter15.SetValue((object)columnInfo.GetIsKey());
                            queryParameter16.SetValue((object)columnInfo.GetIsAutoIncrement());
                            queryParameter17.SetValue((object)columnInfo.GetDescription());
                            queryParameter18.SetValue((object)columnInfo.GetReference());
                            queryParameter19.SetValue((object)converter.Serialize(columnInfo));
                            iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                        }
                        try
                        {
                            iBatchOperationMgr.ExecuteBatch();
                        }
                        finally
                        {
                            iBatchOperationMgr.ClearBatch();
                        }
                    }
                }
            }
            // Status is always scoped by the normalized catalog and schema, even though the row
            // delete above used the raw values.
            String str = NormalizeCatalog(p2);
            String str1 = this.NormalizeSchema(p3);
            // With the "Columns" full-metadata option, the delete covers the global status row as
            // well as any scoped one. A global "F" or "E" is then chosen from p5.
            Boolean fi = ConnectionHelpers.HasFullMetadataOption(base.Connection, "Columns");
            if (fi)
            {
                sqlTable = this.statusTable.DeleteObjectStatusQuery(null, null, null, "TABLE", new String[] { "COLUMNS" });
            }
            else
            {
                sqlTable = this.statusTable.DeleteObjectStatusQuery(str, str1, p4, "TABLE", new String[] { "COLUMNS" });
            }
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
            sqlTable = null;
            // Global path: an empty p5 picks "E", and a non-empty one picks "F". This is the only
            // case where a non-empty save records "F" for columns.
            if (fi && p5 != null)
            {
                if (p5.Length == 0)
                {
                    sqlTable = this.statusTable.InsertStatusQuery(null, null, null, "TABLE", "COLUMNS", "E");
                }
                else if (p5.Length > 0)
                {
                    sqlTable = this.statusTable.InsertStatusQuery(null, null, null, "TABLE", "COLUMNS", "F");
                }
            }
            // An empty p5 always picks the scoped "E" row. When the global branch also matched,
            // this replaces that choice, so only the scoped "E" row is written.
            if (p5 != null && p5.Length == 0)
            {
                sqlTable = this.statusTable.InsertStatusQuery(str, str1, p4, "TABLE", "COLUMNS", "E");
            }
            // sqlTable is null when nothing was picked, for example with a null p5, or with a
            // non-empty p5 without the full-metadata option.
            if (sqlTable != null)
            {
                try
                {
                    sqlTable.Execute(p1);
                }
                finally
                {
                    sqlTable.Close();
                }
            }
        }

        /// <summary>
        /// p1 is the caller's transactional access, and p2 to p4 are catalog, schema and table.
        /// Deletes the table's index rows, batch-inserts p5, removes the "TABLE" status of kind
        /// "INDEX", and writes "E" back only when p5 is an empty array.
        /// </summary>
        private void WriteIndexes(IRealDbDataAccess p1, String p2, String p3, String p4, IndexInfo[] p5)
        {
            MetadataQuery sqlTable = this.indexesTable.DeleteIndexesQuery(p2, p3, p4);
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
            if (p5 != null && p5.Length > 0)
            {
                SqlParser sqlParser = this.indexesTable.InsertParser();
                if (p1 is EvdeFen.Sql.IBatchOperationMgr)
                {
                    // Thirteen parameters reached by position through Get, ending with a timestamp
                    // shared by the whole batch.
                    QueryParameterCollection queryParameterCollections = new QueryParameterCollection(13);
                    queryParameterCollections.Add(new QueryParameter("p0", 11, null));
                    queryParameterCollections.Add(new QueryParameter("p1", 11, null));
                    queryParameterCollections.Add(new QueryParameter("p2", 16, null));
                    queryParameterCollections.Add(new QueryParameter("p3", 16, null));
                    queryParameterCollections.Add(new QueryParameter("p4", 16, null));
                    queryParameterCollections.Add(new QueryParameter("p5", 16, null));
                    queryParameterCollections.Add(new QueryParameter("p6", 16, null));
                    queryParameterCollections.Add(new QueryParameter("p7", 16, null));
                    queryParameterCollections.Add(new QueryParameter("p8", 3, null));
                    queryParameterCollections.Add(new QueryParameter("p9", 3, null));
                    queryParameterCollections.Add(new QueryParameter("p10", 11, null));
                    queryParameterCollections.Add(new QueryParameter("p11", 16, null));
                    queryParameterCollections.Add(new QueryParameter("p12", 6, DateValue.Now()));
                    EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)p1;
                    ValueConverter4 converter = new ValueConverter4();
                    for (int i = 0; i < p5.Length; i++)
                    {
                        IndexInfo indexInfo = p5[i];
                        // The row number here is i itself, so for two indexes, p0 gets 0 and then
                        // 1.
                        queryParameterCollections.Get(0).SetValue((object)i);
                        queryParameterCollections.Get(1).SetValue((object)indexInfo.GetOrdinal());
                        queryParameterCollections.Get(2).SetValue((object)indexInfo.GetCatalogName());
                        queryParameterCollections.Get(3).SetValue((object)indexInfo.GetSchemaName());
                        queryParameterCollections.Get(4).SetValue((object)indexInfo.GetTableName());
                        queryParameterCollections.Get(5).SetValue((object)indexInfo.GetColumnName());
                        queryParameterCollections.Get(6).SetValue((object)indexInfo.GetIndexName());
                        queryParameterCollections.Get(7).SetValue((object)indexInfo.GetSortOrder());
                        queryParameterCollections.Get(8).SetValue((object)indexInfo.GetIsUnique());
                        queryParameterCollections.Get(9).SetValue((object)indexInfo.GetIsprimary());
                        queryParameterCollections.Get(10).SetValue((object)indexInfo.GetType());
                        queryParameterCollections.Get(11).SetValue((object)converter.Serialize(indexInfo));
                        iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                    }
                    try
                    {
                        iBatchOperationMgr.ExecuteBatch();
                    }
                    finally
                    {
                        iBatchOperationMgr.ClearBatch();
                    }
                }
            }
            String str = NormalizeCatalog(p2);
            String str1 = this.NormalizeSchema(p3);
            // The kind used in both status queries here is "INDEX".
            sqlTable = this.statusTable.DeleteObjectStatusQuery(str, str1, p4, "TABLE", new String[] { "INDEX" });
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
            // Stops for a null p5 or a non-empty one, so "E" is written only when an empty array
            // was passed.
            if (p5 == null || p5.Length != 0)
            {
                return;
            }
            sqlTable = this.statusTable.InsertStatusQuery(str, str1, p4, "TABLE", "INDEX", "E");
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
        }

        /// <summary>
        /// p1 reads the column lists, and p2 lists the tables to check. Each table first gets its
        /// expire time. A table counts as present only when GetColumns returns at least one column.
        /// The tables judged missing are then created together in one transaction on a write
        /// access, and failures are wrapped as METADATA errors.
        /// </summary>
        private void EnsureCacheTables(IDataAccess p1, CacheTable[] p2)
        {
            Int64 num = 0L;
            // The property is in minutes and is turned into milliseconds. Example: 30 gives 30 *
            // 60 * 1000 = 1,800,000. A value of zero or below leaves 0.
            Int64 num1 = base.Connection.GetIntProperty("DbCacheExpireTime", 0);
            if (num1 > 0)
            {
                num = num1 * 60L * 1000L;
            }
            ItemCollection<CacheTable> missingTables = new ItemCollection<CacheTable>();
            for (Int32 i = 0; i < p2.Length; i++)
            {
                Boolean flag = false;
                CacheTable cacheTable = p2[i];
                // A lookup error is logged as a warning and the table is then treated as missing,
                // so one unreadable table does not stop the check of the others.
                try
                {
                    cacheTable.SetExpireTime(num);
                    ColumnInfo[] columnInfoArray = p1.GetColumns(cacheTable.GetTable().GetCatalog(), cacheTable.GetTable().GetSchema(), cacheTable.GetTable().GetName(), null);
                    ColumnInfo[] columnInfoArray1 = columnInfoArray;
                    // A table whose column list comes back null or empty is queued for creation.
                    flag = columnInfoArray != null && columnInfoArray1.Length > 0;
                }
                catch (Exception exception1)
                {
                    Exception exception = exception1;
                    if (base.Logger != null)
                    {
                        base.Logger.Log(2, LogModule.MetaStorage, string.Concat("Warning. It's unable to find the table ", cacheTable.GetTable().GetFullName(), ". \r\n", StringHelper.GetMessage(exception)), new object[0]);
                    }
                }
                if (!flag)
                {
                    if (missingTables == null)
                    {
                        missingTables = new ItemCollection<CacheTable>();
                    }
                    missingTables.Add(cacheTable);
                }
            }
            if (missingTables != null)
            {
                // Creation uses the write access, so all CREATE queries commit or roll back as one
                // unit.
                IRealDbDataAccess realDbDataAccess = this.AcquireWriteAccess();
                try
                {
                    try
                    {
                        realDbDataAccess.BeginTransaction();
                    }
                    catch (Exception exception2)
                    {
                        Exception exception = exception2;
                        // A failure to begin the transaction is wrapped with the underlying
                        // message added to "Unable to create cache tables. ".
                        throw DriverErrors.CreateWrapped(new ErrorRecord(EvdeFen.Sql.ErrorSource.METADATA, 0, string.Concat("Unable to create cache tables. ", exception.Message)), exception);
                    }
                    try
                    {
                        // Tables are created in the order they were found missing, which follows
                        // the order of p2.
                        for (Int32 i = 0; i < missingTables.GetCount(); i++)
                        {
                            CacheTable item = missingTables.ItemAt(i);
                            MetadataQuery sqlTable = item.CreateTableQuery();
                            try
                            {
                                sqlTable.Execute(realDbDataAccess);
                            }
                            finally
                            {
                                sqlTable.Close();
                            }
                        }
                        realDbDataAccess.CommitTransaction();
                    }
                    catch (Exception exception3)
                    {
                        Exception exception = exception3;
                        if (base.Logger != null)
                        {
                            base.Logger.Log(1, LogModule.MetaStorage, StringHelper.GetMessage(exception), new object[0]);
                        }
                        try
                        {
                            realDbDataAccess.RollbackTransaction();
                        }
                        catch (Exception exception4)
                        {
                            if (base.Logger != null)
                            {
                                base.Logger.Log(1, LogModule.MetaStorage, StringHelper.GetMessage(exception), new object[0]);
                            }
                        }
                        // After logging and a rollback attempt, the failure is rethrown wrapped as
                        // a METADATA error, with the original exception attached.
                        throw DriverErrors.CreateWrapped(new ErrorRecord(EvdeFen.Sql.ErrorSource.METADATA, 0, "Unable to create cache tables."), exception);
                    }
                }
                finally
                {
                    this.ReleaseWriteAccess(realDbDataAccess);
                }
            }
        }

        /// <summary>
        /// Returns the first column of the first row matching the scope (p2 catalog, p3 schema, p4
        /// object, p5 level, p6 kind) as a string, or null when no row matches. Callers treat "F"
        /// and "E" specially.
        /// </summary>
        private String GetStatus(IRealDbDataAccess p1, String p2, String p3, String p4, String p5, String p6)
        {
            MetadataQuery sqlTable = this.statusTable.GetStatusQuery(p2, p3, p4, p5, p6);
            String str;
            try
            {
                IResultSet resultSet = sqlTable.Execute(p1);
                // Only the first row is read. Any further matching rows are ignored.
                if (resultSet.Next())
                {
                    String str1 = (String)resultSet.GetValue(0, 16);
                    str = str1;
                    return str;
                }
            }
            finally
            {
                sqlTable.Close();
            }
            str = null;
            return str;
        }

        /// <summary>
        /// Maps a full-metadata option name in p2 to a status query with null catalog, schema and
        /// object, then returns the first row's value or null. For "Tables", p3 supplies the kind.
        /// Any name not listed throws "Unsupported.".
        /// </summary>
        private String GetGlobalStatus(IRealDbDataAccess p1, String p2, String p3, String p4)
        {
            MetadataQuery sqlTable;

            if (p2.Equals("Catalogs"))
            {
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "ROOT", "CATALOG");
            }
            else if (p2.Equals("Schemas"))
            {
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "CATALOG", "SCHEMA");
            }
            else if (p2.Equals("Tables"))
            {
                // For "Tables", p3 must hold the table type whose global status is wanted.
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "SCHEMA", p3);
            }
            else if (p2.Equals("Columns"))
            {
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "TABLE", "COLUMNS");
            }
            else if (p2.Equals("Procedures"))
            {
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "SCHEMA", "PROCEDURE");
            }
            else if (p2.Equals("Functions"))
            {
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "SCHEMA", "FUNCTION");
            }
            else if (p2.Equals("Indexes"))
            {
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "TABLE", "INDEXES");
            }
            else
            {
                if (!p2.Equals("SPParameters"))
                {
                    throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.METADATA, "Unsupported.", new object[0]);
                }
                sqlTable = this.statusTable.GetStatusQuery(null, null, null, "PROCEDURE", "PROCEDUREPARAMETERS");
            }
            String str;
            try
            {
                IResultSet resultSet = sqlTable.Execute(p1);
                if (resultSet.Next())
                {
                    String str1 = (String)resultSet.GetValue(0, 16);
                    str = str1;
                    return str;
                }
            }
            finally
            {
                sqlTable.Close();
            }
            str = null;
            return str;
        }

        /// <summary>
        /// p1 is the caller's transactional access, and p2 to p4 are catalog, schema and function.
        /// Deletes the matching function rows, then batch-inserts p5 with running row numbers from
        /// 1. It does not touch status, which WriteFunctionStatus handles.
        /// </summary>
        private void WriteFunctions(IRealDbDataAccess p1, String p2, String p3, String p4, SpInfo[] p5)
        {
            MetadataQuery sqlTable = this.objectsTable.DeleteFunctionQuery(p2, p3, p4);
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
            if (p5 != null && p5.Length > 0)
            {
                SqlParser sqlParser = this.objectsTable.FunctionInsertParser();
                if (p1 is EvdeFen.Sql.IBatchOperationMgr)
                {
                    QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                    QueryParameter queryParameter1 = new QueryParameter("p1", 16, null);
                    QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                    QueryParameter queryParameter3 = new QueryParameter("p3", 16, null);
                    QueryParameter queryParameter4 = new QueryParameter("p4", 16, null);
                    QueryParameter queryParameter5 = new QueryParameter("p5", 16, null);
                    QueryParameter queryParameter6 = new QueryParameter("p6", 16, null);
                    // The timestamp is read once here, so all inserted rows share it.
                    QueryParameter queryParameter7 = new QueryParameter("p7", 6, DateValue.Now());
                    QueryParameterCollection queryParameterCollections = new QueryParameterCollection(10);
                    queryParameterCollections.Add(queryParameter);
                    queryParameterCollections.Add(queryParameter1);
                    queryParameterCollections.Add(queryParameter2);
                    queryParameterCollections.Add(queryParameter3);
                    queryParameterCollections.Add(queryParameter4);
                    queryParameterCollections.Add(queryParameter5);
                    queryParameterCollections.Add(queryParameter6);
                    queryParameterCollections.Add(queryParameter7);
                    EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)p1;
                    ValueConverter4 converter = new ValueConverter4();
                    for (int i = 0; i < p5.Length; i++)
                    {
                        queryParameter.SetValue((object)(1 + i));
                        queryParameter1.SetValue((object)p5[i].GetCatalogName());
                        queryParameter2.SetValue((object)p5[i].GetSchemaName());
                        queryParameter3.SetValue((object)p5[i].GetProcedureName());
                        queryParameter4.SetValue((object)p5[i].GetProcedureType());
                        queryParameter5.SetValue((object)p5[i].GetDescription());
                        queryParameter6.SetValue((object)converter.Serialize(p5[i]));
                        iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                    }
                    try
                    {
                        iBatchOperationMgr.ExecuteBatch();
                    }
                    finally
                    {
                        iBatchOperationMgr.ClearBatch();
                    }
                }
            }
        }

        /// <summary>
        /// Writes schema-level "FUNCTION" status, and only when p4 is null, that is, when a whole
        /// schema of functions was saved. The old row is deleted and one new row inserted: "F" for
        /// a non-empty p5, "E" for a null or empty one.
        /// </summary>
        private void WriteFunctionStatus(IRealDbDataAccess p1, String p2, String p3, String p4, SpInfo[] p5)
        {
            MetadataQuery sqlTable;
            String str;
            String str1;
            Boolean flag;
            ItemCollection<String> listUU;
            String str3 = p5 != null && p5.Length > 0 ? "F" : "E";
            if (p4 == null)
            {
                flag = ConnectionHelpers.HasFullMetadataOption(base.Connection, "Functions");
                // With the "Functions" full-metadata option, catalog and schema become null, so
                // one global status row covers every schema.
                if (flag)
                {
                    str = null;
                    str1 = null;
                }
                else
                {
                    str = NormalizeCatalog(p2);
                    str1 = this.NormalizeSchema(p3);
                }
                listUU = new ItemCollection<String>();
                listUU.Add("FUNCTION");
                sqlTable = this.statusTable.DeleteStatusQuery(str, str1, null, "SCHEMA", listUU);
                try
                {
                    sqlTable.Execute(p1);
                }
                finally
                {
                    sqlTable.Close();
                }
                sqlTable = this.statusTable.InsertStatusQuery(str, str1, null, "SCHEMA", "FUNCTION", str3);
                try
                {
                    sqlTable.Execute(p1);
                }
                finally
                {
                    sqlTable.Close();
                }
            }
        }

        /// <summary>
        /// p1 is the caller's transactional access, and p2 to p4 are catalog, schema and function.
        /// Deletes the matching parameter rows in funcParamsTable, then batch-inserts p5 with the
        /// same eighteen-parameter layout used for procedure parameters. Status is handled in
        /// WriteFunctionParameterStatus.
        /// </summary>
        private void WriteFunctionParameters(IRealDbDataAccess p1, String p2, String p3, String p4, SpParameterInfo[] p5)
        {
            MetadataQuery sqlTable = this.funcParamsTable.DeleteParametersQuery(p2, p3, p4);
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
            if (p5 != null && p5.Length > 0)
            {
                SqlParser sqlParser = this.funcParamsTable.InsertParser();
                if (p1 is EvdeFen.Sql.IBatchOperationMgr)
                {
                    QueryParameter queryParameter = new QueryParameter("p0", 11, null);
                    QueryParameter queryParameter1 = new QueryParameter("p1", 11, null);
                    QueryParameter queryParameter2 = new QueryParameter("p2", 16, null);
                    QueryParameter queryParameter3 = new QueryParameter("p3", 16, null);
                    QueryParameter queryParameter4 = new QueryParameter("p4", 16, null);
                    QueryParameter queryParameter5 = new QueryParameter("p5", 16, null);
                    QueryParameter queryParameter6 = new QueryParameter("p6", 16, null);
                    QueryParameter queryParameter7 = new QueryParameter("p7", 11, null);
                    QueryParameter queryParameter8 = new QueryParameter("p8", 11, null);
                    QueryParameter queryParameter9 = new QueryParameter("p9", 11, null);
                    QueryParameter queryParameter10 = new QueryParameter("p10", 11, null);
                    QueryParameter queryParameter11 = new QueryParameter("p11", 11, null);
                    QueryParameter queryParameter12 = new QueryParameter("p12", 3, null);
                    QueryParameter queryParameter13 = new QueryParameter("p13", 3, null);
                    QueryParameter queryParameter14 = new QueryParameter("p14", 16, null);
                    QueryParameter queryParameter15 = new QueryParameter("p15", 16, null);
                    QueryParameter queryParameter16 = new QueryParameter("p16", 16, null);
                    QueryParameter queryParameter17 = new QueryParameter("p17", 6, DateValue.Now());
                    QueryParameterCollection queryParameterCollections = new QueryParameterCollection(18);
                    queryParameterCollections.Add(queryParameter);
                    queryParameterCollections.Add(queryParameter1);
                    queryParameterCollections.Add(queryParameter2);
                    queryParameterCollections.Add(queryParameter3);
                    queryParameterCollections.Add(queryParameter4);
                    queryParameterCollections.Add(queryParameter5);
                    queryParameterCollections.Add(queryParameter6);
                    queryParameterCollections.Add(queryParameter7);
                    queryParameterCollections.Add(queryParameter8);
                    queryParameterCollections.Add(queryParameter9);
                    queryParameterCollections.Add(queryParameter10);
                    queryParameterCollections.Add(queryParameter11);
                    queryParameterCollections.Add(queryParameter12);
                    queryParameterCollections.Add(queryParameter13);
                    queryParameterCollections.Add(queryParameter14);
                    queryParameterCollections.Add(queryParameter15);
                    queryParameterCollections.Add(queryParameter16);
                    queryParameterCollections.Add(queryParameter17);
                    EvdeFen.Sql.IBatchOperationMgr iBatchOperationMgr = (EvdeFen.Sql.IBatchOperationMgr)p1;
                    ValueConverter4 converter = new ValueConverter4();
                    for (Int32 i = 0; i < p5.Length; i++)
                    {
                        SpParameterInfo spParameterInfo = p5[i];
                        // p0 is the position in p5 starting at 1, and p1 is the ordinal the
                        // parameter info reports.
                        queryParameter.SetValue((object)(1 + i));
                        queryParameter1.SetValue((object)spParameterInfo.GetOrdinal());
                        queryParameter2.SetValue((object)spParameterInfo.GetId());
                        queryParameter3.SetValue((object)spParameterInfo.GetCatalogName());
                        queryParameter4.SetValue((object)spParameterInfo.GetSchemaName());
                        queryParameter5.SetValue((object)spParameterInfo.GetProcedureName());
                        queryParameter6.SetValue((object)spParameterInfo.GetParameterName());
                        queryParameter7.SetValue((object)spParameterInfo.GetParamType());
                        queryParameter8.SetValue((object)spParameterInfo.GetDataType());
                        queryParameter9.SetValue((object)spParameterInfo.GetColumnSize());
                        queryParameter10.SetValue((object)spParameterInfo.GetPrecision());
                        queryParameter11.SetValue((object)spParameterInfo.GetScale());
                        queryParameter12.SetValue((object)spParameterInfo.GetIsNullable());
                        queryParameter13.SetValue((object)spParameterInfo.GetIsRequired());
                        queryParameter14.SetValue((object)spParameterInfo.GetDataTypeName());
                        queryParameter15.SetValue((object)spParameterInfo.GetDescription());
                        queryParameter16.SetValue((object)converter.Serialize(spParameterInfo));
                        iBatchOperationMgr.AddBatch(null, sqlParser, queryParameterCollections);
                    }
                    try
                    {
                        iBatchOperationMgr.ExecuteBatch();
                    }
                    finally
                    {
                        iBatchOperationMgr.ClearBatch();
                    }
                }
            }
        }

        /// <summary>
        /// Removes the "FUNCTION"/"FUNCTIONPARAMETERS" status for this function, or globally under
        /// the "FunctionParameters" option. A new "E" row is written only when p5 is an empty
        /// array.
        /// </summary>
        private void WriteFunctionParameterStatus(IRealDbDataAccess p1, String p2, String p3, String p4, SpParameterInfo[] p5)
        {
            MetadataQuery sqlTable;
            String str = NormalizeCatalog(p2);
            String str1 = this.NormalizeSchema(p3);
            Boolean fi = ConnectionHelpers.HasFullMetadataOption(base.Connection, "FunctionParameters");
            if (fi)
            {
                sqlTable = this.statusTable.DeleteObjectStatusQuery(null, null, null, "FUNCTION", new String[] { "FUNCTIONPARAMETERS" });
            }
            else
            {
                sqlTable = this.statusTable.DeleteObjectStatusQuery(str, str1, p4, "FUNCTION", new String[] { "FUNCTIONPARAMETERS" });
            }
            try
            {
                sqlTable.Execute(p1);
            }
            finally
            {
                sqlTable.Close();
            }
            // Reset so the block below runs only when an insert was chosen.
            sqlTable = null;
            // A non-empty p5 writes no status row, so GetFunctionParameters relies on finding rows
            // for it.
            if (p5 != null && p5.Length == 0)
            {
                if (fi)
                {
                    sqlTable = this.statusTable.InsertStatusQuery(null, null, null, "FUNCTION", "FUNCTIONPARAMETERS", "E");
                }
                else
                {
                    sqlTable = this.statusTable.InsertStatusQuery(str, str1, p4, "FUNCTION", "FUNCTIONPARAMETERS", "E");
                }
            }
            // Runs only when one of the branches above chose an insert.
            if (sqlTable != null)
            {
                try
                {
                    sqlTable.Execute(p1);
                }
                finally
                {
                    sqlTable.Close();
                }
            }
        }

        /// <summary>
        /// Static, so every store in the process shares it. GetLock and GetEntryLock look up
        /// locators in it by metadataKey, and DisconnectAll releases entries from it.
        /// </summary>
        private static CacheRegistry Registry = new CacheRegistry();
    }
}
