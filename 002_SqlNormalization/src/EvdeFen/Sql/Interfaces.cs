/*
 * Declares the contracts for batching statements, pooling connections, reading connection
 * properties, converting values and driving a data source through metadata lookup, statement
 * preparation and execution, transactions and cancellation. Only signatures are given; the
 * interfaces pass statements, connections and parameter collections between each other, as when
 * IConnectionPool hands out IDataConnection objects and IDataAccess creates the IDataStatement
 * that PrepareQuery, ExecuteQuery and CancelQuery then take.
 */
using System;
using SqlNormalization;

namespace EvdeFen.Sql 
{
  /// <summary>
  /// Per-entry results are read by int position, with GetBatchCount giving the number of entries
  /// alongside the int array ExecuteBatch returns.
  /// </summary>
  public interface IBatchOperationMgr 
  {
    void AddBatch(IDataStatement dataStatement, SqlParser query);
    void AddBatch(IDataStatement dataStatement, SqlParser query, QueryParameterCollection parameters);
    void ClearBatch();
    int[] ExecuteBatch();
    int GetBatchAffectedRows(int index);
    Exception GetBatchError(int index);
    int GetBatchCount();
    void SetContextVariable(string variableName, string variableValue);
  }

  /// <summary>
  /// Acquire takes an edition string as well as the connection string, while ClearPool takes only
  /// the connection string.
  /// </summary>
  public interface IConnectionPool 
  {
    IDataConnection Acquire(string edition, string connectionString);
    IDataConnection Acquire(string edition, string connectionString, PropertyBag properties);
    void ReleaseConn(IDataConnection conn);
    void ClearPool(string connectionString);
    void ClearAll();
  }

  public interface IConnectionProperties 
  {
    string GetConnectionProperty(string name);
    /// <summary>
    /// The typed getters take a default value as their second argument.
    /// </summary>
    bool GetConnectionPropertyAsBoolean(string name, bool defValue);
    int GetConnectionPropertyAsInt(string name, int defValue);
    void SetConnectionProperty(string name, string value);
    IDataConnection Connection();
  }

  public interface IConvertibleObject 
  {
    object ConvertTo(int dataType, int scale);
  }

  public interface ICoreTypeConverter 
  {
    object ConvertToObject(object val, int type, int scale);
    /// <summary>
    /// Same conversion as the three-argument overload plus a reportsGMTTime flag.
    /// </summary>
    object ConvertToObject(object val, int type, int scale, bool reportsGMTTime);
    string ConvertToString(object objValue);
    string ConvertToString(object objValue, string format);
  }

  public interface IDataAccess 
  {
    /// <summary>
    /// Returning another IDataAccess lets implementations form a chain.
    /// </summary>
    IDataAccess GetNext();
    int GetIsolationLevel();
    bool GetAutoCommit();
    CatalogInfo[] GetCatalogs();
    SchemaInfo[] GetSchemas(string catalog);
    TableInfo[] GetTables(string catalog, string schema, string table, string[] types);
    ColumnInfo[] GetColumns(string catalog, string schema, string table, string column);
    PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table);
    /// <summary>
    /// Takes an extra int keyType beyond the catalog, schema and table filters.
    /// </summary>
    ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int keyType);
    IndexInfo[] GetIndexes(string catalog, string schema, string table);
    SpInfo[] GetProcedures(string catalog, string schema, string procedure);
    SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure);
    SpInfo[] GetFunctions(string catalog, string schema, string function);
    SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function);
    IDataStatement CreateStatement(SQLQuery query);
    PreparedResult PrepareQuery(IDataStatement statement);
    IResultSet ExecuteQuery(IDataStatement statement, QueryParameterCollection commandParameters, int behavior);
    void TestConnection();
    void Connect();
    void Disconnect();
    void Reset();
    void SetAutoCommit(bool commitOption);
    void BeginTransaction();
    void CommitTransaction();
    void RollbackTransaction();
    void SetIsolationLevel(int level);
    void CancelQuery(IDataStatement statement);
  }
}
