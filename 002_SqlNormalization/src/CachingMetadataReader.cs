/*
 * Holds database metadata in a process-wide in-memory store so that results already fetched for a
 * connection can be answered from memory. This covers catalogs, schemas, tables, procedures,
 * functions, columns, parameters, indexes and keys. Each connection maps to one CacheKeyBuilder in
 * a static map, keyed by its upper-cased connection string, and every getter and setter first
 * obtains that builder through GetOrCreateCache. Setters store results and record, per CacheKind
 * and name, whether what is held is Complete or only Partial. Getters check a loaded flag and
 * throw a METADATA driver exception when it is not set, so a miss surfaces as an exception rather
 * than a null. ClearCachedObject, RemoveCurrentCache, RefreshCurrentCache and Begin drop or renew
 * entries at different granularity.
 */
namespace SqlNormalization
{
using EvdeFen.Sql;
using System;

/// <summary>
/// Instances belong to one connection but share the static caches map, so a builder created by one
/// instance is used by every instance whose connection string upper-cases to the same key.
/// </summary>
internal class CachingMetadataReader:MetadataStoreBase,IMetadataCache,ITableVisitor
{
    /// <summary>
    /// Returns this connection's builder, creating and storing it on first use; the unlocked lookup
    /// serves the usual case where the entry already exists.
    /// </summary>
    internal CacheKeyBuilder GetOrCreateCache()
    {
        string key=GetCacheKey();
        CacheKeyBuilder cache=caches.Get(key);
        if(cache!=null)
        {
            return cache;
        }
        lock(caches)
        {
            // Checked again under the lock because another thread may have stored a builder
            // between the unlocked read and here; the later thread then returns that one instead
            // of storing a second.
            if(caches.ContainsKey(key))
            {
                return caches.Get(key);
            }
            // The new builder gets the connection and the duration read from the
            // schemacacheduration property at construction.
            cache=new CacheKeyBuilder(Host,cacheDuration);
            caches.Set(key,cache);
            return cache;
        }
    }
    /// <summary>
    /// Parsed schemacacheduration value, or 3600 when absent or unparsable; it is only handed to
    /// new or renewed builders and is not what GetCacheDuration returns.
    /// </summary>
    int cacheDuration;
    /// <summary>
    /// Key of the table the previous column belonged to; it lives on the instance, so it carries
    /// over from one GroupByTable call to the next.
    /// </summary>
    string lastTableKey;
    /// <summary>
    /// Only tested for null in Log; the messages themselves go through Host.LogMessage.
    /// </summary>
    ILogger logger;
    /// <summary>
    /// Filled lazily by GetCacheKey, which does not rebuild it once it holds a non-empty value.
    /// </summary>
    protected internal string CacheKey;
    protected internal DataConnection Host;
    /// <summary>
    /// The connection must be a DataConnection or the cast throws. Host is assigned first because
    /// ReadCacheDuration and GetCacheKey both read it.
    /// </summary>
    public CachingMetadataReader(ConnectionBase connection):base(connection)
    {
        Host=(DataConnection)connection;
        cacheDuration=ReadCacheDuration(3600);
        CacheKey=GetCacheKey();
        logger=connection.GetLogger();
    }
    /// <summary>
    /// Marks this connection's builder invalid but leaves it in the map; if no builder has been
    /// stored yet nothing happens.
    /// </summary>
    public override void RemoveCurrentCache()
    {
        CacheKeyBuilder cache;
        lock(caches)
        {
            if(caches.ContainsKey(CacheKey))
            {
                cache=caches.Get(CacheKey);
                cache.Invalidate();
            }
        }
    }
    /// <summary>
    /// Asks the stored builder to refresh itself; a missing entry is ignored, as in
    /// RemoveCurrentCache.
    /// </summary>
    public override void RefreshCurrentCache()
    {
        CacheKeyBuilder cache;
        lock(caches)
        {
            if(caches.ContainsKey(CacheKey))
            {
                cache=caches.Get(CacheKey);
                cache.Refresh();
            }
        }
    }
    /// <summary>
    /// Returns the NumericBounds.MaxUInt constant whatever the cacheDuration field holds.
    /// </summary>
    public override long GetCacheDuration()
    {
        return NumericBounds.MaxUInt;
    }
    /// <summary>
    /// ROOT, CATALOG and SCHEMA are matched case-sensitively; TABLE, PROCEDURE and FUNCTION ignore
    /// case; objectType for tables is matched case-sensitively. Any other value is ignored, and
    /// containerType must not be null because its own Equals is called. For example TABLE with "*"
    /// removes columns, indexes, primary keys and both foreign key directions of one table.
    /// </summary>
    public override void ClearCachedObject(string catalog,string schema,string table,string containerType,string objectType)
    {
        Log(2,"Clear cached object container: {0}, type: {1}, object: {2}.{3}.",table,objectType,catalog,schema);
        // Runs before the branch, so under ROOT an entry always exists by the time the lock is
        // taken and is always renewed, even if it was created just now.
        CacheKeyBuilder cache=GetOrCreateCache();
        CacheKeyBuilder current;
        if(!containerType.Equals("ROOT"))
        {
            if(!containerType.Equals("CATALOG")&&!containerType.Equals("SCHEMA"))
            {
                if(StringSlicer.EqualsIgnoreCase(containerType,"TABLE"))
                {
                    if(objectType.Equals("COLUMNS"))
                    {
                        cache.Remove(CacheKind.Columns,catalog,schema,table);
                    }
                    else
                    {
                        if(objectType.Equals("INDEXES"))
                        {
                            cache.Remove(CacheKind.Indexes,catalog,schema,table);
                        }
                        else
                        {
                            if(objectType.Equals("PRIMARYKEYS"))
                            {
                                cache.Remove(CacheKind.PrimaryKeys,catalog,schema,table);
                            }
                            else
                            {
                                if(objectType.Equals("IMPORTED_FOREIGNKEYS"))
                                {
                                    cache.Remove(CacheKind.ImportedForeignKeys,catalog,schema,table);
                                }
                                else
                                {
                                    if(objectType.Equals("EXPORTED_FOREIGNKEYS"))
                                    {
                                        cache.Remove(CacheKind.ExportedForeignKeys,catalog,schema,table);
                                    }
                                    else
                                    {
                                        // An objectType other than the five kinds or "*" removes
                                        // nothing.
                                        if(objectType.Equals("*"))
                                        {
                                            cache.Remove(CacheKind.Columns,catalog,schema,table);
                                            cache.Remove(CacheKind.Indexes,catalog,schema,table);
                                            cache.Remove(CacheKind.PrimaryKeys,catalog,schema,table);
                                            cache.Remove(CacheKind.ImportedForeignKeys,catalog,schema,table);
                                            cache.Remove(CacheKind.ExportedForeignKeys,catalog,schema,table);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    if(StringSlicer.EqualsIgnoreCase(containerType,"PROCEDURE"))
                    {
                        cache.Remove(CacheKind.Parameters,catalog,schema,table);
                    }
                    else
                    {
                        if(StringSlicer.EqualsIgnoreCase(containerType,"FUNCTION"))
                        {
                            cache.Remove(CacheKind.FunctionParameters,catalog,schema,table);
                        }
                    }
                }
            }
            else
            {
                // Both CATALOG and SCHEMA clear the catalog level with null names and then every
                // child, whatever catalog, schema or table was passed.
                cache.Remove(CacheKind.Catalog,null,null,null);
                cache.ClearChildren();
            }
        }
        else
        {
            lock(caches)
            {
                if(caches.ContainsKey(CacheKey))
                {
                    current=caches.Get(CacheKey);
                    // Replaces the stored builder with the one Renew returns for the connection
                    // and cacheDuration; the old instance is no longer reachable through the map.
                    caches.Set(CacheKey,current.Renew(Host,cacheDuration));
                }
            }
        }
    }
    /// <summary>
    /// Swaps in an empty map, discarding the builders of every connection in the process, not only
    /// this one's; each instance creates a new builder on its next GetOrCreateCache.
    /// </summary>
    public override void Begin()
    {
        lock(caches)
        {
            caches=new KeyedMap<string,CacheKeyBuilder>();
        }
        Log(2,"Reset all cached objects");
    }
    /// <summary>
    /// Only the catalog-level flag is checked here, as in GetSchemas, GetTables, GetProcedures and
    /// GetFunctions; a null from the builder is logged and returned, not thrown.
    /// </summary>
    public override CatalogInfo[] GetCatalogs()
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Catalog,null,null,null))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Catalogs"));
        }
        CatalogInfo[] catalogs=cache.GetCatalogs();
        if(catalogs!=null)
        {
            Log(3,"Retrieved cached catalogs, count: {0}.",catalogs.Length);
        }
        else
        {
            Log(3,"Retrieved cached catalogs failed.");
        }
        return catalogs;
    }
    /// <summary>
    /// The catalog level is marked Complete on every call; catalogs must not be null because its
    /// Length is logged.
    /// </summary>
    public override void SetCatalogs(CatalogInfo[] catalogs)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetCatalogs(catalogs);
        cache.MarkLoaded(CacheKind.Catalog,null,null,null,CacheScope.Complete);
        Log(3,"Cached catalogs, count: {0}.",catalogs.Length);
    }
    public override SchemaInfo[] GetSchemas(string catalog)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Catalog,null,null,null))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Schemas"));
        }
        SchemaInfo[] schemas=cache.GetSchemas(catalog);
        if(schemas!=null)
        {
            Log(3,"Retrieved cached schemas for '{0}', cached count: {1}.",catalog,schemas.Length);
        }
        else
        {
            Log(3,"Retrieved cached schemas for '{0}' failed.",catalog);
        }
        return schemas;
    }
    /// <summary>
    /// An empty result stores nothing and leaves the catalog flag as it was, but the schema level
    /// for this catalog is still marked Complete. schemas must not be null.
    /// </summary>
    public override void SetSchemas(string catalog,SchemaInfo[] schemas)
    {
        bool multipleCatalogs;
        CacheKeyBuilder cache=GetOrCreateCache();
        if(schemas.Length>0)
        {
            // Read only when there are schemas to store, since only then is the catalog flag set.
            multipleCatalogs=Host.GetDbOptionBool(DbOptions.SupportsMultipleCatalogs,false);
            cache.SetSchemas(catalog,schemas);
            // Complete when no catalog was named or the server does not support several catalogs;
            // with SupportsMultipleCatalogs on and a catalog such as "sales" named, only Partial,
            // since other catalogs were not listed.
            cache.MarkLoaded(CacheKind.Catalog,null,null,null,catalog==null||!multipleCatalogs?CacheScope.Complete:CacheScope.Partial);
        }
        cache.MarkLoaded(CacheKind.Schema,catalog,null,null,CacheScope.Complete);
        Log(3,"Cached schemas for '{0}', count: {1}.",catalog,schemas.Length);
    }
    public override TableInfo[] GetTables(string catalog,string schema,string table,string[] tableTypes)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Catalog,null,null,null))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Tables"));
        }
        TableInfo[] tables=cache.GetTables(catalog,schema,table,tableTypes);
        if(tables!=null)
        {
            Log(3,"Retrieved cached tables for '{0}.{1}.{2}', results count: {3}.",catalog,schema,table,tables.Length);
        }
        else
        {
            Log(3,"Retrieved cached tables for '{0}.{1}.{2}' failed.",catalog,schema,table);
        }
        return tables;
    }
    public override void SetTables(string catalog,string schema,string table,string[] tableTypes,TableInfo[] tables)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(tables.Length>0)
        {
            cache.AddTables(catalog,schema,tables);
            // When the QueryFullMetadata option, cast to string[], lists "Tables", a table query
            // counts as covering every catalog and schema, so both levels become Complete with
            // null names.
            if(StringHelper.IndexOf((string[])Host.GetDbOption(DbOptions.QueryFullMetadata),"Tables")>-1)
            {
                cache.MarkLoaded(CacheKind.Catalog,null,null,null,CacheScope.Complete);
                cache.MarkLoaded(CacheKind.Schema,null,null,null,CacheScope.Complete);
            }
            else
            {
                bool multipleCatalogs=Host.GetDbOptionBool(DbOptions.SupportsMultipleCatalogs,false);
                bool multipleSchemas=Host.GetDbOptionBool(DbOptions.SupportsMultipleSchemas,false);
                // Without full metadata, each level is Partial where the server supports several
                // catalogs or schemas, because one call may have listed only some of them.
                cache.MarkLoaded(CacheKind.Catalog,null,null,null,multipleCatalogs?CacheScope.Partial:CacheScope.Complete);
                cache.MarkLoaded(CacheKind.Schema,catalog,null,null,multipleSchemas?CacheScope.Partial:CacheScope.Complete);
                // The table level as a whole becomes Complete only for an unfiltered call. For
                // example catalog "x" with null schema, table and types passes on a single-catalog
                // server but not on a multi-catalog one, where the catalog acts as a filter.
                if(!(multipleCatalogs&&catalog!=null||multipleSchemas&&schema!=null||table!=null||tableTypes!=null))
                {
                    cache.MarkLoaded(CacheKind.Table,CacheScope.Complete);
                }
            }
        }
        // Runs for empty results too, so an empty answer is recorded; Complete when no table
        // pattern was given, Partial when one was.
        cache.MarkLoaded(CacheKind.Table,catalog,schema,tableTypes,table==null?CacheScope.Complete:CacheScope.Partial);
        Log(3,"Cached tables for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,tables.Length);
    }
    /// <summary>
    /// Records one table met elsewhere, marked Partial and only under that table's own type.
    /// </summary>
    public override void NotifyTable(TableInfo tableInfo)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        string catalog=tableInfo.GetCatalogName();
        string schema=tableInfo.GetSchemaName();
        cache.AddTables(catalog,schema,new TableInfo[]
        {
            tableInfo
        });
        cache.MarkLoaded(CacheKind.Table,catalog,schema,new string[]
        {
            tableInfo.GetTableType()
        },CacheScope.Partial);
        Log(3,"Cached specified table '{0}.{1}.{2}'.",tableInfo.GetCatalogName(),tableInfo.GetSchemaName(),tableInfo.GetTableName());
    }
    public override SpInfo[] GetProcedures(string catalog,string schema,string procedure)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Catalog,null,null,null))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Procedures"));
        }
        SpInfo[] procedures=cache.GetProcedures(catalog,schema,procedure);
        if(procedures!=null)
        {
            Log(3,"Retrieved cached procedures for '{0}.{1}.{2}, result count: {3}.'",catalog,schema,procedure,procedures.Length);
        }
        else
        {
            Log(3,"Retrieved cached procedures for '{0}.{1}.{2}' failed.",catalog,schema,procedure);
        }
        return procedures;
    }
    /// <summary>
    /// A null procedure means the whole schema was listed, so the level is Complete; a name gives
    /// Partial. There is no empty check, and procedures must not be null because its Length is
    /// logged.
    /// </summary>
    public override void SetProcedures(string catalog,string schema,string procedure,SpInfo[] procedures)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetProcedures(catalog,schema,procedures);
        cache.MarkLoaded(CacheKind.Procedure,catalog,schema,null,procedure==null?CacheScope.Complete:CacheScope.Partial);
        Log(3,"Cached procedures for '{0}.{1}.{2}', count: {3}.",catalog,schema,procedure,procedures.Length);
    }
    public override SpInfo[] GetFunctions(string catalog,string schema,string function)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Catalog,null,null,null))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Functions"));
        }
        SpInfo[] functions=cache.GetFunctions(catalog,schema,function);
        if(functions!=null)
        {
            Log(3,"Retrieved cached functions for '{0}.{1}.{2}, result count: {3}.'",catalog,schema,function,functions.Length);
        }
        else
        {
            Log(3,"Retrieved cached functions for '{0}.{1}.{2}' failed.",catalog,schema,function);
        }
        return functions;
    }
    /// <summary>
    /// Same storage and marking rules as SetProcedures, under the Function kind.
    /// </summary>
    public override void SetFunctions(string catalog,string schema,string function,SpInfo[] functions)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetFunctions(catalog,schema,functions);
        cache.MarkLoaded(CacheKind.Function,catalog,schema,null,function==null?CacheScope.Complete:CacheScope.Partial);
        Log(3,"Cached functions for '{0}.{1}.{2}', count: {3}.",catalog,schema,function,functions.Length);
    }
    /// <summary>
    /// Unlike the list getters, this checks the Columns flag for this exact catalog, schema and
    /// table, so columns cached for one table do not satisfy a request for another.
    /// </summary>
    public override ColumnInfo[] GetColumns(string catalog,string schema,string table)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Columns,catalog,schema,table))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Columns"));
        }
        ColumnInfo[] columns=cache.GetColumns(catalog,schema,table);
        if(columns!=null)
        {
            Log(3,"Retrieved cached columns for '{0}.{1}.{2}', result count: {3}.",catalog,schema,table,columns.Length);
        }
        else
        {
            Log(3,"Retrieved cached columns for '{0}.{1}.{2}' failed.",catalog,schema,table);
        }
        return columns;
    }
    /// <summary>
    /// When QueryFullMetadata lists "Columns" or AllowListExtraColumns is on, the array is split by
    /// table and each group is stored under its own names; otherwise the whole array goes under the
    /// requested names.
    /// </summary>
    public override void SetColumns(string catalog,string schema,string table,ColumnInfo[] columns)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        bool groupByTable;
        if(StringHelper.IndexOf((string[])Host.GetDbOption(DbOptions.QueryFullMetadata),"Columns")>-1)
        {
            groupByTable=true;
        }
        else
        {
            groupByTable=Host.GetDbOptionBool(DbOptions.AllowListExtraColumns,false);
        }
        if(groupByTable)
        {
            // The filtered array CacheColumnsByTable returns is not used here; only its storing
            // side effect matters.
            CacheColumnsByTable(columns,cache,catalog,schema,table);
        }
        else
        {
            cache.SetColumns(catalog,schema,table,columns);
        }
        Log(3,"Cached columns for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,columns.Length);
    }
    /// <summary>
    /// Same storage rules as SetColumns, with the names taken from the SqlTable instead of
    /// parameters.
    /// </summary>
    public override void NotifyColumns(SqlTable sqlTable,ColumnInfo[] columns)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        bool groupByTable;
        if(StringHelper.IndexOf((string[])Host.GetDbOption(DbOptions.QueryFullMetadata),"Columns")>-1)
        {
            groupByTable=true;
        }
        else
        {
            groupByTable=Host.GetDbOptionBool(DbOptions.AllowListExtraColumns,false);
        }
        string catalog=sqlTable.GetCatalog();
        string schema=sqlTable.GetSchema();
        string table=sqlTable.GetName();
        if(groupByTable)
        {
            CacheColumnsByTable(columns,cache,catalog,schema,table);
        }
        else
        {
            cache.SetColumns(catalog,schema,table,columns);
        }
        Log(3,"Cached specified columns for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,columns.Length);
    }
    /// <summary>
    /// Checks the Parameters flag for this exact routine, in the same way GetColumns checks a
    /// single table.
    /// </summary>
    public override SpParameterInfo[] GetProcedureParameters(string catalog,string schema,string procedure)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Parameters,catalog,schema,procedure))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Procedures"));
        }
        SpParameterInfo[] parameters=cache.GetProcedureParameters(catalog,schema,procedure);
        if(parameters!=null)
        {
            Log(3,"Retrieved cached SpParameter for '{0}.{1}.{2}', count: {3}.",catalog,schema,procedure,parameters.Length);
        }
        else
        {
            Log(3,"Retrieved cached SpParameter for '{0}.{1}.{2}' failed.",catalog,schema,procedure);
        }
        return parameters;
    }
    /// <summary>
    /// Unlike SetProcedures, no MarkLoaded call is made here, and the same holds for the other
    /// per-object setters below.
    /// </summary>
    public override void SetProcedureParameters(string catalog,string schema,string procedure,SpParameterInfo[] parameters)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetProcedureParameters(catalog,schema,procedure,parameters);
        Log(3,"Cached SpParameter for '{0}.{1}.{2}', count: {3}.",catalog,schema,procedure,parameters.Length);
    }
    /// <summary>
    /// Function counterpart of GetProcedureParameters, checked against the FunctionParameters flag.
    /// </summary>
    public override SpParameterInfo[] GetFunctionParameters(string catalog,string schema,string function)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.FunctionParameters,catalog,schema,function))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Functions"));
        }
        SpParameterInfo[] parameters=cache.GetFunctionParameters(catalog,schema,function);
        if(parameters!=null)
        {
            Log(3,"Retrieved cached SpParameter for '{0}.{1}.{2}', count: {3}.",catalog,schema,function,parameters.Length);
        }
        else
        {
            Log(3,"Retrieved cached SpParameter for '{0}.{1}.{2}' failed.",catalog,schema,function);
        }
        return parameters;
    }
    public override void SetFunctionParameters(string catalog,string schema,string function,SpParameterInfo[] parameters)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetFunctionParameters(catalog,schema,function,parameters);
        Log(3,"Cached SpParameter for '{0}.{1}.{2}', count: {3}.",catalog,schema,function,parameters.Length);
    }
    /// <summary>
    /// Checks the Indexes flag for this exact table before reading.
    /// </summary>
    public override IndexInfo[] GetIndexes(string catalog,string schema,string table)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.Indexes,catalog,schema,table))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"Indexes"));
        }
        IndexInfo[] indexes=cache.GetIndexes(catalog,schema,table);
        if(indexes!=null)
        {
            Log(3,"Retrieved cached indexes for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,indexes.Length);
        }
        else
        {
            Log(3,"Retrieved cached indexes for '{0}.{1}.{2}' failed.",catalog,schema,table);
        }
        return indexes;
    }
    /// <summary>
    /// Checks the PrimaryKeys flag for this exact table before reading.
    /// </summary>
    public override PrimaryKeyInfo[] GetPrimaryKeys(string catalog,string schema,string table)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        if(!cache.IsLoaded(CacheKind.PrimaryKeys,catalog,schema,table))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"PrimaryKeys"));
        }
        PrimaryKeyInfo[] primaryKeys=cache.GetPrimaryKeys(catalog,schema,table);
        if(primaryKeys!=null)
        {
            Log(3,"Retrieved cached primary keys for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,primaryKeys.Length);
        }
        else
        {
            Log(3,"Retrieved cached primary keys for '{0}.{1}.{2}' failed.",catalog,schema,table);
        }
        return primaryKeys;
    }
    public override void SetPrimaryKeys(string catalog,string schema,string table,PrimaryKeyInfo[] primaryKeys)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetPrimaryKeys(catalog,schema,table,primaryKeys);
        Log(3,"Cached primary keys for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,primaryKeys.Length);
    }
    /// <summary>
    /// Only direction 1 selects imported keys; every other value, including 0 or 2, selects
    /// exported ones. The same kind is used for the loaded check and for the read.
    /// </summary>
    public override ForeignKeyInfo[] GetForeignKeys(string catalog,string schema,string table,int direction)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        CacheKind kind=direction==1?CacheKind.ImportedForeignKeys:CacheKind.ExportedForeignKeys;
        if(!cache.IsLoaded(kind,catalog,schema,table))
        {
            throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA,"ForeignKeys"));
        }
        ForeignKeyInfo[] foreignKeys=cache.GetForeignKeys(catalog,schema,table,kind);
        if(foreignKeys!=null)
        {
            Log(3,"Retrieved cached foreign keys for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,foreignKeys.Length);
        }
        else
        {
            Log(3,"Retrieved cached foreign keys for '{0}.{1}.{2}' failed.",catalog,schema,table);
        }
        return foreignKeys;
    }
    public override void SetIndexes(string catalog,string schema,string table,IndexInfo[] indexes)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetIndexes(catalog,schema,table,indexes);
        Log(3,"Cached indexes for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,indexes.Length);
    }
    /// <summary>
    /// The raw direction is passed to the builder, while GetForeignKeys turns only 1 into imported.
    /// </summary>
    public override void SetForeignKeys(string catalog,string schema,string table,int direction,ForeignKeyInfo[] foreignKeys)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        cache.SetForeignKeys(catalog,schema,table,direction,foreignKeys);
        Log(3,"Cached foreign keys for '{0}.{1}.{2}', count: {3}.",catalog,schema,table,foreignKeys.Length);
    }
    /// <summary>
    /// Maps collection names to CacheKind with case-sensitive comparisons; because Equals is called
    /// on the literal, a null collectionType does not throw.
    /// </summary>
    public override object GetMetadataCollection(string collectionType,string catalog,string schema,string name)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        object result;
        if("ROOT".Equals(collectionType))
        {
            result=cache.GetCollection(CacheKind.Root,catalog,schema,name);
        }
        else
        {
            if("CATALOG".Equals(collectionType))
            {
                result=cache.GetCollection(CacheKind.Catalog,catalog,schema,name);
            }
            else
            {
                if("SCHEMA".Equals(collectionType))
                {
                    result=cache.GetCollection(CacheKind.Schema,catalog,schema,name);
                }
                else
                {
                    if("TABLE".Equals(collectionType))
                    {
                        result=cache.GetCollection(CacheKind.Table,catalog,schema,name);
                    }
                    else
                    {
                        if("VIEW".Equals(collectionType))
                        {
                            result=cache.GetCollection(CacheKind.View,catalog,schema,name);
                        }
                        else
                        {
                            if("PROCEDURE".Equals(collectionType))
                            {
                                result=cache.GetCollection(CacheKind.Procedure,catalog,schema,name);
                            }
                            else
                            {
                                if("FUNCTION".Equals(collectionType))
                                {
                                    result=cache.GetCollection(CacheKind.Function,catalog,schema,name);
                                }
                                else
                                {
                                    if("COLUMNS".Equals(collectionType))
                                    {
                                        result=cache.GetCollection(CacheKind.Columns,catalog,schema,name);
                                    }
                                    else
                                    {
                                        if("INDEXES".Equals(collectionType))
                                        {
                                            result=cache.GetCollection(CacheKind.Indexes,catalog,schema,name);
                                        }
                                        else
                                        {
                                            if("PARAMETERS".Equals(collectionType))
                                            {
                                                result=cache.GetCollection(CacheKind.Parameters,catalog,schema,name);
                                            }
                                            else
                                            {
                                                if("FUNC_PARAMETERS".Equals(collectionType))
                                                {
                                                    result=cache.GetCollection(CacheKind.FunctionParameters,catalog,schema,name);
                                                }
                                                else
                                                {
                                                    if("PRIMARYKEYS".Equals(collectionType))
                                                    {
                                                        result=cache.GetCollection(CacheKind.PrimaryKeys,catalog,schema,name);
                                                    }
                                                    else
                                                    {
                                                        if("IMPORTED_FOREIGNKEYS".Equals(collectionType))
                                                        {
                                                            result=cache.GetCollection(CacheKind.ImportedForeignKeys,catalog,schema,name);
                                                        }
                                                        else
                                                        {
                                                            if("EXPORTED_FOREIGNKEYS".Equals(collectionType))
                                                            {
                                                                result=cache.GetCollection(CacheKind.ExportedForeignKeys,catalog,schema,name);
                                                            }
                                                            else
                                                            {
                                                                // Unknown names, and a null collectionType, give
                                                                // null.
                                                                result=null;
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
        return result;
    }
    /// <summary>
    /// Same mapping as GetMetadataCollection except that ROOT is not listed, so it yields null
    /// here.
    /// </summary>
    public override object GetMetadataChildren(string collectionType,string catalog,string schema,string name)
    {
        CacheKeyBuilder cache=GetOrCreateCache();
        object result;
        if("CATALOG".Equals(collectionType))
        {
            result=cache.GetChildren(CacheKind.Catalog,catalog,schema,name);
        }
        else
        {
            if("SCHEMA".Equals(collectionType))
            {
                result=cache.GetChildren(CacheKind.Schema,catalog,schema,name);
            }
            else
            {
                if("TABLE".Equals(collectionType))
                {
                    result=cache.GetChildren(CacheKind.Table,catalog,schema,name);
                }
                else
                {
                    if("VIEW".Equals(collectionType))
                    {
                        result=cache.GetChildren(CacheKind.View,catalog,schema,name);
                    }
                    else
                    {
                        if("PROCEDURE".Equals(collectionType))
                        {
                            result=cache.GetChildren(CacheKind.Procedure,catalog,schema,name);
                        }
                        else
                        {
                            if("FUNCTION".Equals(collectionType))
                            {
                                result=cache.GetChildren(CacheKind.Function,catalog,schema,name);
                            }
                            else
                            {
                                if("COLUMNS".Equals(collectionType))
                                {
                                    result=cache.GetChildren(CacheKind.Columns,catalog,schema,name);
                                }
                                else
                                {
                                    if("INDEXES".Equals(collectionType))
                                    {
                                        result=cache.GetChildren(CacheKind.Indexes,catalog,schema,name);
                                    }
                                    else
                                    {
                                        if("PARAMETERS".Equals(collectionType))
                                        {
                                            result=cache.GetChildren(CacheKind.Parameters,catalog,schema,name);
                                        }
                                        else
                                        {
                                            if("FUNC_PARAMETERS".Equals(collectionType))
                                            {
                                                result=cache.GetChildren(CacheKind.FunctionParameters,catalog,schema,name);
                                            }
                                            else
                                            {
                                                if("PRIMARYKEYS".Equals(collectionType))
                                                {
                                                    result=cache.GetChildren(CacheKind.PrimaryKeys,catalog,schema,name);
                                                }
                                                else
                                                {
                                                    if("IMPORTED_FOREIGNKEYS".Equals(collectionType))
                                                    {
                                                        result=cache.GetChildren(CacheKind.ImportedForeignKeys,catalog,schema,name);
                                                    }
                                                    else
                                                    {
                                                        if("EXPORTED_FOREIGNKEYS".Equals(collectionType))
                                                        {
                                                            result=cache.GetChildren(CacheKind.ExportedForeignKeys,catalog,schema,name);
                                                        }
                                                        else
                                                        {
                                                            result=null;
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
        return result;
    }
    /// <summary>
    /// A missing or empty property returns defaultValue; ParseInt also receives defaultValue for
    /// its own fallback.
    /// </summary>
    int ReadCacheDuration(int defaultValue)
    {
        string value=Host.GetConnectionProperty("schemacacheduration");
        if(!StringHelper.IsNullOrEmpty(value))
        {
            try
            {
                return StringHelper.ParseInt(value,defaultValue);
            }
            catch(CodedException)
            {
                // A CodedException from parsing is logged at level 3 and the method then falls
                // back to defaultValue.
                Host.LogMessage(3,LogModule.MetaCache,"The QueryCache property requires a numeric value.",new object[0]);
            }
        }
        return defaultValue;
    }
    /// <summary>
    /// The constructor calls this once, so later calls return the stored CacheKey unless it is
    /// emptied.
    /// </summary>
    string GetCacheKey()
    {
        string result;
        if(StringHelper.IsNullOrEmpty(CacheKey))
        {
            CacheKey=BuildCacheKey();
        }
        result=CacheKey;
        return result;
    }
    /// <summary>
    /// Upper-casing makes connection strings that differ only in letter case share one entry;
    /// ToUpper follows the current culture, and a null string would throw.
    /// </summary>
    string BuildCacheKey()
    {
        string connectionString=Host.GetOAuthConnectionString();
        return connectionString.ToUpper();
    }
    /// <summary>
    /// Stores every table group found in columns, then returns only the groups whose first column
    /// passes the catalog, schema and table filters, where an empty or null filter accepts all. The
    /// cache argument may be null, in which case nothing is stored and only the filtering runs.
    /// </summary>
    ColumnInfo[] CacheColumnsByTable(ColumnInfo[] columns,CacheKeyBuilder cache,string catalog,string schema,string table)
    {
        ItemCollection<ColumnInfo> matches=new ItemCollection<ColumnInfo>();
        OrderedStoreBase<string,ItemCollection<ColumnInfo>> groups=GroupByTable(columns);
        foreach(string key in groups.Keys)
        {
            ItemCollection<ColumnInfo> group=groups.Get(key);
            if(cache!=null)
            {
                // Each group is stored under the names of its first column; GroupByTable gathers
                // only columns sharing one key into a group.
                cache.SetColumns(group.ItemAt(0).GetCatalogName(),group.ItemAt(0).GetSchemaName(),group.ItemAt(0).GetTableName(),group.ToArrayOf(typeof(ColumnInfo)));
            }
            if(StringHelper.IsNullOrEmpty(catalog)||StringHelper.IsKeyMatch(group.ItemAt(0).GetCatalogName(),catalog))
            {
                if(StringHelper.IsNullOrEmpty(schema)||StringHelper.IsKeyMatch(group.ItemAt(0).GetSchemaName(),schema))
                {
                    if(StringHelper.IsNullOrEmpty(table)||StringHelper.IsKeyMatch(group.ItemAt(0).GetTableName(),table))
                    {
                        matches.AddAll(group);
                    }
                }
            }
        }
        return matches.ToArrayOf(typeof(ColumnInfo));
    }
    /// <summary>
    /// Groups columns by table key in input order, comparing keys without regard to case in the
    /// current culture. Because lastTableKey survives between calls, the first column of a call is
    /// compared with the last table of the previous one.
    /// </summary>
    OrderedStoreBase<string,ItemCollection<ColumnInfo>> GroupByTable(ColumnInfo[] columns)
    {
        OrderedStoreBase<string,ItemCollection<ColumnInfo>> result=new OrderedStoreBase<string,ItemCollection<ColumnInfo>>(StringComparer.CurrentCultureIgnoreCase);
        foreach(ColumnInfo column in columns)
        {
            if(lastTableKey==null)
            {
                lastTableKey=CacheKeyBuilder.BuildTableKey(column.GetCatalogName(),column.GetSchemaName(),column.GetTableName());
            }
            else
            {
                // BuildTableKey runs only when the table changes: for ORDERS, ORDERS, ITEMS the
                // key is built on the first column if none is held yet, kept for the second and
                // rebuilt for the third.
                if(IsTableKeyChanged(column.GetCatalogName(),column.GetSchemaName(),column.GetTableName()))
                {
                    lastTableKey=CacheKeyBuilder.BuildTableKey(column.GetCatalogName(),column.GetSchemaName(),column.GetTableName());
                }
            }
            if(result.ContainsKey(lastTableKey))
            {
                result.Get(lastTableKey).Add(column);
            }
            else
            {
                ItemCollection<ColumnInfo> group=new ItemCollection<ColumnInfo>();
                group.Add(column);
                result.Put(lastTableKey,group);
            }
        }
        return result;
    }
    /// <summary>
    /// Compares the names with lastTableKey from the end without building a key: the table first,
    /// then schema, then catalog, each from its last character against its upper-cased form,
    /// skipping '\0' in the key. A null or empty schema or catalog stops the walk, and table must
    /// not be null.
    /// </summary>
    bool IsTableKeyChanged(string catalog,string schema,string table)
    {
        int keyIndex=lastTableKey.Length-1;
        string[] parts={table,schema,catalog};
        for(int part=0;part<parts.Length;part++)
        {
            if(part>0&&StringHelper.IsNullOrEmpty(parts[part]))
            {
                break;
            }
            int index=parts[part].Length-1;
            // With a key such as "DBO\0ORDERS", table "Orders", schema "dbo" and no catalog,
            // ORDERS matches, the '\0' is skipped, DBO matches and the walk stops; table "Order"
            // fails at once, since R is compared with S.
            while(index>=0)
            {
                if(keyIndex<0)
                {
                    return true;
                }
                char current=lastTableKey[keyIndex];
                if(current=='\0')
                {
                    keyIndex--;
                }
                else
                {
                    if(current!=char.ToUpper(parts[part][index]))
                    {
                        return true;
                    }
                    index--;
                    keyIndex--;
                }
            }
        }
        // After the walk, the table counts as changed only if characters remain before the matched
        // part at a position above zero and the next one is not a '\0'.
        return keyIndex>0&&lastTableKey[keyIndex]!='\0';
    }
    /// <summary>
    /// Writes only when the connection supplied a logger; level 2 is used for clears and resets,
    /// and level 3 for cache reads and writes.
    /// </summary>
    void Log(int level,string format,params object[] args)
    {
        if(logger!=null)
        {
            Host.LogMessage(level,LogModule.MetaMemoryStore,format,args);
        }
    }

    /// <summary>
    /// Static, so one map serves every instance in the process; Begin replaces it with an empty
    /// one.
    /// </summary>
    static KeyedMap<string,CacheKeyBuilder> caches=new KeyedMap<string,CacheKeyBuilder>();
}
}
