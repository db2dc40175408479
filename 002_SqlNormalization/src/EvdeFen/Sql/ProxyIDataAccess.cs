namespace EvdeFen.Sql {
  /// <summary>
  /// Base for layers stacked over a driver. Each call goes on to _next when there is one; when
  /// there is none, each method returns the default shown below instead of failing.
  /// </summary>
  public abstract class ProxyIDataAccess : IDataAccess, ISupportClose {
    /// <summary>
    /// The connection that created this object
    /// </summary>
    protected IDataConnection _connObj;

    /// <summary>
    /// The driver underneath the Proxy
    /// </summary>
    protected IDataAccess _next = null;


    /// <summary>
    /// Creates a proxy over the given driver.
    /// </summary>
    /// <param name="connection">a reference to the connection instantiating this object</param>
    /// <param name="next">The driver underneath this proxy</param>
    public ProxyIDataAccess(IDataConnection connection, IDataAccess next) {
      _connObj = connection;

      _next = next;
    }

    /// <summary>
    /// Gets the current commit option. Then continue this call down the chain. 
    /// </summary>
    public virtual bool GetAutoCommit() {
      if (_next != null)
        return _next.GetAutoCommit();
      // With no driver underneath, auto-commit reports true.
      return true;
    }

    /// <summary>
    /// Passes the commit option down the chain.
    /// </summary>
    public virtual void SetAutoCommit(bool commitOption) {
      // Setters, transaction signals, connect, disconnect and cancel are dropped without error
      // when there is no driver underneath.
      if (_next != null)
        _next.SetAutoCommit(commitOption);
    }

    /// <summary>
    /// Signal the driver that we are starting a transaction. 
    /// </summary>
    public virtual void BeginTransaction() {
      if (_next != null)
        _next.BeginTransaction();
    }

    /// <summary>
    /// Signal the driver that we are committing changes. 
    /// </summary>
    public virtual void CommitTransaction() {
      if (_next != null)
        _next.CommitTransaction();
    }

    /// <summary>
    /// Signal the driver that we are rolling back changes to the last commit. 
    /// </summary>
    public virtual void RollbackTransaction() {
      if (_next != null)
        _next.RollbackTransaction();
    }

    /// <summary>
    /// Gets the isolation level from the driver underneath.
    /// </summary>
    public virtual int GetIsolationLevel() {
      if (_next != null)
        return _next.GetIsolationLevel();
      // With no driver underneath, the isolation level reports 0.
      return 0;
    }

    /// <summary>
    /// Sets the isolation level on the driver underneath.
    /// </summary>
    public virtual void SetIsolationLevel(int level) {
      if (_next != null)
        _next.SetIsolationLevel(level);
    }

    /// <summary>
    /// Does nothing by default.
    /// </summary>
    public virtual void Reset() { }


    /// <summary>
    /// Gets a list of the available catalogs for a given data source. 
    /// </summary> 
    public virtual CatalogInfo[] GetCatalogs() {
      if (_next != null)
        return _next.GetCatalogs();

      // Catalogs, schemas, tables, columns, indexes, procedures, functions and their parameters
      // return empty arrays, not null, when there is no driver underneath.
      return new CatalogInfo[0];
    }

    /// <summary>
    /// Gets a list of all available schemas for a given data source, can be filtered down to one schema. 
    /// </summary> 
    public virtual SchemaInfo[] GetSchemas(string catalog) {
      if (_next != null)
        return _next.GetSchemas(catalog);

      return new SchemaInfo[0];
    }

    /// <summary>
    /// Returns a list of tables using the specified filters.
    /// </summary>
    public virtual TableInfo[] GetTables(string catalog, string schema, string table, string[] types) {
      if (_next != null)
        return _next.GetTables(catalog, schema, table, types);

      return new TableInfo[0];
    }

    /// <summary>
    /// Returns a list of columns using the specified filters.
    /// </summary>
    public virtual ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {
      if (_next != null)
        return _next.GetColumns(catalog, schema, table, column);

      return new ColumnInfo[0];
    }

    public virtual IndexInfo[] GetIndexes(string catalog, string schema, string table) {
      if (_next != null)
        return _next.GetIndexes(catalog, schema, table);

      return new IndexInfo[0];
    }

    /// <summary>
    /// Returns a list of primary key information using the specified filters
    /// </summary>
    public virtual PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table) {
      if (_next != null)
        return _next.GetPrimaryKeys(catalog, schema, table);

      // Unlike the other lookups here, primary and foreign keys return null when there is no
      // driver underneath, so callers must check for null.
      return null;
    }

    /// <summary>
    /// Returns a list of foreign keys with specified filters
    /// </summary>
    public virtual ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int keyType) {
      if (_next != null)
        return _next.GetForeignKeys(catalog, schema, table, keyType);

      return null;
    }

    /// <summary>
    /// Gets stored procedure information
    /// </summary>
    public virtual SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
      if (_next != null)
        return _next.GetProcedures(catalog, schema, procedure);

      return new SpInfo[0];
    }

    /// <summary>
    /// Gets stored procedure parameter information
    /// </summary>
    public virtual SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
      if (_next != null)
        return _next.GetProcedureParameters(catalog, schema, procedure);

      return new SpParameterInfo[0];
    }

    /// <summary>
    /// Gets function information
    /// </summary>
    public virtual SpInfo[] GetFunctions(string catalog, string schema, string function) {
      if (_next != null)
        return _next.GetFunctions(catalog, schema, function);

      return new SpInfo[0];
    }

    /// <summary>
    /// Gets function parameter information
    /// </summary>
    public virtual SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function) {
      if (_next != null)
        return _next.GetFunctionParameters(catalog, schema, function);
      return new SpParameterInfo[0];
    }

    /// <summary>
    /// Creates a new IDataStatement object to represent a specific statement. 
    /// </summary>
    public virtual IDataStatement CreateStatement(SQLQuery query) {
      if (_next != null)
        return _next.CreateStatement(query);

      // Creating, preparing and executing statements all return null when there is no driver
      // underneath.
      return null;
    }

    /// <summary>
    /// Get information about what a query will return without actually executing the query. 
    /// </summary>
    public virtual PreparedResult PrepareQuery(IDataStatement statement) {
      if (_next != null)
        return _next.PrepareQuery(statement);

      return null;
    }

    /// <summary>
    /// Executes a SQL statement and returns a IResultSet referencing the results. 
    /// </summary>
    public virtual IResultSet ExecuteQuery(IDataStatement statement,
                                           QueryParameterCollection commandParameters,
                                           int behavior) {
      if (_next != null) {
        return _next.ExecuteQuery(statement, commandParameters, behavior);
      }
      return null;
    }

    /// <summary>
    /// Test whether the driver can successfully connect with the current properties. 
    /// </summary>
    public virtual void TestConnection() {
      if (_next != null)
        _next.TestConnection();
    }

    /// <summary>
    /// Opens a connection to the data source
    /// </summary>
    public virtual void Connect() {
      if (_next != null)
        _next.Connect();
    }

    /// <summary>
    /// Disconnects from the data source and destroys the driver. 
    /// </summary>
    public virtual void Disconnect() {
      if (_next != null)
        _next.Disconnect();
    }


    /// <summary>
    /// Returns null when this layer is the last one.
    /// </summary>
    public virtual IDataAccess GetNext() {
      return _next;
    }

    public virtual void CancelQuery(IDataStatement statement) {
      if (_next != null) {
        _next.CancelQuery(statement);
      }
    }

    public virtual void Close() {
      // Close is forwarded only when the next layer implements ISupportClose; otherwise nothing is
      // closed here.
      if (_next is ISupportClose) {
        ((ISupportClose)_next).Close();
      }
    }
  }
}
