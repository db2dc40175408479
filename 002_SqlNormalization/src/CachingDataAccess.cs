/*
 * Serves database metadata (catalogs, schemas, tables, columns, indexes, procedures, functions and
 * their parameters) from a metadata store, falling back to the wrapped IDataAccess and writing
 * what it fetches back into the store. CreateCacheSettings decides per kind, once in the
 * constructor, whether the store is used at all; a disabled kind goes straight to the source.
 * Connect is the only code here that assigns metaCache, so it must run before any lookup of an
 * enabled kind. An enabled lookup tries up to three store reads: an unlocked one when
 * IsCacheFlagSet holds, one under a per-key lock, and one under the "ROOT" lock. Only when all of
 * them miss does it query the source and store the result under a lock from DE. Driver-fault
 * CodedExceptions on the reads lead to the Recover methods or to a bN call before the write; any
 * other CodedException propagates.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
  /// <summary>
  /// Passes the same connection and source to the ProxyIDataAccess base and also keeps its own
  /// references to both, since the overrides below call the source directly on misses and when
  /// caching is off for a kind.
  /// </summary>
  internal class CachingDataAccess : ProxyIDataAccess
  {
    /// <summary>
    /// Null until Connect assigns it. The Get overrides copy it into a local only when their kind
    /// is enabled, so a disabled kind works before Connect, while an enabled kind uses it without a
    /// null check.
    /// </summary>
    private MetadataStoreBase metaCache;

    /// <summary>
    /// Used for the bl calls on every lookup, for option reads through Dh and GetDbOption, and in
    /// Connect to obtain the table-type extension and build the store.
    /// </summary>
    private ConnectionBase connection;

    /// <summary>
    /// Built once in the constructor, and each Get override reads one of its flags. Property or
    /// option changes made after construction therefore do not change caching for this instance.
    /// </summary>
    private ColumnRestriction cacheSettings;

    /// <summary>
    /// The wrapped data access. It is queried for every disabled kind and for every store miss, and
    /// Connect throws when it is null.
    /// </summary>
    private IDataAccess source;

    /// <summary>
    /// Set in Connect from Xw. While it is null, GetTableTypeLetter gives "T" only for a type that
    /// IsKeyMatch pairs with "TABLE".
    /// </summary>
    private ITableTypeExtension tableTypeExtension;

    public CachingDataAccess(ConnectionBase connection, IDataAccess source)
      : base(connection, source)
    {
      this.connection = connection;
      this.source = source;
      // The caching properties are read here. In IsCachingEnabled the try blocks enclose only the
      // Qc calls, so an exception from a property or option read propagates out of the
      // constructor.
      this.cacheSettings = CachingDataAccess.CreateCacheSettings(connection);
    }

    /// <summary>
    /// Returns the catalog list, from the store when one of its reads gives a non-null array. On a
    /// full miss the source result is passed to EV and returned as fetched, even when it is null.
    /// </summary>
    public override CatalogInfo[] GetCatalogs()
    {
      // In CreateCacheSettings, b is assigned together with G from CacheKind.Schema, so catalog
      // and schema caching are switched on and off as one.
      bool b = this.cacheSettings.b;
      CatalogInfo[] catalogs;
      if (!b)
      {
        // With caching off for this kind, the store is never touched, so this branch also works
        // before Connect.
        catalogs = this.source.GetCatalogs();
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        CatalogInfo[] array = null;
        // The unlocked first read is taken only when IsCacheFlagSet finds the NumericBounds.One
        // bits in oU(). A non-null result returns at once; a null one falls through to the locked
        // reads below.
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.oV();
          }
          catch (CodedException om)
          {
            // Only a CodedException for which IsDriverFault is true is handled. Any other code is
            // rethrown with its stack kept, and exceptions of other types are not caught here at
            // all.
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            // RecoverCatalogs reads again under a lock and queries the source only if that read
            // also fails with a driver fault. It can return null, which sends control on to the
            // locked reads.
            array = this.RecoverCatalogs();
          }
          bool flag3 = array != null;
          if (flag3)
          {
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved catalog from MetaCache Success: {0} results", new object[]
            {
              array.Length
            }), new object[0]);
            catalogs = array;
            return catalogs;
          }
        }
        // The object that Di returns for "CATALOG" with null keys is locked for the second read.
        // Callers that lock the same object wait for each other's reads.
        object syncRoot = store.Di("CATALOG", null, null, null);
        lock (syncRoot)
        {
          try
          {
            array = store.oV();
          }
          catch (CodedException om2)
          {
            // A driver fault here is swallowed: array stays null, and the "ROOT" path below reads
            // once more and records any fault it meets.
            bool flag5 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag5)
            {
              throw;
            }
          }
        }
        bool flag6 = array != null;
        if (flag6)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved catalog from MetaCache Success: {0} results", new object[]
          {
            array.Length
          }), new object[0]);
          catalogs = array;
        }
        else
        {
          // The last store read happens under the object Di returns for "ROOT". The source query
          // and the write below still run while this lock is held.
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag8 = false;
            try
            {
              array = store.oV();
            }
            catch (CodedException om3)
            {
              bool flag9 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag9)
              {
                throw;
              }
              // Records that this read failed with a driver fault, so the write below calls bN
              // before EV.
              flag8 = true;
            }
            bool flag10 = array != null;
            if (flag10)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved catalog from MetaCache Success: {0} results", new object[]
              {
                array.Length
              }), new object[0]);
              catalogs = array;
            }
            else
            {
              // All reads missed, so the source is asked. The count in the bl message is 0 when
              // the source returns null.
              array = this.source.GetCatalogs();
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved catalog from LiveServer Success: {0} results", new object[]
              {
                (array == null) ? 0 : array.Length
              }), new object[0]);
              // The write lock comes from DE for "CATALOG" and is nested inside the "ROOT" lock.
              // In this method the order is "ROOT" first, then the DE object.
              object syncRoot3 = store.DE("CATALOG", (string)null, (string)null, (string)null);
              lock (syncRoot3)
              {
                bool flag11 = flag8;
                if (flag11)
                {
                  // Reached only when the "ROOT" read threw a driver fault. bN receives null keys
                  // and the level pair "ROOT" and "CATALOG".
                  store.bN(null, null, null, "ROOT", "CATALOG");
                }
                store.EV(array);
                this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Inserted catalog into MetaCache Success: {0} results", new object[]
                {
                  (array == null) ? 0 : array.Length
                }), new object[0]);
              }
              // The array returned is the one fetched from the source, not a re-read from the
              // store.
              catalogs = array;
            }
          }
        }
      }
      return catalogs;
    }

    /// <summary>
    /// Follows the same layered lookup as GetCatalogs, with the catalog name as the only key. A
    /// null catalog is passed on unchanged and shown as "&lt;NULL&gt;" in the bl messages.
    /// </summary>
    public override SchemaInfo[] GetSchemas(string catalog)
    {
      // G holds the same value as b; both come from CacheKind.Schema.
      bool g = this.cacheSettings.G;
      SchemaInfo[] schemas;
      if (!g)
      {
        schemas = this.source.GetSchemas(catalog);
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        SchemaInfo[] array = null;
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.EC(catalog);
          }
          catch (CodedException om)
          {
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            // RecoverSchemas retries with the same catalog and may fetch from the source. A null
            // return leads on to the locked reads below.
            array = this.RecoverSchemas(catalog);
          }
          bool flag3 = array != null;
          if (flag3)
          {
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved schema from MetaCache: [{0}] Success: {1} results", new object[]
            {
              (catalog == null) ? "<NULL>" : catalog,
              array.Length
            }), new object[0]);
            schemas = array;
            return schemas;
          }
        }
        // This lock key carries the catalog. The "ROOT" lock below passes null for every key.
        object syncRoot = store.Di("SCHEMA", catalog, null, null);
        lock (syncRoot)
        {
          try
          {
            array = store.EC(catalog);
          }
          catch (CodedException om2)
          {
            bool flag5 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag5)
            {
              throw;
            }
          }
        }
        bool flag6 = array != null;
        if (flag6)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved schema from MetaCache: [{0}] Success: {1} results", new object[]
          {
            (catalog == null) ? "<NULL>" : catalog,
            array.Length
          }), new object[0]);
          schemas = array;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag8 = false;
            try
            {
              array = store.EC(catalog);
            }
            catch (CodedException om3)
            {
              bool flag9 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag9)
              {
                throw;
              }
              // Records the driver fault, so bN is called with the level pair "CATALOG" and
              // "SCHEMA" before qF.
              flag8 = true;
            }
            bool flag10 = array != null;
            if (flag10)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (catalog == null) ? "<NULL>" : catalog,
                array.Length
              }), new object[0]);
              schemas = array;
            }
            else
            {
              // The source is queried with the catalog unchanged, and qF receives that same
              // catalog with the result.
              array = this.source.GetSchemas(catalog);
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved schema from LiveServer: [{0}] Success: {1} results", new object[]
              {
                (catalog == null) ? "<NULL>" : catalog,
                (array == null) ? 0 : array.Length
              }), new object[0]);
              // The write lock key from DE includes the catalog, matching the key used by Di for
              // the read lock.
              object syncRoot3 = store.DE("SCHEMA", catalog, (string)null, (string)null);
              lock (syncRoot3)
              {
                bool flag11 = flag8;
                if (flag11)
                {
                  store.bN(catalog, null, null, "CATALOG", "SCHEMA");
                }
                store.qF(catalog, array);
                this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Inserted schema into MetaCache: [{0}] Success: {1} results", new object[]
                {
                  (catalog == null) ? "<NULL>" : catalog,
                  (array == null) ? 0 : array.Length
                }), new object[0]);
              }
              // The array returned is the one fetched from the source, even when it is null.
              schemas = array;
            }
          }
        }
      }
      return schemas;
    }

    /// <summary>
    /// The store and the source are keyed by a narrowed type list, array. It is either the caller's
    /// single-element tableTypes or null, meaning all types. Rows obtained under a null list are
    /// afterwards narrowed to the caller's types by FilterByTableType.
    /// </summary>
    public override TableInfo[] GetTables(string catalog, string schema, string table, string[] tableTypes)
    {
      // e holds the same value as U; both come from CacheKind.Table in CreateCacheSettings.
      bool e = this.cacheSettings.e;
      TableInfo[] tables;
      if (!e)
      {
        tables = this.source.GetTables(catalog, schema, table, tableTypes);
      }
      else
      {
        // The caller's types are pushed down only when all three hold: tableTypes is non-null,
        // QueryFullMetadata does not list both "Tables" and "Views", and Dh returns false for
        // PushAllTableTypesForSchema.
        bool flag = tableTypes != null && (!this.IsQueryFullMetadataFor("Tables") || !this.IsQueryFullMetadataFor("Views")) && !this.connection.Dh(DbOptions.PushAllTableTypesForSchema, false);
        string[] array;
        if (flag)
        {
          // Only a single type is pushed down. Example: tableTypes {"TABLE"} with no full-metadata
          // option gives array {"TABLE"}. {"TABLE","VIEW"} gives null, so the lookup covers all
          // types and the rows are filtered afterwards.
          bool flag2 = tableTypes.Length == 1;
          if (flag2)
          {
            array = tableTypes;
          }
          else
          {
            array = null;
          }
        }
        else
        {
          array = null;
        }
        MetadataStoreBase store = this.metaCache;
        TableInfo[] array2 = null;
        bool flag3 = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag3)
        {
          try
          {
            array2 = store.Db(catalog, schema, table, array);
          }
          catch (CodedException om)
          {
            bool flag4 = !DriverErrorFactory.IsDriverFault(om);
            if (flag4)
            {
              throw;
            }
            array2 = this.RecoverTables(catalog, schema, table, array);
          }
          bool flag5 = array2 != null;
          if (flag5)
          {
            // array is either null or has exactly one element, so array[0] is the whole type key
            // in the bl message.
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved table schema from MetaCache: Table: [{0}] TableType: [{1}] Success: {2} results", new object[]
            {
              (table == null) ? "<NULL>" : table,
              (array == null) ? "<NULL>" : array[0],
              array2.Length
            }), new object[0]);
            // A reference comparison. It is equal when array is the caller's own array or when
            // both are null, and then no filtering is done. Example: tableTypes null gives array
            // null, so the rows come back unfiltered. {"TABLE","VIEW"} gives array null, which is
            // unequal, so only rows whose type QB accepts are kept.
            flag5 = (array == tableTypes);
            if (!flag5)
            {
              array2 = this.FilterByTableType(array2, tableTypes);
            }
            tables = array2;
            return tables;
          }
        }
        // The lock key holds catalog, schema and table, all unchanged from the caller.
        object syncRoot = store.Di("TABLE", catalog, schema, table);
        lock (syncRoot)
        {
          try
          {
            array2 = store.Db(catalog, schema, table, array);
          }
          catch (CodedException om2)
          {
            bool flag6 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag6)
            {
              throw;
            }
          }
        }
        bool flag7 = array2 != null;
        if (flag7)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved table schema from MetaCache: Table: [{0}] TableType: [{1}] Success: {2} results", new object[]
          {
            (table == null) ? "<NULL>" : table,
            (array == null) ? "<NULL>" : array[0],
            array2.Length
          }), new object[0]);
          flag7 = (array == tableTypes);
          if (!flag7)
          {
            array2 = this.FilterByTableType(array2, tableTypes);
          }
          tables = array2;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag9 = false;
            try
            {
              array2 = store.Db(catalog, schema, table, array);
            }
            catch (CodedException om3)
            {
              bool flag10 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag10)
              {
                throw;
              }
              // Records the driver fault, so bN runs with the level pair "SCHEMA" and "TABLE"
              // before br writes the rows.
              flag9 = true;
            }
            bool flag11 = array2 != null;
            if (flag11)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved table schema from MetaCache: Table: [{0}] TableType: [{1}] Success: {2} results", new object[]
              {
                (table == null) ? "<NULL>" : table,
                (array == null) ? "<NULL>" : array[0],
                array2.Length
              }), new object[0]);
              flag11 = (array == tableTypes);
              if (!flag11)
              {
                array2 = this.FilterByTableType(array2, tableTypes);
              }
              tables = array2;
            }
            else
            {
              // The live request can be wider than the caller's request. The table name is passed
              // on only when exact table filtering is supported or a pseudo-table provider is
              // configured. With a wider request, the full result is stored, and the caller's share
              // is read back from the store before the table-type filter below.
              string catalog2 = catalog;
              string schema2 = schema;
              string tableName = null;
              // Both settings are read from DataProvider.OptionBuilder, not from this connection.
              // If either one is set, the table name is passed to the source.
              bool configAsBoolean = DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMetadataTableExactFilter, false);
              bool hasPseudoTables = DataProvider.OptionBuilder.GetConfigAsObject(DbOptions.PseudoTableProvider) != null;
              bool flag12 = !configAsBoolean && !hasPseudoTables;
              if (!flag12)
              {
                tableName = table;
              }
              // ShouldFetchAllTables can widen further, nulling catalog, schema and table name.
              // Example: when QueryFullMetadata lists both "Tables" and "Views", the widening is
              // unconditional.
              bool flag13 = this.ShouldFetchAllTables(tableTypes);
              if (flag13)
              {
                catalog2 = null;
                schema2 = null;
                tableName = null;
              }
              // The source receives the narrowed type list, array. When the caller asked for
              // several types, it never sees that list.
              array2 = this.source.GetTables(catalog2, schema2, tableName, array);
              // The lock is taken with the caller's keys, while bN and br below receive the keys
              // actually sent to the source.
              object syncRoot3 = store.DE("TABLE", catalog, schema, table);
              lock (syncRoot3)
              {
                this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved table schema from LiveServer: Table: [{0}] TableType: [{1}] Success: {2} results", new object[]
                {
                  (table == null) ? "<NULL>" : table,
                  (array == null) ? "<NULL>" : array[0],
                  (array2 == null) ? 0 : array2.Length
                }), new object[0]);
                bool flag14 = flag9;
                if (flag14)
                {
                  // bN and br both get the widened keys, so the stored entry matches what the
                  // source was asked for.
                  store.bN(catalog2, schema2, tableName, "SCHEMA", "TABLE");
                }
                store.br(catalog2, schema2, tableName, array, array2);
                this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Inserted table schema into MetaCache: Table: [{0}] TableType: [{1}] Success: {2} results", new object[]
                {
                  (table == null) ? "<NULL>" : table,
                  (array == null) ? "<NULL>" : array[0],
                  (array2 == null) ? 0 : array2.Length
                }), new object[0]);
              }
              // A widened fetch holds other tables as well. The entry for the requested table is
              // read back from the store under the caller's keys.
              bool flag15 = tableName != table || catalog2 != catalog || schema2 != schema;
              if (flag15)
              {
                array2 = store.Db(catalog, schema, table, array);
              }
              // The same reference rule as on the store paths decides whether the live or
              // read-back rows are narrowed to the caller's types.
              flag13 = (array == tableTypes);
              if (!flag13)
              {
                array2 = this.FilterByTableType(array2, tableTypes);
              }
              tables = array2;
            }
          }
        }
      }
      return tables;
    }

    /// <summary>
    /// Returns the columns of one table, optionally narrowed to one column name. The store reads
    /// take only catalog, schema and table, so a column name is applied in memory with
    /// FilterByColumnName after each store read.
    /// </summary>
    public override ColumnInfo[] GetColumns(string catalog, string schema, string table, string column)
    {
      // K comes from CacheKind.Column, which uses Dj with "cachemetadatatablecolumns" instead of
      // the singular-then-plural property lookup.
      bool k = this.cacheSettings.K;
      ColumnInfo[] columns;
      if (!k)
      {
        columns = this.source.GetColumns(catalog, schema, table, column);
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        ColumnInfo[] array = null;
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.Dl(catalog, schema, table);
          }
          catch (CodedException om)
          {
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            // RecoverColumns gets the column name and narrows by it on every path that returns
            // rows when a name is given.
            array = this.RecoverColumns(catalog, schema, table, column);
          }
          bool flag3 = array != null;
          if (flag3)
          {
            bool flag4 = !StringHelper.IsNullOrEmpty(column);
            if (flag4)
            {
              array = this.FilterByColumnName(array, column);
            }
            // On this path the bl call is made only when GetLogger returns a non-null logger.
            ILogger logger = this.connection.GetLogger();
            bool flag5 = logger != null;
            if (flag5)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved column schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (table == null) ? "<NULL>" : table,
                array.Length
              }), new object[0]);
            }
            columns = array;
            return columns;
          }
        }
        object syncRoot = store.Di("COLUMNS", catalog, schema, table);
        // Evaluated before locking. When QueryFullMetadata lists "Columns", a full miss fetches
        // the columns of all tables instead of this one.
        bool flag6 = this.IsQueryFullMetadataFor("Columns");
        lock (syncRoot)
        {
          try
          {
            array = store.Dl(catalog, schema, table);
          }
          catch (CodedException om2)
          {
            bool flag7 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag7)
            {
              throw;
            }
          }
        }
        bool flag8 = array != null;
        if (flag8)
        {
          bool flag9 = !StringHelper.IsNullOrEmpty(column);
          if (flag9)
          {
            array = this.FilterByColumnName(array, column);
          }
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved column schema from MetaCache: [{0}] Success: {1} results", new object[]
          {
            (table == null) ? "<NULL>" : table,
            array.Length
          }), new object[0]);
          columns = array;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag11 = false;
            try
            {
              array = store.Dl(catalog, schema, table);
            }
            catch (CodedException om3)
            {
              bool flag12 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag12)
              {
                throw;
              }
              flag11 = true;
            }
            bool flag13 = array != null;
            if (flag13)
            {
              bool flag14 = !StringHelper.IsNullOrEmpty(column);
              if (flag14)
              {
                array = this.FilterByColumnName(array, column);
              }
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved column schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (table == null) ? "<NULL>" : table,
                array.Length
              }), new object[0]);
              columns = array;
              return columns;
            }
            // These are the keys sent to the source. With full metadata all three become null and
            // the column name is dropped, so the request is not limited to this table or column.
            string catalog2 = catalog;
            string schema2 = schema;
            string memoryTable = table;
            bool flag15 = flag6;
            if (flag15)
            {
              catalog2 = null;
              schema2 = null;
              memoryTable = null;
            }
            array = this.source.GetColumns(catalog2, schema2, memoryTable, flag6 ? null : column);
            // A fetch for one column of one table returns here without a store write. The store
            // key has no column part, so writing these rows under the table's key would leave
            // later table-wide reads with only that column.
            bool flag16 = flag6 || StringHelper.IsNullOrEmpty(column);
            if (!flag16)
            {
              columns = array;
              return columns;
            }
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved column schema from LiveServer: [{0}] Success: {1} results", new object[]
            {
              (table == null) ? "<NULL>" : table,
              (array == null) ? 0 : array.Length
            }), new object[0]);
            // The lock uses the caller's keys, while bN and Dg use the possibly widened keys that
            // went to the source.
            object syncRoot3 = store.DE("COLUMNS", catalog, schema, table);
            lock (syncRoot3)
            {
              bool flag17 = flag11;
              if (flag17)
              {
                // Reached only after a driver fault on the "ROOT" read; the level pair is "TABLE"
                // and "COLUMNS".
                store.bN(catalog2, schema2, memoryTable, "TABLE", "COLUMNS");
              }
              store.Dg(catalog2, schema2, memoryTable, array);
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Inserted column schema into MetaCache: [{0}] Success: {1} results", new object[]
              {
                (catalog2 == null) ? "<NULL>" : catalog2,
                (array == null) ? 0 : array.Length
              }), new object[0]);
            }
          }
          // After a full fetch, the rows cover every table. The store is read again under the
          // caller's keys and then narrowed by column name. Without full metadata the live rows
          // are returned as fetched: either the name was empty, or the early return above already
          // handled it.
          bool flag18 = flag6;
          if (flag18)
          {
            array = store.Dl(catalog, schema, table);
            bool flag19 = !StringHelper.IsNullOrEmpty(column);
            if (flag19)
            {
              array = this.FilterByColumnName(array, column);
            }
          }
          columns = array;
        }
      }
      return columns;
    }

    /// <summary>
    /// Follows the same layered lookup, keyed by catalog, schema and table. Types are not narrowed,
    /// rows are not filtered, and the source gets the caller's keys unchanged.
    /// </summary>
    public override IndexInfo[] GetIndexes(string catalog, string schema, string table)
    {
      // r comes from CacheKind.Index, where a non-empty "cachemetadataindex" property takes
      // precedence over "cachemetadataindexes".
      bool r = this.cacheSettings.r;
      IndexInfo[] indexes;
      if (!r)
      {
        indexes = this.source.GetIndexes(catalog, schema, table);
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        IndexInfo[] array = null;
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.DC(catalog, schema, table);
          }
          catch (CodedException om)
          {
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            array = this.RecoverIndexes(catalog, schema, table);
          }
          bool flag3 = array != null;
          if (flag3)
          {
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved indexes schema from MetaCache: [{0}] Success: {1} results", new object[]
            {
              (table == null) ? "<NULL>" : table,
              array.Length
            }), new object[0]);
            indexes = array;
            return indexes;
          }
        }
        object syncRoot = store.Di("INDEXES", catalog, schema, table);
        lock (syncRoot)
        {
          try
          {
            array = store.DC(catalog, schema, table);
          }
          catch (CodedException om2)
          {
            bool flag5 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag5)
            {
              throw;
            }
          }
        }
        bool flag6 = array != null;
        if (flag6)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved indexes schema from MetaCache: [{0}] Success: {1} results", new object[]
          {
            (table == null) ? "<NULL>" : table,
            array.Length
          }), new object[0]);
          indexes = array;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag8 = false;
            try
            {
              array = store.DC(catalog, schema, table);
            }
            catch (CodedException om3)
            {
              bool flag9 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag9)
              {
                throw;
              }
              // Records the driver fault, so bN is called with the level pair "TABLE" and
              // "INDEXES" before DX.
              flag8 = true;
            }
            bool flag10 = array != null;
            if (flag10)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved indexes schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (table == null) ? "<NULL>" : table,
                array.Length
              }), new object[0]);
              indexes = array;
            }
            else
            {
              array = this.source.GetIndexes(catalog, schema, table);
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved indexes schema from LiveServer: [{0}] Success: {1} results", new object[]
              {
                (table == null) ? "<NULL>" : table,
                (array == null) ? 0 : array.Length
              }), new object[0]);
              // The write lock key from DE matches the read lock key used with Di: "INDEXES" plus
              // the caller's keys.
              object syncRoot3 = store.DE("INDEXES", catalog, schema, table);
              lock (syncRoot3)
              {
                bool flag11 = flag8;
                if (flag11)
                {
                  store.bN(catalog, schema, table, "TABLE", "INDEXES");
                }
                store.DX(catalog, schema, table, array);
                this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Inserted indexes schema into MetaCache: [{0}] Success: {1} results", new object[]
                {
                  (table == null) ? "<NULL>" : table,
                  (array == null) ? 0 : array.Length
                }), new object[0]);
              }
              indexes = array;
            }
          }
        }
      }
      return indexes;
    }

    /// <summary>
    /// Uses the same layered lookup for procedures. The three-string DE call supplies the store
    /// result that is tested for null, while the four-string DE call supplies the write lock.
    /// </summary>
    public override SpInfo[] GetProcedures(string catalog, string schema, string procName)
    {
      // c comes from CacheKind.Procedure, through Dj with "cachemetadataprocedures".
      bool c = this.cacheSettings.c;
      SpInfo[] procedures;
      if (!c)
      {
        procedures = this.source.GetProcedures(catalog, schema, procName);
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        SpInfo[] array = null;
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.DE(catalog, schema, procName);
          }
          catch (CodedException om)
          {
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            array = this.RecoverProcedures(catalog, schema, procName);
          }
          bool flag3 = array != null;
          if (flag3)
          {
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure schema from MetaCache: [{0}] Success: {1} results", new object[]
            {
              (procName == null) ? "<NULL>" : procName,
              array.Length
            }), new object[0]);
            procedures = array;
            return procedures;
          }
        }
        object syncRoot = store.Di("PROCEDURE", catalog, schema, procName);
        lock (syncRoot)
        {
          try
          {
            array = store.DE(catalog, schema, procName);
          }
          catch (CodedException om2)
          {
            bool flag5 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag5)
            {
              throw;
            }
          }
        }
        bool flag6 = array != null;
        if (flag6)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure schema from MetaCache: [{0}] Success: {1} results", new object[]
          {
            (procName == null) ? "<NULL>" : procName,
            array.Length
          }), new object[0]);
          procedures = array;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag8 = false;
            try
            {
              array = store.DE(catalog, schema, procName);
            }
            catch (CodedException om3)
            {
              bool flag9 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag9)
              {
                throw;
              }
              // Records the driver fault, so bN is called with the level pair "SCHEMA" and
              // "PROCEDURE" before Dw.
              flag8 = true;
            }
            bool flag10 = array != null;
            if (flag10)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (procName == null) ? "<NULL>" : procName,
                array.Length
              }), new object[0]);
              procedures = array;
            }
            else
            {
              array = this.source.GetProcedures(catalog, schema, procName);
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure schema from LiveServer: [{0}] Success: {1} results", new object[]
              {
                (procName == null) ? "<NULL>" : procName,
                (array == null) ? 0 : array.Length
              }), new object[0]);
              object syncRoot3 = store.DE("PROCEDURE", catalog, schema, procName);
              lock (syncRoot3)
              {
                bool flag11 = flag8;
                if (flag11)
                {
                  store.bN(catalog, schema, procName, "SCHEMA", "PROCEDURE");
                }
                store.Dw(catalog, schema, procName, array);
                this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Inserted procedure schema into MetaCache: [{0}] Success: {1} results", new object[]
                {
                  (procName == null) ? "<NULL>" : procName,
                  (array == null) ? 0 : array.Length
                }), new object[0]);
              }
              procedures = array;
            }
          }
        }
      }
      return procedures;
    }

    /// <summary>
    /// Uses the same layered lookup for procedure parameters, with DN as the read and Do as the
    /// write. The keys are catalog, schema and procedure name.
    /// </summary>
    public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procName)
    {
      // N comes from CacheKind.ProcedureParameter, through Dj with
      // "cachemetadataprocedureparameters".
      bool n = this.cacheSettings.N;
      SpParameterInfo[] procedureParameters;
      if (!n)
      {
        procedureParameters = this.source.GetProcedureParameters(catalog, schema, procName);
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        SpParameterInfo[] array = null;
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.DN(catalog, schema, procName);
          }
          catch (CodedException om)
          {
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            array = this.RecoverProcedureParameters(catalog, schema, procName);
          }
          bool flag3 = array != null;
          if (flag3)
          {
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure parameters schema from MetaCache: [{0}] Success: {1} results", new object[]
            {
              (procName == null) ? "<NULL>" : procName,
              array.Length
            }), new object[0]);
            procedureParameters = array;
            return procedureParameters;
          }
        }
        object syncRoot = store.Di("PARAMETERS", catalog, schema, procName);
        lock (syncRoot)
        {
          try
          {
            array = store.DN(catalog, schema, procName);
          }
          catch (CodedException om2)
          {
            bool flag5 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag5)
            {
              throw;
            }
          }
        }
        bool flag6 = array != null;
        if (flag6)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure parameters schema from MetaCache: [{0}] Success: {1} results", new object[]
          {
            (procName == null) ? "<NULL>" : procName,
            array.Length
          }), new object[0]);
          procedureParameters = array;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag8 = false;
            try
            {
              array = store.DN(catalog, schema, procName);
            }
            catch (CodedException om3)
            {
              bool flag9 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag9)
              {
                throw;
              }
              // Records the driver fault, so bN is called with the level pair "PROCEDURE" and
              // "PARAMETERS" before Do.
              flag8 = true;
            }
            bool flag10 = array != null;
            if (flag10)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure parameters schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (procName == null) ? "<NULL>" : procName,
                array.Length
              }), new object[0]);
              procedureParameters = array;
            }
            else
            {
              array = this.source.GetProcedureParameters(catalog, schema, procName);
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved procedure parameters schema from LiveServer: [{0}] Success: {1} results", new object[]
              {
                (procName == null) ? "<NULL>" : procName,
                (array == null) ? 0 : array.Length
              }), new object[0]);
              object syncRoot3 = store.DE("PARAMETERS", catalog, schema, procName);
              lock (syncRoot3)
              {
                bool flag11 = flag8;
                if (flag11)
                {
                  store.bN(catalog, schema, procName, "PROCEDURE", "PARAMETERS");
                }
                store.Do(catalog, schema, procName, array);
                // This bl call passes 1 as its first argument, where the other insert messages in
                // this class pass 2.
                this.connection.bl(1, LogModule.MetaSchema, MessageFormatter.L("Inserted procedure parameters schema into MetaCache: [{0}] Success: {1} results", new object[]
                {
                  (procName == null) ? "<NULL>" : procName,
                  (array == null) ? 0 : array.Length
                }), new object[0]);
              }
              procedureParameters = array;
            }
          }
        }
      }
      return procedureParameters;
    }

    /// <summary>
    /// Uses the same layered lookup for functions, with Dr as the read and Dq as the write. The
    /// keys are catalog, schema and function name.
    /// </summary>
    public override SpInfo[] GetFunctions(string catalog, string schema, string funcName)
    {
      // o comes from CacheKind.Function, through Dj with "cachemetadatafunctions".
      bool o = this.cacheSettings.o;
      SpInfo[] functions;
      if (!o)
      {
        functions = this.source.GetFunctions(catalog, schema, funcName);
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        SpInfo[] array = null;
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.Dr(catalog, schema, funcName);
          }
          catch (CodedException om)
          {
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            array = this.RecoverFunctions(catalog, schema, funcName);
          }
          bool flag3 = array != null;
          if (flag3)
          {
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function schema from MetaCache: [{0}] Success: {1} results", new object[]
            {
              (funcName == null) ? "<NULL>" : funcName,
              array.Length
            }), new object[0]);
            functions = array;
            return functions;
          }
        }
        object syncRoot = store.Di("FUNCTION", catalog, schema, funcName);
        lock (syncRoot)
        {
          try
          {
            array = store.Dr(catalog, schema, funcName);
          }
          catch (CodedException om2)
          {
            bool flag5 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag5)
            {
              throw;
            }
          }
        }
        bool flag6 = array != null;
        if (flag6)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function schema from MetaCache: [{0}] Success: {1} results", new object[]
          {
            (funcName == null) ? "<NULL>" : funcName,
            array.Length
          }), new object[0]);
          functions = array;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag8 = false;
            try
            {
              array = store.Dr(catalog, schema, funcName);
            }
            catch (CodedException om3)
            {
              bool flag9 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag9)
              {
                throw;
              }
              // Records the driver fault, so bN is called with the level pair "SCHEMA" and
              // "FUNCTION" before Dq.
              flag8 = true;
            }
            bool flag10 = array != null;
            if (flag10)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (funcName == null) ? "<NULL>" : funcName,
                array.Length
              }), new object[0]);
              functions = array;
            }
            else
            {
              array = this.source.GetFunctions(catalog, schema, funcName);
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function schema from LiveServer: [{0}] Success: {1} results", new object[]
              {
                (funcName == null) ? "<NULL>" : funcName,
                (array == null) ? 0 : array.Length
              }), new object[0]);
              object syncRoot3 = store.DE("FUNCTION", catalog, schema, funcName);
              lock (syncRoot3)
              {
                bool flag11 = flag8;
                if (flag11)
                {
                  store.bN(catalog, schema, funcName, "SCHEMA", "FUNCTION");
                }
                store.Dq(catalog, schema, funcName, array);
                this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Inserted function schema into MetaCache: [{0}] Success: {1} results", new object[]
                {
                  (funcName == null) ? "<NULL>" : funcName,
                  (array == null) ? 0 : array.Length
                }), new object[0]);
              }
              functions = array;
            }
          }
        }
      }
      return functions;
    }

    /// <summary>
    /// Uses the same layered lookup for function parameters, with Dp as the read and DT as the
    /// write. The lock key uses "FUNC_PARAMETERS".
    /// </summary>
    public override SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string funcName)
    {
      // L comes from CacheKind.FunctionParameter, through Dj with
      // "cachemetadatafunctionparameters".
      bool l = this.cacheSettings.L;
      SpParameterInfo[] functionParameters;
      if (!l)
      {
        functionParameters = this.source.GetFunctionParameters(catalog, schema, funcName);
      }
      else
      {
        MetadataStoreBase store = this.metaCache;
        SpParameterInfo[] array = null;
        bool flag = CachingDataAccess.IsCacheFlagSet(store, NumericBounds.One);
        if (flag)
        {
          try
          {
            array = store.Dp(catalog, schema, funcName);
          }
          catch (CodedException om)
          {
            bool flag2 = !DriverErrorFactory.IsDriverFault(om);
            if (flag2)
            {
              throw;
            }
            array = this.RecoverFunctionParameters(catalog, schema, funcName);
          }
          bool flag3 = array != null;
          if (flag3)
          {
            this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function parameters schema from MetaCache: [{0}] Success: {1} results", new object[]
            {
              (funcName == null) ? "<NULL>" : funcName,
              array.Length
            }), new object[0]);
            functionParameters = array;
            return functionParameters;
          }
        }
        object syncRoot = store.Di("FUNC_PARAMETERS", catalog, schema, funcName);
        lock (syncRoot)
        {
          try
          {
            array = store.Dp(catalog, schema, funcName);
          }
          catch (CodedException om2)
          {
            bool flag5 = !DriverErrorFactory.IsDriverFault(om2);
            if (flag5)
            {
              throw;
            }
          }
        }
        bool flag6 = array != null;
        if (flag6)
        {
          this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function parameters schema from MetaCache: [{0}] Success: {1} results", new object[]
          {
            (funcName == null) ? "<NULL>" : funcName,
            array.Length
          }), new object[0]);
          functionParameters = array;
        }
        else
        {
          object syncRoot2 = store.Di("ROOT", null, null, null);
          lock (syncRoot2)
          {
            bool flag8 = false;
            try
            {
              array = store.Dp(catalog, schema, funcName);
            }
            catch (CodedException om3)
            {
              bool flag9 = !DriverErrorFactory.IsDriverFault(om3);
              if (flag9)
              {
                throw;
              }
              // Records the driver fault, so bN is called with the level pair "FUNCTION" and
              // "FUNC_PARAMETERS" before DT.
              flag8 = true;
            }
            bool flag10 = array != null;
            if (flag10)
            {
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function parameters schema from MetaCache: [{0}] Success: {1} results", new object[]
              {
                (funcName == null) ? "<NULL>" : funcName,
                array.Length
              }), new object[0]);
              functionParameters = array;
            }
            else
            {
              array = this.source.GetFunctionParameters(catalog, schema, funcName);
              this.connection.bl(2, LogModule.MetaSchema, MessageFormatter.L("Retrieved function parameters schema from LiveServer: [{0}] Success: {1} results", new object[]
              {
                (funcName == null) ? "<NULL>" : funcName,
                (array == null) ? 0 : array.Length
              }), new object[0]);
              object syncRoot3 = store.DE("FUNC_PARAMETERS", catalog, schema, funcName);
              lock (syncRoot3)
              {
                bool flag11 = flag8;
                if (flag11)
                {
                  store.bN(catalog, schema, funcName, "FUNCTION", "FUNC_PARAMETERS");
                }
                store.DT(catalog, schema, funcName, array);
                // Like the procedure-parameter insert, this bl call passes 1 as its first argument
                // rather than 2.
                this.connection.bl(1, LogModule.MetaSchema, MessageFormatter.L("Inserted function parameters schema into MetaCache: [{0}] Success: {1} results", new object[]
                {
                  (funcName == null) ? "<NULL>" : funcName,
                  (array == null) ? 0 : array.Length
                }), new object[0]);
              }
              functionParameters = array;
            }
          }
        }
      }
      return functionParameters;
    }

    /// <summary>
    /// tableTypeExtension is assigned before the store is built, so it stays set even when store
    /// creation or oa fails.
    /// </summary>
    public override void Connect()
    {
      bool flag = this.source == null;
      if (flag)
      {
        // Checked before anything else, so no store is created when there is no source.
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.METADATA, "There is no source DataContext!", new object[0]);
      }
      try
      {
        // The explicit cast throws InvalidCastException when Xw returns an object of another type;
        // a null result stays null.
        this.tableTypeExtension = (ITableTypeExtension)this.connection.Xw(typeof(ITableTypeExtension));
        this.metaCache = new MetaCacheFactory().e(this.connection);
        this.metaCache.oa();
      }
      catch (System.Exception ex)
      {
        // Any exception, not only a CodedException, is passed to the logger at level 1 under the
        // MetadataCacheContext code when a logger exists. It is then rethrown with its stack kept.
        // If oa threw, metaCache remains assigned.
        ILogger logger = this.connection.GetLogger();
        bool flag2 = logger != null;
        if (flag2)
        {
          logger.Log(1, LogModule.MetaCache.WithCode("MetadataCacheContext"), StringHelper.GetMessage(ex), new object[0]);
        }
        throw;
      }
    }

    /// <summary>
    /// Calls oj only when Connect has assigned a store. The field is not cleared afterwards, so a
    /// second Close calls oj again.
    /// </summary>
    public override void Close()
    {
      bool flag = this.metaCache != null;
      if (flag)
      {
        this.metaCache.oj();
      }
    }

    /// <summary>
    /// Static and public, so the settings can be computed from a connection alone.
    /// CacheKind.Catalog is never requested here: b, which GetCatalogs reads, takes the Schema
    /// answer.
    /// </summary>
    public static ColumnRestriction CreateCacheSettings(ConnectionBase connection)
    {
      ColumnRestriction settings = new ColumnRestriction();
      // Chained assignment: G receives the Schema answer, and b receives the same value.
      settings.b = (settings.G = CachingDataAccess.IsCachingEnabled(CacheKind.Schema, connection));
      // Chained assignment: e receives the Table answer, and U receives the same value.
      settings.U = (settings.e = CachingDataAccess.IsCachingEnabled(CacheKind.Table, connection));
      settings.K = CachingDataAccess.IsCachingEnabled(CacheKind.Column, connection);
      settings.c = CachingDataAccess.IsCachingEnabled(CacheKind.Procedure, connection);
      settings.o = CachingDataAccess.IsCachingEnabled(CacheKind.Function, connection);
      settings.N = CachingDataAccess.IsCachingEnabled(CacheKind.ProcedureParameter, connection);
      settings.L = CachingDataAccess.IsCachingEnabled(CacheKind.FunctionParameter, connection);
      settings.r = CachingDataAccess.IsCachingEnabled(CacheKind.Index, connection);
      return settings;
    }

    public MetadataStoreBase GetMetaCache()
    {
      return this.metaCache;
    }

    /// <summary>
    /// True when the QueryFullMetadata option is a non-empty string array and Qh on it with
    /// tableType returns a value above -1. A null or empty option gives false. The cast throws
    /// InvalidCastException if the option holds a non-null value of another type. The callers pass
    /// "Tables", "Views" or "Columns".
    /// </summary>
    protected internal bool IsQueryFullMetadataFor(string tableType)
    {
      string[] array = (string[])this.connection.GetDbOption(DbOptions.QueryFullMetadata);
      bool result;
      bool flag = array != null && array.Length > 0;
      if (flag)
      {
        result = (StringHelper.Qh(array, tableType) > -1);
      }
      else
      {
        result = false;
      }
      return result;
    }

    /// <summary>
    /// Returns only "T" or "V". With an extension, the result is "T" when Qh over its GetTableTypes
    /// array returns a value above -1. Without one, it is "T" only when IsKeyMatch pairs tableType
    /// with "TABLE". Example: with no extension, "VIEW" gives "V". ShouldFetchAllTables compares
    /// these letters.
    /// </summary>
    protected internal string GetTableTypeLetter(string tableType)
    {
      bool flag = this.tableTypeExtension != null;
      string result;
      if (flag)
      {
        string[] tableTypes = this.tableTypeExtension.GetTableTypes();
        result = ((StringHelper.Qh(tableTypes, tableType) > -1) ? "T" : "V");
      }
      else
      {
        result = (StringHelper.IsKeyMatch("TABLE", tableType) ? "T" : "V");
      }
      return result;
    }

    /// <summary>
    /// For Catalog/Schema, Table and Index, the default comes from Dh on the matching option with
    /// true. A non-empty singular property takes precedence over the plural one, and Qc receives it
    /// together with that default. Example: if "cachemetadataschema" is empty and
    /// "cachemetadataschemas" is set, the plural value goes to Qc.
    /// </summary>
    private static bool IsCachingEnabled(CacheKind kind, ConnectionBase connection)
    {
      bool result;
      switch (kind)
      {
        case CacheKind.Catalog:
        case CacheKind.Schema:
          {
            string connectionProperty = connection.GetConnectionProperty("cachemetadataschema");
            string connectionProperty2 = connection.GetConnectionProperty("cachemetadataschemas");
            bool flag = connection.Dh(DbOptions.CacheMetadataSchemas, true);
            try
            {
              bool flag2 = !StringHelper.IsNullOrEmpty(connectionProperty);
              if (flag2)
              {
                result = StringHelper.Qc(connectionProperty, flag);
                return result;
              }
              flag2 = !StringHelper.IsNullOrEmpty(connectionProperty2);
              if (flag2)
              {
                result = StringHelper.Qc(connectionProperty2, flag);
                return result;
              }
              result = flag;
              return result;
            }
            catch (System.Exception)
            {
              result = flag;
            }
            return result;
          }
        case CacheKind.Table:
          {
            string connectionProperty3 = connection.GetConnectionProperty("cachemetadatatable");
            string connectionProperty4 = connection.GetConnectionProperty("cachemetadatatables");
            bool flag3 = connection.Dh(DbOptions.CacheMetadataTables, true);
            try
            {
              bool flag4 = !StringHelper.IsNullOrEmpty(connectionProperty3);
              if (flag4)
              {
                result = StringHelper.Qc(connectionProperty3, flag3);
                return result;
              }
              flag4 = !StringHelper.IsNullOrEmpty(connectionProperty4);
              if (flag4)
              {
                result = StringHelper.Qc(connectionProperty4, flag3);
                return result;
              }
              result = flag3;
              return result;
            }
            catch (System.Exception)
            {
              result = flag3;
            }
            return result;
          }
        case CacheKind.Column:
          // The remaining kinds each pass one property name to Dj, with the Dh result on the
          // matching option as the second argument.
          result = connection.Dj("cachemetadatatablecolumns", connection.Dh(DbOptions.CacheMetadataTableColumns, true));
          return result;
        case CacheKind.Procedure:
          result = connection.Dj("cachemetadataprocedures", connection.Dh(DbOptions.CacheMetadataProcedures, true));
          return result;
        case CacheKind.ProcedureParameter:
          result = connection.Dj("cachemetadataprocedureparameters", connection.Dh(DbOptions.CacheMetadataProcedureParameters, true));
          return result;
        case CacheKind.Function:
          result = connection.Dj("cachemetadatafunctions", connection.Dh(DbOptions.CacheMetadataFunctions, true));
          return result;
        case CacheKind.FunctionParameter:
          result = connection.Dj("cachemetadatafunctionparameters", connection.Dh(DbOptions.CacheMetadataFunctionParameters, true));
          return result;
        case CacheKind.Index:
          {
            string connectionProperty5 = connection.GetConnectionProperty("cachemetadataindex");
            string connectionProperty6 = connection.GetConnectionProperty("cachemetadataindexes");
            bool flag5 = connection.Dh(DbOptions.CacheMetadataIndex, true);
            try
            {
              bool flag6 = !StringHelper.IsNullOrEmpty(connectionProperty5);
              if (flag6)
              {
                result = StringHelper.Qc(connectionProperty5, flag5);
                return result;
              }
              flag6 = !StringHelper.IsNullOrEmpty(connectionProperty6);
              if (flag6)
              {
                result = StringHelper.Qc(connectionProperty6, flag5);
                return result;
              }
              result = flag5;
              return result;
            }
            catch (System.Exception)
            {
              result = flag5;
            }
            return result;
          }
      }
      // A kind with no case here gives false.
      result = false;
      return result;
    }

    /// <summary>
    /// True when the bitwise AND of oU() and flag is non-zero, so any single bit of flag present in
    /// oU() is enough.
    /// </summary>
    private static bool IsCacheFlagSet(MetadataStoreBase store, long flag)
    {
      bool result;
      if ((store.oU() & flag) != 0L)
      {
        result = true;
      }
      else
      {
        result = false;
      }
      return result;
    }

    /// <summary>
    /// Called after the unlocked read hit a driver fault. It reads again under the "CATALOG" lock;
    /// a non-null result is returned, and a null one returns null without querying the source. A
    /// second driver fault leads to a source fetch under "ROOT" and a store write, and on this path
    /// bN is called without any condition.
    /// </summary>
    private CatalogInfo[] RecoverCatalogs()
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        object syncRoot = store.Di("CATALOG", null, null, null);
        lock (syncRoot)
        {
          CatalogInfo[] array = store.oV();
          bool flag = array != null;
          if (flag)
          {
            return array;
          }
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        object syncRoot2 = store.Di("ROOT", null, null, null);
        lock (syncRoot2)
        {
          // The source is queried while the "ROOT" lock is held, and the write lock from DE is
          // nested inside it.
          CatalogInfo[] catalogs = this.source.GetCatalogs();
          object syncRoot3 = store.DE("CATALOG", (string)null, (string)null, (string)null);
          lock (syncRoot3)
          {
            store.bN(null, null, null, "ROOT", "CATALOG");
            store.EV(catalogs);
          }
          return catalogs;
        }
      }
      return null;
    }

    /// <summary>
    /// Retries with the same scheme for schemas. The write lock comes from DE with "SCHEMA" and
    /// null keys, while bN and qF receive the catalog.
    /// </summary>
    private SchemaInfo[] RecoverSchemas(string catalog)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        object syncRoot = store.Di("SCHEMA", catalog, null, null);
        lock (syncRoot)
        {
          SchemaInfo[] array = store.EC(catalog);
          bool flag = array != null;
          if (flag)
          {
            return array;
          }
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        object syncRoot2 = store.Di("ROOT", null, null, null);
        lock (syncRoot2)
        {
          SchemaInfo[] schemas = this.source.GetSchemas(catalog);
          object syncRoot3 = store.DE("SCHEMA", (string)null, (string)null, (string)null);
          lock (syncRoot3)
          {
            store.bN(catalog, null, null, "CATALOG", "SCHEMA");
            store.qF(catalog, schemas);
          }
          return schemas;
        }
      }
      return null;
    }

    /// <summary>
    /// Retries with the same scheme for columns. The caller's keys are saved before they may be
    /// nulled, so the full-metadata path can read back the requested table.
    /// </summary>
    private ColumnInfo[] RecoverColumns(string catalog, string schema, string table, string columnFilter)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        object syncRoot = store.Di("COLUMNS", catalog, schema, table);
        lock (syncRoot)
        {
          ColumnInfo[] array = store.Dl(catalog, schema, table);
          bool flag = array != null;
          if (flag)
          {
            bool flag2 = !StringHelper.IsNullOrEmpty(columnFilter);
            if (flag2)
            {
              array = this.FilterByColumnName(array, columnFilter);
            }
            return array;
          }
        }
      }
      catch (CodedException ex)
      {
        bool flag4 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag4)
        {
          throw;
        }
        string requestCatalog = catalog;
        string requestSchema = schema;
        string requestTable = table;
        bool flag3 = this.IsQueryFullMetadataFor("Columns");
        if (flag3)
        {
          catalog = null;
          schema = null;
          table = null;
        }
        object syncRoot2 = store.Di("ROOT", null, null, null);
        lock (syncRoot2)
        {
          ColumnInfo[] array2 = this.source.GetColumns(catalog, schema, table, flag3 ? null : columnFilter);
          // A fetch for one column without full metadata is narrowed and returned here without a
          // store write, as in GetColumns.
          bool flag5 = flag3 || StringHelper.IsNullOrEmpty(columnFilter);
          if (!flag5)
          {
            array2 = this.FilterByColumnName(array2, columnFilter);
            return array2;
          }
          // The write lock comes from DE for "TABLE" with null keys. bN is called without any
          // condition, with the level pair "TABLE" and "COLUMNS".
          object syncRoot3 = store.DE("TABLE", (string)null, (string)null, (string)null);
          lock (syncRoot3)
          {
            store.bN(catalog, schema, table, "TABLE", "COLUMNS");
            store.Dg(catalog, schema, table, array2);
          }
          // The rows came from an all-table fetch. The entry for the requested table is read back
          // under the caller's keys, then narrowed by name.
          if (flag3)
          {
            array2 = store.Dl(requestCatalog, requestSchema, requestTable);
          }
          bool flag6 = flag3 && !StringHelper.IsNullOrEmpty(columnFilter);
          if (flag6)
          {
            array2 = this.FilterByColumnName(array2, columnFilter);
          }
          return array2;
        }
      }
      return null;
    }

    /// <summary>
    /// Retries with the same scheme for indexes. After a second driver fault, the source gets the
    /// caller's keys, and bN and DX run under the DE lock for "TABLE".
    /// </summary>
    private IndexInfo[] RecoverIndexes(string catalog, string schema, string table)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        object syncRoot = store.Di("INDEXES", catalog, schema, table);
        lock (syncRoot)
        {
          IndexInfo[] array = store.DC(catalog, schema, table);
          bool flag = array != null;
          if (flag)
          {
            return array;
          }
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        object syncRoot2 = store.Di("ROOT", null, null, null);
        lock (syncRoot2)
        {
          IndexInfo[] indexes = this.source.GetIndexes(catalog, schema, table);
          object syncRoot3 = store.DE("TABLE", (string)null, (string)null, (string)null);
          lock (syncRoot3)
          {
            store.bN(catalog, schema, table, "TABLE", "INDEXES");
            store.DX(catalog, schema, table, indexes);
          }
          return indexes;
        }
      }
      return null;
    }

    /// <summary>
    /// tableTypes here is the narrowed list from GetTables, so keys match the other table paths;
    /// GetTables narrows to the caller's types afterwards. The table-name and widening rules match
    /// the live path in GetTables.
    /// </summary>
    private TableInfo[] RecoverTables(string catalog, string schema, string table, string[] tableTypes)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        object syncRoot = store.Di("TABLE", catalog, schema, table);
        lock (syncRoot)
        {
          TableInfo[] array = store.Db(catalog, schema, table, tableTypes);
          bool flag = array != null;
          if (flag)
          {
            return array;
          }
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        string sourceCatalog = catalog;
        string sourceSchema = schema;
        string sourceTable = null;
        bool configAsBoolean = DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMetadataTableExactFilter, false);
        bool hasPseudoTables = DataProvider.OptionBuilder.GetConfigAsObject(DbOptions.PseudoTableProvider) != null;
        bool flag4 = !configAsBoolean && !hasPseudoTables;
        if (!flag4)
        {
          sourceTable = table;
        }
        bool flag5 = this.ShouldFetchAllTables(tableTypes);
        if (flag5)
        {
          sourceCatalog = null;
          sourceSchema = null;
          sourceTable = null;
        }
        object syncRoot2 = store.Di("ROOT", null, null, null);
        lock (syncRoot2)
        {
          object syncRoot3 = store.DE("TABLE", (string)null, (string)null, (string)null);
          lock (syncRoot3)
          {
            // The source query runs inside both the "ROOT" lock and the DE lock. bN follows
            // without any condition, with the level pair "SCHEMA" and "TABLE".
            TableInfo[] tables = this.source.GetTables(sourceCatalog, sourceSchema, sourceTable, tableTypes);
            store.bN(sourceCatalog, sourceSchema, sourceTable, "SCHEMA", "TABLE");
            store.br(sourceCatalog, sourceSchema, sourceTable, tableTypes, tables);
            return tables;
          }
        }
      }
      return null;
    }

    /// <summary>
    /// Retries with the same scheme for procedures. The three-string DE call is the read, the
    /// four-string DE call gives the write lock, and Dw stores the source result.
    /// </summary>
    private SpInfo[] RecoverProcedures(string catalog, string schema, string procedureName)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        object syncRoot = store.Di("PROCEDURE", catalog, schema, procedureName);
        lock (syncRoot)
        {
          SpInfo[] array = store.DE(catalog, schema, procedureName);
          bool flag = array != null;
          if (flag)
          {
            return array;
          }
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        object syncRoot2 = store.Di("ROOT", null, null, null);
        lock (syncRoot2)
        {
          SpInfo[] procedures = this.source.GetProcedures(catalog, schema, procedureName);
          object syncRoot3 = store.DE("PROCEDURE", (string)null, (string)null, (string)null);
          lock (syncRoot3)
          {
            store.bN(catalog, schema, procedureName, "SCHEMA", "PROCEDURE");
            store.Dw(catalog, schema, procedureName, procedures);
          }
          return procedures;
        }
      }
      return null;
    }

    /// <summary>
    /// No lock is taken here: the DN read, the source query, bN and Do all run without one. A null
    /// DN result returns null, and the caller then moves on to its locked reads.
    /// </summary>
    private SpParameterInfo[] RecoverProcedureParameters(string catalog, string schema, string procedureName)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        SpParameterInfo[] procedureParameters = store.DN(catalog, schema, procedureName);
        bool flag = procedureParameters != null;
        if (flag)
        {
          return procedureParameters;
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        SpParameterInfo[] procedureParameters = this.source.GetProcedureParameters(catalog, schema, procedureName);
        store.bN(catalog, schema, procedureName, "PROCEDURE", "PARAMETERS");
        store.Do(catalog, schema, procedureName, procedureParameters);
        return procedureParameters;
      }
      return null;
    }

    /// <summary>
    /// Retries with the same scheme for functions, using Dr to read, Dq to write, and the level
    /// pair "SCHEMA" and "FUNCTION" for bN.
    /// </summary>
    private SpInfo[] RecoverFunctions(string catalog, string schema, string functionName)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        object syncRoot = store.Di("FUNCTION", catalog, schema, functionName);
        lock (syncRoot)
        {
          SpInfo[] array = store.Dr(catalog, schema, functionName);
          bool flag = array != null;
          if (flag)
          {
            return array;
          }
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        object syncRoot2 = store.Di("ROOT", null, null, null);
        lock (syncRoot2)
        {
          SpInfo[] functions = this.source.GetFunctions(catalog, schema, functionName);
          object syncRoot3 = store.DE("FUNCTION", (string)null, (string)null, (string)null);
          lock (syncRoot3)
          {
            store.bN(catalog, schema, functionName, "SCHEMA", "FUNCTION");
            store.Dq(catalog, schema, functionName, functions);
          }
          return functions;
        }
      }
      return null;
    }

    /// <summary>
    /// Like RecoverProcedureParameters, this takes no lock. Dp reads, and after a driver fault the
    /// source result goes through bN and DT.
    /// </summary>
    private SpParameterInfo[] RecoverFunctionParameters(string catalog, string schema, string functionName)
    {
      MetadataStoreBase store = this.metaCache;
      try
      {
        SpParameterInfo[] functionParameters = store.Dp(catalog, schema, functionName);
        bool flag = functionParameters != null;
        if (flag)
        {
          return functionParameters;
        }
      }
      catch (CodedException ex)
      {
        bool flag2 = !DriverErrorFactory.IsDriverFault(ex);
        if (flag2)
        {
          throw;
        }
        SpParameterInfo[] functionParameters = this.source.GetFunctionParameters(catalog, schema, functionName);
        store.bN(catalog, schema, functionName, "FUNCTION", "FUNC_PARAMETERS");
        store.DT(catalog, schema, functionName, functionParameters);
        return functionParameters;
      }
      return null;
    }

    /// <summary>
    /// Builds a new array holding the rows for which QB accepts tableTypes and the row's
    /// GetTableType value. The rows are collected through n, and A returns the array. tables must
    /// be non-null, since its Length is read.
    /// </summary>
    private TableInfo[] FilterByTableType(TableInfo[] tables, string[] tableTypes)
    {
      TableCollection collection = new TableCollection();
      for (int i = 0; i < tables.Length; i++)
      {
        TableInfo tableInfo = tables[i];
        bool flag = StringHelper.QB(tableTypes, tableInfo.GetTableType());
        if (flag)
        {
          collection.n(tableInfo);
        }
      }
      return collection.A();
    }

    /// <summary>
    /// Builds a new array of the columns for which IsKeyMatch accepts columnName against
    /// GetColumnName. The rows are collected through n, and L returns the array. columns must be
    /// non-null.
    /// </summary>
    private ColumnInfo[] FilterByColumnName(ColumnInfo[] columns, string columnName)
    {
      ColumnCollection collection = new ColumnCollection();
      for (int i = 0; i < columns.Length; i++)
      {
        ColumnInfo columnInfo = columns[i];
        bool flag = StringHelper.IsKeyMatch(columnName, columnInfo.GetColumnName());
        if (flag)
        {
          collection.n(columnInfo);
        }
      }
      return collection.L();
    }

    /// <summary>
    /// Decides whether a live table fetch drops catalog, schema and name. If QueryFullMetadata
    /// lists both "Tables" and "Views", the answer is true. If it lists only "Tables", every
    /// requested type must map to "T"; if only "Views", every one must map to "V". A null list
    /// counts as a match. With neither listed, the answer is false.
    /// </summary>
    private bool ShouldFetchAllTables(string[] tableTypes)
    {
      bool flag = this.IsQueryFullMetadataFor("Tables");
      bool flag2 = this.IsQueryFullMetadataFor("Views");
      bool flag3 = flag && flag2;
      bool result;
      if (flag3)
      {
        result = true;
      }
      else
      {
        bool flag4 = flag;
        if (flag4)
        {
          bool flag5 = tableTypes == null;
          if (flag5)
          {
            result = true;
          }
          else
          {
            // Example: with only "Tables" listed and no extension, {"TABLE"} gives true, while
            // {"TABLE","VIEW"} gives false at "VIEW". An empty array skips the loop and gives
            // true.
            for (int i = 0; i < tableTypes.Length; i++)
            {
              bool flag6 = !StringHelper.IsKeyMatch("T", this.GetTableTypeLetter(tableTypes[i]));
              if (flag6)
              {
                result = false;
                return result;
              }
            }
            result = true;
          }
        }
        else
        {
          bool flag7 = flag2;
          if (flag7)
          {
            bool flag8 = tableTypes == null;
            if (flag8)
            {
              result = true;
            }
            else
            {
              for (int i = 0; i < tableTypes.Length; i++)
              {
                bool flag9 = !StringHelper.IsKeyMatch("V", this.GetTableTypeLetter(tableTypes[i]));
                if (flag9)
                {
                  result = false;
                  return result;
                }
              }
              result = true;
            }
          }
          else
          {
            result = false;
          }
        }
      }
      return result;
    }
  }
}
