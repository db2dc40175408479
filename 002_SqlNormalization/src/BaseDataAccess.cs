/*
 * Adapts the shared relational data-access base to a driver that publishes its metadata in system
 * tables: sys_catalogs, sys_tables, sys_tabletypes and SYS_SQLINFO. Opening a connection first
 * runs the base open, then reads driver options from SYS_SQLINFO and caches table and view type
 * names from sys_tabletypes; Disconnect clears that cache so the next connection reads it again.
 * Metadata requests turn reader rows into catalog, table, column and result-column records. Write
 * paths build DROP, MERGE and UPSERT text, and row transfer first copies the load options and
 * switches off any feature the driver's reported capabilities cannot carry.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization {
  /// <summary>
  /// Driver-specific data access. The two cached type arrays start null, are filled by
  /// InspectDbCapacity during OpenConnection, and are read by GetTables when the caller passes no
  /// type filter.
  /// </summary>
  internal class BaseDataAccess : RealDbDataAccess, DataAccessBase {

    /// <summary>
    /// cached table types
    /// </summary>
    private string[] FTABLE_TYPES = null;

    /// <summary>
    /// cached view types
    /// </summary>
    private string[] FVIEW_TYPES = null;

    /// <summary>
    /// All connection handling is left to the base class; this constructor adds no state of its
    /// own.
    /// </summary>
    public BaseDataAccess(IDataConnection connection) : base(connection) {
    }

    /// <summary>
    /// The order matters: the base open has to succeed before the SYS_SQLINFO and sys_tabletypes
    /// queries can run on the connection.
    /// </summary>
    protected internal override void OpenConnection(bool isOpenConn) {
      base.OpenConnection(isOpenConn);

      // GetRealDbOptions supplies a fresh option object already marked as coming from this driver;
      // ReadSqlInfoFromDb fills it in and the result replaces the stored options.
      realDbOptions2 = ReadSqlInfoFromDb(GetRealDbOptions());
      // Fills the cached table and view type lists. If that query fails, only a warning is logged
      // and the open still completes.
      InspectDbCapacity();
    }

    /// <summary>
    /// The type caches are cleared after the base disconnect, so a later connection, possibly to
    /// another store, never reuses type names from this one.
    /// </summary>
    public override void Disconnect() {
      base.Disconnect();

      FVIEW_TYPES = null;
      FTABLE_TYPES = null;
    }

    /// <summary>
    /// Every option object handed out by this class carries the driver flag, including the one that
    /// OpenConnection fills from SYS_SQLINFO.
    /// </summary>
    public override RealDbOption GetRealDbOptions() {
      RealDbOption ret = base.GetRealDbOptions();
      ret.IsEvdeFenDriver = true;

      return ret;
    }

    public override string GetDataAccessName() {
      return "EVDEFENDriverDataAccess";
    }

    /**
     * This is a helper method that taps into the native driver to
     * look for metadata. The returned catalogs are parsed into
     * a CatalogInfo array.
     */
    public override CatalogInfo[] GetCatalogs() {
      // Catalogs are read from the driver's sys_catalogs table, with CatalogName aliased to
      // TABLE_CATALOG so that ReadCatalogs sees the column name it expects.
      this.ValidateOpenConnection();

      // Return a list of all table catalogs on the data source
      return this.ReadCatalogs(ExecuteSimpleQuery("SELECT CatalogName as TABLE_CATALOG FROM sys_catalogs", null));
    }

    /**
     * This is a helper method that will request a list of all the
     * schemata available on the target data store.
     */
    public override SchemaInfo[] GetSchemas(string catalog) {
      // The request is checked against an open connection and logged, then handed to the shared
      // schema lookup.
      this.ValidateOpenConnection();
      this.WriteLog(string.Format("Invoking getSchemas({0})", catalog), InfoLogLevel);

      return GetEvdeFenSchemaInfos(catalog);
    }

    /**
     * This is a helper method that will request all the meta-data for
     * a given table or tables.
     */
    public override ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {
      // The column argument goes into neither the log nor the lookup, so the result covers every
      // column of the matched tables.
      this.ValidateOpenConnection();
      this.WriteLog(string.Format("Invoking getColumns({0}, {1}, {2})", catalog, schema, table), WarningLogLevel);

      return GetEvdeFenColumnInfos(catalog, schema, table);
    }

    /**
     * This is a helper method that requests meta-data for all the tables
     * hosted in a data-store.
     */
    public override TableInfo[] GetTables(string catalog, string schema, string table, string[] types) {
      // The parameter list is formatted only when the connection's Verbosity property matches the
      // info level. Types {"TABLE","VIEW"} are logged as {TABLE, VIEW}; null or empty types log as
      // an empty string.
      if (StringHelper.IsKeyMatch(StringHelper.ToStringValue(InfoLogLevel), dataConnection.GetConnectionProperty("Verbosity"))) {
        StringBuilder builder = new StringBuilder();
        if (types != null && types.Length > 0) {
          builder.Append("{").Append(types[0]);
          for (int i = 1; i < types.Length; i++) {
            builder.Append(", ").Append(types[i]);
          }
          builder.Append("}");
        }
        this.WriteLog(string.Format("Invoking getTables({0}, {1}, {2})", catalog, schema, builder.ToString()),
            InfoLogLevel);
      }
      // Each filter that is not null adds a named predicate along with a matching parameter.
      // catalog "c" with table "t" produces " WHERE  CatalogName = @catalog AND  TableName =
      // @table". If all three are null there is no WHERE clause and every row of sys_tables is
      // read.
      StringBuilder whereClause = new StringBuilder();
      QueryParameterCollection collection = new QueryParameterCollection();
      
      if (catalog != null) {
        if (whereClause.Length == 0) {
          whereClause.Append(" WHERE ");
        }
        whereClause.Append(" CatalogName = @catalog");
        collection.Add(new QueryParameter("catalog", catalog));
      }
      if (schema != null) {
        if (whereClause.Length == 0) {
          whereClause.Append(" WHERE ");
        } else {
          whereClause.Append(" AND ");
        }
        whereClause.Append(" SchemaName = @schema");
        collection.Add(new QueryParameter("schema", schema));
      }
      if (table != null) {
        if (whereClause.Length == 0) {
          whereClause.Append(" WHERE ");
        } else {
          whereClause.Append(" AND ");
        }
        whereClause.Append(" TableName = @table");
        collection.Add(new QueryParameter("table", table));
      }

      TableInfo[] ret;
      // With no explicit types, tables and views are fetched in two passes using the cached type
      // lists, and the results are merged. When the cache is null, as after a failed type query,
      // ReadTableInfos applies no type filter and both passes accept every row.
      if (types == null) {
        TableInfo[] retTable = _GetTables("SELECT * FROM sys_tables " + whereClause, this.FTABLE_TYPES, collection);
        TableInfo[] retView = _GetTables("SELECT * FROM sys_tables " + whereClause, this.FVIEW_TYPES, collection);
        ret = this.MergeTableInfos(retTable, retView);
      } else {
        // An explicit type list filters a single pass. Comparison uses StringHelper.IsKeyMatch
        // against each row's TableType.
        ret = _GetTables("SELECT * FROM sys_tables " + whereClause, types, collection);
      }

      return ret;
    }

    /**
     * This is a helper method that requests all the highest level
     * primary keys for a given table.
     */
    public override PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table) {
      // The call is validated and logged, then passed straight to the shared primary-key lookup.
      this.ValidateOpenConnection();
      this.WriteLog(string.Format("Invoking getPrimaryKeys({0}, {1}, {2})", catalog, schema, table), InfoLogLevel);

      return GetEvdeFenPrimaryKeyInfos(catalog, schema, table);
    }

    /**
     * Returns the foreign keys for the specified table.
     */
    public override ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int type) {
      // The type argument goes only to the log message and the shared foreign-key lookup; this
      // method does not interpret it.
      this.ValidateOpenConnection();
      this.WriteLog(string.Format("Invoking getForeignKeys({0}, {1}, {2}, {3})", catalog, schema, table, type), InfoLogLevel);

      return GetEvdeFenForeignKeyInfos(catalog, schema, table, type);
    }

    /**
     * Returns the provider name
     */
    public override string GetProviderName() {
      // A non-empty "providername" connection property overrides the default. The default is also
      // used when there is no connection object.
      if (dataConnection != null) {
        string providerName = dataConnection.GetConnectionProperty("providername");
        if (!StringHelper.IsNullOrEmpty(providerName)) {
          return providerName;
        }
      }
      return "EvdeFenDriver";
    }

		protected internal override string BuildConnectionString(KeyedMap<string, string> properties) {
			return null;
		}

    /// <summary>
    /// The dialect is chosen from the provider name alone. The product version and connection
    /// properties passed in are not used.
    /// </summary>
    protected internal override ConnectionTypeInfo CreateSqlDialect(string providerName, string productVersion, KeyedMap<string, string> connProps) {
      return ConnectionTypeInfo.FromName(providerName);
    }

    protected internal override DataAccessOptions2 CreateCapabilities() {
      return new DataAccessOptions2(this, true, true);
    }

    /// <summary>
    /// Creates MetaInfo objects from the table metadata.
    /// </summary>
    protected internal override ItemCollection<MetaInfo> ReadMetaInfos(IDataReader dataReader, SqlStatement sqlStatement) {
      // The reader's schema table holds one row per result column. Row i describes field i, and
      // that pairing is why the loop runs to FieldCount.
      DataTable schemaTable = dataReader.GetSchemaTable();
      int count = dataReader.FieldCount;
      ItemCollection<MetaInfo> ret = new ItemCollection<MetaInfo>();
      for (int i = 0; i < count; i++) {
        int index = i;
        DataRow row = schemaTable.Rows[index];

        string catalogName = null;
        // Reading BaseCatalogName is guarded because some schema tables may lack that column. In
        // that case the catalog simply stays null.
        try {
          catalogName = row["BaseCatalogName"] as string;
        } catch (Exception) { }

        string shemaName = row["BaseSchemaName"] as string;
        string tableName = null;
        string tableAlias = null;

        // A table resolved from the parsed statement is used only when the statement's column
        // count equals the reader's field count, so that index i refers to the same column in
        // both.
        if (sqlStatement != null && sqlStatement.GetColumns() != null && sqlStatement.GetColumns().Size() == count) {
          SqlTable table = RealDbDataAccess.GetResolvedTable(sqlStatement, i);
          if (table != null) {
            tableName = table.GetName();
            tableAlias = table.GetAlias();
          }
        }

        // Without a resolved table, the name comes from BaseTableName, falling back to TableName
        // if reading that column throws. The alias is then set equal to the name.
        if (tableName == null) {
          try {
            tableName = row["BaseTableName"] as string;
          } catch {
            try {
              tableName = row["TableName"] as string;
            } catch { }
          }
          tableAlias = tableName;
        }

        string columnName = row["ColumnName"] as string;
        bool isKey = false;
        // Each optional schema column is checked with IndexOf before it is read, so a driver that
        // omits a column gets the default value in place of an exception.
        if (schemaTable.Columns.IndexOf("IsKey") > -1) {
          isKey = RealDbDataAccess.ToBooleanOrDefault(row["IsKey"], false);
        }

        // The type code starts as DbType.String and stays that way when both DataType and
        // DataTypeName are DBNull.
        int compactDbType = (int)DbType.String;
        // the driver gives the sql type only.
        if (DBNull.Value.Equals(row["DataType"])) {
          if (DBNull.Value.Equals(row["DataTypeName"])) {
            compactDbType = (int)DbType.String;
          } else {
            // When only the type name is present, it is mapped to a type code through
            // GetDataTypeCodeFromName.
            compactDbType = this.GetDataTypeCodeFromName((string)row["DataTypeName"]);
          }
        } else {
          compactDbType = StringHelper.ParseInt((string)row["CompactDataType"], (int)DbType.String);
        }

        string compactDbTypeString = ColumnFactory.GetTypeName(compactDbType);
        // Guid columns are given the type name "UUID", matching the UUID entry that
        // GetDefaultDataTypes adds when the driver lists that type.
        if (compactDbType == (int)DbType.Guid) {
          compactDbTypeString = "UUID";
        }

        // The native properties are stored as alternating name and value entries:
        // "SystemDataType", the type name, "RealDbExtendDataType", and the extended type converted
        // to a string.
        ItemCollection<string> nativeTypeProperties = new ItemCollection<string>();
        nativeTypeProperties.Add("SystemDataType");
        nativeTypeProperties.Add(compactDbTypeString);
        nativeTypeProperties.Add("RealDbExtendDataType");
        nativeTypeProperties.Add("" + this.GetRealDbExtendDataType(compactDbTypeString, compactDbType));

        // Ordinal falls back to the loop index. Nullability defaults to the inverse of isKey, so a
        // key column with no IsNullable information is reported as not nullable.
        ret.Add(new MetaInfo( // ColumnInfo
            schemaTable.Columns.IndexOf("Ordinal") > -1 ? RealDbDataAccess.ToInt32OrDefault(row["Ordinal"], index) : index, // Column Position
            catalogName,
            shemaName,
            tableName,
            tableAlias,
            columnName, // LabelName
            columnName, //BaseColumnName
            compactDbType,
            0, //fieldFlags
            schemaTable.Columns.IndexOf("ColumnSize") > -1 ? RealDbDataAccess.ToInt32OrDefault(row["ColumnSize"], 0) : 0, // displaySize
            schemaTable.Columns.IndexOf("NumericPrecision") > -1 ? RealDbDataAccess.ToInt32OrDefault(row["NumericPrecision"], 0) : 0, // precision
            schemaTable.Columns.IndexOf("NumericScale") > -1 ? RealDbDataAccess.ToInt32OrDefault(row["NumericScale"], 0) : 0, // scale
            false, // isExpression
            false, // isAliased
            false, // isTimestamp
            schemaTable.Columns.IndexOf("IsNullable") > -1 ? RealDbDataAccess.ToBooleanOrDefault(row["IsNullable"], !isKey) : !isKey, // isNullable
            schemaTable.Columns.IndexOf("IsReadOnly") > -1 ? RealDbDataAccess.ToBooleanOrDefault(row["IsReadOnly"], false) : false, // isReadOnly
            isKey, // isKey
            schemaTable.Columns.IndexOf("IsAutoIncrement") > -1 ? RealDbDataAccess.ToBooleanOrDefault(row["IsAutoIncrement"], false) : false, // isAutoIncrement
            null, // typeName
            null, // recordTypeName
            nativeTypeProperties));
      }
      // The result holds one MetaInfo per reader field, in field order.
      return ret;
    }

    public override ResultBuffer TransferRows(IResultSet resultSet, SqlTable table, LoadOptions options) {
      // The caller's options are cloned so the downgrades below never change the object that was
      // passed in.
      LoadOptions cloneHelper = options.Clone();

      // must remove rename table backup-manager due to rename table unsupport
      if (cloneHelper.IsBackupManager(1) && cloneHelper.HasAlterOption(1) && cloneHelper.BackupCount != 0 && !SupportsDdlCapability(6)) {
        cloneHelper.BackupCount = 0;
        this.LogWithModule(WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()),
            "The 'RENAME BACKUP MANAGER' is disabled, because it requires drop table and rename table capabilities.", new object[0]);
      }

      // Alter option bit 32 is always cleared. For example, AlterOptions 35 becomes 3, while the
      // other bits are kept.
      if (cloneHelper.HasAlterOption(32)) {
        cloneHelper.AlterOptions &= ~32;
        this.LogWithModule(WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()), "The column data type alteration is disabled.", new object[0]);
      }

      // The second backup check and the transaction handling apply only when ReplicateMode is
      // greater than 1. For lower modes the clone keeps its own transaction mode.
      if (cloneHelper.ReplicateMode > 1) {
        if (cloneHelper.IsBackupManager(2) && cloneHelper.HasDataOption(1) && cloneHelper.BackupCount != 0 && !SupportsDdlCapability(7)) {
          cloneHelper.BackupCount = 0;
          this.LogWithModule(WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()),
              "The 'ROWS BACKUP MANAGER' is disabled, because it requires create table, drop table and rename table capabilities.", new object[0]);
        }
        // The caller's transaction mode is kept only when SYS_SQLINFO reported support_transaction
        // as YES. Otherwise it is forced to 0.
        if (GetRealDbOptions().SupportTransaction) {
          cloneHelper.TransactionMode = options.TransactionMode;
        } else {
          cloneHelper.TransactionMode = 0;
        }
      }

      return base.TransferRows(resultSet, table, cloneHelper);
    }

    /// <summary>
    /// The temp table will be created automatically, if table is not exist.
    /// </summary>
    public override SqlTable CreateTempTable(SqlTable original, SqlTable temp, bool dropExisting, LoadOptions options) {
      // The catalog, schema and name are normalized before use, so the DROP statement and the
      // created table refer to the same identifier form.
      string tempTableName = this.NormalizeIdentifier(temp.GetName());
      SqlTable perfTarget = SqlTable.CreateBuilder(this.NormalizeIdentifier(temp.GetCatalog()), this.NormalizeIdentifier(temp.GetSchema()), tempTableName).Build();

      // drop temp table
      if (dropExisting) {
        // The full name is quoted as one identifier and dropped with IF EXISTS. Any failure is
        // logged as a warning and creation is still attempted.
        string deleteTempTable = perfTarget.GetFullName();
        string tempQuery = string.Format("DROP TABLE IF EXISTS {0}", this.QuoteIdentifier(deleteTempTable));
        SqlParser sqlParser = new SqlParser(tempQuery, null, StatementType.UNKNOWN);
        try {
          this.ExecuteWithDefaultTimeout(new SQLQuery(sqlParser, 1), null, 0);
        } catch (Exception error) {
          this.LogMessage(WarningLogLevel, "Unable to drop the temp table[{0}], error: {1}", deleteTempTable, StringHelper.GetMessage(error));
        }
      }

      // generate temp table schema
      try {
        // Both table names are required, and the temp table's columns are copied from the original
        // table's column metadata. If none are found, the method throws.
        if (original == null || StringHelper.IsNullOrEmpty(original.GetName()) || perfTarget == null || StringHelper.IsNullOrEmpty(perfTarget.GetName())) {
          throw new Exception("Lack of the original table name or temp table name.");
        }
        ColumnInfo[] columns = this.GetColumns(original.GetCatalog(), original.GetSchema(), original.GetName(), null);
        if (columns == null || columns.Length < 1) {
          throw new Exception("Lack of the column information.");
        }
        SqlSchemaHelper.CreateTempTable(this, perfTarget, columns, null, null, options);
      } catch (Exception error) {
        // Every failure during schema creation, including the checks above, is rethrown as a
        // provider error that names the temp table.
        throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to create the temp table '{0}'. Error message: [{1}].",
            (perfTarget == null) ? "" : perfTarget.GetFullName(), StringHelper.GetMessage(error));
      }

      // The caller gets back the normalized table that was actually created, which may differ in
      // form from the temp table passed in.
      return perfTarget;
    }

    /// <summary>
    /// Merges the data from temp table to the original table.
    /// </summary>
    public override void MergeTable(SqlTable temp, SqlTable original, LoadOptions options) {
      // Both names must be non-empty. Because neither can be trusted yet, the error reports both
      // tables as UNKNOWN.
      if (temp == null || StringHelper.IsNullOrEmpty(temp.GetName()) || original == null || StringHelper.IsNullOrEmpty(original.GetName())) {
        throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].",
            "UNKNOWN", "UNKNOWN", "Both the source table name and the temp table name are required.");
      }

      ColumnInfo[] tempColumns = null;
      Exception outerError = null;
      // Only the target is normalized. The temp table is used as given, since CreateTempTable
      // already returned a normalized one.
      string targetTableName = this.NormalizeIdentifier(original.GetName());
      SqlTable target = SqlTable.CreateBuilder(this.NormalizeIdentifier(original.GetCatalog()), this.NormalizeIdentifier(original.GetSchema()), targetTableName).Build();
      // The finally block runs whether GetColumns threw or returned nothing. It raises one merge
      // error carrying the captured exception's message, or a generic message when the result was
      // merely empty.
      try {
        try {
          tempColumns = this.GetColumns(temp.GetCatalog(), temp.GetSchema(), temp.GetName(), null);
        } catch (Exception error) {
          outerError = error;
        }
      } finally {
        if (tempColumns == null || tempColumns.Length == 0) {
          string innerError = "Failed to retrieve the source table schema";
          throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].",
              temp.GetFullName(), this.BuildTableName(target), (outerError != null ? StringHelper.GetMessage(outerError) : innerError));
        }
      }

      try {
        // The column list for the merge comes from the temp table, not the target. Failures are
        // rewrapped with both table names.
        SqlSchemaHelper.MergeTableData(this, temp, tempColumns, target, options);
      } catch (Exception error) {
        throw ErrorMessages.CreateException(this.GetProviderName(), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].",
            temp.GetFullName(), this.BuildTableName(target), StringHelper.GetMessage(error));
      }
    }

    public override void ApplyMerge(SqlTable source, SqlTable target, ColumnInfo[] columns, ColumnInfo[] keyColumns, LoadOptions options) {
      // At least one column and at least one key column are required, because the ON clause and
      // the INSERT list would otherwise be empty.
      if (columns == null || columns.Length == 0) {
        throw new Exception("Columns of merge statement cannot be null or empty.");
      }
      if (keyColumns == null || keyColumns.Length == 0) {
        throw new Exception("Column criteria of merge statement cannot be null or empty");
      }

      RealDbDataAccess backend = this;
      string originalSql = backend.BuildTableName(source);
      // The source is aliased S and the target D. Every generated clause refers to columns through
      // these aliases.
      string sourceTableName = "S";
      string targetSql = backend.BuildTableName(target);
      string targetTableName = "D";

      StringBuilder newClause = new StringBuilder();
      StringBuilder valueClause = new StringBuilder();
      StringBuilder insertClause = new StringBuilder();
      StringBuilder insertValueClause = new StringBuilder();
      // Each key column becomes an equality between the target and source columns of the same
      // name, joined with AND. Keys id and code give D.id=S.id AND D.code=S.code, with the
      // identifiers quoted.
      for (int i = 0; i < keyColumns.Length; i++) {
        ColumnInfo prop = keyColumns[i];
        ColumnInfo key = keyColumns[i];
        string propataCol = backend.QuoteIdentifier(prop.GetColumnName());
        string keyataCol = backend.QuoteIdentifier(key.GetColumnName());
        if (newClause.Length > 0){
          newClause.Append(" AND ");
        }
        newClause.Append(targetTableName).Append(".").Append(keyataCol);
        newClause.Append("=");
        newClause.Append(sourceTableName).Append(".").Append(propataCol);
      }
      // Non-key columns go into the UPDATE SET list, while every column goes into both the INSERT
      // column list and the VALUES list, in the same order.
      for (int i = 0; i < columns.Length; i++) {
        ColumnInfo insert = columns[i];
        ColumnInfo value = columns[i];
        string insertCol = backend.QuoteIdentifier(insert.GetColumnName());
        string valueCol = backend.QuoteIdentifier(value.GetColumnName());
        // Key membership is decided by name through ContainsColumn, so a key is never assigned in
        // the UPDATE.
        if (!this.ContainsColumn(keyColumns, insert)) {
          if (valueClause.Length > 0) {
            valueClause.Append(", ");
          }
          valueClause.Append(targetTableName).Append(".").Append(valueCol);
          valueClause.Append("=");
          valueClause.Append(sourceTableName).Append(".").Append(insertCol);
        }
        if (insertClause.Length > 0) {
          insertClause.Append(", ");
        }
        insertClause.Append(valueCol);

        if (insertValueClause.Length > 0) {
          insertValueClause.Append(", ");
        }
        insertValueClause.Append(sourceTableName).Append(".").Append(insertCol);
      }

      StringBuilder mergeSql = new StringBuilder();
      // For columns {id, name} and key {id}, this produces MERGE INTO tgt AS D USING src AS S ON
      // (D.id=S.id) WHEN MATCHED THEN UPDATE SET D.name=S.name WHEN NOT MATCHED THEN INSERT (id,
      // name) VALUES (S.id, S.name). When every column is a key, the WHEN MATCHED branch is left
      // out.
      mergeSql.Append("MERGE INTO ").Append(targetSql).Append(" AS ").Append(targetTableName)
        .Append(" USING ").Append(originalSql).Append(" AS ").Append(sourceTableName)
        .Append(" ON (").Append(newClause).Append(")")
        .Append(valueClause.Length > 0 ? " WHEN MATCHED THEN UPDATE SET " + valueClause : "")
        .Append(" WHEN NOT MATCHED THEN")
        .Append(" INSERT (").Append(insertClause).Append(")")
        .Append(" VALUES (").Append(insertValueClause).Append(");");

      SQLQuery mergeQuery = new SQLQuery(SqlParser.Parse(mergeSql.ToString()), 1);

      IDataStatement statement = null;
      IResultSet result = null;
      // The statement is run through the query path with an empty parameter set.
      try {
        statement = backend.CreateStatement(mergeQuery);
        result = backend.ExecuteQuery(statement, new QueryParameterCollection(), 0);
      } finally {
        // The result is closed before the statement, and errors from either close are swallowed so
        // they cannot hide an exception from execution.
        if (result != null) {
          try {
            result.Close();
          } catch (Exception) { }
        }
        if (statement != null) {
          try {
            statement.Close();
          } catch (Exception) { }
        }
      }
    }

    /// <summary>
    /// Matching compares column names with StringHelper.IsKeyMatch and stops at the first hit. An
    /// empty array returns false.
    /// </summary>
    public bool ContainsColumn(ColumnInfo[] columns, ColumnInfo column) {
      string columnName = column.GetColumnName();
      foreach (ColumnInfo col in columns) {
        if (StringHelper.IsKeyMatch(columnName, col.GetColumnName())) {
          return true;
        }
      }
      return false;
    }

		/// <summary>
		/// The default type map has fourteen fixed entries. DECIMAL is the only one not flagged as
		/// best match, and it defaults to precision 38 and scale 0.
		/// </summary>
		protected internal override DataTypeList GetDefaultDataTypes() {
			DataTypeList ret = new DataTypeList();

      DataTypeInfo2 varcharTypeMap = new DataTypeInfo2();
      varcharTypeMap.TypeName = "VARCHAR";
      varcharTypeMap.ProviderDbType = (int)System.Data.DbType.String;
      varcharTypeMap.ColumnSize = Int32.MaxValue;
      varcharTypeMap.CreateFormat = "VARCHAR({0})";
      varcharTypeMap.CreateParameters = "length";
      varcharTypeMap.NativeTypeName = "VARCHAR";
      varcharTypeMap.IsFixedPrecisionScale = false;
      varcharTypeMap.IsBestMatch = true;
      varcharTypeMap.DefaultPrecision = null;
      varcharTypeMap.DefaultScale = null;
      ret.Add(varcharTypeMap);

      DataTypeInfo2 charTypeMap = new DataTypeInfo2();
      charTypeMap.TypeName = "CHAR";
      charTypeMap.ProviderDbType = (int)System.Data.DbType.StringFixedLength;
      charTypeMap.ColumnSize = Int32.MaxValue;
      charTypeMap.CreateFormat = "CHAR({0})";
      charTypeMap.CreateParameters = "length";
      charTypeMap.NativeTypeName = "CHAR";
      charTypeMap.IsFixedPrecisionScale = false;
      charTypeMap.IsBestMatch = true;
      charTypeMap.DefaultPrecision = null;
      charTypeMap.DefaultScale = null;
      ret.Add(charTypeMap);

      DataTypeInfo2 bitTypeMap = new DataTypeInfo2();
      bitTypeMap.TypeName = "BIT";
      bitTypeMap.ProviderDbType = (int)System.Data.DbType.Boolean;
      bitTypeMap.ColumnSize = 1;
      bitTypeMap.CreateFormat = "BIT";
      bitTypeMap.CreateParameters = null;
      bitTypeMap.NativeTypeName = "BIT";
      bitTypeMap.IsFixedPrecisionScale = true;
      bitTypeMap.IsBestMatch = true;
      bitTypeMap.DefaultPrecision = null;
      bitTypeMap.DefaultScale = null;
      ret.Add(bitTypeMap);

      DataTypeInfo2 binaryTypeMap = new DataTypeInfo2();
      binaryTypeMap.TypeName = "BINARY";
      binaryTypeMap.ProviderDbType = (int)System.Data.DbType.Binary;
      binaryTypeMap.ColumnSize = Int32.MaxValue;
      binaryTypeMap.CreateFormat = "BINARY({0})";
      binaryTypeMap.CreateParameters = "length";
      binaryTypeMap.NativeTypeName = "BINARY";
      binaryTypeMap.IsFixedPrecisionScale = false;
      binaryTypeMap.IsBestMatch = true;
      binaryTypeMap.DefaultPrecision = null;
      binaryTypeMap.DefaultScale = null;
      ret.Add(binaryTypeMap);

      DataTypeInfo2 varbinaryTypeMap = new DataTypeInfo2();
      varbinaryTypeMap.TypeName = "VARBINARY";
      varbinaryTypeMap.ProviderDbType = (int)System.Data.DbType.Binary;
      varbinaryTypeMap.ColumnSize = Int32.MaxValue;
      varbinaryTypeMap.CreateFormat = "VARBINARY({0})";
      varbinaryTypeMap.CreateParameters = "length";
      varbinaryTypeMap.NativeTypeName = "VARBINARY";
      varbinaryTypeMap.IsFixedPrecisionScale = false;
      varbinaryTypeMap.IsBestMatch = true;
      varbinaryTypeMap.DefaultPrecision = null;
      varbinaryTypeMap.DefaultScale = null;
      ret.Add(varbinaryTypeMap);

      DataTypeInfo2 bigintTypeMap = new DataTypeInfo2();
      bigintTypeMap.TypeName = "BIGINT";
      bigintTypeMap.ProviderDbType = (int)System.Data.DbType.Int64;
      bigintTypeMap.ColumnSize = 19;
      bigintTypeMap.CreateFormat = "BIGINT";
      bigintTypeMap.CreateParameters = null;
      bigintTypeMap.NativeTypeName = "BIGINT";
      bigintTypeMap.IsFixedPrecisionScale = true;
      bigintTypeMap.IsBestMatch = true;
      bigintTypeMap.DefaultPrecision = null;
      bigintTypeMap.DefaultScale = null;
      ret.Add(bigintTypeMap);

      DataTypeInfo2 integerTypeMap = new DataTypeInfo2();
      integerTypeMap.TypeName = "INTEGER";
      integerTypeMap.ProviderDbType = (int)System.Data.DbType.Int32;
      integerTypeMap.ColumnSize = 10;
      integerTypeMap.CreateFormat = "INTEGER";
      integerTypeMap.CreateParameters = null;
      integerTypeMap.NativeTypeName = "INTEGER";
      integerTypeMap.IsFixedPrecisionScale = true;
      integerTypeMap.IsBestMatch = true;
      integerTypeMap.DefaultPrecision = null;
      integerTypeMap.DefaultScale = null;
      ret.Add(integerTypeMap);

      DataTypeInfo2 smallintTypeMap = new DataTypeInfo2();
      smallintTypeMap.TypeName = "SMALLINT";
      smallintTypeMap.ProviderDbType = (int)System.Data.DbType.Int16;
      smallintTypeMap.ColumnSize = 5;
      smallintTypeMap.CreateFormat = "SMALLINT";
      smallintTypeMap.CreateParameters = null;
      smallintTypeMap.NativeTypeName = "SMALLINT";
      smallintTypeMap.IsFixedPrecisionScale = true;
      smallintTypeMap.IsBestMatch = true;
      smallintTypeMap.DefaultPrecision = null;
      smallintTypeMap.DefaultScale = null;
      ret.Add(smallintTypeMap);

      DataTypeInfo2 floatTypeMap = new DataTypeInfo2();
      floatTypeMap.TypeName = "FLOAT";
      floatTypeMap.ProviderDbType = (int)System.Data.DbType.Single;
      floatTypeMap.ColumnSize = 24;
      floatTypeMap.CreateFormat = "FLOAT";
      floatTypeMap.CreateParameters = null;
      floatTypeMap.NativeTypeName = "FLOAT";
      floatTypeMap.IsFixedPrecisionScale = true;
      floatTypeMap.IsBestMatch = true;
      floatTypeMap.DefaultPrecision = null;
      floatTypeMap.DefaultScale = null;
      ret.Add(floatTypeMap);

      DataTypeInfo2 doubleTypeMap = new DataTypeInfo2();
      doubleTypeMap.TypeName = "DOUBLE";
      doubleTypeMap.ProviderDbType = (int)System.Data.DbType.Double;
      doubleTypeMap.ColumnSize = 53;
      doubleTypeMap.CreateFormat = "DOUBLE";
      doubleTypeMap.CreateParameters = null;
      doubleTypeMap.NativeTypeName = "DOUBLE";
      doubleTypeMap.IsFixedPrecisionScale = true;
      doubleTypeMap.IsBestMatch = true;
      doubleTypeMap.DefaultPrecision = null;
      doubleTypeMap.DefaultScale = null;
      ret.Add(doubleTypeMap);

      DataTypeInfo2 decimalTypeMap = new DataTypeInfo2();
      decimalTypeMap.TypeName = "DECIMAL";
      decimalTypeMap.ProviderDbType = (int)System.Data.DbType.Decimal;
      decimalTypeMap.ColumnSize = 38;
      decimalTypeMap.CreateFormat = "DECIMAL({0},{1})";
      decimalTypeMap.CreateParameters = "precision, scale";
      decimalTypeMap.NativeTypeName = "DECIMAL";
      decimalTypeMap.IsFixedPrecisionScale = true;
      decimalTypeMap.IsBestMatch = false;
      decimalTypeMap.DefaultPrecision = "38";
      decimalTypeMap.DefaultScale = "0";
      ret.Add(decimalTypeMap);

      DataTypeInfo2 dateTypeMap = new DataTypeInfo2();
      dateTypeMap.TypeName = "DATE";
      dateTypeMap.ProviderDbType = (int)System.Data.DbType.Date;
      dateTypeMap.ColumnSize = 3;
      dateTypeMap.CreateFormat = "DATE";
      dateTypeMap.CreateParameters = null;
      dateTypeMap.NativeTypeName = "DATE";
      dateTypeMap.IsFixedPrecisionScale = true;
      dateTypeMap.IsBestMatch = true;
      dateTypeMap.DefaultPrecision = null;
      dateTypeMap.DefaultScale = null;
      ret.Add(dateTypeMap);

      DataTypeInfo2 timeTypeMap = new DataTypeInfo2();
      timeTypeMap.TypeName = "TIME";
      timeTypeMap.ProviderDbType = (int)System.Data.DbType.Time;
      timeTypeMap.ColumnSize = 5;
      timeTypeMap.CreateFormat = "TIME";
      timeTypeMap.CreateParameters = null;
      timeTypeMap.NativeTypeName = "TIME";
      timeTypeMap.IsFixedPrecisionScale = true;
      timeTypeMap.IsBestMatch = true;
      timeTypeMap.DefaultPrecision = null;
      timeTypeMap.DefaultScale = null;
      ret.Add(timeTypeMap);

      DataTypeInfo2 timestampTypeMap = new DataTypeInfo2();
      timestampTypeMap.TypeName = "TIMESTAMP";
      timestampTypeMap.ProviderDbType = (int)System.Data.DbType.DateTime;
      timestampTypeMap.ColumnSize = 8;
      timestampTypeMap.CreateFormat = "TIMESTAMP";
      timestampTypeMap.CreateParameters = null;
      timestampTypeMap.NativeTypeName = "TIMESTAMP";
      timestampTypeMap.IsFixedPrecisionScale = true;
      timestampTypeMap.IsBestMatch = true;
      timestampTypeMap.DefaultPrecision = null;
      timestampTypeMap.DefaultScale = null;
      ret.Add(timestampTypeMap);

      DataTable clause;
      try {
        // When the driver cannot return its DATATYPES schema, only the fixed entries are returned.
        clause = this.Connection.GetSchema("DATATYPES");
      } catch (Exception) {
        return ret;
      }

      // The first field of each DATATYPES row is upper-cased, so a driver listing "uuid" still
      // matches the check below.
      ItemCollection<string> typeNameSet = new ItemCollection<string>();
      if (clause != null) {
        for (int i = 0; i < clause.Rows.Count; i++) {
          typeNameSet.Add((((string)clause.Rows[i].ItemArray[0]).ToUpper()));
        }
      }

      // UUID is added only when the driver reports that type, and it is not flagged as best match.
      if (typeNameSet.Contains("UUID")) {
        DataTypeInfo2 uuidTypeMap = new DataTypeInfo2();
        uuidTypeMap.TypeName = "UUID";
        uuidTypeMap.ProviderDbType = (int)System.Data.DbType.Guid;
        uuidTypeMap.ColumnSize = 16;
        uuidTypeMap.CreateFormat = "UUID";
        uuidTypeMap.CreateParameters = null;
        uuidTypeMap.NativeTypeName = "UUID";
        uuidTypeMap.IsFixedPrecisionScale = false;
        uuidTypeMap.IsBestMatch = false;
        uuidTypeMap.DefaultPrecision = null;
        uuidTypeMap.DefaultScale = null;
        ret.Add(uuidTypeMap);
      }

			return ret;
		}

    public override DbCommand PrepareUpsertCommand(SqlTable destination, ColumnInfo[] targetColumns, int[] dataMap, out DataTable dataTable) {
      RebuildOptions options = rebuildOptions;

      StringBuilder columnBuilder = new StringBuilder();
      StringBuilder positionalBuilder = new StringBuilder();
      for (int i = 0; i < targetColumns.Length; i++) {
        if (dataMap[i] == -1) {
          continue;
        }

        // Column names are quoted with QuoteIdentifierWithDot, and the comma separators for the
        // column list and the placeholder list are added together so the two stay aligned.
        ColumnInfo column = targetColumns[dataMap[i]];
        if (columnBuilder.Length > 0) {
          columnBuilder.Append(",");
          positionalBuilder.Append(",");
        }
        columnBuilder.Append(options.QuoteIdentifierWithDot(column.GetColumnName()));
        positionalBuilder.Append(new SqlValueExpression("@p" + (i + 1)).GetValueAsNamedParameter(options));
      }

      string tableName = this.BuildTableName(destination);
      // The statement text is UPSERT INTO table (columns) VALUES (placeholders), with columns and
      // placeholders in the same slot order.
      string[] parts = { "UPSERT INTO ", tableName, " (", columnBuilder.ToString(), ") VALUES (",
              positionalBuilder.ToString(), ")" };
      string sqlStatement = string.Concat(parts);

      EvdeFen.Sql.RebuildOptions callOptions = this.CreateRebuildOptions();

      DbCommand statement = this.GetDbConnection().CreateCommand();
      statement.CommandText = sqlStatement;
      // UpdatedRowSource is set to None so the command writes no output back into the data table
      // rows.
      statement.UpdatedRowSource = UpdateRowSource.None;

      dataTable = new DataTable();

      // This second pass walks the same slots as the first, so parameter pN and its data-table
      // column line up with placeholder N. Each parameter's SourceColumn names the matching
      // data-table column.
      for (int i = 0; i < targetColumns.Length; i++) {
        if (dataMap[i] == -1) {
          continue;
        }

        ColumnInfo column = targetColumns[dataMap[i]];
        DbParameter param = statement.CreateParameter();
        param.SourceColumn = column.GetColumnName();
        // The column's data type code is cast directly to DbType.
        param.DbType = (DbType)column.GetDataType();
        param.ParameterName = "p" + (i + 1);
        statement.Parameters.Add(param);
        // Data-table columns are typed as object, so values are stored as given, without
        // conversion.
        dataTable.Columns.Add(new DataColumn(column.GetColumnName(), typeof(object)));
      }

      return statement;
    }

    public override void SetUpsertParameters(DataTable dataTable, object[] values) {
      // The values must follow the column order that PrepareUpsertCommand used for the data table,
      // because each one is placed by position.
      dataTable.Rows.Add(values);
    }

    protected internal override DataAccessBase CreateLogger() {
      // Verbosity is read from the connection property when it is set and falls back to the error
      // level otherwise. A CodedException during parsing keeps the error level.
      string innVerbose = dataConnection.GetConnectionProperty("Verbosity");
      int verbose = RealDbDataAccess.ErrorLogLevel;
      if (!StringHelper.IsNullOrEmpty(innVerbose)) {
        try {
          verbose = StringHelper.ParseInt(innVerbose, verbose);
        } catch (CodedException) {
          // ignore
        }
      }
      // The writer also receives the replication mode derived from the DML capabilities.
      return new TableSyncWriter(this, dataConnection.GetLogger(), verbose, this.GetReplicationMode());
    }

    private void InspectDbCapacity() {
      TableRecord iResultSet = null;
      try {
        // sys_tabletypes maps each type NAME to a TYPE code. Names with code TABLE or VIEW are
        // collected, and names with any other code are ignored.
        iResultSet = this.ExecuteSimpleQuery("SELECT * FROM sys_tabletypes", new EvdeFen.Sql.QueryParameterCollection());

        DataTypeList tableTypeSet = new DataTypeList();
        DataTypeList viewTypeSet = new DataTypeList();

        while (iResultSet.Read()) {
          string typeName = iResultSet.GetString("NAME");
          string code = iResultSet.GetString("TYPE");
          if (StringHelper.IsKeyMatch("TABLE", code)) {
            tableTypeSet.Add(typeName);
          } else if (StringHelper.IsKeyMatch("VIEW", code)) {
            viewTypeSet.Add(typeName);
          }
        }

        // The cache is updated only when at least one name was found. An empty result leaves both
        // arrays as they were, which is null after Disconnect.
        if (tableTypeSet.GetCount() > 0 || viewTypeSet.GetCount() > 0) {
          this.FTABLE_TYPES = tableTypeSet.ToArray(typeof(string)) as string[];
          this.FVIEW_TYPES = viewTypeSet.ToArray(typeof(string)) as string[];
        }
      } catch (Exception error) {
        // A failed query is logged as a warning and not rethrown, so opening the connection does
        // not depend on this table.
        this.LogMessage(WarningLogLevel, "Unable to get the tabletypes from the evdefen driver. Error: {0}", error.Message);
      } finally {
        // The reader is closed on every path, and errors from closing are swallowed.
        try {
          if (iResultSet != null) {
            iResultSet.Close();
          }
        } catch (Exception) { }
      }
    }


    private int GetReplicationMode() {
      // Capability 16 is checked first and gives 1, then capability 8 gives 2. Without either, the
      // mode is 3.
      int mode = 3;
      if (this.SupportsDmlCapability(16)) {
        mode = 1;
      } else if (this.SupportsDmlCapability(8)) {
        mode = 2;
      }
      return mode;
    }

    private RealDbOption ReadSqlInfoFromDb(RealDbOption newREalDbOption) {
      TableRecord iResultSet = null;
      string keyProperties = "";
      try {
        // Each SYS_SQLINFO row is a NAME and VALUE pair. Rows with a null value are skipped, as
        // are names not listed here, so those options keep whatever the incoming object already
        // held.
        iResultSet = this.ExecuteSimpleQuery("SELECT * FROM SYS_SQLINFO", new EvdeFen.Sql.QueryParameterCollection());
        while (iResultSet.Read()) {
          string name = iResultSet.GetString("NAME");
          string val = iResultSet.GetString("VALUE");
          if (val == null) {
              continue;
          }
          if (StringHelper.IsKeyMatch("support_transaction", name)) {
            // Flags are set by comparing the value with StringHelper.IsKeyMatch against the
            // expected token. Some flags expect YES and others expect true.
            newREalDbOption.SupportTransaction = StringHelper.IsKeyMatch(val, "YES");
          } else if (StringHelper.IsKeyMatch("sql_cap", name)) {
            newREalDbOption.SqlCap = StringHelper.IsKeyMatch(val, true, ',');
          } else if (StringHelper.IsKeyMatch("merge_always", name)) {
            newREalDbOption.MergeAlways = StringHelper.IsKeyMatch(val, "true");
          } else if (StringHelper.IsKeyMatch("supports_multiple_catalogs", name)) {
            newREalDbOption.SupportsMultipleCatalogs = StringHelper.IsKeyMatch(val, "YES");
          } else if (StringHelper.IsKeyMatch("supports_multiple_schemas", name)) {
            newREalDbOption.SupportsMultipleSchemas = StringHelper.IsKeyMatch(val, "YES");
          } else if (StringHelper.IsKeyMatch("replication_skip_tables", name)) {
            newREalDbOption.ReplicationSkipTables = StringHelper.IsKeyMatch(val, true, ',');
          } else if (StringHelper.IsKeyMatch("replication_min_date_query", name)) {
            newREalDbOption.ReplicationMinDateQuery = val;
          } else if (StringHelper.IsKeyMatch("replication_min_function", name)) {
            newREalDbOption.ReplicationMinFunction = val;
          } else if (StringHelper.IsKeyMatch("replication_start_date", name)) {
            newREalDbOption.ReplicationStartDate = val;
          } else if (StringHelper.IsKeyMatch("replication_max_date_query", name)) {
            newREalDbOption.ReplicationMaxDateQuery = val;
          } else if (StringHelper.IsKeyMatch("replication_max_function", name)) {
            newREalDbOption.ReplicationMaxFunction = val;
          } else if (StringHelper.IsKeyMatch("ignore_intervals_on_initial_replicate", name)) {
            newREalDbOption.IgnoreIntervalsOnInitialReplicate = StringHelper.IsKeyMatch(val, true, ',');
          } else if (StringHelper.IsKeyMatch("checkcache_use_parentid", name)) {
            newREalDbOption.CheckCacheUseParentId = StringHelper.IsKeyMatch(val, "true");
          } else if (StringHelper.IsKeyMatch("replication_timecheck_columns", name)) {
            newREalDbOption.ReplicationTimeCheckColumns = StringHelper.IsKeyMatch(val, true, ',');
          } else if (StringHelper.IsKeyMatch("key_properties", name)) {
            // key_properties is only remembered here and is split after the reader is closed, so
            // it gets a value even when this query fails.
            keyProperties = val;
          } else if (StringHelper.IsKeyMatch("realdb", name)) {
            newREalDbOption.IsRealDb = StringHelper.IsKeyMatch(val, "true");
          }
        }
      } catch (Exception error) {
        // A failed read is logged as a warning and the options keep their incoming values.
        this.LogMessage(WarningLogLevel, "Unable to get the capabilities from the evdefen driver. Error: {0}", error.Message);
      } finally {
        try {
          if (iResultSet != null) {
            iResultSet.Close();
          }
        } catch (Exception) { }
      }

      // Both of these assignments run on every path, including after a failed query.
      newREalDbOption.KeyProperties = this.SplitKeyProperties(keyProperties);
      newREalDbOption.RunCallStatementAsQuery = true;
      return newREalDbOption;
    }

    private string[] SplitKeyProperties(string value) {
      // The value is trimmed and split on commas. A null or empty result becomes an empty array,
      // so KeyProperties is never null.
      string[] strings = StringHelper.SplitString(StringHelper.TrimString(value), true, ",");
      return (strings == null || strings.Length == 0) ? new string[0] : strings;
    }

    /// <summary>
    /// The reader is closed in finally even when ReadTableInfos throws. The log records how many
    /// tables passed the type filter.
    /// </summary>
    private TableInfo[] _GetTables(string sql, string[] possibleTypes, QueryParameterCollection collection) {
      TableRecord rs = null;
      try {
        rs = this.ExecuteSimpleQuery(sql, collection);
        TableInfo[] ret = this.ReadTableInfos(rs, possibleTypes);
        this.WriteLog("Success getTables. tableCount:" + ret.Length, InfoLogLevel);
        return ret;
      } finally {
        if (rs != null) {
          rs.Close();
        }
      }
    }

    private TableInfo[] ReadTableInfos(TableRecord dataReader, string[] types) {
      ItemCollection<TableInfo> tables = new ItemCollection<TableInfo>();
      if (dataReader != null) {
        // Every result column except the five standard ones is kept by name and later attached to
        // each table as an extended property.
        ItemCollection<string> columns = dataReader.GetColumnNames();
        ItemCollection<string> columnList = new ItemCollection<string>();
        if (columns != null) {
          for (int i = 0; i < columns.GetCount(); i++) {
            string column = columns.ItemAt(i);
            if (StringHelper.IsKeyMatch("CatalogName", column) || StringHelper.IsKeyMatch("SchemaName", column) || StringHelper.IsKeyMatch("TableName", column) ||
                StringHelper.IsKeyMatch("TableType", column) || StringHelper.IsKeyMatch("Description", column)) {
              continue;
            }
            columnList.Add(column);
          }
        }

        while (dataReader.Read()) {
          // Missing standard fields default to empty strings, not null.
          string catalog = dataReader.GetString("CatalogName", "");
          string schema = dataReader.GetString("SchemaName", "");
          string table = dataReader.GetString("TableName", "");
          string tableType = dataReader.GetString("TableType", "");
          string descript = dataReader.GetString("Description", "");

          // With a type list, a row is kept only when its TableType matches one of the entries. A
          // null list keeps every row.
          if (types != null) {
            bool isFound = false;
            for (int i = 0; i < types.Length; i++) {
              if (StringHelper.IsKeyMatch(tableType, types[i])) {
                  isFound = true;
                  break;
              }
            }
            if (!isFound) {
              continue;
            }
          }

          // build extended properties
          ItemCollection<string> extendedProperties = null;
          // Extended properties alternate name and value, for example "Owner", "x", "Rows", "10".
          // The list stays null when there are no extra columns.
          if (columnList.GetCount() > 0) {
            extendedProperties = new ItemCollection<string>();
            for (int i = 0; i < columnList.GetCount(); i++) {
              extendedProperties.Add(columnList.ItemAt(i));
              extendedProperties.Add(dataReader.GetString(columnList.ItemAt(i)));
            }
          }

          tables.Add(new TableInfo(catalog, schema, table, tableType, null, descript, false, extendedProperties));
        }
      }

      // The array keeps the order in which the reader returned the rows.
      return tables.ToArrayOf(typeof(TableInfo));
    }

  }
}
