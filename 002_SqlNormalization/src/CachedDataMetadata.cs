/*
 * Serves table, view and column metadata from an IDataConnection and keeps each result in a
 * per-instance map, keyed by the catalog, schema and name passed in, so repeat lookups skip the
 * connection. The default catalog and schema are fetched once and then held in fields. ClearCaches
 * empties all three maps and both fields, so the next call of any getter goes back to the
 * connection.
 */
using System.Collections.Concurrent;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Linq;

using EvdeFen.Sql;

namespace SqlNormalization {
  internal sealed class CachedDataMetadata: IDataMetadata {
    private readonly IDataConnection connection;
    private string defaultCatalog;
    private string defaultSchema;
    /// <summary>
    /// Unlike the table and view caches, columnCache stores whatever the connection returns on the
    /// first lookup, including an empty result, and never asks again for that key.
    /// </summary>
    private KeyedMap<string, ColumnCollection> columnCache = new KeyedMap<string, ColumnCollection>();
    private KeyedMap<string, TableCollection> tableCache = new KeyedMap<string, TableCollection>();
    private KeyedMap<string, TableCollection> viewCache = new KeyedMap<string, TableCollection>();

    public CachedDataMetadata(IDataConnection conn) {
      this.connection = conn;
    }

    public ColumnInfo[] GetColumnMetadata(string catalog, string schema, string table) {
      string tableName = CacheKeyBuilder.BuildKey(catalog, schema, table);

      if (!columnCache.ContainsKey(tableName)) {
          columnCache.Put(tableName, new ColumnCollection(connection.GetColumns(catalog, schema, table)));
      }

      return columnCache.Get(tableName).ToArray();
    }

    public TableInfo[] GetTableMetadata(string catalog, string schema, string table) {
      string key = CacheKeyBuilder.BuildKey(catalog, schema, table);

      if (!tableCache.ContainsKey(key)) {
        TableInfo[] tables = new TableInfo[0];

        // A DataConnection is queried through GetParameterSet; any other IDataConnection uses
        // GetTables.
        if (connection is DataConnection) {
          tables = ((DataConnection) connection).GetParameterSet(catalog, schema, table).ToArray();
        } else {
          tables = connection.GetTables(catalog, schema, table);
        }

        // Null and empty results are returned without being cached, so a table that appears later
        // is found on the next call, but a missing table reaches the connection on every call.
        if (tables == null) {
          return new TableInfo[0];
        }

        if (tables.Length == 0) {
          return tables;
        }

        tableCache.Put(key, new TableCollection(tables));
      }
      return tableCache.Get(key).ToArray();
    }


    public TableInfo[] GetViewMetadata(string catalog, string schema, string view) {
      string key = CacheKeyBuilder.BuildKey(catalog, schema, view);

      // Views are kept in viewCache, apart from tables, so a view and a table with the same key
      // have separate cached entries.
      if (!viewCache.ContainsKey(key)) {
        TableInfo[] views = new TableInfo[0];

        if (connection is DataConnection) {
          views = ((DataConnection) connection).GetViewSetOrdered(catalog, schema, view).ToArray();
        } else {
          views = connection.GetViews(catalog, schema, view);
        }


        // As in GetTableMetadata, a null or empty result is returned without being cached.
        if (views == null) {
          return new TableInfo[0];
        }

        if (views.Length == 0) {
          return views;
        }

        viewCache.Put(key, new TableCollection(views));
      }
      return viewCache.Get(key).ToArray();
    }

    public SpParameterInfo[] GetProcedureParameterMetadata(string catalog, string schema, string procName) {
      // Always returns an empty array; procedure parameters are never fetched or cached.
      return new SpParameterInfo[0];
    }

    public string GetDefaultCatalog() {
      // Null means the catalog has not been fetched yet, so if the connection itself returns null
      // it is asked again on every call.
      if (defaultCatalog == null) {
        defaultCatalog = connection.GetCatalogName();
      }
      return defaultCatalog;
    }

    public string GetDefaultSchema() {
      if (defaultSchema == null) {
        defaultSchema = connection.GetSchemaName();
      }
      return defaultSchema;
    }

    public void ClearCaches() {
      tableCache.Clear();
      viewCache.Clear();
      columnCache.Clear();

      // Resetting both fields to null makes GetDefaultCatalog and GetDefaultSchema query the
      // connection again.
      defaultCatalog = null;
      defaultSchema = null;
    }
  }
}
