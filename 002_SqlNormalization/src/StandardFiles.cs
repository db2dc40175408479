/*
 * Holds driver support types: a connection-test base that dispatches on a connection property, a
 * statement cache guarded by a lock, a column metadata descriptor, a data access wrapper that
 * routes queries when pass-through is on, and table type lists. ConnectionTestBase.Initialize
 * reads TestConnectionBehavior and calls one virtual Reject method, and each of these throws
 * unless a subclass overrides it. PassthroughDataAccess.ExecuteQuery chooses among an
 * ExecSpTableFunction executor, the wrapped data access and a pass-through select command, based
 * on the function table in the query. ColumnMapping3 is the triple that DataModificationBuilder
 * uses for both its input columns and its Parameters.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
  internal abstract class ConnectionTestBase : AuthRequest {
    protected internal IDocumentStore Host;
    protected internal DataConnection Connection;
    public virtual void Initialize(IDocumentStore host) {
      this.Host = host;
      this.Connection = (DataConnection) host.Get("connection");
      // The value is upper-cased, with LIST_OR_READ_FILES passed as the fallback, and must appear,
      // ignoring case, in GetSupportedBehaviors; LIST_AND_READ_FILES shares the LIST_OR_READ_FILES
      // handler.
      string behavior = StringHelper.ToUpper(StringHelper.NullToEmpty(this.Connection.GetConnectionProperty("TestConnectionBehavior"), "LIST_OR_READ_FILES"));
      if (StringHelper.ContainsIgnoreCase(this.GetSupportedBehaviors(), behavior)) {
        switch (behavior) {
          case "LIST_OR_READ_FILES":
          case "LIST_AND_READ_FILES":
            this.RejectListOrReadFiles();
            return;

          case "READ_FILE":
            this.RejectReadFile();
            return;

          case "LIST_FILES":
            this.RejectListFiles();
            return;

          case "NO_OPERATION":
            this.RejectNoOperation();
            return;

          case "AUTHENTICATE":
            this.RejectAuthenticate();
            return;
        }
      }

      // Each handled case returns, so control reaches this only for a value that is not supported
      // or not in the switch, such as one added by an overriding GetSupportedBehaviors.
      throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithMessage("Invalid value provided for connection property {0}. Possible values: [{1}]", new object[] {"TestConnectionBehavior", StringHelper.Join(", ", this.GetSupportedBehaviors())}).WithCode(ErrorCodes.CORE_CONNECTION_CONFIG).BuildDefaults());
    }


    public string GetDefaultName() {
      return "";
    }


    /// <summary>
    /// Subclasses can narrow this list to reject behaviors they do not offer; the same list appears
    /// in the error for a bad value.
    /// </summary>
    protected internal virtual string[] GetSupportedBehaviors() {
      string[] retVal = {"LIST_OR_READ_FILES", "LIST_AND_READ_FILES", "READ_FILE", "LIST_FILES", "NO_OPERATION", "AUTHENTICATE"};
      return retVal;
    }


    /// <summary>
    /// Each Reject method in the base throws an unsupported error, so a subclass overrides the one
    /// for each behavior it supports.
    /// </summary>
    protected internal virtual void RejectListOrReadFiles() {
      throw DriverErrors.CreateUnsupported(new ErrorRecord.Builder().WithMessage("{0} is not supported.", new object[] {"LIST_OR_READ_FILES"}).BuildDefaults());
    }


    protected internal virtual void RejectListFiles() {
      throw DriverErrors.CreateUnsupported(new ErrorRecord.Builder().WithMessage("{0} is not supported.", new object[] {"LIST_FILES"}).BuildDefaults());
    }


    protected internal virtual void RejectReadFile() {
      throw DriverErrors.CreateUnsupported(new ErrorRecord.Builder().WithMessage("{0} is not supported.", new object[] {"READ_FILE"}).BuildDefaults());
    }


    protected internal virtual void RejectNoOperation() {
      throw DriverErrors.CreateUnsupported(new ErrorRecord.Builder().WithMessage("{0} is not supported.", new object[] {"NO_OPERATION"}).BuildDefaults());
    }


    protected internal virtual void RejectAuthenticate() {
      throw DriverErrors.CreateUnsupported(new ErrorRecord.Builder().WithMessage("{0} is not supported.", new object[] {"AUTHENTICATE"}).BuildDefaults());
    }
  }

  internal class ConcurrentStatementCache : IHandlerRegistry {
    private KeyedMap<string, IReleasable> entries;
    private EvdeFen.Sql.ILogger logger;
    /// <summary>
    /// Every public member locks this object, so Store, Get, Remove and RunAndClear never run at
    /// the same time.
    /// </summary>
    private readonly object syncRoot = new object();
    public ConcurrentStatementCache(EvdeFen.Sql.ILogger logger) {
      this.entries = new KeyedMap<string, IReleasable>();
      this.logger = logger;
    }
    public void Store(string key, IReleasable item) {
      lock (this.syncRoot) {
        this.entries.Put(key, item);
      }
    }
    /// <summary>
    /// Returns null for a missing key.
    /// </summary>
    public IReleasable Get(string key) {
      lock (this.syncRoot) {
        if (this.entries.ContainsKey(key))
          return this.entries.Get(key);

        return null;
      }
    }
    public void Remove(string key) {
      lock (this.syncRoot) {
        this.entries.Remove(key);
      }
    }
    /// <summary>
    /// Resets every entry while holding the lock, then empties the map. A Reset that throws is
    /// logged when a logger exists and does not stop the remaining entries.
    /// </summary>
    public void RunAndClear() {
      lock (this.syncRoot) {
        IValueHolder keys = this.entries.GetKeys();

        while (keys.MoveNext()) {
          IReleasable item = this.entries.Get((string) keys.GetCurrent());
          try {
            item.Reset();
          } catch (Exception ex) {
            if (this.logger != null)
              this.logger.Log(4, LogModule.Core, ErrorFormatter.Format(ex), new object[0]);
          }
        }

        this.entries.Clear();
      }
    }
  }

  internal class ColumnDescriptor2 {
    protected internal string ColumnName;
    protected internal string TypeName;
    protected internal ColumnOptions Options;
    private string description;
    /// <summary>
    /// Defaults to 16, which ToColumnInfo sizes at 255 instead of asking the shared adapter.
    /// </summary>
    private int dataType = 16;
    private string defaultValue = null;
    /// <summary>
    /// Shared by all instances; supplies size, precision and scale for a data type code.
    /// </summary>
    private static ConnectionAdapter typeInfo = new ConnectionAdapter(null);
    public ColumnDescriptor2() {
    }

    public ColumnDescriptor2(string columnName, string typeName) {
      this.ColumnName = columnName;
      this.TypeName = typeName;
    }

    public ColumnDescriptor2(string columnName, string typeName, string description, int dataType) {
      this.ColumnName = columnName;
      this.TypeName = typeName;
      this.dataType = dataType;
      this.description = description;
    }

    public void SetOptions(ColumnOptions options) {
      this.Options = options;
    }

    /// <summary>
    /// Options must be set first, since its Uppercase flag is read here. When that flag is set, the
    /// fixed names, the table name and the column name are all upper-cased. The table name fills
    /// two positions and the column name two more.
    /// </summary>
    public virtual ColumnInfo ToColumnInfo(int ordinal, string tableName) {
      int columnSize = this.dataType == 16 ? 255 : typeInfo.GetColumnSize(this.dataType);
      return new MetaInfo(ordinal, this.Options.Uppercase ? StringHelper.ToUpper("EvdeFen") : "EvdeFen", this.Options.Uppercase ? StringHelper.ToUpper("PowerBIXMLA") : "PowerBIXMLA", this.Options.Uppercase ? StringHelper.ToUpper(tableName) : tableName,
                                       this.Options.Uppercase ? StringHelper.ToUpper(tableName) : tableName, this.Options.Uppercase ? StringHelper.ToUpper(this.ColumnName) : this.ColumnName, this.Options.Uppercase ? StringHelper.ToUpper(this.ColumnName) : this.ColumnName, this.dataType, 0, columnSize,
                                       typeInfo.GetPrecision(this.dataType), typeInfo.GetScale(this.dataType), false, false, false, true, false, false, false, this.defaultValue, null, null);
    }

    public virtual string GetTypeName() {
      return this.TypeName;
    }

    public string GetDescription() {
      return this.description;
    }
  }

  internal class PassthroughDataAccess : ProxyIDataAccess {
    public PassthroughDataAccess(IDataConnection connection, IDataAccess inner) : base(connection, inner) {
    }
    /// <summary>
    /// Matched, ignoring case, against the names of function-valued tables.
    /// </summary>
    public static string[] SpecialFunctionNames = new string[] {"ExecSp", "NativeQuery"};
    public static bool IsPassthroughTable(SqlTable table) {
      return table != null && table.IsFunctionValueTable() && StringHelper.ContainsIgnoreCase(PassthroughDataAccess.SpecialFunctionNames, table.GetName());
    }
    public override IResultSet ExecuteQuery(IDataStatement statement, QueryParameterCollection parameters, int maxRows) {
      // With QueryPassthrough off or absent, the wrapped data access runs the query unchanged.
      if (!StringHelper.ToBool(base._connObj.GetConnectionProperty("QueryPassthrough"), false))
        return base.ExecuteQuery(statement, parameters, maxRows);

      SQLQuery query = statement.GetQuery();
      SqlTable table = null;
      // Only a SELECT yields a table; otherwise table stays null and the query falls through to
      // the pass-through command below.
      if (query.GetQuery().GetSelect() != null) {
        table = query.GetQuery().GetSelect().GetTable();
      }

      if (table != null && table.IsFunctionValueTable()) {
        string name = table.GetName();

        // An ExecSp function table is run by its own executor, which receives the query and
        // parameters and honors maxRows.
        if (StringHelper.IsKeyMatch(name, "ExecSp")) {
          TableFunctionExecutorBase executor = new ExecSpTableFunction((DataConnection) base._connObj);
          executor.SetQuery(query);
          executor.SetParameters(parameters);
          return executor.Execute(maxRows);
        } else if (StringHelper.IsKeyMatch(name, "NativeQuery") || StringHelper.IsKeyMatch(name, "VALUES_DERIVED_TABLE")) {

          return base.ExecuteQuery(statement, parameters, maxRows);
        }
      }

      // Any other query, including plain tables and other functions, runs through a pass-through
      // command on its first attempt; the table is resolved before the result set is opened.
      PassThroughSelectCommand command = new PassThroughSelectCommand();
      command.SetConnection((DataConnection) base._connObj);
      command.SetParser(query.GetQuery());
      command.SetAttempt(1);
      // Parameters are set on the command only when supplied.
      if (parameters != null) {
        command.SetParameters(parameters);
      }

      command.ResolveTable();
      return command.OpenResultSet();
    }
  }

  internal class TableTypeProvider : ITableTypeExtension, ISupportConnection {
    private IDataConnection connection;
    public void SetConnection(IDataConnection connection) {
      this.connection = connection;
    }
    public IDataConnection GetConnection() {
      return this.connection;
    }

    /// <summary>
    /// A new array is built on each call, so a caller that changes it does not affect later calls.
    /// </summary>
    public virtual string[] GetTableTypes() {
      string[] retVal = {"TABLE"};
      return retVal;
    }
    public virtual string[] GetViewTypes() {
      string[] retVal = {"VIEW"};
      return retVal;
    }
  }

  internal class DefaultOptions2 {
  }

  /// <summary>
  /// Pairs a column name with a source value name and a data type; in DataModificationBuilder's
  /// Parameters the column name is the placeholder name _n.
  /// </summary>
  internal class ColumnMapping3 {
    public string ColumnName;
    public string ValueName;
    public string DataType;
    public ColumnMapping3(string columnName, string valueName, string dataType) {
      this.ColumnName = columnName;
      this.ValueName = valueName;
      this.DataType = dataType;
    }
  }
}
