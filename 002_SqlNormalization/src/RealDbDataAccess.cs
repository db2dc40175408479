/*
 * Implements an abstract ADO.NET data access layer that opens a DbConnection from connection
 * properties, reads catalog metadata through schema collections or driver system tables, runs
 * queries and stored procedures, converts parameter values by type code, manages transactions and
 * batches parameterized inserts through a data adapter. Many operations first look for an inner
 * instance set with SetInnerDataAccess and, when one exists, hand the whole call to it, so one
 * object can front another. OpenConnection fills sqlDialect, rebuildOptions, queryModifier and
 * DataTypes, which SQL rebuilding, identifier handling and type lookup read later, so it must run
 * first; ValidateConnection calls it lazily when no connection exists. Subclasses supply the
 * provider name, connection string, dialect and capabilities and may override the metadata row
 * readers. The nested BatchOperationManager gathers rows into a DataTable, and per-row errors
 * reach it through OnRowUpdated and the shared updateErrors buffer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Reflection;
using EvdeFen.Sql;

namespace SqlNormalization
{
  /// <summary>
  /// Abstract base for a provider-specific data access object. Subclasses implement
  /// GetProviderName, BuildConnectionString, CreateSqlDialect and CreateCapabilities, and may
  /// override the virtual metadata readers and type mappers. An instance can also act purely as a
  /// forwarder once SetInnerDataAccess has given it another instance.
  /// </summary>
  abstract class RealDbDataAccess : DataAccessBase, IRealDbDataAccess, IDataAccess, IBatchOperationMgr
  {
    /// <summary>
    /// Created lazily by GetRealDbOptions with a default capability list when still null; a
    /// subclass may assign it beforehand to supply its own options.
    /// </summary>
    protected internal RealDbOption realDbOptions2 = null;
    /// <summary>
    /// Source of connection properties. OpenConnection may replace it with an adapter built by
    /// CreateCacheDataConnection, and ValidateConnection refuses to run while it is null.
    /// </summary>
    protected internal IDataConnection dataConnection = null;
    /// <summary>
    /// When a transaction is still open at Disconnect, true commits it and false rolls it back;
    /// GetAutoCommit also reports false while a transaction exists.
    /// </summary>
    protected internal bool AutoCommit = true;
    protected internal bool IsOpened = false;

    /// <summary>
    /// Capability object from CreateCapabilities, set during OpenConnection; RebuildSql lets it
    /// modify each parsed statement before SQL text is rebuilt.
    /// </summary>
    protected internal DataAccessOptions2 queryModifier = null;

    protected internal bool UseUnicodeString = true; // default is true.

    /// <summary>
    /// Bit flags tested against the Retrieve* constants; GetEvdeFenColumnInfos fetches primary key
    /// names only when the RetrieveColumnNamesFlag bit is set.
    /// </summary>
    protected internal int RetrieveColumnsOptions = 0;

    /// <summary>
    /// Maximum table-name length used by LimitTableName; zero or a negative value, the initial -1
    /// included, turns the limit off.
    /// </summary>
    protected internal int MaxIdentifierLength = -1;

    /// <summary>
    /// Seconds applied to commands that carry no timeout of their own; OpenConnection overwrites it
    /// from the commandtimeout property, falling back to 30.
    /// </summary>
    protected internal int CommandTimeout = 30;

    /// <summary>
    /// Set in OpenConnection from the storegmtdatetime property; ConvertValue reads it to decide
    /// whether a DateValue is turned into universal time for type codes other than 5 and 17.
    /// </summary>
    protected internal bool StoreGmtDateTime;
    protected internal bool StoreValueAsCaseSensitive;
    protected internal DataTypeList DataTypes;
    protected internal bool SupportNativeDataType = false;
    /// <summary>
    /// Created on the first TransferRows call by CreateLogger and reused afterwards; the base
    /// CreateLogger returns a TableSyncWriter, and TransferRows casts it to that type.
    /// </summary>
    private DataAccessBase syncWriter;
    /// <summary>
    /// Created lazily by GetBatchManager; Disconnect clears its pending batch.
    /// </summary>
    private IBatchOperationMgr batchManager;
    /// <summary>
    /// Cast to IsolationLevel when BeginTransaction starts a transaction; SetIsolationLevel changes
    /// it, and GetIsolationLevel returns it while no transaction is open.
    /// </summary>
    private int isolationLevel = -1;
    /// <summary>
    /// Parsed once from the connection string in OpenConnection and kept for the life of the
    /// instance, since Disconnect does not reset it; GetDriverProperties returns an empty bag until
    /// then.
    /// </summary>
    private PropertyBag driverProperties = null;
    private IConnectionInitializer connectionInitializer;
    /// <summary>
    /// Collects row-level error text from OnRowUpdated; the batch manager reads it to fail
    /// ExecuteBatch and to answer GetBatchError, and empties it in ClearBatch.
    /// </summary>
    private SqlTextBuilder updateErrors;

    protected internal Span ServerVersionInfo;
    protected internal string ConnectionOptions = null;
    protected internal bool ConnectionOwned;
    protected internal bool OpenOnInitialize;
    /// <summary>
    /// Cached two-element result of LoadSchemaProperties: index 0 holds the catalog name and index
    /// 1 the schema name.
    /// </summary>
    private string[] driverCatalogSchema = null;
    /// <summary>
    /// Table touched by the last write ExecuteQuery ran outside an explicit transaction; a later
    /// select flagged as reading from the last modification uses it to look up the identity value.
    /// </summary>
    private SqlTable lastModifiedTable;
    /// <summary>
    /// When set, many public operations forward to this instance instead of using this object's own
    /// connection and state.
    /// </summary>
    private RealDbDataAccess innerDataAccess;
    /// <summary>
    /// Running total of RecordsAffected across RowUpdated events; reset each time CreateDataAdapter
    /// builds an adapter.
    /// </summary>
    private int affectedRowCount = 0;
    private object customizedLogger;
    private object tokenStoreFactory;
    /// <summary>
    /// Open transaction from BeginTransaction. It is attached to commands created in ExecuteQuery,
    /// ExecuteSimpleQuery and batch preparation, and set back to null on commit, rollback or
    /// Disconnect.
    /// </summary>
    private DbTransaction transaction = null;
    protected internal RebuildOptions rebuildOptions = null;
    protected internal ConnectionTypeInfo sqlDialect = null;
    protected internal string customDialectName = null;

    // ADO.NET Connection
    public DbConnection Connection = null;

    /// <summary>
    /// Event subscription made in CreateDataAdapter and removed in DisposeAdapter; it stays null
    /// when binding failed or the adapter has no RowUpdated event.
    /// </summary>
    private EventHandlerBinding rowUpdatedBinding;

    protected internal static readonly string ToUpperMethodName = "ToUpper";
    protected internal static readonly string ToLowerMethodName = "ToLower";
    public static readonly int InvalidDateMode = 1;
    public static readonly int ModeTwo = 2;
    public static readonly int ModeFour = 4;
    /// <summary>
    /// Log level values passed to WriteLog, LogMessage and LogWithModule.
    /// </summary>
    public static readonly int ErrorLogLevel = 1;
    public static readonly int WarningLogLevel = 2;
    public static readonly int InfoLogLevel = 5;
    public static readonly int TraceLogLevel = 0;
    /// <summary>
    /// Bit values for RetrieveColumnsOptions, combined with bitwise OR and tested with AND.
    /// </summary>
    public static readonly int RetrieveColumnNamesFlag = 1;
    public static readonly int RetrieveKeysFlag = 2;
    public static readonly int RetrieveIndexesFlag = 4;
    public static readonly int ModeOne = 1;
    public static readonly int ModeTwoAlt = 2;
    public static int ModeSingle = 1;
    public static int ModeDouble = 2;
    public static int ModeTriple = 3;

    /// <summary>
    /// Stores the property source only; no connection is opened until Connect, or a call that goes
    /// through ValidateConnection, needs one.
    /// </summary>
    protected internal RealDbDataAccess(IDataConnection connection)
    {
      dataConnection = connection;
    }

    /// <summary>
    /// Returns the text gathered by OnRowUpdated, or null when no row error has been recorded on
    /// this instance.
    /// </summary>
    public string GetUpdateErrors()
    {
      return (updateErrors != null) ? updateErrors.ToString() : null;
    }

    /// <summary>
    /// Gets the general name of this database.
    /// </summary>
    public abstract string GetProviderName();

    /// <summary>
    /// Turns a map of lowercased connection property names into a provider connection string;
    /// CreateCacheDataConnection calls it with every property of a plain DataConnection.
    /// </summary>
    protected internal abstract string BuildConnectionString(KeyedMap<string, string> properties);

    /// <summary>
    /// Builds the dialect that creates the DbConnection and the rebuild options; OpenConnection
    /// calls it with a null property map.
    /// </summary>
    protected internal abstract ConnectionTypeInfo CreateSqlDialect(string providerName, string connectionString, KeyedMap<string, string> properties);

    protected internal abstract DataAccessOptions2 CreateCapabilities();

    /// <summary>
    /// Converts date and time wrapper values into CLR values before binding; any other value passes
    /// through unchanged. Type code 17 with a DateValue yields only the time of day after
    /// conversion to universal time, so a universal value of 10:30:15 on any day becomes TimeSpan
    /// 10:30:15 and the date part is dropped. Codes 5 and 17 never receive the GMT conversion,
    /// while other codes follow StoreGmtDateTime through ConvertTimeSpan.
    /// </summary>
    public virtual object ConvertValue(object value, int dataType, int options)
    {
      if (value is TimeSpanValue)
      {
        TimeSpanValue bv = (TimeSpanValue)value;
        return new TimeSpan(bv.GetDays(), bv.GetHours(), bv.GetMinutes(), bv.GetSeconds(), bv.GetMilliseconds());
      }
      else if ((dataType == 17) && value is DateValue)
      {
        DateValue bv = ((DateValue)value).ToUniversal();
        return new TimeSpan(bv.GetHour(), bv.GetMinute(), bv.GetSecond());
      }
      else if (value is DateValue)
      {
        return (dataType == 17 || dataType == 5) ? ConvertTimeSpan((DateValue)value, false) : ConvertTimeSpan((DateValue)value, this.StoreGmtDateTime);
      }
      else
      {
        return value;
      }
    }

    /// <summary>
    /// Returns the schema name reported by the driver, loading and caching both catalog and schema
    /// on the first call. It is null when the driver is not flagged IsEvdeFenDriver, because the
    /// fallback array holds two nulls.
    /// </summary>
    public string GetSchemaProperty()
    {
      if (driverCatalogSchema == null)
      {
        driverCatalogSchema = this.LoadSchemaProperties();
      }
      return driverCatalogSchema[1];
    }

    protected internal virtual string[] LoadSchemaProperties()
    {
      return GetRealDbOptions().IsEvdeFenDriver ? ReadSchemaPropertiesFromDriver() : new string[2];
    }

    /// <summary>
    /// Gets the string array list of the catalog, schema name of the driver connection properties.
    /// </summary>
    protected internal virtual string[] ReadSchemaPropertiesFromDriver()
    {
      // Works in two queries on the open connection. sys_options first says which property names
      // hold the catalog and schema, defaulting to "catalog" and "schema", then
      // sys_connection_properties is scanned for those names. Each query's reader and command are
      // closed in its own finally block; a close failure is only logged, while a query failure is
      // logged and rethrown.
      DbConnection conn = this.GetDbConnection();
      String propertyCatalogName = "catalog";
      String propertySchemaName = "schema";
      String query = "select * from sys_options";
      DbCommand command = null;
      DbDataReader dataReader = null;
      Exception e;

      try
      {
        command = conn.CreateCommand();
        command.CommandText = query;
        dataReader = command.ExecuteReader();
        while (dataReader.Read())
        {
          // Name is matched against the fixed keys; when a row matches, its Value replaces the
          // property name, with the current name passed as the fallback.
          if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), "CatalogProperty")) propertyCatalogName = StringHelper.NullToEmpty(dataReader["Value"].ToString(), propertyCatalogName);
          if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), "SchemaProperty")) propertySchemaName = StringHelper.NullToEmpty(dataReader["Value"].ToString(), propertySchemaName);
        }
      }
      catch (Exception ex)
      {
        e = ex;
        this.WriteLog("Failed to get the sys_options info, error message: " + StringHelper.GetMessage(e), 3);
        throw;
      }
      finally
      {
        try
        {
          if (dataReader != null) dataReader.Close();
          if (command != null) command.Dispose();
        }
        catch (Exception ex)
        {
          e = ex;
          this.WriteLog("Failed to close the result set after getting the sys_options info, error message: " + StringHelper.GetMessage(e), 3);
        }
      }

      // The command and reader variables are reused, so the first pair must already have been
      // closed by the finally block above.
      query = "select * from sys_connection_properties";
      try
      {
        command = conn.CreateCommand();
        command.CommandText = query;
        dataReader = command.ExecuteReader();
        String driverCatalogName = null;
        String driverSchemaName = null;
        while (dataReader.Read())
        {
          // Rows whose Name is neither property name are ignored; if a name appears twice, the
          // later row wins.
          if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), propertyCatalogName))
          {
            driverCatalogName = StringHelper.NullToEmpty(dataReader["Value"].ToString(), null);
          }
          else if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), propertySchemaName))
          {
            driverSchemaName = StringHelper.NullToEmpty(dataReader["Value"].ToString(), null);
          }
        }
        // Element 0 is the catalog and element 1 the schema, the order GetSchemaProperty relies on
        // when it returns element 1.
        return new string[] { driverCatalogName, driverSchemaName };
      }
      catch (Exception ex)
      {
        e = ex;
        this.WriteLog("Failed to get the sys_connection_properties info, error message: " + StringHelper.GetMessage(e), 3);
        throw;
      }
      finally
      {
        try
        {
          if (dataReader != null) dataReader.Close();
          if (command != null) command.Dispose();
        }
        catch (Exception ex)
        {
          e = ex;
          this.WriteLog("Failed to close the result set after getting the sys_connection_properties info, error message: " + StringHelper.GetMessage(e), 3);
        }
      }
    }

    /// <summary>
    /// Hook for providers to remap the DbType derived from a parameter's data type code; the base
    /// keeps it unchanged.
    /// </summary>
    protected internal virtual DbType MapDbType(DbType type)
    {
      return type;
    }

    /// <summary>
    /// Reads the catalog column of a metadata row; overriding it changes catalog names in the
    /// schema, table, column and SQLite key readers alike.
    /// </summary>
    protected internal virtual string GetCatalogName2(TableRecord record)
    {
      return record.GetString("TABLE_CATALOG");
    }

    protected internal virtual string GetSchemaName2(TableRecord record)
    {
      return record.GetString("TABLE_SCHEMA");
    }

    protected internal virtual string GetSpecificCatalog(TableRecord record)
    {
      return record.GetString("specific_catalog");
    }

    /// <summary>
    /// Maps a database type name to a type code. Four names are checked case-insensitively first,
    /// so "NUMERIC" and "number" both give 7 and "bigint" gives 12; any other name goes to
    /// ColumnFactory.GetTypeCode.
    /// </summary>
    protected internal virtual int GetDataTypeCodeFromName(string typeName)
    {
      if (StringHelper.EqualsIgnoreCase(typeName, "bigint"))
      {
        return 12;
      }
      else if (StringHelper.EqualsIgnoreCase(typeName, "smallint"))
      {
        return 10;
      }
      else if (StringHelper.EqualsIgnoreCase(typeName, "tinyint"))
      {
        return 14;
      }
      else if (StringHelper.EqualsIgnoreCase(typeName, "number") || StringHelper.EqualsIgnoreCase(typeName, "numeric"))
      {
        return 7;
      }
      else
      {
        return ColumnFactory.GetTypeCode(typeName);
      }
    }

    /// <summary>
    /// Maps a CLR field type to a type code. Signed and unsigned integers of the same width share a
    /// code, so ushort and short both give 10; DateTime and DateTimeOffset both give 6; DBNull,
    /// object and any unlisted type fall back to 13. ReadMetaInfos uses this when a schema row
    /// carries a DataType.
    /// </summary>
    protected internal virtual int GetDataTypeCodeFromType(Type type)
    {
      if (type == typeof(string))
      {
        return 16;
      }
      else if (type == typeof(TimeSpan))
      {
        return 17;
      }
      else if (type == typeof(sbyte))
      {
        return 14;
      }
      else if (type == typeof(ushort))
      {
        return 10;
      }
      else if (type == typeof(uint))
      {
        return 11;
      }
      else if (type == typeof(ulong))
      {
        return 12;
      }
      else if (type == typeof(bool))
      {
        return 3;
      }
      else if (type == typeof(byte))
      {
        return 14;
      }
      else if (type == typeof(short))
      {
        return 10;
      }
      else if (type == typeof(int))
      {
        return 11;
      }
      else if (type == typeof(long))
      {
        return 12;
      }
      else if (type == typeof(float))
      {
        return 15;
      }
      else if (type == typeof(double))
      {
        return 8;
      }
      else if (type == typeof(decimal))
      {
        return 7;
      }
      else if (type == typeof(DateTime))
      {
        return 6;
      }
      else if (type == typeof(DateTimeOffset))
      {
        return 6;
      }
      else if (type == typeof(Guid))
      {
        return 9;
      }
      else if (type == typeof(DBNull))
      {
        return 13;
      }
      else if (type == typeof(byte[]))
      {
        return 1;
      }
      else if (type == typeof(object))
      {
        return 13;
      }
      else
      {
        return 13;
      }
    }

    /// <summary>
    /// Returns the transaction started by BeginTransaction, or null; unlike most members it does
    /// not forward to an inner instance.
    /// </summary>
    public DbTransaction GetDbTransaction()
    {
      return transaction;
    }

    /// <summary>
    /// Base answer for every type is "true"; CreateColumnInfo and CreateColumnInfoFromRow store the
    /// result as the isSearchable entry of a column's extra properties.
    /// </summary>
    protected internal virtual string GetIsSearchable(int dataType, string typeName)
    {
      return "true";
    }

    /// <summary>
    /// The four format getters return fixed patterns that subclasses can override.
    /// </summary>
    protected internal virtual string GetDateTimeFormat()
    {
      return "yyyy-MM-dd HH:mm:ss.SSS";
    }

    protected internal virtual string GetDateFormat()
    {
      return "MM/dd/yyyy HH:mm:ss";
    }

    protected internal virtual string GetDateOnlyFormat()
    {
      return "yyyy-MM-dd";
    }

    protected internal virtual string GetTimeFormat()
    {
      return "HH:mm:ss";
    }

    /// <summary>
    /// Refresh the command timeout property
    /// </summary>
    public virtual void SetCommandTimeout(DbCommand command, int timeout)
    {
      command.CommandTimeout = timeout;
    }

    /// <summary>
    /// Maps a routine parameter mode text to a parameter type: IN gives 1, OUT 4, INOUT or IN/OUT
    /// 2, and any other text 0. MapParameterDirection later turns these into directions, so IN
    /// becomes 0, which AddParameter treats as a value-carrying input.
    /// </summary>
    protected internal virtual int GetParameterDirection(string mode)
    {
      if (StringHelper.EqualsIgnoreCase("IN", mode))
      {
        return 1;
      }
      else if (StringHelper.EqualsIgnoreCase("OUT", mode))
      {
        return 4;
      }
      else if ((StringHelper.EqualsIgnoreCase("INOUT", mode) || StringHelper.EqualsIgnoreCase("IN/OUT", mode)))
      {
        return 2;
      }
      else
      {
        return 0;
      }
    }

    /// <summary>
    /// Hook for rewriting stored procedure SQL once parameters are known; ExecuteQuery calls it for
    /// command type 4 and the base returns the text unchanged.
    /// </summary>
    protected internal virtual string ResolveParameters(string sql, QueryParameterCollection parameters)
    {
      return sql;
    }

    /// <summary>
    /// Builds a schema entry from a metadata row, or returns null when a catalog filter is given
    /// and the row's catalog does not match it, which makes ReadSchemas skip that row.
    /// </summary>
    protected internal virtual SchemaInfo CreateSchemaInfo(TableRecord record, string catalog)
    {
      String t = GetCatalogName2(record);
      String tn = GetSchemaName2(record);
      if (catalog == null || StringHelper.IsKeyMatch(catalog, t))
      {
        return new SchemaInfo(t, tn, null);
      }
      else
      {
        return null;
      }
    }

    /// <summary>
    /// Takes catalog and schema from the row itself; isTable only chooses between the TABLE and
    /// VIEW labels stored in the entry.
    /// </summary>
    protected internal virtual TableInfo CreateTableInfo(TableRecord record, string catalog, string schema, bool isTable)
    {
      String tn = GetCatalogName2(record);
      String name = GetSchemaName2(record);
      return new TableInfo(tn, name, record.GetString("table_name"), (isTable) ? "TABLE" : "VIEW", null, null, false, null);
    }

    protected internal virtual string GetKeyColumnName(TableRecord record, string catalog, string schema, string tableName)
    {
      return record.GetString("column_name");
    }

    /// <summary>
    /// Builds column metadata from an information-schema style row. Catalog, schema and table names
    /// come from the row with the arguments as defaults, the key flag comes from membership of the
    /// column name in primaryKeys, and nullability is parsed from the is_nullable text with false
    /// as default.
    /// </summary>
    protected internal virtual ColumnInfo CreateColumnInfo(TableRecord record, ItemCollection<string> primaryKeys, string catalog, string schema, string tableName)
    {
      String t = record.GetString("table_catalog", catalog);
      String tn = record.GetString("table_schema", schema);
      String name = record.GetString("table_name", tableName);
      String cn = record.GetString("column_name");
      int dt = GetDataTypeCodeFromName(record.GetString("data_type"));
      bool isIdnty = record.GetInt("is_identity", 0) > 0;
      // Precision is taken from datetime_precision, then numeric_precision, then
      // character_maximum_length, each read passed as the default of the one before, with 2000
      // last; code 3, which GetTypeName calls boolean, is forced to precision 1 below.
      int precision = record.GetInt("datetime_precision",
        record.GetInt("numeric_precision",
          record.GetInt("character_maximum_length", 2000)));

      String isSearchable = GetIsSearchable(-99, record.GetString("data_type"));
      // Extra properties form a flat list of name/value pairs: SystemDataType,
      // RealDbExtendDataType and isSearchable, each followed by its value.
      IList<string> others = new List<string>();
      others.Add("SystemDataType");
      others.Add(GetTypeName(dt));
      others.Add("RealDbExtendDataType");
      others.Add(GetRealDbExtendDataType(GetTypeName(dt), dt) + "");
      others.Add("isSearchable");
      others.Add(isSearchable);

      if (dt == 3)
      {
        precision = 1;
      }

      return new ColumnInfo(record.GetInt("ordinal_position"),
        t,
        tn,
        name,
        cn,
        dt,
        0,
        precision,
        ColumnSizeCalculator.GetColumnSize(dt, precision),
        record.GetInt("numeric_scale"),
        false,
        true,
        false,
        StringHelper.ToBoolean(record.GetString("is_nullable"), false),
        record.GetBool("ISREADONLY"),
        primaryKeys.Contains(cn),
        isIdnty, null, null, others);
    }

    /// <summary>
    /// Builds routine metadata where ROUTINE_NAME and SPECIFIC_NAME fill in for each other when one
    /// is empty; the catalog comes from the caller, which ReadProcedures sets from the row's
    /// specific_catalog.
    /// </summary>
    protected internal virtual SpInfo CreateSpInfo(TableRecord record, string catalog, string schema)
    {
      string name = record.GetString("ROUTINE_NAME");
      string sname = record.GetString("SPECIFIC_NAME");

      if (StringHelper.IsNullOrEmpty(name))
      {
        name = sname;
      }
      if (StringHelper.IsNullOrEmpty(sname))
      {
        sname = name;
      }
      return new SpInfo(catalog, record.GetString("specific_schema", schema),
        name, sname,
        record.GetString("routine_type"),
        false, null, null);
    }

    protected internal virtual SpParameterInfo CreateSpParameterInfo(TableRecord record, string catalog, string schema, string procedureName)
    {
      String pn = record.GetString("ROUTINE_NAME");
      String psn = record.GetString("SPECIFIC_NAME");

      if (StringHelper.IsNullOrEmpty(pn))
      {
        pn = psn;
      }
      if (StringHelper.IsNullOrEmpty(psn))
      {
        psn = pn;
      }

      String t = record.GetString("specific_schema", schema);
      String ps = record.GetString("parameter_name");
      int dt = GetDataTypeCodeFromName(record.GetString("data_type"));
      int precision = record.GetInt("datetime_precision",
        record.GetInt("numeric_precision",
          record.GetInt("character_maximum_length", 2000)));

      if (dt == 3)
      {
        precision = 1;
      }

      int ptype = this.GetParameterDirection(record.GetString("parameter_mode"));

      return new SpParameterInfo(record.GetInt("ordinal_position"),
        StringHelper.FormatString("[{0}].[{1}].[{2}].[@{3}]", new string[] { catalog, t, pn, ps }),
        catalog, t, pn, psn, ps, ptype,
        dt, precision,
        ColumnSizeCalculator.GetColumnSize(dt, precision),
        record.GetInt("numeric_scale"),
        false,
        false,
        GetTypeName(dt),
        null,
        null);
    }

    /// <summary>
    /// Returns SQL that reads a table's last identity value; the base returns null, which makes
    /// GetLastIdentityResultSet return null.
    /// </summary>
    protected internal virtual string GetIdentityValueSql(string columnName, string catalog, string schema, string tableName)
    {
      String bn = null;
      return bn;
    }

    /// <summary>
    /// Binds a plain query parameter: it logs the parameter, casts its data type code to DbType
    /// through MapDbType, converts the value with GetParameterValue using the unmapped code, and
    /// names it "p" plus the 1-based index when it has no name, so the third nameless parameter
    /// becomes p3.
    /// </summary>
    protected internal void AddQueryParameter(DbCommand command, QueryParameter parameter, int index)
    {
      this.WriteLog(StringHelper.FormatString("Invoking addQueryParam. Name:{0}, Value:{1}", new string[] { parameter.GetName(), parameter.GetValueAsString() }), InfoLogLevel);
      DbType dt = MapDbType((DbType)parameter.GetDataType());
      Object v = GetParameterValue(parameter, parameter.GetDataType());
      String pn = parameter.GetName();
      if (StringHelper.IsNullOrEmpty(pn))
      {
        pn = "p" + index;
      }
      AddParameter(command, index, pn, (int)dt, v, parameter.GetDirection());
    }

    /// <summary>
    /// Binds a stored procedure parameter. The name comes from the parameter, then from the routine
    /// metadata, then "p" plus the index, and is written back onto a nameless parameter so later
    /// lookups by name find it. The value is converted with the mapped code, and Size is taken from
    /// the metadata column size, or Int32.MaxValue when no metadata is given, as for return values.
    /// </summary>
    protected internal virtual void AddSpParameter(DbCommand command, QueryParameter parameter, SpParameterInfo info, int index)
    {
      this.WriteLog(StringHelper.FormatString("Invoking addSPParam. Name:{0}, Value:{1}", new string[] { parameter.GetName(), parameter.GetValueAsString() }), InfoLogLevel);

      String pn = parameter.GetName();

      if (StringHelper.IsNullOrEmpty(pn) && info != null)
      {
        pn = info.GetParameterName();
      }

      if (StringHelper.IsNullOrEmpty(pn))
      {
        pn = "p" + index;
      }

      if (StringHelper.IsNullOrEmpty(parameter.GetName()))
      {
        parameter.SetName(pn);
      }

      DbType dt = MapDbType((DbType)parameter.GetDataType());
      Object v = GetParameterValue(parameter, (int)dt);

      AddParameter(command, index, pn, (int)dt, v, parameter.GetDirection());

      // Size is set on the last parameter in the collection, which is the one AddParameter has
      // just added.
      if (info != null)
      {
        command.Parameters[command.Parameters.Count - 1].Size = info.GetColumnSize();
      }
      else
      {
        command.Parameters[command.Parameters.Count - 1].Size = Int32.MaxValue;
      }
    }

    /// <summary>
    /// Installs a forwarding target; once set, the forwarding methods use that instance's
    /// connection and state instead of this one's.
    /// </summary>
    protected internal virtual void SetInnerDataAccess(RealDbDataAccess inner)
    {
      innerDataAccess = inner;
    }

    protected internal virtual RealDbDataAccess GetInnerDataAccess()
    {
      return innerDataAccess;
    }

    /// <summary>
    /// Opens the connection with driver details logged. On failure an owned connection is closed
    /// quietly and cleared, because OpenConnection refuses to run while Connection is set, and the
    /// exception is rethrown.
    /// </summary>
    public virtual void Connect()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.Connect();
        return;
      }

      try
      {
        OpenConnection(true);
      }
      catch (Exception ex)
      {
        this.LogMessage(ErrorLogLevel,
          "Opening connection is failed. Error:",
          new object[] { StringHelper.GetMessage(ex) });
        if (ConnectionOwned)
        {
          if (Connection != null)
          {
            try
            {
              Connection.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
              this.Connection = null;
            }
          }
        }
        throw ex;
      }
    }

    /// <summary>
    /// Builds everything a session needs, in order: connection ownership from an optional
    /// initializer, the property source, command timeout, dialect, alternate query processors, the
    /// DbConnection itself, driver properties, capabilities, rebuild options, data types and the
    /// three value flags. CreateRebuildOptions reads sqlDialect, so the dialect must exist first.
    /// It throws when Connection is already set.
    /// </summary>
    protected internal virtual void OpenConnection(bool isLogging)
    {
      if (Connection != null)
      {
        throw new Exception("The connection is opened.");
      }
      // An initializer receives a context seeded with the current, still null Connection and may
      // supply its own connection and ownership flags; without one, this instance owns and opens
      // the connection it creates.
      if (connectionInitializer != null)
      {
        ConnectionContext ke = new ConnectionContext(Connection);
        connectionInitializer.Initialize(ke);
        Connection = ke.Connection;
        ConnectionOwned = ke.ConnectionOwned;
        OpenOnInitialize = ke.OpenOnInitialize;
      }
      else
      {
        ConnectionOwned = true;
        OpenOnInitialize = true;
      }
      if (dataConnection == null)
      {
        throw this.CreateDataAccessException("IDataConnection must be set.");
      }
      // A plain DataConnection is replaced by an adapter holding a generated connection string and
      // renamed settings; the providername and connectionstring reads below fall back to
      // cacheprovider and cacheconnection.
      if (dataConnection is DataConnection)
      {
        dataConnection = CreateCacheDataConnection((DataConnection)dataConnection);
      }
      CommandTimeout = StringHelper.ToInt32(dataConnection.GetConnectionProperty("commandtimeout"), 30);
      string pN = dataConnection.GetConnectionProperty("providername");
      if (StringHelper.IsNullOrEmpty(pN))
      {
        pN = dataConnection.GetConnectionProperty("cacheprovider");
      }
      string ic = dataConnection.GetConnectionProperty("connectionstring");
      if (StringHelper.IsNullOrEmpty(ic))
      {
        ic = dataConnection.GetConnectionProperty("cacheconnection");
      }

      sqlDialect = CreateSqlDialect(pN, ic, null);
      if (StringHelper.IsNullOrEmpty(customDialectName) == false)
      {
        sqlDialect.SetDialect(customDialectName);
      }

      // A configured semicolon list of alternate query processors is passed to the dialect with
      // empty entries dropped, so "a;;b" gives two names.
      string spQp = DataProvider.OptionBuilder.GetConfigAsString(DbOptions.AltQueryProcessor);
      if (spQp.Length > 0)
      {
        string[] spNames = spQp.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
        sqlDialect.SetAlternateQueryProcessors(spNames);
      }

      // A connection supplied by the initializer is reused, and only its connection string is read
      // back when none was configured; otherwise the dialect creates one from the configured
      // string.
      if (Connection == null)
      {
        Connection = sqlDialect.CreateConnection(ic);
        this.LogMessage(ErrorLogLevel, "The connection is open.", new object[0]);
        OnConnectionOpened(Connection);

        // Show driver basic information
        if (OpenOnInitialize)
        {
          // For the driver flagged IsEvdeFenDriver, the custom logger and token store factory are
          // attached to the connection before Open, so they are in place when it opens.
          if (GetRealDbOptions().IsEvdeFenDriver)
          {
            if (customizedLogger != null)
            {
              ConnectionTypeInfo.SetConnectionProperty(Connection, "CustomizedLog", customizedLogger);
            }
            if (tokenStoreFactory != null)
            {
              ConnectionTypeInfo.SetConnectionProperty(Connection, "TokenStoreFactory", tokenStoreFactory);
            }
          }

          if (Connection.State == ConnectionState.Closed)
          {
            try
            {
              // An open failure is wrapped in a CodedException with the EnsureConnection code and
              // the driver's message, keeping the original as inner exception.
              Connection.Open();
            }
            catch (Exception ex)
            {
              throw new CodedException(
              "EnsureConnection",
              StringHelper.FormatString("Connection open failed: {0}", new string[] { ex.Message }), ex);
            }
          }

          if (isLogging)
          {
            LogConnectionDetails();
          }
        }
      }
      else
      {
        if (StringHelper.IsNullOrEmpty(ic))
        {
          ic = Connection.ConnectionString;
        }
        this.LogMessage(ErrorLogLevel, "The connection is reused.", new object[0]);
      }

      // Driver properties are parsed from the connection string only once per instance; a missing
      // string yields an empty bag.
      if (driverProperties == null)
      {
        if (StringHelper.IsNullOrEmpty(ic))
        {
          driverProperties = new PropertyBag();
        }
        else
        {
          driverProperties = ParseDriverProperties(ic);
        }
      }
      // Native data type support comes from the supportnativedatatype key, or failing that from
      // the same key inside the nested 'other' property string.
      SupportNativeDataType = StringHelper.ToBoolean((string)driverProperties.Get("supportnativedatatype"), false);
      if (!SupportNativeDataType)
      {
        SupportNativeDataType = SupportsNativeDataType(StringHelper.NullToEmpty((string)driverProperties.Get("other"), null));
      }

      // Capabilities, rebuild options and the type list depend on the dialect and must follow it;
      // ApplyDecimalDefaults fills the fixed scale fields of decimal entries.
      queryModifier = this.CreateCapabilities();
      rebuildOptions = CreateRebuildOptions();

      DataTypes = GetDefaultDataTypes();
      DataTypes = ApplyDecimalDefaults(DataTypes);

      // These read the current property source, which may be the adapter set above; case-sensitive
      // storage and Unicode strings default to true and GMT storage to false.
      StoreGmtDateTime = StringHelper.ToBoolean(GetConnectionProperty("storegmtdatetime"), false);
      StoreValueAsCaseSensitive = StringHelper.ToBoolean(GetConnectionProperty("storevalueascaesensitive"), true);
      UseUnicodeString = StringHelper.ToBoolean(GetConnectionProperty("useunicodestring"), true);
    }

    /// <summary>
    /// Parses a key=value;... string and reports its supportnativedatatype entry; a null or empty
    /// string gives false without parsing.
    /// </summary>
    public bool SupportsNativeDataType(string properties)
    {
      if (StringHelper.IsNullOrEmpty(properties) == false)
      {
        PropertyBag s = ParseDriverProperties(properties);
        return StringHelper.ToBoolean((string)s.Get("supportnativedatatype"), false);
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// Ends the session in a fixed order: settle any open transaction, clear the pending batch,
    /// then close and dispose an owned connection. Each step runs even when an earlier one failed;
    /// the last failure seen is rethrown at the end, after Connection has been set to null, so the
    /// instance can connect again either way.
    /// </summary>
    public virtual void Disconnect()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.Disconnect();
        return;
      }

      Exception e = null;

      // The transaction is committed or rolled back according to AutoCommit and the reference is
      // cleared even when that throws.
      if (transaction != null)
      {
        try
        {
          if (AutoCommit)
          {
            try
            {
              transaction.Commit();
            }
            catch (Exception ex)
            {
              this.WriteLog("Failed to commit transaction. Error: " + StringHelper.GetMessage(ex), WarningLogLevel);
              e = ex;
            }
          }
          else
          {
            try
            {
              transaction.Rollback();
            }
            catch (Exception ex)
            {
              this.WriteLog("Unable to rollback transaction. Error: " + StringHelper.GetMessage(ex), WarningLogLevel);
              e = ex;
            }
          }
        }
        finally
        {
          this.transaction = null;
        }
      }

      if (batchManager != null)
      {
        try
        {
          batchManager.ClearBatch();
        }
        catch (Exception ex)
        {
          this.WriteLog("Failed to clear batch. Error: " + StringHelper.GetMessage(ex), WarningLogLevel);
          e = ex;
        }
      }

      try
      {
        // A connection the initializer marked as not owned is left open for its owner, though the
        // reference is still dropped below.
        if (ConnectionOwned && Connection != null && Connection.State != ConnectionState.Closed)
        {
          Connection.Close();
          Connection.Dispose();
        }
      }
      catch (Exception ex)
      {
        e = ex;
      }
      finally
      {
        this.Connection = null;
      }

      this.LogMessage(ErrorLogLevel, "The connection is disconnected.", new object[0]);

      if (e != null)
      {
        throw e;
      }
    }

    /// <summary>
    /// Checks the connection by calling a public parameterless TestConnection method on the
    /// driver's connection type when reflection finds one. Errors from inside that method arrive
    /// wrapped in TargetInvocationException and are unwrapped, so the ConnectionTestException
    /// carries the driver's own message. Without such a method, success only means
    /// ValidateOpenConnection passed.
    /// </summary>
    public void TestConnection()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.TestConnection();
        return;
      }

      Exception e = null;
      try
      {
        this.ValidateOpenConnection();
        this.WriteLog("Invoking testConnection", InfoLogLevel);

        var method = Connection.GetType().GetMethod("TestConnection");
        if (method != null)
        {
          method.Invoke(Connection, null);
        }

        this.WriteLog("Success testConnection. ", InfoLogLevel);
      }
      catch (Exception ex)
      {
        if (ex is TargetInvocationException)
        {
          e = ex.InnerException;
        }
        else
        {
          e = ex;
        }
      }
      finally
      {
        if (e != null)
        {
          this.WriteLog("Error testConnection. ERROR:" + StringHelper.GetMessage(e), InfoLogLevel);
          throw new ConnectionTestException("Test Connection: " + StringHelper.GetMessage(e));
        }
      }
    }

    /// <summary>
    /// The base has no catalog source and returns null unless an inner instance answers.
    /// </summary>
    public virtual CatalogInfo[] GetCatalogs()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetCatalogs();
      }
      return null;
    }

    public virtual SchemaInfo[] GetSchemas(string catalog)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetSchemas(catalog);
      }
      return null;
    }

    /// <summary>
    /// Lists tables and views through the ADO.NET Tables schema collection, one query per requested
    /// type; a null type list means both. Results are merged tables first, then views. With a table
    /// name, only the first entry whose name matches is returned, as a one-element array, or an
    /// empty array when none does. Type names other than TABLE and VIEW are ignored.
    /// </summary>
    public virtual TableInfo[] GetTables(string catalog, string schema, string tableName, string[] tableTypes)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetTables(catalog, schema, tableName, tableTypes);
      }

      this.ValidateOpenConnection();
      this.WriteLog(StringHelper.FormatString("Invoking getTables({0}, {1})", new string[] { catalog, schema }), InfoLogLevel);
      TableInfo[] tables = new TableInfo[0];
      TableInfo[] views = new TableInfo[0];
      if (tableTypes == null)
      {
        tableTypes = new string[] { "TABLE", "VIEW" };
      }
      for (int i = 0; i < tableTypes.Length; i++)
      {
        if (StringHelper.IsKeyMatch("TABLE", tableTypes[i]))
        {
          tables = GetTables(catalog, schema, tableName, true);
        }
        if (StringHelper.IsKeyMatch("VIEW", tableTypes[i]))
        {
          views = GetTables(catalog, schema, tableName, false);
        }
      }
      TableInfo[] all = this.MergeTableInfos(tables, views);
      if (StringHelper.IsNullOrEmpty(tableName))
      {
        return all;
      }
      foreach (TableInfo info in all)
      {
        if (StringHelper.IsKeyMatch(info.GetTableName(), tableName))
        {
          return new TableInfo[] { info };
        }
      }
      return new TableInfo[0];
    }

    /// <summary>
    /// Reads the Columns schema collection restricted by catalog, schema and table, marking keys
    /// from GetPrimaryKeyList, which returns an empty list in the base class.
    /// </summary>
    public virtual ColumnInfo[] GetColumns(string catalog, string schema, string tableName, string columnName)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetColumns(catalog, schema, tableName, columnName);
      }

      this.ValidateOpenConnection();
      this.WriteLog(StringHelper.FormatString("Invoking getColumns({0}, {1}, {2})", new string[] { catalog, schema, tableName }), WarningLogLevel);
      ItemCollection<string> primaryKeys = GetPrimaryKeyList(catalog, schema, tableName);
      TableRecord meta = new TableRecord(Connection.GetSchema("Columns", new string[] { catalog, schema, tableName }));
      return this.ReadColumns(meta, primaryKeys, catalog, schema, tableName);
    }

    /// <summary>
    /// Without an inner instance the base returns an empty key array.
    /// </summary>
    public virtual PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string tableName)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetPrimaryKeys(catalog, schema, tableName);
      }
      return new PrimaryKeyInfo[0];
    }

    public virtual ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string tableName, int keyType)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetForeignKeys(catalog, schema, tableName, keyType);
      }
      return new ForeignKeyInfo[0];
    }

    /// <summary>
    /// Reads the Indexes schema collection, whose restriction count is taken from the
    /// NumberOfIdentifierParts value of its MetaDataCollections entry: three or more passes
    /// catalog, schema and table, two passes schema and table, one passes only the table. A
    /// provider reporting 2 therefore gets { schema, tableName }. When the collection is not
    /// listed, the method logs an empty result and returns null rather than an empty array.
    /// </summary>
    public virtual IndexInfo[] GetIndexes(string catalog, string schema, string tableName)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetIndexes(catalog, schema, tableName);
      }

      this.ValidateOpenConnection();
      this.WriteLog(StringHelper.FormatString("Invoking getIndexes({0}, {1}, {2})", new string[] { catalog, schema, tableName }), InfoLogLevel);
      TableRecord meta = null;
      DataTable collections = Connection.GetSchema(DbMetaDataCollectionNames.MetaDataCollections);
      int parts = -1;
      for (int i = 0; i < collections.Rows.Count; i++)
      {
        if ("Indexes".Equals((string)collections.Rows[i]["CollectionName"], StringComparison.InvariantCultureIgnoreCase))
        {
          parts = (int)collections.Rows[i]["NumberOfIdentifierParts"];
        }
      }
      if (parts > 0)
      {
        string[] restrictions = null;
        if (parts >= 3)
        {
          restrictions = new string[] { catalog, schema, tableName };
        }
        else if (parts == 2)
        {
          restrictions = new string[] { schema, tableName };
        }
        else if (parts == 1)
        {
          restrictions = new string[] { tableName };
        }
        meta = new TableRecord(Connection.GetSchema("INDEXES", restrictions));
      }
      if (meta == null)
      {
        this.WriteLog("Success getIndexes. Count: <Empty>.", InfoLogLevel);
        return null;
      }
      return this.ReadIndexes(meta, catalog, schema);
    }

    /// <summary>
    /// Reads the Procedures schema collection for the catalog and schema, then ReadProcedures
    /// filters by name; an empty procedure name keeps every row.
    /// </summary>
    public virtual SpInfo[] GetProcedures(string catalog, string schema, string procedureName)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetProcedures(catalog, schema, procedureName);
      }

      this.ValidateOpenConnection();
      this.WriteLog(StringHelper.FormatString("Invoking getProcedures({0}, {1}, {2})", new string[] { catalog, schema, procedureName }), InfoLogLevel);
      TableRecord meta = new TableRecord(Connection.GetSchema("Procedures", new string[] { catalog, schema }));
      return ReadProcedures(meta, catalog, schema, procedureName);
    }

    /// <summary>
    /// Reads the ProcedureParameters schema collection with catalog, schema and routine name as
    /// restrictions; BuildProcedureParameters and GetStoredProcedureParameters rely on this for
    /// binding metadata.
    /// </summary>
    public virtual SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedureName)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetProcedureParameters(catalog, schema, procedureName);
      }

      this.ValidateOpenConnection();
      this.WriteLog(StringHelper.FormatString("Invoking getProcedureParameters({0}, {1}, {2})", new string[] { catalog, schema, procedureName }), InfoLogLevel);
      TableRecord meta = new TableRecord(Connection.GetSchema("ProcedureParameters", new string[] { catalog, schema, procedureName }));
      return ReadProcedureParameters(meta, catalog, schema, procedureName);
    }

    /// <summary>
    /// After validating the connection the base returns no functions; only an inner instance or a
    /// subclass yields results.
    /// </summary>
    public virtual SpInfo[] GetFunctions(string catalog, string schema, string functionName)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetFunctions(catalog, schema, functionName);
      }

      this.ValidateOpenConnection();
      this.WriteLog(StringHelper.FormatString("Invoking getFunctions({0}, {1}, {2})", new string[] { catalog, schema, functionName }), InfoLogLevel);
      return new SpInfo[0];
    }

    public virtual SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string functionName)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetFunctionParameters(catalog, schema, functionName);
      }

      this.ValidateOpenConnection();
      this.WriteLog(StringHelper.FormatString("Invoking getFunctionParameters({0}, {1}, {2})", new string[] { catalog, schema, functionName }), InfoLogLevel);
      return new SpParameterInfo[0];
    }

    /// <summary>
    /// Runs one statement and returns its result. The SQL is either the original text, when
    /// pass-through is requested by the statement or the QueryPassthrough property, or text rebuilt
    /// by BuildQueryString. Queries on sys_datatypes and selects flagged as reading from the last
    /// modification are answered without sending SQL. Procedures return a RealDbMultipleResultSet,
    /// write and DDL statements return an affected-row wrapper, and anything else returns a
    /// reader-backed RealDbQueryResultSet.
    /// </summary>
    public virtual IResultSet ExecuteQuery(IDataStatement statement, QueryParameterCollection parameters, int behavior)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.ExecuteQuery(statement, parameters, behavior);
      }

      SQLQuery query = statement.GetQuery();
      SqlTable table = null;
      if (query.GetQuery() != null && query.GetQuery().GetStatement() != null)
      {
        table = query.GetQuery().GetStatement().GetTable();
      }
      // Validating with the target table opens the connection lazily when needed and lets reads of
      // the listed sys_ tables skip the closed-connection check.
      this.ValidateConnection(table);

      string sql = null;
      // Pass-through needs non-empty original text, which is sent exactly as written, skipping
      // rebuilding and procedure parameter handling.
      if (statement.GetQueryPassThrough() || StringHelper.ToBoolean(dataConnection.GetConnectionProperty("QueryPassthrough"), false))
      {
        if (StringHelper.IsNullOrEmpty(query.GetQuery().GetOriginal()))
        {
          throw ErrorMessages.CreateException(GetProviderName(), "The query string is empty.", new object[0]);
        }
        sql = query.GetQuery().GetOriginal();
        this.WriteLog("Invoking PassThrough query. SQL: " + sql, InfoLogLevel);
      }
      else
      {
        sql = this.BuildQueryString(query);
        // Command type 4 is the type sent as CommandType.StoredProcedure below; for it, parameters
        // are first rebuilt from the routine's metadata unless validatestoredprocedureparameters
        // is false.
        if (query.GetCommandType() == 4)
        {
          if (StringHelper.ToBoolean(this.GetConnectionProperty("validatestoredprocedureparameters"), true))
          {
            parameters = BuildProcedureParameters(sql, parameters);
          }
          sql = ResolveParameters(sql, parameters);
        }
      }

      if (query.GetQuery() != null && query.GetQuery().GetSelect() != null)
      {
        SqlQueryStatement select = query.GetQuery().GetSelect();
        if (IsSysDataTypesTable(select.GetTableName()))
        {
          return this.GetMetadataResultSet(query.GetQuery(), parameters, behavior);
        }
        // A select flagged GetFromLast is answered from the table recorded by the last write
        // outside a transaction, or an empty result when none was recorded.
        if (select.GetFromLast())
        {
          return GetLastIdentityResultSet(lastModifiedTable);
        }
      }

      DbCommand command = Connection.CreateCommand();
      command.CommandText = sql;
      if (query.GetCommandType() == 4)
      {
        command.CommandType = System.Data.CommandType.StoredProcedure;
      }
      if (transaction != null)
      {
        command.Transaction = transaction;
      }
      // A positive statement timeout wins; zero or a negative value falls back to CommandTimeout.
      if (statement.GetTimeout() > 0)
      {
        SetCommandTimeout(command, statement.GetTimeout());
      }
      else
      {
        SetCommandTimeout(command, CommandTimeout);
      }

      // A call statement is treated as a procedure unless the options ask for call statements to
      // run as ordinary queries.
      bool isProcedure = query.GetCommandType() == 4 || (query.GetQuery().IsStoredProcedure() && !GetRealDbOptions().RunCallStatementAsQuery);

      if (parameters != null && parameters.Size() > 0)
      {
        // When the command type exposes a public BindByName property, it is set to true through
        // reflection so parameters bind by name; other command types are left as they are.
        PropertyInfo bindByName = command.GetType().GetProperty("BindByName", BindingFlags.Instance | BindingFlags.Public);
        if (bindByName != null)
        {
          bindByName.SetValue(command, true, new object[0]);
        }
        if (isProcedure)
        {
          SpParameterInfo[] infos = this.GetStoredProcedureParameters(query, parameters);
          for (int i = 0; i < parameters.Size(); i++)
          {
            QueryParameter parameter = parameters.Get(i);
            // Return-value parameters, direction 3, get no metadata, so AddSpParameter sizes them
            // at Int32.MaxValue; the other parameters are matched to metadata by position, so
            // infos must be at least as long as the parameter list.
            if (parameter.GetDirection() == 3)
            {
              AddSpParameter(command, parameter, null, i + 1);
            }
            else
            {
              AddSpParameter(command, parameter, infos[i], i + 1);
            }
          }
        }
        else
        {
          // Index i + 1 makes generated names 1-based: p1, p2 and so on.
          for (int i = 0; i < parameters.Size(); i++)
          {
            this.AddQueryParameter(command, parameters.Get(i), i + 1);
          }
        }
      }

      if (isProcedure)
      {
        // The command has not been executed yet; it is handed to RealDbMultipleResultSet together
        // with the parameters.
        return new RealDbMultipleResultSet(command, parameters, this);
      }

      StatementType type = query.GetQuery().GetStatementType();
      // These statement types return no rows; CREATE, ALTERTABLE, DROP and the REPLICATE and cache
      // statements run the same way as INSERT, UPDATE, UPSERT and DELETE.
      bool isUpdate = type == StatementType.INSERT || type == StatementType.UPDATE || type == StatementType.UPSERT
        || type == StatementType.DELETE || type == StatementType.CREATE || type == StatementType.ALTERTABLE
        || type == StatementType.DROP || type == StatementType.REPLICATE || type == StatementType.CACHE
        || type == StatementType.CHECKCACHE;

      if (isUpdate)
      {
        int affected = 0;
        try
        {
          affected = command.ExecuteNonQuery();
        }
        catch (Exception ex)
        {
          this.WriteLog(StringHelper.FormatString("Failed to execute {0}, {1}.", new string[] { sql, StringHelper.GetMessage(ex) }), ErrorLogLevel);
          throw;
        }
        finally
        {
          // The command is disposed whether or not execution succeeded; a dispose failure is only
          // logged so it cannot replace the execution result.
          if (command != null)
          {
            try
            {
              command.Dispose();
            }
            catch (Exception ex)
            {
              this.WriteLog(StringHelper.FormatString("Failed to close statement {0}, {1}.", new string[] { sql, StringHelper.GetMessage(ex) }), ErrorLogLevel);
            }
            command = null;
          }
        }
        // The written table is recorded only outside an explicit transaction, for a later identity
        // lookup through GetLastIdentityResultSet.
        if (query.GetQuery().GetStatement() != null && GetAutoCommit())
        {
          lastModifiedTable = statement.GetQuery().GetQuery().GetStatement().GetTable();
        }
        this.WriteLog(StringHelper.FormatString("Succeed to execute {0}, RowsAffected: {1}.", new string[] { sql, affected.ToString() }), InfoLogLevel);
        return new ResultSetWrapper(affected, null);
      }

      try
      {
        // The caller's behavior flags are passed through as CommandBehavior; on success the reader
        // and command both go to the result set, which the caller must close.
        DbDataReader reader = command.ExecuteReader((CommandBehavior)behavior);
        // A null reader becomes an empty wrapper with -1 affected rows, and the command is
        // disposed in the finally block after the return value has been built.
        if (reader == null)
        {
          try
          {
            return new ResultSetWrapper(-1, null);
          }
          finally
          {
            if (command != null)
            {
              try
              {
                command.Dispose();
              }
              catch (Exception ex)
              {
                this.WriteLog(StringHelper.FormatString("Failed to close statement {0}, {1}.", new string[] { sql, StringHelper.GetMessage(ex) }), ErrorLogLevel);
              }
              command = null;
            }
          }
        }
        this.WriteLog(StringHelper.FormatString("Succeed to execute {0}.", new string[] { sql }), InfoLogLevel);
        return new RealDbQueryResultSet(command, reader, query.GetQuery().GetStatement(), -1, this);
      }
      catch (Exception ex)
      {
        // On failure the command is disposed and the exception is rethrown unchanged.
        this.WriteLog(StringHelper.FormatString("Failed to execute {0}, {1}.", new string[] { sql, StringHelper.GetMessage(ex) }), ErrorLogLevel);
        if (command != null)
        {
          try
          {
            command.Dispose();
          }
          catch (Exception)
          {
            this.WriteLog(StringHelper.FormatString("Failed to execute {0}, {1}.", new string[] { sql, StringHelper.GetMessage(ex) }), ErrorLogLevel);
          }
          command = null;
        }
        throw;
      }
    }

    /// <summary>
    /// Non-forwarded statements are CancelableDataStatement objects tied to the property source.
    /// </summary>
    public IDataStatement CreateStatement(SQLQuery query)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.CreateStatement(query);
      }
      return new CancelableDataStatement(dataConnection, query);
    }

    public virtual PreparedResult PrepareQuery(IDataStatement statement)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.PrepareQuery(statement);
      }
      return null;
    }

    public virtual string GetDataAccessName()
    {
      return "RealDbDataAccess";
    }

    public virtual void PostWrite(SqlTable table, LoadOptions options)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.PostWrite(table, options);
      }
    }

    public virtual void PreWrite(SqlTable table, LoadOptions options)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.PreWrite(table, options);
      }
    }

    public virtual ITransformEvents GetTransformEvents()
    {
      return null;
    }

    /// <summary>
    /// Copies rows from a source result into a table through the sync writer created by
    /// CreateLogger. Options are cloned so changes made here do not reach the caller's object. Bulk
    /// support is taken from the capability list, the bulkdelete entry when option 4 is set and
    /// bulkinsert otherwise, and a null list allows both. The transfer mode is then chosen and
    /// validated before Replicate runs.
    /// </summary>
    public virtual ResultBuffer TransferRows(IResultSet source, SqlTable table, LoadOptions options)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.TransferRows(source, table, options);
      }

      if (syncWriter == null)
      {
        syncWriter = CreateLogger();
      }
      LoadOptions effective = options.Clone();
      RealDbOption realDbOptions = GetRealDbOptions();
      if (effective.HasOption(4))
      {
        effective.BulkSupported = realDbOptions.SqlCap == null || StringHelper.IndexOf(realDbOptions.SqlCap, "bulkdelete") > -1;
      }
      else
      {
        effective.BulkSupported = realDbOptions.SqlCap == null || StringHelper.IndexOf(realDbOptions.SqlCap, "bulkinsert") > -1;
      }

      // Non-incremental loads first try mode 4: if ValidateTransferMode accepts it, that mode is
      // forced and the later check is skipped; if not, the cloned options switch to incremental
      // mode and the reason is logged as a warning. Incremental loads clear the override by
      // setting 0.
      bool forcedMode = false;
      ((TableSyncWriter)syncWriter).SetModeOverride(options.TransferMode);
      // The effective mode is read after applying the caller's TransferMode but before the
      // overrides below, and it is the mode validated when none was forced.
      int mode = ((TableSyncWriter)syncWriter).GetEffectiveMode();
      if (!effective.IncrementalMode)
      {
        Exception error = this.ValidateTransferMode(4, effective);
        if (error == null)
        {
          ((TableSyncWriter)syncWriter).SetModeOverride(4);
          forcedMode = true;
        }
        else
        {
          effective.IncrementalMode = true;
          this.LogWithModule(WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()),
            "Forced to apply the 'INCREMENTAL MODE' option. {0}", new object[] { StringHelper.GetMessage(error) });
        }
      }
      else
      {
        ((TableSyncWriter)syncWriter).SetModeOverride(0);
      }

      if (!forcedMode)
      {
        // A failing validation of the caller's mode aborts the transfer before Replicate is
        // called.
        Exception error = this.ValidateTransferMode(mode, effective);
        if (error != null)
        {
          throw error;
        }
      }
      return syncWriter.Replicate(source, table, effective);
    }

    /// <summary>
    /// True only when auto-commit is on and no explicit transaction is open, so BeginTransaction
    /// alone makes this false.
    /// </summary>
    public virtual bool GetAutoCommit()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetAutoCommit();
      }
      return AutoCommit && transaction == null;
    }

    public virtual void SetAutoCommit(bool autoCommit)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.SetAutoCommit(autoCommit);
        return;
      }
      // Changing the flag does not touch an open transaction; it decides whether Disconnect
      // commits or rolls back one that is still open.
      this.ValidateOpenConnection();
      AutoCommit = autoCommit;
    }

    public virtual void BeginTransaction()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.BeginTransaction();
        return;
      }
      this.ValidateOpenConnection();
      this.WriteLog("Invoking beginTransaction. SQL: ", InfoLogLevel);
      transaction = Connection.BeginTransaction((IsolationLevel)isolationLevel);
    }

    public virtual void CommitTransaction()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.CommitTransaction();
        return;
      }
      this.ValidateOpenConnection();
      this.WriteLog("Invoking commitTransaction. ", InfoLogLevel);
      // Committing with no open transaction does nothing; after a commit the reference is cleared
      // so new commands run outside it.
      if (transaction != null)
      {
        transaction.Commit();
        transaction = null;
      }
    }

    public void RollbackTransaction()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.RollbackTransaction();
        return;
      }
      this.ValidateOpenConnection();
      this.WriteLog("Invoking rollbackTransaction. ", InfoLogLevel);
      if (transaction != null)
      {
        transaction.Rollback();
        transaction = null;
      }
    }

    public int GetIsolationLevel()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetIsolationLevel();
      }
      this.ValidateOpenConnection();
      // While a transaction is open its actual level is reported; otherwise the stored value,
      // which is -1 until SetIsolationLevel is called.
      return transaction != null ? (int)transaction.IsolationLevel : isolationLevel;
    }

    public void SetIsolationLevel(int level)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.SetIsolationLevel(level);
        return;
      }
      this.ValidateOpenConnection();
      isolationLevel = level;
    }

    public void Reset()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.Reset();
      }
    }

    public virtual void CancelQuery(IDataStatement statement)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.CancelQuery(statement);
        return;
      }
      if (statement is CancelableDataStatement)
      {
        ((CancelableDataStatement)statement).GetHandle();
      }
    }

    /// <summary>
    /// Returns cached options, creating them on first use with a capability list naming the DDL,
    /// DML and bulk statements allowed; SupportsDdlCapability, SupportsDmlCapability and
    /// TransferRows search this list.
    /// </summary>
    public virtual RealDbOption GetRealDbOptions()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetRealDbOptions();
      }
      if (realDbOptions2 == null)
      {
        realDbOptions2 = new RealDbOption();
        realDbOptions2.SqlCap = new string[] {
          "CREATE", "ALTER", "DROP", "INSERT", "UPDATE", "DELETE",
          "MERGE", "BULKINSERT", "BULKUPDATE", "BULKDELETE", "ORDERBY", "LIMIT"
        };
      }
      return realDbOptions2;
    }

    public IDataAccess GetNext()
    {
      return null;
    }

    public PropertyBag GetDriverProperties()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetDriverProperties();
      }
      // Before OpenConnection has parsed anything, a new empty bag is returned on each call rather
      // than a cached one.
      return (driverProperties == null) ? new PropertyBag() : driverProperties;
    }

    /// <summary>
    /// Parses Connection.ServerVersion into major and minor numbers once and caches them:
    /// "15.0.2000" gives Span(15, 0), "9" gives Span(9, 0), and an empty split gives Span(0, 0). It
    /// throws when no connection is open.
    /// </summary>
    public virtual Span GetServerVersion()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetServerVersion();
      }
      if (Connection == null)
      {
        throw new CodedException("RealDBException", "The connection is not open.");
      }
      if (ServerVersionInfo == null)
      {
        string[] parts = StringHelper.Split(Connection.ServerVersion, true, ".");
        if (parts == null || parts.Length == 0)
        {
          ServerVersionInfo = new Span(0, 0);
        }
        else if (parts.Length == 1)
        {
          ServerVersionInfo = new Span(StringHelper.ParseInt(parts[0]), 0);
        }
        else
        {
          ServerVersionInfo = new Span(StringHelper.ParseInt(parts[0]), StringHelper.ParseInt(parts[1]));
        }
      }
      return ServerVersionInfo;
    }

    public string GetUserConnectionId()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetUserConnectionId();
      }
      // A missing userconnectionid property becomes the empty string, so the log module calls
      // receive a non-null id.
      string id = this.GetConnectionProperty("userconnectionid");
      return id == null ? "" : id;
    }

    public int GetRetrieveColumnsOptions()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetRetrieveColumnsOptions();
      }
      return RetrieveColumnsOptions;
    }

    public void SetRetrieveColumnsOptions(int options)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.SetRetrieveColumnsOptions(options);
        return;
      }
      RetrieveColumnsOptions = options;
    }

    /// <summary>
    /// Not forwarded to an inner instance; OpenConnection attaches it to the connection as
    /// CustomizedLog when the driver is flagged IsEvdeFenDriver.
    /// </summary>
    public void SetCustomizedLogger(object logger)
    {
      customizedLogger = logger;
    }

    public virtual void SetTokenStoreFactory(object factory)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.SetTokenStoreFactory(factory);
        return;
      }
      tokenStoreFactory = factory;
    }

    /// <summary>
    /// Applied in OpenConnection right after the dialect is built, so setting it after connecting
    /// takes effect only on the next OpenConnection.
    /// </summary>
    public virtual void SetCustomDialect(string dialectName)
    {
      customDialectName = dialectName;
    }

    public virtual void SetConnectionInitializer(IConnectionInitializer initializer)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.SetConnectionInitializer(initializer);
        return;
      }
      connectionInitializer = initializer;
    }

    /// <summary>
    /// Without an inner instance the base returns null.
    /// </summary>
    public virtual IRealDbBulkCopy CreateBulkCopy(int options, int batchSize)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.CreateBulkCopy(options, batchSize);
      }
      return null;
    }

    public virtual void ValidateOpenConnection()
    {
      this.ValidateConnection(null);
    }

    /// <summary>
    /// Checks, and if needed creates, the connection before work; a null property source is an
    /// error reported with the provider name.
    /// </summary>
    public void ValidateConnection(SqlTable table)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.ValidateConnection(table);
        return;
      }
      // A missing Connection is opened lazily, so metadata calls can run before Connect.
      if (dataConnection == null)
      {
        throw ErrorMessages.CreateException(GetProviderName(), "The '{0}' connection is not opened", new object[] { GetProviderName() });
      }
      if (Connection == null)
      {
        // Passing false skips the driver detail log that Connect writes.
        OpenConnection(false);
      }
      else
      {
        // When a connection exists, reads of these six sys_ tables are allowed even while it is
        // closed; any other table, or no table, requires a connection that is not closed.
        if (table != null && (StringHelper.IsKeyMatch(table.GetName(), "sys_connection_props")
          || StringHelper.IsKeyMatch(table.GetName(), "sys_connection_hierarchy")
          || StringHelper.IsKeyMatch(table.GetName(), "sys_connection_properties")
          || StringHelper.IsKeyMatch(table.GetName(), "sys_sqlinfo")
          || StringHelper.IsKeyMatch(table.GetName(), "sys_information")
          || StringHelper.IsKeyMatch(table.GetName(), "sys_options")))
        {
          return;
        }
        if (Connection.State == ConnectionState.Closed)
        {
          throw ErrorMessages.CreateException(GetProviderName(), "The '{0}' connection is not opened", new object[] { GetProviderName() + "(internal)" });
        }
      }
    }

    /// <summary>
    /// The batch methods delegate to the manager from GetBatchManager, which itself forwards to an
    /// inner instance when one is set.
    /// </summary>
    public void AddBatch(IDataStatement statement, SqlParser parser)
    {
      this.GetBatchManager().AddBatch(statement, parser);
    }

    public void AddBatch(IDataStatement statement, SqlParser parser, QueryParameterCollection parameters)
    {
      this.GetBatchManager().AddBatch(statement, parser, parameters);
    }

    public void ClearBatch()
    {
      this.GetBatchManager().ClearBatch();
    }

    public int[] ExecuteBatch()
    {
      return this.GetBatchManager().ExecuteBatch();
    }

    public int GetBatchAffectedRows(int index)
    {
      return this.GetBatchManager().GetBatchAffectedRows(index);
    }

    public Exception GetBatchError(int index)
    {
      return this.GetBatchManager().GetBatchError(index);
    }

    public int GetBatchCount()
    {
      return this.GetBatchManager().GetBatchCount();
    }

    public void SetContextVariable(string name, string value)
    {
    }

    /// <summary>
    /// Queries the Tables schema collection with four restrictions, the fourth being BASE TABLE or
    /// VIEW, and converts the rows with ReadTables.
    /// </summary>
    protected internal virtual TableInfo[] GetTables(string catalog, string schema, string tableName, bool isTable)
    {
      TableRecord meta = new TableRecord(Connection.GetSchema("Tables", new string[] { catalog, schema, tableName, ((isTable) ? "BASE TABLE" : "VIEW") }));

      return this.ReadTables(meta, catalog, schema, isTable);
    }

    /// <summary>
    /// Concatenates two arrays with t1's entries first; two tables and one view give a
    /// three-element array with the view last. Neither argument may be null.
    /// </summary>
    protected internal TableInfo[] MergeTableInfos(TableInfo[] t1, TableInfo[] t2)
    {
      var arr = new TableInfo[t1.Length + t2.Length];
      int i = 0;
      for (; i < t1.Length; i++)
      {
        arr[i] = t1[i];
      }
      for (i = 0; i < t2.Length; i++)
      {
        arr[t1.Length + i] = t2[i];
      }
      return arr;
    }

    /// <summary>
    /// Code 17 values are read as text, have their UTC offset normalized by SqlSchemaHelper, and
    /// are parsed into a TimeSpanValue, so the column must be readable with GetString.
    /// </summary>
    protected internal virtual object ReadFieldValue(IDataReader reader, int ordinal, int dataType)
    {
      if (dataType == 17)//Time
      {
        String objStr = reader.GetString(ordinal);
        objStr = SqlSchemaHelper.NormalizeUtcOffset(objStr);
        return TimeSpanValue.Parse(objStr);
      }
      else
      {
        return reader.GetValue(ordinal);
      }
    }

    public virtual RebuildOptions CreateRebuildOptions()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.CreateRebuildOptions();
      }

      RebuildOptions ro = sqlDialect.CreateRebuildOptions();
      ro.SetStoresLowercaseIdentifiers(StringHelper.ToBoolean(GetConnectionProperty("storeslowercaseidentifiers"), false));
      ro.SetStoresUpperCaseIdentifiers(StringHelper.ToBoolean(GetConnectionProperty("storesuppercaseidentifiers"), false));
      return ro;
    }

    /// <summary>
    /// Cuts the name to maxLength characters and sets truncated[0] to true; a name that fits is
    /// returned unchanged and the flag is left as the caller set it, so callers should reset it
    /// first. truncated needs at least one element.
    /// </summary>
    public virtual string TruncateIdentifier(string name, int maxLength, bool[] truncated)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.TruncateIdentifier(name, maxLength, truncated);
      }

      if (name.Length > maxLength)
      {
        truncated[0] = true; // It was truncated.
        return StringSlicer.Slice(name, 0, maxLength);
      }
      return name;
    }

    /// <summary>
    /// Builds column metadata for a result reader from its schema table, one entry per field. Each
    /// field's table name prefers the table the parsed statement resolves for that column, but only
    /// when the statement lists exactly as many columns as the reader has fields; otherwise
    /// BaseTableName is used and the alias equals the name.
    /// </summary>
    protected internal virtual ItemCollection<MetaInfo> ReadMetaInfos(IDataReader rdr, SqlStatement statement)
    {
      ItemCollection<MetaInfo> metaList = new ItemCollection<MetaInfo>();

      DataTable metaTable = rdr.GetSchemaTable();
      // A reader without schema information yields an empty list, not null.
      if (metaTable == null)
      {
        return metaList;
      }

      int size = rdr.FieldCount;

      bool hasTypeName = metaTable.Columns.Contains("DataTypeName");

      for (int i = 0; i < size; i++)
      {
        int row = i;
        DataRow temp = metaTable.Rows[row];

        string catalogName = null;
        // DataRow indexers throw when the column does not exist, so providers whose schema table
        // lacks BaseCatalogName leave the catalog null.
        try
        {
          catalogName = temp["BaseCatalogName"] as string;
        }
        catch (Exception) { }

        string schemaName = temp["BaseSchemaName"] as string;
        string tableName = null;
        string tableAlias = null;

        if (statement != null && statement.GetColumns() != null && statement.GetColumns().Size() == size)
        {
          var statementTable = GetResolvedTable(statement, i);
          if (statementTable != null)
          {
            tableName = statementTable.GetName();
            tableAlias = statementTable.GetAlias();
          }
        }

        if (tableName is null)
        {
          // Same probing for the table name: BaseTableName first, then TableName when the first
          // column is missing.
          try
          {
            tableName = temp["BaseTableName"] as string;
          }
          catch
          {
            try
            {
              tableName = temp["TableName"] as string;
            }
            catch
            {
            }
          }

          tableAlias = tableName;
        }

        String name = temp["ColumnName"] as string;

        bool isKey = false;
        if (metaTable.Columns.IndexOf("IsKey") > -1)
        {
          isKey = ToBooleanOrDefault(temp["IsKey"], false);
        }

        // The type code starts at 16, the code GetDataTypeCodeFromType gives string. Without a
        // DataType, the provider's DataTypeName is used when present. With one, the CLR type is
        // mapped, and a result of 6, shared by DateTime and DateTimeOffset, is re-resolved from
        // DataTypeName when available.
        int dt = 16;
        if (DBNull.Value.Equals(temp["DataType"]))
        {
          if (!hasTypeName || DBNull.Value.Equals(temp["DataTypeName"]))
          {
            dt = 16;
          }
          else
          {
            dt = GetDataTypeCodeFromName((string)temp["DataTypeName"]);
          }
        }
        else
        {
          Type type = (Type)temp["DataType"];
          dt = GetDataTypeCodeFromType(type);
          if (dt == 6 && hasTypeName && !DBNull.Value.Equals(temp["DataTypeName"]))
          {
            dt = GetDataTypeCodeFromName((string)temp["DataTypeName"]);
          }
        }

        String dtName = ColumnFactory.GetTypeName(dt);
        // Code 9 is labelled UUID, the same name GetTypeName uses, rather than whatever
        // ColumnFactory.GetTypeName returns.
        if (dt == 9)
        {
          dtName = "UUID";
        }

        IList<string> others = new List<string>();
        others.Add("SystemDataType");
        others.Add(dtName);
        others.Add("RealDbExtendDataType");
        others.Add(GetRealDbExtendDataType(dtName, dt) + "");

        // Optional schema columns are read only when present, with the loop index as ordinal, zero
        // for size, precision and scale, and nullability defaulting to the opposite of the key
        // flag when absent.
        metaList.Add(new MetaInfo(
          (metaTable.Columns.IndexOf("Ordinal") > -1) ? ToInt32OrDefault(temp["Ordinal"], i) : i,
          catalogName,
          schemaName,
          tableName, tableAlias,
          name, name,
          dt,
          0,
          (metaTable.Columns.IndexOf("ColumnSize") > -1) ? ToInt32OrDefault(temp["ColumnSize"], 0) : 0,
          (metaTable.Columns.IndexOf("NumericPrecision") > -1) ? ToInt32OrDefault(temp["NumericPrecision"], 0) : 0,
          (metaTable.Columns.IndexOf("NumericScale") > -1) ? ToInt32OrDefault(temp["NumericScale"], 0) : 0,
          false, false, false,
          (metaTable.Columns.IndexOf("IsNullable") > -1) ? ToBooleanOrDefault(temp["IsNullable"], !isKey) : !isKey,
          (metaTable.Columns.IndexOf("IsReadOnly") > -1) ? ToBooleanOrDefault(temp["IsReadOnly"], false) : false,
          isKey,
          (metaTable.Columns.IndexOf("IsAutoIncrement") > -1) ? ToBooleanOrDefault(temp["IsAutoIncrement"], false) : false,
          null,
          null,
          others));
      }
      return metaList;
    }

    protected internal virtual string IsMySqlDriverName(string name)
    {
      return name;
    }

    /// <summary>
    /// Reads a binary column in 4096-byte chunks, advancing the data offset by each returned count
    /// until GetBytes returns 0, so a 10000-byte value arrives as 4096, 4096 and 1808 bytes. DBNull
    /// yields null.
    /// </summary>
    protected internal byte[] ReadBytes(IDataReader rdr, int ordinal)
    {
      if (rdr.IsDBNull(ordinal))
      {
        return null;
      }
      MemoryStream ms = new MemoryStream();
      byte[] arr = new byte[4096];
      long seq = 0;
      long length = 0;
      while ((length = rdr.GetBytes(ordinal, seq, arr, 0, 4096)) > 0)
      {
        ms.Write(arr, 0, (int)length);
        seq += length;
      }
      return ms.ToArray();
    }

    /// <summary>
    /// CreateDataAdapter finds this method by its attribute and subscribes it to the adapter's
    /// RowUpdated event.
    /// </summary>
    [RowUpdatedHandler]
    protected internal void OnRowUpdated(object sender, RowUpdatedEventArgs args)
    {
      // Counts affected rows across all update events since the adapter was created; on an error,
      // the message and the running count are appended to updateErrors, which ExecuteBatch checks
      // after Update.
      affectedRowCount += args.RecordsAffected;
      if (args.Errors != null)
      {
        if (updateErrors == null)
        {
          updateErrors = new SqlTextBuilder();
        }

        String s2 = StringHelper.FormatString("Updating Row is failed. ERROR: {0}, AffectedCount: {1}", new string[] { args.Errors.Message, affectedRowCount.ToString() });
        updateErrors.AppendText(s2);
      }
    }

    /// <summary>
    /// Turns a query into the SQL text to send. A query that already carries one parsed statement
    /// is used as is; otherwise its original text is split with SqlParser.ParseAll. Procedure
    /// commands keep only a rebuilt qualified routine name, statements that failed to parse pass
    /// through verbatim, and the rest are rebuilt by RebuildSql. Pieces are joined with semicolons,
    /// so two statements become "first;second".
    /// </summary>
    protected internal string BuildQueryString(SQLQuery query)
    {
      SqlTextBuilder sb = new SqlTextBuilder();
      SqlParser q = query.GetQuery();

      SqlParser[] arr = null;
      if (q.GetStatement() != null)
      {
        arr = new SqlParser[] { q };
      }
      else
      {
        arr = SqlParser.ParseAll(q.GetOriginal());
      }

      this.WriteLog("Invoking resolveSQLText. SQL: " + q.GetOriginal(), InfoLogLevel);

      for (int i = 0; i < arr.Length; i++)
      {
        String str = null;

        // For command type 4 the original text is parsed as a table reference and rendered through
        // BuildTableName, so the routine name gets the dialect's quoting.
        if (query.GetCommandType() == 4)
        {
          str = arr[i].GetOriginal();
          SqlTable st = SqlTableParser.Parse(new SqlTokenizer(str));
          str = BuildTableName(SqlTable.CreateBuilder(st.GetCatalog(), st.GetSchema(), st.GetName()).Build());
        }
        else if (arr[i].GetFailedParseException() != null || arr[i].GetStatementType() == StatementType.UNPARSED || arr[i].GetStatement() == null)
        {
          str = arr[i].GetOriginal();
        }
        else
        {
          str = RebuildSql(arr[i].GetStatement());
        }

        if (i != 0)
        {
          sb.AppendText(";");
        }
        sb.AppendText(str);
      }

      this.WriteLog("Success build query string. SQL:" + sb.ToString(), InfoLogLevel);

      return sb.ToString();
    }

    /// <summary>
    /// Applies the identifier case the database stores: upper case wins when both flags are set,
    /// and trimming happens only when a case is applied. " name " becomes "NAME" under uppercase
    /// storage and stays " name " when neither flag is set. It reads rebuildOptions, so
    /// OpenConnection must have run.
    /// </summary>
    public string NormalizeIdentifier(string identifier)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.NormalizeIdentifier(identifier);
      }

      if (StringHelper.IsNullOrEmpty(identifier) == false)
      {
        if (rebuildOptions.GetStoresUpperCaseIdentifiers())
        {
          identifier = identifier.Trim().ToUpper();
        }
        else if (rebuildOptions.GetStoresLowercaseIdentifiers())
        {
          identifier = identifier.Trim().ToLower();
        }
      }

      return identifier;
    }

    /// <summary>
    /// Reads from the current property source, which may be the adapter from
    /// CreateCacheDataConnection; null when no source is set.
    /// </summary>
    protected internal string GetConnectionProperty(string name)
    {
      if (dataConnection != null)
      {
        return dataConnection.GetConnectionProperty(name);
      }
      else
      {
        return null;
      }
    }

    /// <summary>
    /// Collects distinct non-empty catalog names in reading order, closing the record even when
    /// reading fails; close errors are swallowed so they cannot replace a read error.
    /// </summary>
    protected internal CatalogInfo[] ReadCatalogs(TableRecord record)
    {
      ItemCollection<String> values = new ItemCollection<String>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            String a = GetCatalogName2(record);
            if (StringHelper.IsNullOrEmpty(a) || values.Contains(a))
            {
              continue;
            }
            this.WriteLog(StringHelper.FormatString("CatalogInfo Catalog:{0}", new string[] { a }), InfoLogLevel);
            values.Add(a);
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getCatalogs. CatalogCount:" + values.GetCount(), InfoLogLevel);
      return CatalogInfo.Build(values.ToArrayOf(typeof(string)));
    }

    /// <summary>
    /// Collects schemas accepted by CreateSchemaInfo, keeping only the first entry for each catalog
    /// and schema pair as compared by IsKeyMatch.
    /// </summary>
    protected internal SchemaInfo[] ReadSchemas(TableRecord record, string catalog)
    {
      ItemCollection<SchemaInfo> values = new ItemCollection<SchemaInfo>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            SchemaInfo a = CreateSchemaInfo(record, catalog);
            if (a != null)
            {
              bool found = false;
              for (int i = 0; i < values.GetCount(); i++)
              {
                SchemaInfo temp = values.ItemAt(i);
                if (StringHelper.IsKeyMatch(a.GetCatalogName(), temp.GetCatalogName()) && StringHelper.IsKeyMatch(a.GetSchemaName(), temp.GetSchemaName()))
                {
                  this.WriteLog(StringHelper.FormatString("SchemaInfo Catalog:{0}, Schema:{1}", new string[] { a.GetCatalogName(), a.GetSchemaName() }), InfoLogLevel);
                  found = true;
                  break;
                }
              }
              if (!found)
              {
                values.Add(a);
              }
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getSchemas. SchemaCount:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(SchemaInfo));
    }

    /// <summary>
    /// Reads table rows into TableInfo entries, skipping nulls from CreateTableInfo; the record is
    /// closed in all cases.
    /// </summary>
    protected internal TableInfo[] ReadTables(TableRecord record, string catalog, string schema, bool isTable)
    {
      this.WriteLog(StringHelper.FormatString("Invoking getTables({0}, {1}, {2})", new string[] { catalog, schema, "" + isTable }), InfoLogLevel);
      ItemCollection<TableInfo> values = new ItemCollection<TableInfo>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            String a = GetCatalogName2(record);
            String tn = GetSchemaName2(record);
            TableInfo temp = CreateTableInfo(record, a, tn, isTable);
            if (temp != null)
            {
              this.WriteLog(StringHelper.FormatString("TableInfo Catalog:{0}, Schema:{1}, Name:{2}", new string[] { temp.GetCatalogName(), temp.GetSchemaName(), temp.GetTableName() }), InfoLogLevel);
              values.Add(temp);
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getTables. tableCount:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(TableInfo));
    }

    /// <summary>
    /// Reads column rows through CreateColumnInfo; the tableName argument is passed down as the
    /// default table name while catalog and schema are re-read from each row.
    /// </summary>
    protected internal ColumnInfo[] ReadColumns(TableRecord record, ItemCollection<string> primaryKeys, string catalog, string schema, string tableName)
    {
      ItemCollection<ColumnInfo> values = new ItemCollection<ColumnInfo>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            String a = GetCatalogName2(record);
            String tn = GetSchemaName2(record);
            ColumnInfo temp = CreateColumnInfo(record, primaryKeys, a, tn, tableName);
            if (temp != null)
            {
              this.WriteLog(StringHelper.FormatString("ColumnInfo Catalog:{0}, Schema:{1}, Name:{2}, TypeName:{3}, TypeCode:{4}, Size:{5}, Precision:{6}, Scale:{7}, IsKey:{8}",
                new string[] {
                  temp.GetCatalogName(),
                  temp.GetSchemaName(),
                  temp.GetColumnName(),
                  temp.GetDataTypeName(), temp.GetDataType() + "",
                  temp.GetColumnSize() + "",
                  temp.GetPrecision() + "",
                  temp.GetScale() + "",
                  temp.GetIsKey() + ""
                }), WarningLogLevel);
              values.Add(temp);
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getColumns. columnCount:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(ColumnInfo));
    }

    /// <summary>
    /// Reads routine rows, replacing the catalog with each row's specific_catalog, and keeps those
    /// whose name matches procedureName, or every row when it is empty.
    /// </summary>
    protected internal virtual SpInfo[] ReadProcedures(TableRecord record, string catalog, string schema, string procedureName)
    {
      ItemCollection<SpInfo> values = new ItemCollection<SpInfo>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            catalog = GetSpecificCatalog(record);
            SpInfo a = CreateSpInfo(record, catalog, schema);
            if (a != null && (StringHelper.IsNullOrEmpty(procedureName) || StringHelper.IsKeyMatch(a.GetProcedureName(), procedureName)))
            {
              this.WriteLog(StringHelper.FormatString("SpInfo Catalog:{0}, Schema:{1}, Name:{2}", new string[] { a.GetCatalogName(), a.GetSchemaName(), a.GetProcedureName() }), InfoLogLevel);
              values.Add(a);
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }

      this.WriteLog("Success getProcedures. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(SpInfo));
    }

    /// <summary>
    /// Like ReadProcedures but without name filtering; each row's specific_catalog becomes its
    /// catalog.
    /// </summary>
    protected internal SpParameterInfo[] ReadProcedureParameters(TableRecord record, string catalog, string schema, string procedureName)
    {
      ItemCollection<SpParameterInfo> values = new ItemCollection<SpParameterInfo>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            catalog = GetSpecificCatalog(record);
            SpParameterInfo a = CreateSpParameterInfo(record, catalog, schema, procedureName);
            if (a != null)
            {
              this.WriteLog(StringHelper.FormatString("SpParameterInfo SpName:{0}, Name:{1}, TypeName:{2}, TypeCode:{3}",
               new string[] {
                 a.GetProcedureName(),
                 a.GetParameterName(),
                 a.GetDataTypeName(), a.GetDataType() + ""
               }), InfoLogLevel);
              values.Add(a);
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getProcedureParameters. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(SpParameterInfo));
    }

    /// <summary>
    /// Reads key rows through CreatePrimaryKeyInfo, logging each entry and closing the record even
    /// when reading fails.
    /// </summary>
    protected internal PrimaryKeyInfo[] ReadPrimaryKeys(TableRecord record, string catalog, string schema)
    {
      ItemCollection<PrimaryKeyInfo> values = new ItemCollection<PrimaryKeyInfo>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            PrimaryKeyInfo a = CreatePrimaryKeyInfo(record, catalog, schema);
            if (a != null)
            {
              this.WriteLog(StringHelper.FormatString("PrimaryKeyInfo Catalog:{0}, Schema:{1}, TableName:{2}, ColumnName: {3}, PKName: {4}, KeySeq: {5}. ",
               new string[] { a.GetCatalogName(), a.GetSchemaName(), a.GetTableName(), a.GetColumnName(), a.GetKeyName(), a.GetKeySeq() + "" }), InfoLogLevel);
              values.Add(a);
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getPrimaryKeysFromResultSet. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(PrimaryKeyInfo));
    }

    /// <summary>
    /// Reads foreign key rows through BuildForeignKeyInfo with the same close-and-swallow handling
    /// as the other readers.
    /// </summary>
    protected internal ForeignKeyInfo[] ReadForeignKeys(TableRecord record, string catalog, string schema)
    {
      ItemCollection<ForeignKeyInfo> values = new ItemCollection<ForeignKeyInfo>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            ForeignKeyInfo a = BuildForeignKeyInfo(record, catalog, schema);
            if (a != null)
            {
              this.WriteLog(StringHelper.FormatString("ForeignKeyInfo KeySeq: {0}, PKCatalog: {1}, PKSchema: {2}, PKTable: {3}, PKColumn: {4}, FKCatalog: {5}, FKSchema: {6}, FKTable: {7}, FKColumn: {8}, PKName: {9}, FKName: {10}",
                new string[] { a.GetKeySeq().ToString(), a.GetPkCatalogName(), a.GetPkSchemaName(), a.GetPkTableName(), a.GetPkColumnName(), a.GetFkCatalogName(), a.GetFkSchemaName(), a.GetFkTableName(), a.GetFkColumnName(), a.GetPkName(), a.GetFkName() }), InfoLogLevel);
              values.Add(a);
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getPrimaryKeysFromResultSet. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(ForeignKeyInfo));
    }

    /// <summary>
    /// Builds one index entry per row with fixed flags, ordinal and sort direction, reading
    /// catalog, schema, table, index and column names from information-schema style columns.
    /// </summary>
    protected internal IndexInfo[] ReadIndexes(TableRecord record, string catalog, string schema)
    {
      ItemCollection<IndexInfo> values = new ItemCollection<IndexInfo>();
      while (record.Read())
      {
        IndexInfo temp = new IndexInfo(record.GetString("table_catalog"),
          record.GetString("table_schema"),
          record.GetString("table_name"),
          record.GetString("index_name"), record.GetString("column_name"),
          true, true, 3, "A", 0,
          null);
        values.Add(temp);
      }
      this.WriteLog("Success getIndexes. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(IndexInfo));
    }

    /// <summary>
    /// Maps one row with KEY_SEQ, PK_NAME, TABLE_CAT, TABLE_SCHEM, TABLE_NAME and COLUMN_NAME
    /// columns; catalog and schema come from the row.
    /// </summary>
    protected internal virtual PrimaryKeyInfo CreatePrimaryKeyInfo(TableRecord record, string catalog, string schema)
    {
      return new PrimaryKeyInfo(record.GetShort("KEY_SEQ"), record.GetString("PK_NAME"),
        record.GetString("TABLE_CAT"),
        record.GetString("TABLE_SCHEM"), record.GetString("TABLE_NAME"), record.GetString("COLUMN_NAME"),
        null);
    }

    /// <summary>
    /// Maps one row holding PKTABLE_* and FKTABLE_* name columns, both key names, KEY_SEQ and
    /// DEFERRABILITY.
    /// </summary>
    protected internal virtual ForeignKeyInfo BuildForeignKeyInfo(TableRecord record, string catalog, string schema)
    {
      return new ForeignKeyInfo(
        record.GetShort("KEY_SEQ"),
        record.GetString("PKTABLE_CAT"), record.GetString("PKTABLE_SCHEM"), record.GetString("PKTABLE_NAME"), record.GetString("PKCOLUMN_NAME"),
        record.GetString("FKTABLE_CAT"), record.GetString("FKTABLE_SCHEM"), record.GetString("FKTABLE_NAME"), record.GetString("FKCOLUMN_NAME"),
        record.GetString("PK_NAME"), record.GetString("FK_NAME"),
        record.GetInt("DEFERRABILITY"),
        null);
    }

    /// <summary>
    /// Collects non-empty key column names in reading order as returned by GetKeyColumnName;
    /// duplicates are kept.
    /// </summary>
    protected internal ItemCollection<string> ReadPrimaryKeyNames(TableRecord record, string catalog, string schema, string tableName)
    {
      ItemCollection<string> values = new ItemCollection<String>();
      if (record != null)
      {
        try
        {
          while (record.Read())
          {
            String s2 = GetKeyColumnName(record, catalog, schema, tableName);
            if (StringHelper.IsNullOrEmpty(s2) == false)
            {
              this.WriteLog("PrimaryKey: " + s2, InfoLogLevel);
              values.Add(s2);
            }
          }
        }
        finally
        {
          try
          {
            record.Close();
          }
          catch (Exception)
          {
          }
        }
      }
      this.WriteLog("Success getPrimaryKeys. Count:" + values.GetCount(), InfoLogLevel);
      return values;
    }

    /// <summary>
    /// Same mapping as GetParameterDirection but not virtual, so a subclass override of that method
    /// does not change this one.
    /// </summary>
    protected internal int GetParameterDirectionFromMode(string mode)
    {
      if (StringHelper.EqualsIgnoreCase("IN", mode))
      {
        return 1;
      }
      else if (StringHelper.EqualsIgnoreCase("OUT", mode))
      {
        return 4;
      }
      else if ((StringHelper.EqualsIgnoreCase("INOUT", mode) || StringHelper.EqualsIgnoreCase("IN/OUT", mode)))
      {
        return 2;
      }
      else
      {
        return 0;
      }
    }

    /// <summary>
    /// Checks the server against the dialect's minimum version. A dialect that builds no feature
    /// query, or gives no minimum, counts as unsupported. Versions compare by major number, then
    /// minor: server "12.5" against minimum "12.1" passes, "11.9" against "12.0" fails. Any parse
    /// or index error, such as a version without a minor part when majors are equal, returns false.
    /// </summary>
    protected internal bool IsServerVersionSupported()
    {
      string subject = sqlDialect.BuildFeatureQuery("dummy", "dummy", new ItemCollection<String>(), new int[] { });
      if (StringHelper.IsNullOrEmpty(subject))
      {
        return false;
      }

      try
      {
        String af = sqlDialect.GetMinimumServerVersion();
        if (af == null)
        {
          return false;
        }

        String ver = Connection.ServerVersion;
        String[] arr = StringHelper.Split(ver, true, ".");
        String[] src = StringHelper.Split(af, true, ".");

        int v1 = StringHelper.ParseInt(arr[0]);
        int v2 = StringHelper.ParseInt(src[0]);

        if (v1 > v2)
        {
          return true;
        }
        if (v1 == v2)
        {
          return StringHelper.ParseInt(arr[1]) >= StringHelper.ParseInt(src[1]);
        }

        return false;
      }
      catch (Exception)
      {
        return false;
      }
    }

    /// <summary>
    /// Renders a table reference with the current rebuild options, so identifier quoting follows
    /// the dialect set up in OpenConnection.
    /// </summary>
    public virtual string BuildTableName(SqlTable table)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.BuildTableName(table);
      }

      SqlBuilder builder = SqlBuilder.CreateBuilder();
      builder.SetBuildOptions(rebuildOptions);
      return builder.BuildTable(table);
    }

    /// <summary>
    /// Normalizes the identifier with IdentifierQuoter and quotes it using rebuildOptions, so
    /// OpenConnection must have run.
    /// </summary>
    public string QuoteIdentifier(string identifier)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.QuoteIdentifier(identifier);
      }
      return rebuildOptions.QuoteIdentifierWithDot(IdentifierQuoter.Normalize(identifier, rebuildOptions));
    }

    /// <summary>
    /// Creates the TableSyncWriter used by TransferRows. Its log level comes from the Verbosity
    /// property, so "5" gives 5, and stays at ErrorLogLevel when the property is empty or the
    /// conversion throws a CodedException.
    /// </summary>
    protected internal virtual DataAccessBase CreateLogger()
    {
      string verbosity = dataConnection.GetConnectionProperty("Verbosity");
      int level = ErrorLogLevel;
      if (!StringHelper.IsNullOrEmpty(verbosity))
      {
        try
        {
          level = StringHelper.ToInt32(verbosity, level);
        }
        catch (CodedException)
        {
        }
      }
      return new TableSyncWriter(this, dataConnection.GetLogger(), level);
    }

    protected internal virtual bool IsSysDataTypesTable(string tableName)
    {
      return StringHelper.IsKeyMatch(tableName, "sys_datatypes");
    }

    /// <summary>
    /// Answers metadata selects without sending SQL. Only SELECT * from one plain table is
    /// accepted: a missing select, a nested or joined table, more than one column or a non-wildcard
    /// column each throw. For sys_datatypes the result lists the current DataTypes; any other table
    /// name throws.
    /// </summary>
    protected internal virtual IResultSet GetMetadataResultSet(SqlParser parser, QueryParameterCollection parameters, int behavior)
    {
      SqlQueryStatement select = parser.GetSelect();
      if (select == null)
      {
        throw ErrorMessages.CreateException(GetProviderName(), "The '{0}' metadata query does not support. Such as SELECT * FROM sys_datatypes.", new object[] { parser.GetOriginal() });
      }
      SqlTable table = select.GetTable();
      if (table.IsNestedQueryTable() || table.GetJoin() != null)
      {
        throw ErrorMessages.CreateException(GetProviderName(), "The '{0}' metadata query does not support. Such as SELECT * FROM sys_datatypes.", new object[] { parser.GetOriginal() });
      }
      SqlCollection<SqlColumn> columns = select.GetColumns();
      if (columns.Size() != 1)
      {
        throw ErrorMessages.CreateException(GetProviderName(), "The '{0}' metadata query does not support. Such as SELECT * FROM sys_datatypes.", new object[] { parser.GetOriginal() });
      }
      SqlColumn column = columns.Get(0);
      if (!(column is SqlWildcardColumn))
      {
        throw ErrorMessages.CreateException(GetProviderName(), "The '{0}' metadata query does not support. Such as SELECT * FROM sys_datatypes.", new object[] { parser.GetOriginal() });
      }
      if (StringHelper.IsKeyMatch(table.GetName(), "sys_datatypes"))
      {
        return this.BuildDataTypesResultSet(DataTypes);
      }
      throw ErrorMessages.CreateException(GetProviderName(), "The '{0}' system table does not support.", new object[] { table.GetName() });
    }

    /// <summary>
    /// Default type list, each entry with its type code, maximum size and create format. DECIMAL is
    /// the only entry without fixed precision and carries a 0 to 38 scale range, and BINARY and
    /// VARBINARY are the only ones marked not searchable, which BuildTypeArguments uses to decide
    /// whether a length is emitted. No entry sets AlternateNames, so FindDataType matches these by
    /// code.
    /// </summary>
    protected internal virtual DataTypeList GetDefaultDataTypes()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetDefaultDataTypes();
      }

      DataTypeList list = new DataTypeList();
      list.Add(new DataTypeInfo2 { TypeName = "VARCHAR", DataType = 16, MaxSize = 4000, CreateFormat = "VARCHAR", CreateParameters = null, LocalTypeName = "VARCHAR", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "CHAR", DataType = 23, MaxSize = 4000, CreateFormat = "CHAR", CreateParameters = null, LocalTypeName = "CHAR", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "BIT", DataType = 3, MaxSize = 1, CreateFormat = "BIT", CreateParameters = null, LocalTypeName = "BIT", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "BINARY", DataType = 1, MaxSize = int.MaxValue, CreateFormat = "BINARY({0})", CreateParameters = "length", LocalTypeName = "BINARY", IsSearchable = false, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "BIGINT", DataType = 12, MaxSize = 19, CreateFormat = "BIGINT", CreateParameters = null, LocalTypeName = "BIGINT", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "VARBINARY", DataType = 1, MaxSize = int.MaxValue, CreateFormat = "VARBINARY({0})", CreateParameters = "length", LocalTypeName = "VARBINARY", IsSearchable = false, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "INTEGER", DataType = 11, MaxSize = 10, CreateFormat = "INTEGER", CreateParameters = null, LocalTypeName = "INTEGER", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "SMALLINT", DataType = 10, MaxSize = 5, CreateFormat = "SMALLINT", CreateParameters = null, LocalTypeName = "SMALLINT", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "FLOAT", DataType = 15, MaxSize = 24, CreateFormat = "FLOAT", CreateParameters = null, LocalTypeName = "FLOAT", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "DOUBLE", DataType = 8, MaxSize = 53, CreateFormat = "DOUBLE", CreateParameters = null, LocalTypeName = "DOUBLE", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "DECIMAL", DataType = 7, MaxSize = 38, CreateFormat = "DECIMAL({0},{1})", CreateParameters = "precision, scale", LocalTypeName = "DECIMAL", IsSearchable = true, IsFixedPrecision = false, MaximumScale = "38", MinimumScale = "0" });
      list.Add(new DataTypeInfo2 { TypeName = "DATE", DataType = 5, MaxSize = 3, CreateFormat = "DATE", CreateParameters = null, LocalTypeName = "DATE", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "TIME", DataType = 17, MaxSize = 5, CreateFormat = "TIME", CreateParameters = null, LocalTypeName = "TIME", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      list.Add(new DataTypeInfo2 { TypeName = "TIMESTAMP", DataType = 6, MaxSize = 8, CreateFormat = "TIMESTAMP", CreateParameters = null, LocalTypeName = "TIMESTAMP", IsSearchable = true, IsFixedPrecision = true, MaximumScale = null, MinimumScale = null });
      return list;
    }

    /// <summary>
    /// Creates and adds one parameter. A value is set only for directions 0 and 2, with null sent
    /// as DBNull.Value; direction 3 becomes a return value, 1 an output and 2 input-output, while 0
    /// keeps the ADO.NET default of Input.
    /// </summary>
    protected internal virtual void AddParameter(DbCommand command, int index, string name, int dbType, object value, int direction)
    {
      DbParameter parameter = command.CreateParameter();
      // The name passes through IsMySqlDriverName, which returns it unchanged in the base and
      // which subclasses may override to change its form.
      parameter.ParameterName = IsMySqlDriverName(name);
      parameter.DbType = (DbType)dbType;
      command.Parameters.Add(parameter);
      if (direction == 0 || direction == 2)
      {
        parameter.Value = (value == null) ? DBNull.Value : value;
      }
      if (direction == 3)
      {
        parameter.Direction = ParameterDirection.ReturnValue;
      }
      else if (direction == 1 || direction == 2)
      {
        parameter.Direction = (direction == 2) ? ParameterDirection.InputOutput : ParameterDirection.Output;
      }
    }

    /// <summary>
    /// Default: Do nothing
    /// </summary>
    protected internal virtual void OnConnectionOpened(DbConnection connection)
    {
    }

    protected internal virtual bool IsCustomTypeSupported(string typeName)
    {
      return false;
    }

    protected internal virtual Object ReadParameterValue(DbParameter parameter)
    {
      return parameter.Value;
    }

    /// <summary>
    /// Creates a provider data adapter from the dialect's invariant name and subscribes the method
    /// marked with RowUpdatedHandler to its RowUpdated event. It returns null when no dialect
    /// exists yet. A failed subscription is only logged and the adapter is still returned, in which
    /// case row errors are not collected into updateErrors. The running affected-row count restarts
    /// at zero.
    /// </summary>
    protected internal virtual DbDataAdapter CreateDataAdapter()
    {
      if (sqlDialect == null)
      {
        return null;
      }
      String providerName = sqlDialect.GetProviderInvariantName();
      DbProviderFactory factory = DbProviderFactories.GetFactory(providerName);

      if (factory == null)
      {
        this.WriteLog(StringHelper.FormatString("Getting the DbProviderFactory is failed. Driver:{0}", new string[] { providerName }), ErrorLogLevel);
        throw this.CreateDataAccessException(StringHelper.FormatString("Getting the DbProviderFactory is failed. Driver:{0}", new string[] { providerName }));
      }

      DbDataAdapter rt = factory.CreateDataAdapter();

      try
      {
        MethodInfo hasInfo = null;
        // Non-public instance methods are scanned because the handler is protected internal; if
        // several methods carried the attribute, the last one found would be bound.
        var infos = typeof(RealDbDataAccess).GetMethods(BindingFlags.NonPublic | BindingFlags.Instance);
        foreach (var info in infos)
        {
          var objs = info.GetCustomAttributes(typeof(RowUpdatedHandlerAttribute), true);
          if (objs != null && objs.Length > 0)
          {
            hasInfo = info;
          }
        }
        if (hasInfo != null)
        {
          this.rowUpdatedBinding = this.BindEventHandler(rt, "RowUpdated", this, hasInfo);
        }
      }
      catch (Exception ex)
      {
        this.LogMessage(InfoLogLevel, "Adding Event has failed. ERROR: {0}", new object[] { ex.Message });
      }

      this.affectedRowCount = 0;
      return rt;
    }

    /// <summary>
    /// Removes the RowUpdated handler before disposing, logging rather than failing when removal
    /// throws.
    /// </summary>
    protected internal virtual void DisposeAdapter(DbDataAdapter adapter)
    {
      try
      {
        this.UnbindEventHandler(adapter, rowUpdatedBinding);
      }
      catch (Exception ex)
      {
        this.LogMessage(InfoLogLevel, "Removing Event has failed. ERROR: {0}", new Object[] { ex.Message });
      }
      adapter.Dispose();
    }

    /// <summary>
    /// Picks the type used in DDL for a type name. Candidates are entries whose AlternateNames
    /// contain the name, else entries with the name's type code adjusted for unsigned, else, for
    /// numeric codes, entries with the code from SqlSchemaHelper.MapDbTypeCode; no candidate
    /// throws. The requested size, precision for numeric or datetime precision for date and time
    /// types, then chooses among them, with -1 meaning unlimited.
    /// </summary>
    public virtual DataTypeInfo2 FindDataType(string typeName, int size, int precision, int dateTimePrecision, bool isUnsigned)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.FindDataType(typeName, size, precision, dateTimePrecision, isUnsigned);
      }

      DataTypeList issubs = new DataTypeList();
      int sqlType = GetTypeCodeFromName(typeName);
      sqlType = GetUnsignedTypeCode(sqlType, isUnsigned);
      for (int i = 0; i < DataTypes.GetCount(); i++)
      {
        DataTypeInfo2 temp = (DataTypeInfo2)DataTypes.Get(i);
        if (temp.AlternateNames != null)
        {
          String[] mypts = temp.AlternateNames;
          for (int k = 0; k < mypts.Length; k++)
          {
            string mypt = mypts[k];
            if (StringHelper.IsKeyMatch(mypt, typeName))
            {
              issubs.Add(temp);
              break;
            }
          }
        }
      }
      if (issubs.GetCount() == 0)
      {
        for (int i = 0; i < DataTypes.GetCount(); i++)
        {
          DataTypeInfo2 temp = (DataTypeInfo2)DataTypes.Get(i);
          if (temp.DataType == sqlType)
          {
            issubs.Add(temp);
          }
        }
      }

      if (issubs.GetCount() == 0 && IsNumericType(sqlType))
      {
        sqlType = SqlSchemaHelper.MapDbTypeCode(sqlType);
        for (int i = 0; i < DataTypes.GetCount(); i++)
        {
          DataTypeInfo2 temp = (DataTypeInfo2)DataTypes.Get(i);
          if (temp.DataType == sqlType)
          {
            issubs.Add(temp);
          }
        }
      }

      if (issubs == null || issubs.GetCount() == 0)
      {
        throw ErrorMessages.CreateException("RealDbDataAccess", "The data type {0} is not supported in DDL statement.", new object[] { typeName });
      }

      var cand = (IsNumericType(sqlType)) ? precision
               : ((IsDateTimeType(sqlType)) ?
                 dateTimePrecision : size);

      if (cand == -1)
      {
        cand = Int32.MaxValue;
      }

      // The first candidate is the starting choice; a later one replaces it when it can hold the
      // requested size and either the current one cannot or the later one is smaller. Candidates
      // sized 10 and 100 with a request of 50 pick 100, and with a request of 5 keep 10. Equal
      // sizes keep the earlier entry, so BINARY wins over VARBINARY for code 1.
      DataTypeInfo2 ret = null;

      for (int i = 0; i < issubs.GetCount(); i++)
      {
        var x = (DataTypeInfo2)issubs.Get(i);
        if (ret == null)
        {
          ret = x;
        }
        else
        {
          if (cand <= x.MaxSize)
          {
            if (cand > ret.MaxSize || x.MaxSize < ret.MaxSize)
            {
              ret = x;
            }
          }
        }
      }
      return ret;
    }

    /// <summary>
    /// Converts a parameter's original value to what the provider expects for a type code, after
    /// ConvertValue. A null parameter or value returns null. Numeric codes whose value is not
    /// already the matching CLR type are reparsed from the parameter's string form, an empty string
    /// giving null; codes 16 and 23 always use the string form; unknown codes throw.
    /// </summary>
    protected internal Object GetParameterValue(QueryParameter parameter, int dataType)
    {
      Object bn = null;

      if (parameter == null || parameter.GetOriginalValue() == null)
      {
        return null;
      }
      bn = parameter.GetOriginalValue();

      int op = 0;
      // With replaceinvaliddateswithnull set, InvalidDateMode is passed to ConvertValue as its
      // options argument.
      if (StringHelper.ToBoolean(this.GetConnectionProperty("replaceinvaliddateswithnull"), false))
      {
        op = InvalidDateMode;
      }

      bn = this.ConvertValue(bn, dataType, op);

      switch (dataType)
      {
        case 1:
          if (!(bn is byte[]))
          {
            throw this.CreateDataAccessException("The value of parameter '" + parameter.GetName() + "' is not a valid binary data.");
          }
          break;
        case 13:
          if (!(bn is byte[]))
          {
            throw this.CreateDataAccessException("The value of parameter '" + parameter.GetName() + "' is not a valid blob data.");
          }
          break;
        case 3:
          if ((!(bn is bool)))
          {
            bn = StringHelper.ToBoolean(parameter.GetValueAsString(), false);
          }
          break;
        case 5:
          if (bn is DateTimeValue)
          {
            bn = ((DateTimeValue)bn).ToDate();
          }
          break;
        case 6:
          // A long for code 6 is read as DateTime ticks and returned at once, skipping the rest of
          // the switch; 0 gives DateTime.MinValue.
          if (bn is long)
          {
            return new DateTime((long)bn); // ticks
          }
          break;
        case 7:
          if (!(bn is decimal))
          {
            String s2 = parameter.GetValueAsString();
            if (StringHelper.IsNullOrEmpty(s2))
            {
              bn = null;
            }
            else
            {
              bn = StringHelper.ToDecimal(s2, new decimal(0));
            }
          }
          break;
        case 8:
          if (!(bn is double))
          {
            String s2 = parameter.GetValueAsString();
            if (StringHelper.IsNullOrEmpty(s2))
            {
              bn = null;
            }
            else
            {
              bn = StringHelper.ToDouble(s2, 0.0);
            }
          }
          break;
        case 15:
          if (!(bn is float))
          {
            String s2 = parameter.GetValueAsString();
            if (StringHelper.IsNullOrEmpty(s2))
            {
              bn = null;
            }
            else
            {
              bn = StringHelper.ToSingle(s2, 0f);
            }
          }
          break;
        case 10:
        // Codes 10 and 14 are both bound as short values.
        case 14:
          if (!(bn is short))
          {
            String s2 = parameter.GetValueAsString();
            if (StringHelper.IsNullOrEmpty(s2))
            {
              bn = null;
            }
            else
            {
              bn = StringHelper.ToInt16(s2, (short)0);
            }
          }
          break;
        case 11:
          // For code 11 a bool becomes 1 or 0 before any string parsing.
          if ((bn is bool))
          {
            bn = ((bool)(bn)) ? 1 : 0;
          }
          else if (!(bn is int))
          {
            String s2 = parameter.GetValueAsString();
            if (StringHelper.IsNullOrEmpty(s2))
            {
              bn = null;
            }
            else
            {
              bn = StringHelper.ToInt32(s2, 0);
            }
          }
          break;
        case 12:    // long
          // Int32 and long values pass unchanged for code 12; a string form that is not a valid
          // integer makes Int64.Parse throw instead of producing a default.
          if (!(bn is Int32 || bn is long))
          {
            String s2 = parameter.GetValueAsString();
            if (StringHelper.IsNullOrEmpty(s2))
            {
              bn = null;
            }
            else
            {
              bn = Int64.Parse(s2);
            }
          }
          break;
        case 17:    // Time
          break;
        case 16:
        case 23:
          bn = parameter.GetValueAsString();
          break;
        case 9:
          break;
        default:
          throw this.CreateDataAccessException("Does not support data type: " + parameter.GetDataType() + ".");
      }
      return bn;
    }

    /// <summary>
    /// Returns the last identity value for a table by finding its first auto-increment column and
    /// running the SQL from GetIdentityValueSql. A null table gives an empty metadata result; no
    /// auto-increment column or no SQL gives null; errors are logged at level 4 and also give null.
    /// </summary>
    protected internal IResultSet GetLastIdentityResultSet(SqlTable table)
    {
      if (table == null)
      {
        return new MetadataResultSet(new ColumnInfo[] { }, ((ConnectionBase)dataConnection).GetLogSink());
      }
      try
      {
        ColumnInfo[] metaInfo = GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName(), null);
        String colName = null;
        for (int k = 0; metaInfo != null && k < metaInfo.Length; k++)
        {
          if (metaInfo[k].GetIsAutoIncrement())
          {
            colName = metaInfo[k].GetColumnName();
            break;
          }
        }

        if (!StringHelper.IsNullOrEmpty(colName))
        {
          string sql = GetIdentityValueSql(colName, table.GetCatalog(), table.GetSchema(), table.GetName());
          this.WriteLog("getIdentityValueSql: " + sql, InfoLogLevel);
          if (!StringHelper.IsNullOrEmpty(sql))
          {
            IDataStatement stmt = CreateStatement(new SQLQuery(SqlParser.Parse(sql), 1));
            return ExecuteQuery(stmt, null, 0);
          }
        }
      }
      catch (Exception e)
      {
        this.LogWithModule(4, LogModule.SqlCache.WithConnId(GetUserConnectionId()).WithCode("[Execute GetLastResultSet]"),
                     "Getting \"{0}\" LastResultSet failed. Error:{1}",
                     new object[] { table.GetFullName(), StringHelper.GetMessage(e) });
      }
      return null;
    }

    /// <summary>
    /// Runs a statement with the instance timeout and discards its result; DropTable uses this for
    /// DDL.
    /// </summary>
    public void ExecuteWithDefaultTimeout(SQLQuery query, QueryParameterCollection parameters, int behavior)
    {
      ExecuteWithTimeout(query, parameters, behavior, CommandTimeout);
    }

    public void ExecuteWithTimeout(SQLQuery query, QueryParameterCollection parameters, int behavior, int timeout)
    {
      ExecuteAndClose(query, parameters, behavior, timeout, StringHelper.ToBoolean(dataConnection.GetConnectionProperty("QueryPassthrough"), false));
    }

    /// <summary>
    /// Creates a statement, applies timeout and pass-through, runs it, and closes both the result
    /// and the statement even when execution throws.
    /// </summary>
    public void ExecuteAndClose(SQLQuery query, QueryParameterCollection parameters, int behavior, int timeout, bool queryPassThrough)
    {
      IDataStatement stmt = null;
      IResultSet rs = null;
      try
      {
        stmt = CreateStatement(query);
        stmt.SetTimeout(timeout);
        stmt.SetQueryPassThrough(queryPassThrough);
        rs = ExecuteQuery(stmt, parameters, behavior);
      }
      finally
      {
        if (rs != null)
        {
          rs.Close();
        }
        if (stmt != null)
        {
          stmt.Close();
        }
      }
    }

    /// <summary>
    /// Parses the properties string and returns the (key, data) pair.
    /// For example, the string of "key=data;cat=pet" is converted to ("key","data") ("cat", "pet").
    /// </summary>
    protected internal virtual PropertyBag ParseDriverProperties(string properties)
    {
      return ConnectionHelpers.ParseSettingsMap(properties);
    }

    /// <summary>
    /// Rebuilds a stored procedure's parameter list from its metadata. When the routine has
    /// overloads, seen as several specific names, the overload with as many parameters as the
    /// caller supplied is chosen and no match throws. Values are matched by position when every
    /// supplied parameter is unnamed, otherwise by name. Each result parameter takes its name,
    /// direction and data type from metadata.
    /// </summary>
    protected internal virtual QueryParameterCollection BuildProcedureParameters(string sql, QueryParameterCollection parameters)
    {
      var statement = SqlTableParser.Parse(new SqlTokenizer(sql));
      SpParameterInfo[] infos = GetProcedureParameters(statement.GetCatalog(), statement.GetSchema(), statement.GetName());

      if (infos.Length > 0 && !StringHelper.IsKeyMatch(infos[0].GetSpecificName(), infos[0].GetParameterName()))
      {
        var mp = new PropertyBag();
        for (int i = 0; i < infos.Length; i++)
        {
          var inf = infos[i];

          ItemCollection<SpParameterInfo> xs = null;
          if (mp.ContainsKey(inf.GetSpecificName()))
          {
            xs = (ItemCollection<SpParameterInfo>)mp.Get(inf.GetSpecificName());
          }
          else
          {
            xs = new ItemCollection<SpParameterInfo>();
            mp.Put(inf.GetSpecificName(), xs);
          }
          xs.Add(inf);
        }
        // The first group in key order whose size equals the supplied count wins; with specific
        // names P_1 of two parameters and P_2 of three, three supplied values select P_2.
        if (mp.GetCount() > 1)
        {
          bool found = false;

          IValueHolder it = mp.GetKeyEnumerator();
          while (it.MoveNext())
          {
            String current = (String)it.GetCurrent();
            ItemCollection<SpParameterInfo> objs = (ItemCollection<SpParameterInfo>)mp.Get(current);

            if (objs.GetCount() == parameters.Size())
            {
              infos = objs.ToArrayOf(typeof(SpParameterInfo));
              found = true;
              break;
            }
          }

          if (!found)
          {
            throw new CodedException("RealDbDataAccess", "All columns can not be found in source.");
          }
        }
      }

      // Positional matching is used only when every supplied parameter lacks a name; a single
      // named parameter switches all matching to names.
      bool isEmpty = true;
      if (parameters != null)
      {
        foreach (QueryParameter x in parameters)
        {
          if (!StringHelper.IsNullOrEmpty(x.GetName()))
          {
            isEmpty = false;
            break;
          }
        }
      }

      bool hasReturn = false;

      // Parameter type 5, which MapParameterDirection maps to direction 3, marks a leading return
      // value.
      if (infos.Length > 0)
      {
        hasReturn = infos[0].GetParamType() == 5;
      }

      var buf = new QueryParameterCollection();
      for (int i = 0; i < infos.Length; i++)
      {
        var info = infos[i];
        Object val = null;

        // Only types 1 and 2, which MapParameterDirection turns into value-carrying directions,
        // take a caller value; others get null. A leading return value shifts positions by one, so
        // with metadata [return, @a, @b] and unnamed values [x, y], @a gets x and @b gets y.
        if (info.GetParamType() == 2 || info.GetParamType() == 1)
        {
          QueryParameter m = null;
          if (isEmpty)
          {
            int j = i;
            if (hasReturn)
            {
              j = i - 1;
            }

            int mi = parameters == null ? 0 : parameters.Size();
            m = (j >= 0 && j < mi) ? parameters.Get(j) : null;
          }
          else
          {
            m = FindQueryParameter(parameters, info.GetParameterName());
          }
          val = (m == null) ? null : m.GetOriginalValue();
        }
        var qp = new QueryParameter(info.GetParameterName(), val);
        qp.SetDirection(MapParameterDirection(info.GetParamType()));
        qp.SetDataType(info.GetDataType());
        buf.Add(qp);
      }

      // A caller's RETURN_VALUE parameter is appended after the rebuilt list when its direction is
      // 3 or 1; the return entry built from metadata stays at the front.
      if (hasReturn)
      {
        var qp = FindQueryParameter(parameters, "RETURN_VALUE");
        if (qp != null &&
          (qp.GetDirection() == 3 ||
            qp.GetDirection() == 1))
        {
          buf.Add(qp);
        }
      }

      return buf;
    }

    protected internal QueryParameter FindQueryParameter(QueryParameterCollection parameters, String name)
    {
      for (int i = 0; parameters != null && i < parameters.Size(); i++)
      {
        QueryParameter temp = parameters.Get(i);
        String tempName = temp.GetName();
        if (StringHelper.IsKeyMatch(tempName, name))
        {
          return temp;
        }
        else if (StringHelper.IsNullOrEmpty(tempName) == false && tempName.StartsWith("@"))
        {
          tempName = StringHelper.RemoveLeading(tempName, '@');
          if (StringHelper.IsKeyMatch(tempName, name))
          {
            return temp;
          }
        }
      }
      return null;
    }

    /// <summary>
    /// Creates the batch manager on first use, bound to this instance and the connection's logger.
    /// </summary>
    private IBatchOperationMgr GetBatchManager()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetBatchManager();
      }
      if (batchManager == null)
      {
        batchManager = new RealDbDataAccess.BatchOperationManager(this, dataConnection.GetLogger());
      }
      return batchManager;
    }

    /// <summary>
    /// Exceptions carry the provider name plus DataAccess as their code, so a provider named X
    /// gives XDataAccess.
    /// </summary>
    protected internal CodedException CreateDataAccessException(string message)
    {
      return new CodedException(GetProviderName() + "DataAccess", message);
    }

    /// <summary>
    /// Logs product name and version from the DataSourceInformation schema collection; any failure
    /// is logged at info level and does not stop the connection.
    /// </summary>
    protected internal void LogConnectionDetails()
    {
      if (dataConnection != null && dataConnection.GetLogger() != null)
      {
        try
        {
          var schemaTable = Connection.GetSchema("DataSourceInformation");

          this.LogMessage(InfoLogLevel,
                    "RealDB Connected. Driver Name: '{0}', Driver Version: '{1}'",
                    schemaTable.Rows[0]["DataSourceProductName"],
                    schemaTable.Rows[0]["DataSourceProductVersion"]);
        }
        catch (Exception ex)
        {
          this.LogWithModule(InfoLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()), ("Failed to retrieve the driver's DataSourceInformation: " + StringHelper.GetMessage(ex)));
        }
      }
    }

    /// <summary>
    /// Turns each type entry into a ten-value row in the order TypeName, DataType, MaxSize,
    /// CreateFormat, CreateParameters, LocalTypeName, IsSearchable, IsFixedPrecision, MaximumScale,
    /// MinimumScale, which has to line up with DataTypeResultSetBuilder.DataTypeColumns.
    /// </summary>
    private IResultSet BuildDataTypesResultSet(DataTypeList types)
    {
      DataTypeList arr = new DataTypeList();
      for (int i = 0; i < types.GetCount(); i++)
      {
        DataTypeInfo2 temp = (DataTypeInfo2)types.Get(i);
        DataTypeList re = new DataTypeList();
        re.Add(temp.TypeName);
        re.Add(temp.DataType);
        re.Add(temp.MaxSize);
        re.Add(temp.CreateFormat);
        re.Add(temp.CreateParameters);
        re.Add(temp.LocalTypeName);
        re.Add(temp.IsSearchable);
        re.Add(temp.IsFixedPrecision);
        re.Add(temp.MaximumScale);
        re.Add(temp.MinimumScale);
        arr.Add(re);
      }

      return DataTypeResultSetBuilder.BuildResultSet(DataTypeResultSetBuilder.DataTypeColumns, arr, ((ConnectionBase)dataConnection).GetLogSink());
    }

    /// <summary>
    /// Builds column metadata from a sys_tablecolumns row using that table's column names. DataType
    /// is read directly as a code, Length becomes precision with 2000 as default, and the key flag
    /// comes from IsKey or from membership in primaryKeys. Each name in extraColumns is appended to
    /// the extra properties followed by the row's value, after the fixed SystemDataType,
    /// isSearchable, RealDbExtendDataType and IsPseudoColumn pairs.
    /// </summary>
    protected internal virtual ColumnInfo CreateColumnInfoFromRow(TableRecord record, string catalog, string schema, string tableName, ItemCollection<string> primaryKeys, ItemCollection<String> extraColumns)
    {
      String cata = record.GetString("CatalogName", catalog);
      String schemaName = record.GetString("SchemaName", schema);
      String tn = record.GetString("TableName", tableName);
      String cn = record.GetString("ColumnName");

      int dt = record.GetInt("DataType", -99);
      int precision = record.GetInt("Length", 2000);

      String isSearchable = GetIsSearchable(record.GetInt("DataType", -99), "");

      IList<string> others = new List<string>();
      others.Add("SystemDataType");
      others.Add(record.GetString("DataTypeName"));
      others.Add("isSearchable");
      others.Add(isSearchable);
      others.Add("RealDbExtendDataType");
      others.Add(GetRealDbExtendDataType(record.GetString("DataTypeName"), dt) + "");
      others.Add("IsPseudoColumn");
      others.Add(record.GetString("IsPseudoColumn"));

      if (extraColumns != null && extraColumns.GetCount() > 0)
      {
        for (int i = 0; i < extraColumns.GetCount(); i++)
        {
          others.Add(extraColumns.ItemAt(i));
          others.Add(record.GetString(extraColumns.ItemAt(i)));
        }
      }

      return new ColumnInfo(record.GetInt("Ordinal"),
        cata,
        schemaName,
        tn,
        cn,
        dt,
        0,
        precision,
        record.GetInt("NumericPrecision"),
        record.GetInt("NumericScale"),
        record.GetBool("IsGeneratedColumn"),
        true,
        record.GetBool("IsHidden"),
        StringHelper.ToBoolean(record.GetString("IsNullable"), true),
        record.GetBool("IsReadOnly"),
        record.GetBool("IsKey") || (primaryKeys != null && primaryKeys.Contains(cn)),
        record.GetBool("IsAutoIncrement"),
        record.GetString("Description"), null,
        others);
    }

    /// <summary>
    /// Reads column metadata from the driver's sys_tablecolumns table with a parameterized filter
    /// built from whichever of catalog, schema and table are non-null; a null argument widens the
    /// search rather than matching null. Any failure is rethrown as a CodedException carrying the
    /// full message.
    /// </summary>
    protected internal ColumnInfo[] GetEvdeFenColumnInfos(String catalog, String schema, String tableName)
    {
      ItemCollection<ColumnInfo> values = new ItemCollection<ColumnInfo>();

      try
      {
        // build a GetColumns SELECT statement
        SqlTextBuilder metaInfoSQL = new SqlTextBuilder();
        QueryParameterCollection metaInfoParams = new QueryParameterCollection();

        // catalog is null, retrieve all columns in all catalogs
        if (catalog != null)
        {
          // The filter text is built first and the SELECT prefix inserted at position 0
          // afterwards; schema "s" and table "t" give " WHERE  SchemaName = @schema AND  TableName
          // = @table" before the prefix is added.
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          metaInfoSQL.AppendText(" CatalogName = @catalog");
          metaInfoParams.Add(new QueryParameter("catalog", catalog));
        }
        // schema name is null, retrieve all columns in all schemas in the current catalog
        if (schema != null)
        {
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          else
          {
            metaInfoSQL.AppendText(" AND ");
          }
          metaInfoSQL.AppendText(" SchemaName = @schema");
          metaInfoParams.Add(new QueryParameter("schema", schema));
        }
        // tableName is not null, retrieve a single table
        if (tableName != null)
        {
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          else
          {
            metaInfoSQL.AppendText(" AND ");
          }
          metaInfoSQL.AppendText(" TableName = @table");
          metaInfoParams.Add(new QueryParameter("table", tableName));
        }

        string keyname = "sys_tablecolumns";

        metaInfoSQL.Insert(0, "SELECT *, IsPseudoColumn FROM " + keyname);

        TableRecord meta = null;
        try
        {
          meta = ExecuteSimpleQuery(metaInfoSQL.ToString(), metaInfoParams);
          ItemCollection<string> primaryKeyAm = null;
          // Key names are looked up only when the RetrieveColumnNamesFlag bit is set and a table
          // name is given; otherwise keys come from the IsKey column alone.
          if ((this.GetRetrieveColumnsOptions() & RetrieveColumnNamesFlag) > 0)
          {
            if (!StringHelper.IsNullOrEmpty(tableName))
            {
              primaryKeyAm = GetPrimaryKeyList(catalog, schema, tableName);
            }
          }

          ItemCollection<string> sKLists = new ItemCollection<string>();
          ItemCollection<string> arrayList = meta.GetColumnNames();
          // Result columns not in EvdeFenColumnNames are carried as extra name/value pairs in
          // each ColumnInfo.
          for (int k = 0; k < arrayList.GetCount(); k++)
          {
            // Names are lowercased before matching, so extra column names reach ColumnInfo in
            // lowercase.
            bool temp = false;
            String n = StringHelper.ToLowerCase(arrayList.ItemAt(k));
            for (int z = 0; z < EvdeFenColumnNames.Length; z++)
            {
              if (StringHelper.IsKeyMatch(EvdeFenColumnNames[z], n))
              {
                temp = true;
                break;
              }
            }
            if (!temp)
            {
              sKLists.Add(n);
            }
          }
          while (meta.Read())
          {
            ColumnInfo temp = CreateColumnInfoFromRow(meta, catalog, schema, tableName, primaryKeyAm, sKLists);
            if (temp != null)
            {
              this.WriteLog(StringHelper.FormatString("ColumnInfo Catalog:{0}, Schema:{1}, Name:{2}, TypeName:{3}, TypeCode:{4}, Size:{5}, Precision:{6}, Scale:{7}, IsKey:{8}",
                new string[] {
                  temp.GetCatalogName(),
                  temp.GetSchemaName(),
                  temp.GetColumnName(),
                  temp.GetDataTypeName(), temp.GetDataType() + "",
                  temp.GetColumnSize() + "",
                  temp.GetPrecision() + "",
                  temp.GetScale() + "",
                  temp.GetIsKey() + ""
                }), WarningLogLevel);
              values.Add(temp);
            }
          }
        }
        finally
        {
          if (meta != null)
          {
            meta.Close();
          }
        }
      }
      catch (Exception ex)
      {
        throw new CodedException("RealDbDataAccess", ErrorFormatter.GetFullMessage(ex));
      }

      this.WriteLog("Success getEvdeFenColumnInfos. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(ColumnInfo));
    }

    /// <summary>
    /// Reads schemas from sys_schemas, aliasing the columns to TABLE_SCHEMA and TABLE_CATALOG so
    /// ReadSchemas and CreateSchemaInfo can use their usual column names.
    /// </summary>
    protected internal SchemaInfo[] GetEvdeFenSchemaInfos(String catalog)
    {
      try
      {
        SqlTextBuilder metaInfoSQL = new SqlTextBuilder();
        QueryParameterCollection metaInfoParams = new QueryParameterCollection();

        // catalog is null, retrieve all schemas in all catalogs
        if (catalog != null)
        {
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          metaInfoSQL.AppendText(" CatalogName = @catalog");
          metaInfoParams.Add(new QueryParameter("catalog", catalog));
        }
        metaInfoSQL.Insert(0, "SELECT SchemaName as TABLE_SCHEMA, CatalogName as TABLE_CATALOG FROM sys_schemas ");
        return ReadSchemas(ExecuteSimpleQuery(metaInfoSQL.ToString(), metaInfoParams), catalog);
      }
      catch (Exception ex)
      {
        throw new CodedException("RealDbDataAccess", ErrorFormatter.GetFullMessage(ex));
      }
    }

    /// <summary>
    /// Reads primary key columns from sys_primarykeys with the same optional catalog, schema and
    /// table filter as GetEvdeFenColumnInfos; rows are returned in the order the query yields them.
    /// </summary>
    protected internal PrimaryKeyInfo[] GetEvdeFenPrimaryKeyInfos(String catalog, String schema, String tableName)
    {
      ItemCollection<PrimaryKeyInfo> values = new ItemCollection<PrimaryKeyInfo>();

      try
      {
        SqlTextBuilder metaInfoSQL = new SqlTextBuilder();
        QueryParameterCollection metaInfoParams = new QueryParameterCollection();

        // catalog is null, retrieve all keys in all catalogs
        if (catalog != null)
        {
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          metaInfoSQL.AppendText(" CatalogName = @catalog");
          metaInfoParams.Add(new QueryParameter("catalog", catalog));
        }
        // schema name is null, retrieve all keys in all schemas in the current catalog
        if (schema != null)
        {
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          else
          {
            metaInfoSQL.AppendText(" AND ");
          }
          metaInfoSQL.AppendText(" SchemaName = @schema");
          metaInfoParams.Add(new QueryParameter("schema", schema));
        }
        // tableName is not null, retrieve a single table
        if (tableName != null)
        {
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          else
          {
            metaInfoSQL.AppendText(" AND ");
          }
          metaInfoSQL.AppendText(" TableName = @table");
          metaInfoParams.Add(new QueryParameter("table", tableName));
        }

        String keyname = "sys_primarykeys";

        metaInfoSQL.Insert(0, "SELECT CatalogName, SchemaName, TableName, ColumnName, KeySeq, KeyName FROM " + keyname);

        TableRecord meta = null;
        try
        {
          meta = ExecuteSimpleQuery(metaInfoSQL.ToString(), metaInfoParams);

          while (meta.Read())
          {
            PrimaryKeyInfo temp = new PrimaryKeyInfo(meta.GetShort("KeySeq"),
              meta.GetString("KeyName"), meta.GetString("CatalogName"),
              meta.GetString("SchemaName"), meta.GetString("TableName"), meta.GetString("ColumnName"), null);
            values.Add(temp);
          }
        }
        finally
        {
          if (meta != null)
          {
            meta.Close();
          }
        }
      }
      catch (Exception ex)
      {
        throw new CodedException("RealDbDataAccess", ErrorFormatter.GetFullMessage(ex));
      }

      this.WriteLog("Success getEvdeFenPrimaryKeyInfos. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(PrimaryKeyInfo));
    }

    /// <summary>
    /// Reads foreign keys from sys_foreignkeys. keyType 1 filters on the table's own catalog,
    /// schema and table and keeps import rows; any other value filters on the Referenced* columns
    /// and keeps export rows. Referenced columns fill the primary-key side of each entry and the
    /// row's own columns the foreign-key side.
    /// </summary>
    protected internal ForeignKeyInfo[] GetEvdeFenForeignKeyInfos(string catalog, string schema, string tableName, int keyType)
    {
      ItemCollection<ForeignKeyInfo> values = new ItemCollection<ForeignKeyInfo>();

      try
      {
        SqlTextBuilder metaInfoSQL = new SqlTextBuilder();
        QueryParameterCollection metaInfoParams = new QueryParameterCollection();

        if (keyType == 1)
        {
          // import keys
          if (catalog != null)
          {
            if (metaInfoSQL.GetLength() == 0)
            {
              metaInfoSQL.AppendText(" WHERE ");
            }
            metaInfoSQL.AppendText(" CatalogName = @catalog");
            metaInfoParams.Add(new QueryParameter("catalog", catalog));
          }
          if (schema != null)
          {
            if (metaInfoSQL.GetLength() == 0)
            {
              metaInfoSQL.AppendText(" WHERE ");
            }
            else
            {
              metaInfoSQL.AppendText(" AND ");
            }
            metaInfoSQL.AppendText(" SchemaName = @schema");
            metaInfoParams.Add(new QueryParameter("schema", schema));
          }
          if (tableName != null)
          {
            if (metaInfoSQL.GetLength() == 0)
            {
              metaInfoSQL.AppendText(" WHERE ");
            }
            else
            {
              metaInfoSQL.AppendText(" AND ");
            }
            metaInfoSQL.AppendText(" TableName = @table");
            metaInfoParams.Add(new QueryParameter("table", tableName));
          }
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          else
          {
            metaInfoSQL.AppendText(" AND ");
          }
          // The key type is appended as a literal, so the clause always ends with the
          // ForeignKeyType test and a WHERE exists even without other filters.
          metaInfoSQL.AppendText(" ForeignKeyType = '").AppendText("FOREIGNKEY_TYPE_IMPORT").AppendText("'");
        }
        else
        {
          // export keys
          if (catalog != null)
          {
            if (metaInfoSQL.GetLength() == 0)
            {
              metaInfoSQL.AppendText(" WHERE ");
            }
            metaInfoSQL.AppendText(" ReferencedCatalogName = @catalog");
            metaInfoParams.Add(new QueryParameter("catalog", catalog));
          }
          if (schema != null)
          {
            if (metaInfoSQL.GetLength() == 0)
            {
              metaInfoSQL.AppendText(" WHERE ");
            }
            else
            {
              metaInfoSQL.AppendText(" AND ");
            }
            metaInfoSQL.AppendText(" ReferencedSchemaName = @schema");
            metaInfoParams.Add(new QueryParameter("schema", schema));
          }
          if (tableName != null)
          {
            if (metaInfoSQL.GetLength() == 0)
            {
              metaInfoSQL.AppendText(" WHERE ");
            }
            else
            {
              metaInfoSQL.AppendText(" AND ");
            }
            metaInfoSQL.AppendText(" ReferencedTableName = @table");
            metaInfoParams.Add(new QueryParameter("table", tableName));
          }
          if (metaInfoSQL.GetLength() == 0)
          {
            metaInfoSQL.AppendText(" WHERE ");
          }
          else
          {
            metaInfoSQL.AppendText(" AND ");
          }
          metaInfoSQL.AppendText(" ForeignKeyType = '").AppendText("FOREIGNKEY_TYPE_EXPORT").AppendText("'");
        }

        metaInfoSQL.Insert(0, "SELECT CatalogName, SchemaName, TableName, ColumnName, PrimaryKeyName, ForeignKeyName, ReferencedCatalogName, ReferencedSchemaName, ReferencedTableName, ReferencedColumnName, KeySeq, ForeignKeyType FROM sys_foreignkeys");

        TableRecord meta = null;
        try
        {
          meta = ExecuteSimpleQuery(metaInfoSQL.ToString(), metaInfoParams);

          while (meta.Read())
          {
            ForeignKeyInfo temp = new ForeignKeyInfo(meta.GetShort("KeySeq"),
              meta.GetString("ReferencedCatalogName"), meta.GetString("ReferencedSchemaName"), meta.GetString("ReferencedTableName"), meta.GetString("ReferencedColumnName"),
              meta.GetString("CatalogName"), meta.GetString("SchemaName"), meta.GetString("TableName"), meta.GetString("ColumnName"),
              meta.GetString("PrimaryKeyName"), meta.GetString("ForeignKeyName"),
              7,
              null);
            values.Add(temp);
          }
        }
        finally
        {
          if (meta != null)
          {
            meta.Close();
          }
        }
      }
      catch (Exception ex)
      {
        throw new CodedException("RealDbDataAccess", ErrorFormatter.GetFullMessage(ex));
      }

      this.WriteLog("Success getEvdeFenForeignKeyInfos. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(ForeignKeyInfo));
    }

    protected internal PrimaryKeyInfo[] GetSqlitePrimaryKeyInfos(String tableName)
    {
      ItemCollection<PrimaryKeyInfo> values = new ItemCollection<PrimaryKeyInfo>();

      try
      {
        SqlTextBuilder metaInfoSQL = new SqlTextBuilder();

        metaInfoSQL.AppendText("pragma table_info('");
        metaInfoSQL.AppendText(EscapeSqlString(tableName));
        metaInfoSQL.AppendText("')");

        TableRecord meta = null;
        try
        {
          meta = ExecuteSimpleQuery(metaInfoSQL.ToString(), new QueryParameterCollection());

          while (meta.Read())
          {
            Int16 pk = meta.GetShort("pk");
            if (pk <= 0)
            {
              continue;
            }
            PrimaryKeyInfo temp = new PrimaryKeyInfo(pk,
              null, GetCatalogName2(meta), GetSchemaName2(meta), tableName, meta.GetString("name"), null);
            values.Add(temp);
          }
        }
        finally
        {
          if (meta != null)
          {
            meta.Close();
          }
        }
      }
      catch (Exception ex)
      {
        throw new CodedException("RealDbDataAccess", ErrorFormatter.GetFullMessage(ex));
      }

      this.WriteLog("Success getSqlitePrimaryKeyInfos. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(PrimaryKeyInfo));
    }

    protected internal ForeignKeyInfo[] GetSqliteForeignKeyInfos(string tableName, int keyType)
    {
      ItemCollection<ForeignKeyInfo> values = null;

      if (keyType == 1)
      {
        values = GetSqliteCrossReference(null, tableName);
      }
      else
      {
        values = new ItemCollection<ForeignKeyInfo>();
        TableInfo[] tables = GetTables(null, null, null, new string[] { "TABLE", "VIEW" });
        if (tables != null)
          for (int i = 0; i < tables.Length; i++)
          {
            var table = tables[i];
            values.AddAll(GetSqliteCrossReference(tableName, table.GetTableName()));
          }
      }

      this.WriteLog("Success getSqliteForeignKeyInfos. Count:" + values.GetCount(), InfoLogLevel);
      return values.ToArrayOf(typeof(ForeignKeyInfo));
    }

    protected internal virtual int GetRealDbExtendDataType(string typeName, int dataType)
    {
      return dataType;
    }

    private ItemCollection<ForeignKeyInfo> GetSqliteCrossReference(String primaryTable, String foreignTable)
    {
      ItemCollection<ForeignKeyInfo> values = new ItemCollection<ForeignKeyInfo>();
      try
      {
        SqlTextBuilder metaInfoSQL = new SqlTextBuilder();

        metaInfoSQL.AppendText("pragma foreign_key_list('");
        metaInfoSQL.AppendText(EscapeSqlString(foreignTable));
        metaInfoSQL.AppendText("')");

        TableRecord meta = null;
        try
        {
          meta = ExecuteSimpleQuery(metaInfoSQL.ToString(), new QueryParameterCollection());

          while (meta.Read())
          {
            String ptn = meta.GetString("table");
            if (primaryTable != null && !StringHelper.IsKeyMatch(ptn, primaryTable))
            {
              continue;
            }
            ForeignKeyInfo temp = new ForeignKeyInfo((short)(meta.GetShort("seq") + 1),
              GetCatalogName2(meta), GetSchemaName2(meta), meta.GetString("table"), meta.GetString("to"),
              GetCatalogName2(meta), GetSchemaName2(meta), foreignTable, meta.GetString("from"),
              null, null,
              5,
              null);
            values.Add(temp);
          }
        }
        finally
        {
          if (meta != null)
          {
            meta.Close();
          }
        }
      }
      catch (Exception ex)
      {
        if (!StringHelper.Contains(StringHelper.GetMessage(ex), "query does not return results", true))
          throw new CodedException("RealDbDataAccess", ErrorFormatter.GetFullMessage(ex));
      }

      this.WriteLog("Success getCrossReference. Count:" + values.GetCount(), InfoLogLevel);
      return values;
    }

    /// <summary>
    /// Returns a three-element array of type name and up to two DDL arguments, with empty strings
    /// for missing ones. Numeric types emit precision, plus scale when CreateParameters mentions
    /// both; date and time types emit both values when either word appears; other types emit a
    /// length only when CreateParameters mentions length or max length.
    /// </summary>
    public static String[] BuildTypeArguments(DataTypeInfo2 type, int size, int precision, int scale)
    {
      string[] arr = null;

      bool isNumeric = IsNumericType(type.DataType);
      bool isDateTime = IsDateTimeType(type.DataType);

      if (isNumeric == true)
      {
        bool r1 = false, r2 = false;

        if (StringHelper.IsNullOrEmpty(type.CreateParameters) == false)
        {
          if (type.CreateParameters.Contains("precision"))
          {
            r1 = true;
            if (type.CreateParameters.Contains("scale"))
            {
              r2 = true;
            }
          }
        }

        int _max = type.MaxSize;
        int _maxs = StringHelper.ToInt32(type.MaximumScale, -1);
        // Fixed-precision numeric types always use their maximum size and maximum scale. Otherwise
        // precision below 1 becomes the maximum, precision above it is capped with scale reset to
        // a third of the cap, and scale is then clamped to 0 through the maximum scale and to the
        // precision. For default DECIMAL, 50 and 4 give 38 and 12, while 10 and 2 stay 10 and 2.
        if (type.IsFixedPrecision == true)
        {
          precision = _max;
          scale = _maxs;
        }
        else
        {
          if (precision < 1)
          {
            precision = _max;
          }
          else if (precision > _max)
          {
            precision = _max;
            scale = precision / 3;
          }

          if (scale < 0)
          {
            scale = 0;
          }
          if (scale > _maxs)
          {
            scale = _maxs;
          }

          if (scale > precision)
          {
            scale = precision;
          }
        }

        if (r1 && r2)
        {
          arr = new string[] { "" + precision, "" + scale };
        }
        else if (r1)
        {
          arr = new string[] { "" + precision };
        }
      }
      else if (isDateTime == true)
      {
        bool r1 = false, r2 = false;

        if (StringHelper.IsNullOrEmpty(type.CreateParameters) == false)
        {
          if (type.CreateParameters.Contains("precision"))
          {
            r1 = true;
          }
          else if (type.CreateParameters.Contains("scale"))
          {
            r2 = true;
          }
        }

        int _max = type.MaxSize;
        if (type.IsFixedPrecision == true)
        {
          precision = _max;
          scale = _max;
        }
        else
        {
          if (precision < 0 || precision > _max)
          {
            precision = _max;
          }
          if (scale < 0 || scale > _max)
          {
            scale = _max;
          }
        }

        if (r1 || r2)
        {
          arr = new string[] { "" + precision, "" + scale };
        }
      }
      else
      {
        bool r1 = false, r2 = false;

        if (StringHelper.IsNullOrEmpty(type.CreateParameters) == false)
        {
          if (type.CreateParameters.Contains("max length"))
          {
            r2 = true;
          }
          else if (type.CreateParameters.Contains("length"))
          {
            r1 = true;
          }
        }

        // Searchable string types emit "max" for a max length parameter or their MaxSize for a
        // length one, ignoring the requested size; non-searchable types with a length parameter
        // use the requested size when it lies between 1 and MaxSize, otherwise MaxSize. Default
        // BINARY with size 100 gives BINARY, 100 and an empty string; with size 0 it gives
        // 2147483647.
        if (type.IsSearchable == true)
        {
          if (r2)
          {
            arr = new string[] { "max" };
          }
          else if (r1)
          {
            arr = new string[] { "" + type.MaxSize };
          }
        }
        else
        {
          if (r1)
          {
            if (size < 1 || size > type.MaxSize)
            {
              arr = new string[] { "" + type.MaxSize };
            }
            else
            {
              arr = new string[] { "" + size };
            }
          }
        }
      }

      if (arr == null || arr.Length == 0)
      {
        return new string[] { type.TypeName, "", "" };
      }
      else if (arr.Length == 1)
      {
        return new string[] { type.TypeName, arr[0], "" };
      }
      else
      {
        return new string[] { type.TypeName, arr[0], arr[1] };
      }
    }

    /// <summary>
    /// Maps a native type name back to a code, mirroring GetNativeTypeName including unsigned and
    /// extended names; any other name gives 16, the VARCHAR code.
    /// </summary>
    protected internal static int GetTypeCodeFromName(string typeName)
    {
      if (StringHelper.IsKeyMatch(typeName, "BINARY"))
      {
        return 1;
      }
      else if (StringHelper.IsKeyMatch(typeName, "VARBINARY"))
      {
        return 1;
      }
      else if (StringHelper.IsKeyMatch(typeName, "BIT"))
      {
        return 3;
      }
      else if (StringHelper.IsKeyMatch(typeName, "DATE"))
      {
        return 5;
      }
      else if (StringHelper.IsKeyMatch(typeName, "TIMESTAMP"))
      {
        return 6;
      }
      else if (StringHelper.IsKeyMatch(typeName, "TIME"))
      {
        return 17;
      }
      else if (StringHelper.IsKeyMatch(typeName, "DECIMAL"))
      {
        return 7;
      }
      else if (StringHelper.IsKeyMatch(typeName, "DOUBLE"))
      {
        return 8;
      }
      else if (StringHelper.IsKeyMatch(typeName, "TINYINT"))
      {
        return 14;
      }
      else if (StringHelper.IsKeyMatch(typeName, "SMALLINT"))
      {
        return 10;
      }
      else if (StringHelper.IsKeyMatch(typeName, "INTEGER"))
      {
        return 11;
      }
      else if (StringHelper.IsKeyMatch(typeName, "BIGINT"))
      {
        return 12;
      }
      else if (StringHelper.IsKeyMatch(typeName, "FLOAT"))
      {
        return 15;
      }
      else if (StringHelper.IsKeyMatch(typeName, "UUID"))
      {
        return 9;
      }
      else if (StringHelper.IsKeyMatch(typeName, "VARCHAR"))
      {
        return 16;
      }
      else if (StringHelper.IsKeyMatch(typeName, "JSON"))
      {
        return 65538;
      }
      else if (StringHelper.IsKeyMatch(typeName, "XML"))
      {
        return 65537;
      }
      else if (StringHelper.IsKeyMatch(typeName, "VARIANT"))
      {
        return 65536;
      }
      else if (StringHelper.IsKeyMatch(typeName, "UNSIGNED TINYINT"))
      {
        return 1014;
      }
      else if (StringHelper.IsKeyMatch(typeName, "UNSIGNED SMALLINT"))
      {
        return 1010;
      }
      else if (StringHelper.IsKeyMatch(typeName, "UNSIGNED INTEGER"))
      {
        return 1011;
      }
      else if (StringHelper.IsKeyMatch(typeName, "UNSIGNED BIGINT"))
      {
        return 1012;
      }
      else if (StringHelper.IsKeyMatch(typeName, "CHAR"))
      {
        return 23;
      }
      else
      {
        return 16;
      }
    }

    /// <summary>
    /// Switches an integer code between its signed and unsigned forms: 11 with isUnsigned true
    /// gives 1011, and 1011 with false gives 11; other codes pass unchanged.
    /// </summary>
    public static int GetUnsignedTypeCode(int typeCode, bool isUnsigned)
    {
      switch (typeCode)
      {
        case 14:
        case 1014:
          return (isUnsigned ? 1014 : 14);
        case 10:
        case 1010:
          return (isUnsigned ? 1010 : 10);
        case 11:
        case 1011:
          return (isUnsigned ? 1011 : 11);
        case 12:
        case 1012:
          return (isUnsigned ? 1012 : 12);
        default:
          return typeCode;
      }
    }

    public static bool IsUnsignedType(int typeCode)
    {
      return typeCode == 1014
      || typeCode == 1010
      || typeCode == 1011
      || typeCode == 1012;
    }

    /// <summary>
    /// Builds a source-to-target mapping for loads. Each source column found in the target by name,
    /// honoring IgnoreCase, keeps its own source index; unmatched columns get -1, as does the
    /// NullAwareKeyColumn when option 4 is set. A mapping where every entry is -1 is rejected with
    /// an exception.
    /// </summary>
    public virtual int[] MapColumnIndexes(ColumnInfo[] targetColumns, ColumnInfo[] sourceColumns, LoadOptions options)
    {
      int[] arr = new int[sourceColumns.Length];
      bool isNullAwareUpdate = options.HasOption(4);
      for (int i = 0; i < sourceColumns.Length; i++)
      {
        ColumnInfo col = sourceColumns[i];
        int iDest = SqlSchemaHelper.FindColumnIndex(targetColumns, col.GetColumnName(), options.IgnoreCase);
        if (iDest != -1)
        {
          bool found = true;
          if (isNullAwareUpdate && options.NullAwareKeyColumn != null
            && StringHelper.IsKeyMatch(options.NullAwareKeyColumn, col.GetColumnName()))
          {
            found = false;
          }
          if (found)
          {
            arr[i] = i;
          }
          else
          {
            arr[i] = -1;
          }
        }
        else
        {
          arr[i] = -1;
        }
      }
      for (int i = 0; i < arr.Length; i++)
      {
        if (arr[i] != -1)
        {
          return arr;
        }
      }
      throw new CodedException("createUpdateMapping", "All columns can not be found in source.");
    }

    /// <summary>
    /// These converters return the default for null and DBNull and otherwise use Convert, which
    /// throws for values it cannot convert.
    /// </summary>
    public static int ToInt32OrDefault(object value, int defaultValue)
    {
      return (value != null && value != DBNull.Value) ? Convert.ToInt32(value) : defaultValue;
    }

    public static short ToInt16OrDefault(object value, short defaultValue)
    {
      return (value != null && value != DBNull.Value) ? Convert.ToInt16(value) : defaultValue;
    }

    public static bool ToBooleanOrDefault(object value, bool defaultValue)
    {
      return (value != null && value != DBNull.Value) ? Convert.ToBoolean(value) : defaultValue;
    }

    public static string ToStringOrDefault(object value, string defaultValue)
    {
      return (value != null && value != DBNull.Value) ? Convert.ToString(value) : defaultValue;
    }

    /// <summary>
    /// Lowercase generic name for a type code, used in column extra properties; codes 16 and 23
    /// share "string" and unknown codes give an empty string.
    /// </summary>
    public static string GetTypeName(int typeCode)
    {
      switch (typeCode)
      {
        case (1):
          return "binary";
        case (3):
          return "boolean";
        case (5):
          return "date";
        case (6):
          return "datetime";
        case (7):
          return "decimal";
        case (8):
          return "double";
        case (14):
          return "tinyint";
        case (10):
          return "smallint";
        case (11):
          return "integer";
        case (12):
          return "bigint";
        case (15):
          return "float";
        case (16):
          return "string";
        case (23):
          return "string";
        case (17):
          return "time";
        case (13):
          return "object";
        case (9):
          return "UUID";

        default:
          return "";
      }
    }

    /// <summary>
    /// Uppercase native name for a code, the inverse of GetTypeCodeFromName; unknown codes fall
    /// back to VARCHAR.
    /// </summary>
    public static string GetNativeTypeName(int typeCode)
    {
      if (typeCode == 1)
      {
        return "BINARY";
      }
      else if (typeCode == 3)
      {
        return "BIT";
      }
      else if (typeCode == 5)
      {
        return "DATE";
      }
      else if (typeCode == 6)
      {
        return "TIMESTAMP";
      }
      else if (typeCode == 17)
      {
        return "TIME";
      }
      else if (typeCode == 7)
      {
        return "DECIMAL";
      }
      else if (typeCode == 8)
      {
        return "DOUBLE";
      }
      else if (typeCode == 14)
      {
        return "TINYINT";
      }
      else if (typeCode == 10)
      {
        return "SMALLINT";
      }
      else if (typeCode == 11)
      {
        return "INTEGER";
      }
      else if (typeCode == 12)
      {
        return "BIGINT";
      }
      else if (typeCode == 15)
      {
        return "FLOAT";
      }
      else if (typeCode == 16)
      {
        return "VARCHAR";
      }
      else if (typeCode == 23)
      {
        return "CHAR";
      }
      else if (typeCode == 9)
      {
        return "UUID";
      }
      else if (typeCode == 1014)
      {
        return "UNSIGNED TINYINT";
      }
      else if (typeCode == 1010)
      {
        return "UNSIGNED SMALLINT";
      }
      else if (typeCode == 1011)
      {
        return "UNSIGNED INTEGER";
      }
      else if (typeCode == 1012)
      {
        return "UNSIGNED BIGINT";
      }
      else if (typeCode == 65538)
      {
        return "JSON";
      }
      else if (typeCode == 65537)
      {
        return "XML";
      }
      else if (typeCode == 65536)
      {
        return "VARIANT";
      }
      else
      {
        return "VARCHAR";
      }
    }

    /// <summary>
    /// A DateValue whose GetKind is 2 becomes a TimeSpan of its ticks; any other becomes a
    /// DateTime, shifted to universal time first when toUniversal is true.
    /// </summary>
    protected internal object ConvertTimeSpan(DateValue value, bool toUniversal)
    {
      object bn;
      if (value.GetKind() == 2)
      {
        bn = new TimeSpan(value.GetTicks());
      }
      else if (toUniversal)
      {
        bn = value.ToUniversal().ToDateTime();
      }
      else
      {
        bn = value.ToDateTime();
      }
      return bn;
    }

    /// <summary>
    /// Converts the time value to TimeSpan
    /// </summary>
    protected internal static TimeSpan CreateTimeSpan(DateValue value)
    {
      // Keeps only hour, minute, second and millisecond, with zero days.
      return new TimeSpan(0, value.GetHour(), value.GetMinute(), value.GetSecond(), value.GetMillisecond());
    }

    /// <summary>
    /// With asUtc, a DateTime is relabelled as Utc using the same ticks rather than converted, so
    /// 10:00 stays 10:00 with Utc kind; other values are returned as read.
    /// </summary>
    protected internal object ReadValue(IDataReader reader, int ordinal, Boolean asUtc)
    {
      Object rt;
      if (asUtc)
      {
        object o = reader.GetValue(ordinal);
        if (o is DateTime)
        {
          rt = new DateTime(((DateTime)o).Ticks, DateTimeKind.Utc);
        }
        else
        {
          rt = o;
        }
      }
      else
      {
        rt = reader.GetValue(ordinal);
      }

      return rt;
    }

    /// <summary>
    /// Resolves the table for one select column through the alias of that column's table, passing a
    /// null alias when the column has none; an index beyond the column list gives null.
    /// </summary>
    protected internal static SqlTable GetResolvedTable(SqlStatement statement, int columnIndex)
    {
      if (statement != null && columnIndex < statement.GetColumns().Size())
      {
        SqlColumn sqlColumn = statement.GetColumns().Get(columnIndex);
        return statement.GetResolvedTable(sqlColumn.GetTable() == null ? null : sqlColumn.GetTable().GetAlias());
      }
      else
      {
        return null;
      }
    }

    /// <summary>
    /// Returns the first capability failure for a transfer, or null when it can proceed. Option 2
    /// checks what the mode needs, option 4 checks delete support, and backup modes add their own
    /// checks. The bit values are those read by SupportsDdlCapability and SupportsDmlCapability, so
    /// DDL 5 means CREATE and DROP and DML 16 means MERGE.
    /// </summary>
    protected internal Exception ValidateTransferMode(int mode, LoadOptions options)
    {
      if (options.HasOption(2))
      {
        switch (mode)
        {
          case 2:
            if (!SupportsDmlCapability(8))
            {
              return new Exception("The 'UPSERT' transfer mode cannot proceed as it requires upsert capabilities.");
            }
            break;
          case 3:
            if (!SupportsDmlCapability(1))
            {
              return new Exception("The 'INSERT' transfer mode cannot proceed as it requires insert capabilities.");
            }
            break;
          case 4:
            if (!(SupportsDdlCapability(7) && SupportsDmlCapability(1)))
            {
              return new Exception("The 'TEMP TABLE INSERT' transfer mode cannot proceed as it requires create, drop, rename and insert capabilities.");
            }
            break;
          case 1:
          default:
            if (!(SupportsDdlCapability(5) && SupportsDmlCapability(16)))
            {
              return new Exception("The 'TEMP TABLE MERGE' transfer mode cannot proceed as it requires create, drop and merge capabilities.");
            }
            break;
        }
      }

      if (options.HasOption(4))
      {
        if (!SupportsDmlCapability(4))
        {
          return new Exception("The 'GET DELETE' transfer mode cannot proceed as it requires delete capabilities.");
        }
      }

      if (options.BackupMode != 0)
      {
        if (options.HasOption(1) && options.HasBackupMode(1))
        {
          if (!SupportsDdlCapability(6))
          {
            return new Exception("The 'RENAME BACKUP MANAGER' cannot proceed as it requires drop table and rename table capabilities.");
          }
        }
        if (options.HasOption(2) && options.HasBackupOption(1))
        {
          if (!(SupportsDdlCapability(5) && SupportsDmlCapability(1)))
          {
            return new Exception("The 'ROWS BACKUP MANAGER' cannot proceed as it requires create table, drop table and insert-select capabilities.");
          }
        }
      }

      return null;
    }

    /// <summary>
    /// Doubles each single quote so the value can sit inside a single-quoted SQL literal: it's
    /// becomes it''s.
    /// </summary>
    protected internal string EscapeSqlString(String value)
    {
      int dt = value.Length;
      SqlTextBuilder buffer = new SqlTextBuilder(dt);
      for (int i = 0; i < dt; i++)
      {
        var c = value[i];
        if (c == '\'')
        {
          buffer.AppendText('\'');
        }
        buffer.AppendText(c);
      }
      return buffer.ToString();
    }

    /// <summary>
    /// Maps a metadata parameter type to the direction codes AddParameter reads: 1 to 0, 2 to 2, 4
    /// to 1, 5 to 3, and anything else to 0.
    /// </summary>
    protected internal static int MapParameterDirection(int paramType)
    {
      if (paramType == 1)
      {
        return 0;
      }
      else if (paramType == 2)
      {
        return 2;
      }
      else if (paramType == 4)
      {
        return 1;
      }
      else if (paramType == 5)
      {
        return 3;
      }
      else
      {
        return 0;
      }
    }

    /// <summary>
    /// Integer, floating, decimal and unsigned codes count as numeric; BuildTypeArguments and
    /// FindDataType use this to pick precision handling.
    /// </summary>
    protected internal static bool IsNumericType(int typeCode)
    {
      return typeCode == 11
      || typeCode == 12
      || typeCode == 10
      || typeCode == 15
      || typeCode == 8
      || typeCode == 7
      || typeCode == 14
      || typeCode == 1014
      || typeCode == 1010
      || typeCode == 1011
      || typeCode == 1012;
    }

    public static bool IsDateTimeType(int typeCode)
    {
      return typeCode == 17
      || typeCode == 5
      || typeCode == 6;
    }

    /// <summary>
    /// Finds the routine named by the query and returns its parameter metadata. No parameters gives
    /// null; with validation turned off, or when no routine name is found, an array of nulls as
    /// long as the parameter list is returned, so binding proceeds without metadata. The name comes
    /// from the original text for command type 4, otherwise from an EXEC or a call statement.
    /// </summary>
    private SpParameterInfo[] GetStoredProcedureParameters(SQLQuery query, QueryParameterCollection parameters)
    {
      if (parameters == null || parameters.Size() == 0)
      {
        return null;
      }
      if (!StringHelper.ToBoolean(this.GetConnectionProperty("validatestoredprocedureparameters"), true))
      {
        return new SpParameterInfo[parameters.Size()];
      }

      String catalog = null;
      String schema = null;
      String name = null;

      var stmt = query.GetQuery();

      if (query.GetCommandType() == 4)
      {
        var statement = SqlTableParser.Parse(new SqlTokenizer(stmt.GetOriginal()));
        catalog = statement.GetCatalog();
        schema = statement.GetSchema();
        name = statement.GetName();
      }
      else if (query.GetQuery().GetExec() != null)
      {
        SqlTable st = stmt.GetExec().GetTable();
        catalog = st.GetCatalog();
        schema = st.GetSchema();
        name = st.GetName();
      }
      else if (stmt.GetCallable() != null)
      {
        SqlTable st = stmt.GetCallable().GetTable();
        catalog = st.GetCatalog();
        schema = st.GetSchema();
        name = st.GetName();
      }

      if (name != null)
      {
        return this.GetProcedureParameters(catalog, schema, name);
      }
      return new SpParameterInfo[parameters.Size()];
    }

    /// <summary>
    /// Returns a new list with the same entries in order; decimal entries missing either fixed
    /// scale get both fixed scales from MaximumScale and MinimumScale.
    /// </summary>
    private DataTypeList ApplyDecimalDefaults(DataTypeList types)
    {
      DataTypeList bn = new DataTypeList();
      for (int i = 0; i < types.GetCount(); i++)
      {
        DataTypeInfo2 info = (DataTypeInfo2)types.Get(i);

        if (info.DataType == 7)
        {
          if (info.FixedMaximumScale == null || info.FixedMinimumScale == null)
          {
            info.FixedMaximumScale = info.MaximumScale;
            info.FixedMinimumScale = info.MinimumScale;
          }
        }
        bn.Add(info);
      }
      return bn;
    }

    /// <summary>
    /// Builds a replacement property source from a DataConnection. All of its properties, under
    /// lowercased names, go to BuildConnectionString; the new bag then holds that string plus a few
    /// renamed settings, so cachecommandtimeout becomes commandtimeout and convertdatetimetogmt
    /// becomes storegmtdatetime. A setting whose value is null is left out.
    /// </summary>
    private IDataConnection CreateCacheDataConnection(DataConnection connection)
    {
      KeyedMap<String, string> mp = new KeyedMap<string, string>();
      ItemCollection<string> names = connection.ListConnectionPropertyNames();
      foreach (string x in names)
      {
        var v = connection.GetConnectionProperty(x);
        mp.Set(StringHelper.ToLowerKey(x), v);
      }

      var s1 = BuildConnectionString(mp);
      var val2 = new PropertyBag();

      SetOrRemoveProperty(val2, "storegmtdatetime", connection.GetConnectionProperty("convertdatetimetogmt"));
      SetOrRemoveProperty(val2, "datetimestringformat", connection.GetConnectionProperty("DateTimeStringFormat"));
      SetOrRemoveProperty(val2, "booleanasbit", connection.GetConnectionProperty("BooleanAsBit"));
      SetOrRemoveProperty(val2, "querypassthrough", connection.GetConnectionProperty("QueryPassthrough"));
      SetOrRemoveProperty(val2, "ignoretypeerrors", connection.GetConnectionProperty("ignoretypeerrors"));
      SetOrRemoveProperty(val2, "connectionstring", s1);
      SetOrRemoveProperty(val2, "commandtimeout", connection.GetConnectionProperty("cachecommandtimeout"));

      return new ConnectionAdapter2(val2, dataConnection);
    }

    /// <summary>
    /// Stores under the lowercased name, or removes the entry when the value is null, so a null
    /// never sits in the bag.
    /// </summary>
    private static void SetOrRemoveProperty(PropertyBag properties, String name, String value)
    {
      var ae = name.ToLower();
      if (value == null)
      {
        if (properties.ContainsKey(ae))
        {
          properties.Remove(ae);
        }
      }
      else
      {
        properties.Put(ae, value);
      }
    }

    /// <summary>
    /// Shortens a name to maxLength by keeping its start and appending an underscore and four hex
    /// digits of its hash modulo 65535. A 40-character name with limit 30 keeps 25 characters plus
    /// the five-character suffix. Names within the limit, or a limit of zero or less, are returned
    /// unchanged.
    /// </summary>
    protected internal static string TruncateName(string name, int maxLength)
    {
      String bn = name;
      if (maxLength > 0 && bn.Length > maxLength)
      {
        var newvalue = "_" + (((uint)bn.GetHashCode()) % ushort.MaxValue).ToString("X4");
        bn = StringSlicer.Slice(bn, 0, maxLength - newvalue.Length);
        bn += newvalue;
      }
      return bn;
    }

    /// <summary>
    /// Applies MaxIdentifierLength to a table name through TruncateName, rebuilding the table with
    /// its alias, joins, query, table-valued function, cross apply and pivot unchanged; a table
    /// within the limit is returned as the same object.
    /// </summary>
    public virtual SqlTable LimitTableName(SqlTable table, bool isTemporary)
    {
      String n = table.GetName();
      if (MaxIdentifierLength > 0 && n.Length > MaxIdentifierLength)
      {
        n = TruncateName(n, MaxIdentifierLength);
        if (table.HasAlias())
        {
          return SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), n).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
        }
        else
        {
          return SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), n).SetAlias(null).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
        }
      }
      else
      {
        return table;
      }
    }

    /// <summary>
    /// Same as LimitTableName with an explicit limit; with a zero or negative limit TruncateName
    /// leaves the name as it is.
    /// </summary>
    public static SqlTable LimitTableNameTo(SqlTable table, int maxLength)
    {
      String bn = table.GetName();
      if (bn.Length > maxLength)
      {
        bn = TruncateName(bn, maxLength);
        if (table.HasAlias())
        {
          return SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), bn).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
        }
        else
        {
          return SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), bn).SetAlias(null).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
        }
      }
      else
      {
        return table;
      }
    }

    public virtual void MergeTable(SqlTable source, SqlTable target, LoadOptions options)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.MergeTable(source, target, options);
        return;
      }
      throw new UnsupportedOperationException(ErrorMessages.FormatMessage("The merge operation is not supported in {0} data base.", new object[] { GetProviderName() }));
    }

    public virtual void ApplyMerge(SqlTable source, SqlTable target, ColumnInfo[] sourceColumns, ColumnInfo[] targetColumns, LoadOptions options)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.ApplyMerge(source, target, sourceColumns, targetColumns, options);
        return;
      }
      throw new UnsupportedOperationException(ErrorMessages.FormatMessage("The merge operation is not supported in {0} data base.", new object[] { GetProviderName() }));
    }

    /// <summary>
    /// Builds DROP TABLE with optional IF EXISTS and the dialect-quoted name, parses it with the
    /// dialect and runs it with the default timeout; a failure is rethrown with the table name and
    /// the original as inner exception.
    /// </summary>
    public virtual void DropTable(SqlTable table, bool ifExists)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.DropTable(table, ifExists);
        return;
      }

      string sql = "DROP TABLE " + (ifExists ? "IF EXISTS " : "") + BuildTableName(table);
      SqlDropStatement drop = new SqlDropStatement(new SqlTokenizer(sql), sqlDialect.GetDialect());
      SQLQuery query = new SQLQuery(new SqlParser(drop), 1);
      try
      {
        ExecuteWithDefaultTimeout(query, null, 0);
      }
      catch (Exception ex)
      {
        throw new Exception("Failed to drop table '" + BuildTableName(table) + "', error: " + StringHelper.GetMessage(ex), ex);
      }
    }

    public virtual string GetTemporaryKeyword(bool isGlobal)
    {
      return "TEMPORARY";
    }

    public virtual SqlTable CreateTempTable(SqlTable source, SqlTable target, bool copyData, LoadOptions options)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.CreateTempTable(source, target, copyData, options);
      }
      throw new UnsupportedOperationException(ErrorMessages.FormatMessage("The create temp table operation is not supported in {0} data base.", new object[] { GetProviderName() }));
    }

    public virtual DbCommand PrepareUpsertCommand(SqlTable table, ColumnInfo[] columns, int[] keyIndexes, out DataTable parameterTable)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.PrepareUpsertCommand(table, columns, keyIndexes, out parameterTable);
      }
      throw new UnsupportedOperationException(ErrorMessages.FormatMessage("'{0}' operation is not supported in '{1}' database.", new object[] { "Prepare Upsert Statement", GetProviderName() }));
    }

    public virtual void SetUpsertParameters(DataTable parameterTable, object[] values)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.SetUpsertParameters(parameterTable, values);
        return;
      }
      throw new UnsupportedOperationException(ErrorMessages.FormatMessage("'{0}' operation is not supported in '{1}' database.", new object[] { "Set Upsert Statement Parameters", GetProviderName() }));
    }

    /// <summary>
    /// Rebuilds SQL for the target database: the capability object may modify the parsed statement,
    /// a clone of the rebuild options with LIMIT and OFFSET enabled renders it, and the dialect
    /// converts the reparsed text to native SQL. Working on the clone leaves the shared
    /// rebuildOptions unchanged.
    /// </summary>
    public virtual string RebuildSql(SqlStatement statement)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.RebuildSql(statement);
      }

      SqlParser parser = new SqlParser(statement);
      if (queryModifier != null)
      {
        queryModifier.Modify(parser);
      }

      SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
      RebuildOptions ro = rebuildOptions.Clone();
      ro.SetUseLimit(true);
      ro.SetUseOffset(true);
      sqlBuilder.SetBuildOptions(ro);
      sqlBuilder.SetStatement(parser.GetStatement());
      String sql = sqlBuilder.Build();
      return sqlDialect.ToNativeSql(SqlParser.Parse(sql, sqlBuilder.GetDialectProcessor()));
    }

    /// <summary>
    /// Entries are prefixed with [RealDB:provider name] and sent to the Core module with the user
    /// connection id.
    /// </summary>
    public void WriteLog(String message, int level)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.WriteLog(message, level);
      }
      else
      {
        this.LogWithModule(level, LogModule.Core.WithConnId(GetUserConnectionId()), "[RealDB:" + GetProviderName() + "]" + message);
      }
    }

    public void LogMessage(int level, String message, params Object[] args)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.LogMessage(level, message, args);
      }
      else
      {
        this.LogWithModule(level, LogModule.Core.WithConnId(GetUserConnectionId()), "[RealDB:" + GetProviderName() + "]" + message, args);
      }
    }

    /// <summary>
    /// Final logging step; messages are dropped when there is no property source or it has no
    /// logger.
    /// </summary>
    public void LogWithModule(int level, ILogModule module, String message, params Object[] args)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.LogWithModule(level, module, message, args);
      }
      else
      {
        if (this.dataConnection != null && this.dataConnection.GetLogger() != null)
          this.dataConnection.GetLogger().Log(level, module, message, args);
      }
    }

    public virtual void LockTables(ItemCollection<SqlTable> tables, int lockMode)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.LockTables(tables, lockMode);
        return;
      }
      throw new UnsupportedOperationException("Locking tables is not supported.");
    }

    public virtual void UnlockTables()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        li.UnlockTables();
        return;
      }
      throw new UnsupportedOperationException("Unlocking tables is not supported.");
    }

    /// <summary>
    /// Column readers use this to mark key columns; the base returns an empty list, so only IsKey
    /// data marks keys unless a subclass overrides it.
    /// </summary>
    internal virtual ItemCollection<string> GetPrimaryKeyList(string catalog, string schema, string tableName)
    {
      return new ItemCollection<string>();
    }

    /// <summary>
    /// Runs SQL and returns a TableRecord over the open reader; the caller must close the record,
    /// as the metadata readers here do in finally blocks. The command gets the current transaction,
    /// by-name binding when available, the instance timeout and the parameters, and the target
    /// table goes to ValidateConnection so sys_ tables skip the closed-connection check.
    /// </summary>
    public TableRecord ExecuteSimpleQuery(string sql, QueryParameterCollection parameters)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.ExecuteSimpleQuery(sql, parameters);
      }

      SqlParser parser = SqlParser.Parse(sql);
      SqlTable table = null;
      if (parser.GetStatement() != null)
      {
        table = parser.GetStatement().GetTable();
      }
      this.ValidateConnection(table);

      DbCommand command = Connection.CreateCommand();
      command.CommandText = sql;
      if (transaction != null)
      {
        command.Transaction = transaction;
      }
      PropertyInfo bindByName = command.GetType().GetProperty("BindByName", BindingFlags.Instance | BindingFlags.Public);
      if (bindByName != null)
      {
        bindByName.SetValue(command, true, new object[0]);
      }
      SetCommandTimeout(command, CommandTimeout);
      if (parameters != null && parameters.Size() > 0)
      {
        for (int i = 0; i < parameters.Size(); i++)
        {
          this.AddQueryParameter(command, parameters.Get(i), i + 1);
        }
      }
      this.WriteLog("Invoking executeSimpleQuery. SQL: " + sql, InfoLogLevel);
      DbDataReader reader = command.ExecuteReader();
      return new TableRecord(reader);
    }

    // EXTERNAL METHODS
    public DbConnection GetDbConnection()
    {
      // Returns the inner instance's connection when forwarding, so ReadSchemaPropertiesFromDriver
      // and batch preparation reach the connection actually in use.
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetDbConnection();
      }
      return this.Connection;
    }

    public ConnectionTypeInfo GetSqlDialect()
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.GetSqlDialect();
      }
      return this.sqlDialect;
    }

    /// <summary>
    /// Checks DDL capability bits against the capability list: 1 needs CREATE, 2 ALTER, 4 DROP.
    /// Bits are cleared one at a time until one check fails, and any other bit makes the answer
    /// false. A null list allows everything. A request of 5 needs both CREATE and DROP.
    /// </summary>
    public bool SupportsDdlCapability(int capabilities)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.SupportsDdlCapability(capabilities);
      }

      var realDbOptions = GetRealDbOptions();
      if (realDbOptions.SqlCap == null)
      {
        return true;
      }

      bool temp = true;
      while (temp && capabilities > 0)
      {
        if ((capabilities & 1) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "CREATE") > -1;
          capabilities &= ~1;
        }
        else if ((capabilities & 2) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "ALTER") > -1;
          capabilities &= ~2;
        }
        else if ((capabilities & 4) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "DROP") > -1;
          capabilities &= ~4;
        }
        else
        {
          temp = false;
        }
      }
      return temp;
    }

    /// <summary>
    /// Same scheme for DML bits: 1 INSERT, 2 UPDATE, 4 DELETE, 8 BULKUPSERT, 16 MERGE. A request of
    /// 17 needs INSERT and MERGE, and 32 gives false whenever the list is non-null.
    /// </summary>
    public bool SupportsDmlCapability(int capabilities)
    {
      RealDbDataAccess li = GetInnerDataAccess();
      if (li != null)
      {
        return li.SupportsDmlCapability(capabilities);
      }
      var realDbOptions = GetRealDbOptions();
      if (realDbOptions.SqlCap == null)
      {
        return true;
      }
      bool temp = true;
      while (temp && capabilities > 0)
      {
        if ((capabilities & 1) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "INSERT") > -1;
          capabilities &= ~1;
        }
        else if ((capabilities & 2) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "UPDATE") > -1;
          capabilities &= ~2;
        }
        else if ((capabilities & 4) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "DELETE") > -1;
          capabilities &= ~4;
        }
        else if ((capabilities & 8) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "BULKUPSERT") > -1;
          capabilities &= ~8;
        }
        else if ((capabilities & 16) > 0)
        {
          temp = StringHelper.IndexOf(realDbOptions.SqlCap, "MERGE") > -1;
          capabilities &= ~16;
        }
        else
        {
          temp = false;
        }
      }
      return temp;
    }

    /// <summary>
    /// Subscribes a method to an event by reflection, building the delegate through non-public
    /// members of Delegate and MulticastDelegate looked up by name. It returns null without
    /// subscribing when the event, the handler or either member is missing on the running runtime.
    /// </summary>
    private EventHandlerBinding BindEventHandler(object target, string eventName, object handlerOwner, MethodInfo handler)
    {
      EventHandlerBinding rt = new EventHandlerBinding();
      rt.Event = target.GetType().GetEvent(eventName);

      if (rt.Event == null)
      {
        return null;
      }

      Type tp = rt.Event.EventHandlerType;

      if (handler == null)
      {
        return null;
      }

      Type cls = typeof(Delegate);
      MethodInfo mis = cls.GetMethod("CreateDelegateNoSecurityCheck",
        BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public, null, CallingConventions.Any, new[] { typeof(Type), typeof(object), typeof(RuntimeMethodHandle) }, null);

      if (mis == null)
      {
        return null;
      }

      rt.Handler = (MulticastDelegate)mis.Invoke(null, new object[] { tp, handlerOwner, handler.MethodHandle });
      Type cls2 = typeof(MulticastDelegate);
      MethodInfo mis2 = cls2.GetMethod("StoreDynamicMethod",
        BindingFlags.NonPublic | BindingFlags.Instance);

      if (mis2 == null)
      {
        return null;
      }

      mis2.Invoke(rt.Handler, new object[] { handler });

      rt.Event.AddEventHandler(target, rt.Handler);

      return rt;
    }

    /// <summary>
    /// Removes the handler recorded by BindEventHandler; a null binding, as left by a failed bind,
    /// does nothing.
    /// </summary>
    private void UnbindEventHandler(object target, EventHandlerBinding binding)
    {
      if (binding == null)
      {
        return;
      }

      binding.Event.RemoveEventHandler(target, binding.Handler);
    }

    // Column names of the driver's sys_tablecolumns table.
    public static string[] EvdeFenColumnNames = new string[]{
      "catalogname", "schemaname", "tablename", "columnname", "datatype", "length",
      "datatype",
      "IsPseudoColumn".ToLower(),
      "ordinal",
      "numericprecision",
      "numericscale",
      "isgeneratedcolumn",
      "ishidden",
      "isnullable",
      "isreadonly",
      "iskey",
      "isautoincrement",
      "description"
    };

    /// <summary>
    /// Pairs an event with the delegate added to it, so the same delegate can be removed later.
    /// </summary>
    public sealed class EventHandlerBinding
    {
      public EventInfo Event;
      public MulticastDelegate Handler;
    }

    /// <summary>
    /// Marker that CreateDataAdapter looks for on non-public instance methods to find the
    /// RowUpdated handler.
    /// </summary>
    public sealed class RowUpdatedHandlerAttribute : Attribute
    {
    }

    /// <summary>
    /// Holds five names set once by the constructor.
    /// </summary>
    public sealed class DriverNameSet
    {
      public string FirstName;
      public string SecondName;
      public string ThirdName;
      public string FourthName;
      public string FifthName;

      public DriverNameSet(string firstName, string secondName, string thirdName, string fourthName, string fifthName)
      {
        FirstName = firstName;
        SecondName = secondName;
        ThirdName = thirdName;
        FourthName = fourthName;
        FifthName = fifthName;
      }
    }

    #region Batch Operation Manager
    /// <summary>
    /// Batches executions of one parameterized statement as rows of a DataTable that a data adapter
    /// inserts in a single Update call. The first AddBatch fixes the SQL and the parameter names,
    /// and later calls must repeat both. ExecuteBatch reports per-row success, and ClearBatch
    /// discards everything so a different statement can be batched.
    /// </summary>
    internal sealed class BatchOperationManager : IBatchOperationMgr
    {
      private RealDbDataAccess owner;
      private ILogger logger;
      private int[] affectedRows;
      private int batchCount;
      private DataTable batchTable;
      private String queryText;
      private DbDataAdapter adapter;

      public BatchOperationManager(RealDbDataAccess dataAccess, ILogger log)
      {
        owner = dataAccess;
        logger = log;
      }

      public void AddBatch(IDataStatement statement, SqlParser parser)
      {
        AddBatch(statement, parser, null);
      }

      /// <summary>
      /// Adds one row of converted parameter values. On the first call the owner rebuilds the
      /// statement and the adapter and table are prepared; afterwards a different original SQL
      /// text, or a parameter name absent on the first call, throws. Values are converted with
      /// GetParameterValue using each parameter's own data type.
      /// </summary>
      public void AddBatch(IDataStatement statement, SqlParser parser, QueryParameterCollection parameters)
      {
        if (logger != null)
          logger.Log(InfoLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"), "Add batch. SQL: {0}", new object[] { parser.GetOriginal() });
        if (batchTable == null)
        {
          queryText = parser.GetOriginal();
          var q = this.owner.RebuildSql(parser.GetStatement());
          this.PrepareBatch(q, parameters);
        }
        else if (StringHelper.IsKeyMatch(queryText, parser.GetOriginal()) == false)
        {
          if (logger != null)
            logger.Log(ErrorLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"),
            "The query string is different in the batch. Current:{0}, Previous:{1}", new object[] { parser.GetOriginal(), queryText });
          throw new Exception(StringHelper.FormatString("The query string is different in the batch. Current:{0}, Previous:{1}", new string[] { parser.GetOriginal(), queryText }));
        }

        DataRow row = batchTable.NewRow();

        foreach (var x in parameters)
        {
          if (batchTable.Columns.Contains(x.GetName()) == false)
          {
            if (logger != null)
              logger.Log(ErrorLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"),
              "The parameter name \"{0}\" is different with previous parameters", new object[] { x.GetName() });
            throw new Exception(StringHelper.FormatString("The parameter name \"{0}\" is different with previous parameters", new string[] { x.GetName() }));
          }

          row[x.GetName()] = this.owner.GetParameterValue(x, x.GetDataType());
        }

        batchTable.Rows.Add(row);
        ++batchCount;
      }

      /// <summary>
      /// Disposes the adapter and table, ignoring dispose errors, and resets every field so the
      /// next AddBatch starts a new batch; the owner's updateErrors text is emptied only when an
      /// adapter existed.
      /// </summary>
      public void ClearBatch()
      {
        if (logger != null)
          logger.Log(InfoLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"), "Clearing the batch.", new object[0]);

        try
        {
          if (adapter != null)
          {
            if (owner.updateErrors != null && owner.updateErrors.GetLength() > 0)
            {
              owner.updateErrors.SetLength(0);
            }
            adapter.Dispose();
          }
        }
        catch (Exception)
        {
        }
        try
        {
          if (batchTable != null) batchTable.Dispose();
        }
        catch (Exception)
        {
        }
        batchTable = null;
        adapter = null;
        queryText = null;
        this.affectedRows = null;
        batchCount = 0;
      }

      /// <summary>
      /// Sends all rows through the adapter's InsertCommand; with ContinueUpdateOnError, failing
      /// rows are marked instead of stopping Update. The result holds one entry per row, 1 for rows
      /// without errors and 0 for rows with errors, and when Update reports zero affected or throws
      /// every entry stays 0. Errors collected by OnRowUpdated take precedence over an exception
      /// from Update in what is thrown.
      /// </summary>
      public int[] ExecuteBatch()
      {
        if (logger != null)
          logger.Log(InfoLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"), "Starting to executing batch.", new object[0]);

        int effected = 0;

        int[] arr = null;
        Exception ex = null;
        if (batchTable == null)
        {
          arr = new int[0];
        }
        else
        {
          arr = new int[batchTable.Rows.Count];

          try
          {
            effected = adapter.Update(batchTable);
          }
          catch (Exception e)
          {
            ex = e;
          }

          if (effected > 0)
          {
            for (int i = 0; i < batchTable.Rows.Count; i++)
            {
              DataRow temp = batchTable.Rows[i];
              if (temp.HasErrors)
              {
                arr[i] = 0;
              }
              else
              {
                arr[i] = 1;
              }
            }
          }
        }

        // Per-row results are stored before any throw, so GetBatchAffectedRows still answers after
        // a failed batch.
        this.affectedRows = arr;

        if (this.owner.updateErrors != null && this.owner.updateErrors.GetLength() > 0)
        {
          if (logger != null)
            logger.Log(ErrorLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"),
            "Executing batch is failed. Error: {0}", new object[] { owner.updateErrors.ToString() });
          throw new Exception(owner.updateErrors.ToString());
        }
        else if (ex != null)
        {
          if (logger != null)
            logger.Log(ErrorLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"),
            "Executing batch is failed. Error: {0}", new object[] { StringHelper.GetMessage(ex) });

          throw ex;
        }

        if (logger != null)
          logger.Log(InfoLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"), "Executing batch is finished. Effected Rows: {0}", new object[] { effected });

        return this.affectedRows;
      }

      /// <summary>
      /// Out-of-range indexes and a batch that never ran both give 0.
      /// </summary>
      public int GetBatchAffectedRows(int index)
      {
        if (this.affectedRows == null)
        {
          return 0;
        }
        else if (index >= 0 && index < this.affectedRows.Length)
        {
          return this.affectedRows[index];
        }
        else
        {
          return 0;
        }
      }

      /// <summary>
      /// Returns the row's own error first, then the shared error text; while a table exists the
      /// index must be within its rows, or the DataRowCollection indexer throws.
      /// </summary>
      public Exception GetBatchError(int index)
      {
        if (batchTable != null && batchTable.Rows[index].HasErrors)
        {
          return new Exception(batchTable.Rows[index].RowError);
        }
        else if (this.owner.updateErrors != null && this.owner.updateErrors.GetLength() > 0)
        {
          return new Exception(this.owner.updateErrors.ToString());
        }
        else
        {
          return null;
        }
      }

      public int GetBatchCount()
      {
        return batchCount;
      }

      public void SetContextVariable(String name, String value)
      {
      }

      /// <summary>
      /// Creates the table and adapter and builds the insert command from the rebuilt SQL, with one
      /// parameter and one object column per supplied parameter, linked through SourceColumn. The
      /// current transaction is attached now, so a transaction begun after the first AddBatch is
      /// not used by this batch. Empty parameters throw.
      /// </summary>
      private void PrepareBatch(String sql, QueryParameterCollection parameters)
      {
        batchTable = new DataTable();
        adapter = owner.CreateDataAdapter();
        adapter.ContinueUpdateOnError = true;

        if (parameters == null || parameters.Size() == 0)
        {
          if (logger != null)
            logger.Log(ErrorLogLevel, LogModule.SqlBulk.WithConnId(this.owner.GetUserConnectionId()).WithCode("[RealDB Batch Manager]"), "The parameters is null or empty", new object[0]);

          throw new Exception("The parameters is null or empty");
        }

        var ro = owner.CreateRebuildOptions();

        adapter.InsertCommand = this.owner.GetDbConnection().CreateCommand();
        adapter.InsertCommand.CommandText = sql;

        owner.SetCommandTimeout(adapter.InsertCommand, owner.CommandTimeout);

        // UpdateRowSource.None keeps the adapter from writing command results back into the batch
        // rows.
        adapter.InsertCommand.UpdatedRowSource = UpdateRowSource.None;
        if (owner.transaction != null)
        {
          adapter.InsertCommand.Transaction = owner.transaction;
        }

        var isEvdeFen = owner.GetRealDbOptions().IsEvdeFenDriver;

        foreach (var x in parameters)
        {
          var fieldName = x.GetName();

          DbParameter pm = adapter.InsertCommand.CreateParameter();
          // Names are used bare for the EvdeFen driver. Otherwise they are formatted as named
          // parameters, such as "@name", by the rebuild options.
          pm.ParameterName = ((isEvdeFen) ? fieldName : new SqlValueExpression("@" + fieldName).GetValueAsNamedParameter(ro));
          pm.SourceColumn = fieldName;
          adapter.InsertCommand.Parameters.Add(pm);
          batchTable.Columns.Add(new DataColumn(fieldName, typeof(Object)));
        }
      }
    }
    #endregion
  }
}
