/*
 * Adapts a generic relational data-access base to a Microsoft Access database reached over OLE DB.
 * It reports one fixed catalog, "EvdeFen", and one schema named after the provider, "Access", and
 * it reads tables, columns and primary keys through the ADO.NET and OLE DB schema APIs. Loads are
 * funnelled through CreateTempTable and MergeTable. CreateTempTable builds an empty copy of a
 * source table with SELECT INTO. MergeTable then writes rows into the target with an UPDATE over a
 * RIGHT JOIN, keyed on the columns that SqlSchemaHelper marks as merge keys. Data conversion
 * rejects dates before 1753 unless the caller's options allow them to become null.
 */
namespace SqlNormalization {
	internal class AccessSqlProvider : RealDbDataAccess {
		public AccessSqlProvider(EvdeFen.Sql.IDataConnection connection) : base(connection) {
		}

		/// <summary>
		/// Built lazily on the first call and kept in realDbOptions2, so every later call returns
		/// that same instance with the capability list and the "data source" key property.
		/// </summary>
		public override EvdeFen.Sql.RealDbOption GetRealDbOptions() {
			if (realDbOptions2 == null) {
				realDbOptions2 = new EvdeFen.Sql.RealDbOption();
				realDbOptions2.SqlCap = new string[] {
					"CREATE",
					"DROP",
					"INSERT",
					"UPDATE",
					"DELETE",
					"MERGE",
					"BULKINSERT",
					"BULKUPDATE",
					"BULKDELETE"
				};
				realDbOptions2.KeyProperties = new string[] { "data source" };
				realDbOptions2.IsRealDb = true;
			}
			return realDbOptions2;
		}

		public override string GetDataAccessName() {
			return "AccessDataAccess";
		}

		/// <summary>
		/// The database shows one fixed catalog, "EvdeFen", matching GetCatalogName2.
		/// </summary>
		public override EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
			// Checks for an open connection before logging, then returns a new one-element array
			// on each call.
			this.ValidateOpenConnection();
			this.WriteLog("Invoking getCatalogs()", RealDbDataAccess.InfoLogLevel);
			this.WriteLog("Single Catalog:EvdeFen", RealDbDataAccess.InfoLogLevel);
			return new EvdeFen.Sql.CatalogInfo[] { new EvdeFen.Sql.CatalogInfo("EvdeFen", null) };
		}

		public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
			this.ValidateOpenConnection();
			this.WriteLog(StringHelper.FormatString("Invoking getSchemas({0})", new string[] { catalog }), RealDbDataAccess.InfoLogLevel);
			// A null catalog counts as a match. Any catalog other than "EvdeFen" yields an empty
			// array rather than an error.
			if (catalog != null && !StringHelper.IsKeyMatch(catalog, "EvdeFen")) {
				return new EvdeFen.Sql.SchemaInfo[0];
			}
			this.WriteLog(StringHelper.FormatString("Single Schema. Catalog:{0}, Schema:{1}", new string[] { "EvdeFen", GetProviderName() }), RealDbDataAccess.InfoLogLevel);
			return new EvdeFen.Sql.SchemaInfo[] { new EvdeFen.Sql.SchemaInfo("EvdeFen", GetProviderName(), null) };
		}

		public override ResultBuffer TransferRows(EvdeFen.Sql.IResultSet results, EvdeFen.Sql.SqlTable table, LoadOptions options) {
			// The flags are cleared on the object returned by Clone, and the base transfer then
			// runs with that reduced set.
			LoadOptions effectiveOptions = options.Clone();
			if (effectiveOptions.HasFlag(32)) {
				effectiveOptions.Flags &= ~32;
				this.LogWithModule(RealDbDataAccess.WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()), "The column type alteration is disabled.", new object[0]);
			}
			if (effectiveOptions.HasFlag(16)) {
				effectiveOptions.Flags &= ~16;
				this.LogWithModule(RealDbDataAccess.WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()), "The column size alteration is disabled.", new object[0]);
			}
			// Any nonzero mode is forced to 0, and a warning explains why.
			if (effectiveOptions.BackupManagerMode != 0) {
				effectiveOptions.BackupManagerMode = 0;
				this.LogWithModule(RealDbDataAccess.WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()), "The 'ROWS BACKUP MANAGER' is disabled, because it requires create table, drop table and rename table capabilities.", new object[0]);
			}
			return base.TransferRows(results, table, effectiveOptions);
		}

		public override EvdeFen.Sql.SqlTable CreateTempTable(EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable tempTable, bool dropExisting, LoadOptions options) {
			// Catalog, schema and name each go through NormalizeIdentifier. The rebuilt table is
			// used both for the lookup and the SQL, and it is what the method returns.
			string name = NormalizeIdentifier(tempTable.GetName());
			EvdeFen.Sql.SqlTable normalizedTable = EvdeFen.Sql.SqlTable.CreateBuilder(NormalizeIdentifier(tempTable.GetCatalog()), NormalizeIdentifier(tempTable.GetSchema()), name).Build();
			string tempTableName = BuildTableName(normalizedTable);
			string sourceTableName = BuildTableName(source);
			if (dropExisting) {
				// The DROP is attempted only when dropExisting is set and GetTables finds a table
				// with that name.
				EvdeFen.Sql.TableInfo[] existing = GetTables(normalizedTable.GetCatalog(), normalizedTable.GetSchema(), normalizedTable.GetName(), (string[])null);
				if (existing.Length > 0) {
					try {
						string dropSql = StringHelper.FormatString("DROP TABLE {0}", new string[] { tempTableName });
						ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(dropSql, (EvdeFen.Sql.SqlStatement)null, EvdeFen.Sql.StatementType.UNKNOWN), 1), (EvdeFen.Sql.QueryParameterCollection)null, 0);
					} catch (System.Exception ex) {
						// A failed drop is only logged at info level. The CREATE below still runs
						// and fails on its own if the table remains.
						this.WriteLog(StringHelper.FormatString("Dropping '{0}' table is failed. {1}", new string[] { tempTableName, StringHelper.GetMessage(ex) }), RealDbDataAccess.InfoLogLevel);
					}
				}
			}
			// WHERE 1=0 matches no rows, so SELECT INTO creates the temp table with the source's
			// columns but no data, for example SELECT * INTO tmp FROM src WHERE 1=0;.
			string createSql = StringHelper.FormatString("SELECT * INTO {0} FROM {1} WHERE 1=0;", new string[] { tempTableName, sourceTableName });
			ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(createSql, (EvdeFen.Sql.SqlStatement)null, EvdeFen.Sql.StatementType.UNKNOWN), 1), (EvdeFen.Sql.QueryParameterCollection)null, 0);
			return normalizedTable;
		}

		public override void MergeTable(EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, LoadOptions options) {
			string name = NormalizeIdentifier(target.GetName());
			EvdeFen.Sql.SqlTable normalizedTable = EvdeFen.Sql.SqlTable.CreateBuilder(NormalizeIdentifier(target.GetCatalog()), NormalizeIdentifier(target.GetSchema()), name).Build();
			string targetTableName = BuildTableName(normalizedTable);
			// Columns are read from the normalized target, so their order and merge-key flags come
			// from the live table, not from the source.
			EvdeFen.Sql.ColumnInfo[] columns = GetColumns(normalizedTable.GetCatalog(), normalizedTable.GetSchema(), normalizedTable.GetName(), null);
			ItemCollection<string> columnNames = new ItemCollection<string>();
			ItemCollection<int> keyIndexes = new ItemCollection<int>();
			for (int i = 0; i < columns.Length; i++) {
				EvdeFen.Sql.ColumnInfo column = columns[i];
				columnNames.Add(column.GetColumnName());
				// Key positions are recorded as indexes into columnNames. BuildUpdateJoinSql uses
				// them to decide which columns go into the ON clause.
				if (SqlSchemaHelper.IsMergeKeyColumn(column, options)) {
					keyIndexes.Add(i);
				}
			}
			int[] keys = new int[keyIndexes.GetCount()];
			for (int i = 0; i < keys.Length; i++) {
				keys[i] = keyIndexes.ItemAt(i);
			}
			string updateSql = BuildUpdateJoinSql(targetTableName, BuildTableName(source), columnNames, keys);
			ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(updateSql, (EvdeFen.Sql.SqlStatement)null, EvdeFen.Sql.StatementType.UNKNOWN), 1), (EvdeFen.Sql.QueryParameterCollection)null, 0);
		}

		public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {
			this.ValidateOpenConnection();
			// Only catalog, schema and table are logged. The column argument is not used for
			// filtering below.
			this.WriteLog(StringHelper.FormatString("Invoking getColumns({0}, {1}, {2})", new string[] { catalog, schema, table }), RealDbDataAccess.WarningLogLevel);
			// Primary keys are looked up by table name alone, with null catalog and schema.
			ItemCollection<string> primaryKeys = GetPrimaryKeyList(null, null, table);
			System.Data.Common.DbConnection connection = Connection;
			// The third restriction of the ADO.NET "Columns" collection is the table name. The
			// first two are left null, so only the table name filters the rows.
			System.Data.DataTable schemaTable = connection.GetSchema("Columns", new string[] { null, null, table });
			// Sorting the default view by ORDINAL_POSITION and copying it with ToTable makes
			// ReadColumns see the columns in their defined order.
			schemaTable.DefaultView.Sort = "ORDINAL_POSITION";
			schemaTable = schemaTable.DefaultView.ToTable();
			TableRecord record = new TableRecord(schemaTable);
			return this.ReadColumns(record, primaryKeys, catalog, schema, table);
		}

		internal override ItemCollection<string> GetPrimaryKeyList(string catalog, string schema, string table) {
			ItemCollection<string> keys = new ItemCollection<string>();
			System.Data.Common.DbConnection connection = Connection;
			// Primary keys come only from OLE DB's GetOleDbSchemaTable. Any other connection type
			// throws here.
			System.Data.OleDb.OleDbConnection oleDbConnection = connection as System.Data.OleDb.OleDbConnection;
			if (oleDbConnection == null) {
				throw ErrorMessages.CreateException("AccessDataAccess", "The Access only support the OleDbConnection.", new object[0]);
			}
			System.Data.DataTable primaryKeys = oleDbConnection.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Primary_Keys, new object[] { catalog, schema, table });
			foreach (System.Data.DataRow row in primaryKeys.Rows) {
				// The as cast turns a DBNull COLUMN_NAME into a null entry.
				keys.Add(row["COLUMN_NAME"] as string);
			}
			return keys;
		}

		protected internal override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, bool tables) {
			System.Data.Common.DbConnection connection = Connection;
			// The OLE DB "Tables" restrictions are catalog, schema, table name and table type.
			// Only the name and the type are set here, so catalog and schema are passed to
			// ReadTables but do not filter the query.
			string[] restrictions = new string[4];
			restrictions[2] = table;
			restrictions[3] = tables ? "TABLE" : "VIEW";
			TableRecord record = new TableRecord(connection.GetSchema("Tables", restrictions));
			return this.ReadTables(record, catalog, schema, tables);
		}

		public override string GetProviderName() {
			return "Access";
		}

		/// <summary>
		/// Both properties are required and are written in a fixed order. For example, Provider P
		/// and Data Source D give "Provider=P;Data Source=D;". Values are appended as given.
		/// </summary>
		protected internal override string BuildConnectionString(KeyedMap<string, string> properties) {
			SqlTextBuilder builder = new SqlTextBuilder();
			string provider = properties.GetValue("Provider");
			if (StringHelper.IsNullOrEmpty(provider)) {
				throw new CodedException("Access", "You must provide a Provider to connect access.");
			}
			builder.Append("Provider=").Append(provider).Append(";");
			string dataSource = properties.GetValue("Data Source");
			if (StringHelper.IsNullOrEmpty(dataSource)) {
				throw new CodedException("Access", "You must provide a Data Source to connect access.");
			}
			builder.Append("Data Source=").Append(dataSource).Append(";");
			return builder.ToString();
		}

		protected internal override ConnectionTypeInfo CreateSqlDialect(string name, string version, KeyedMap<string, string> properties) {
			// The name and the rebuild options decide the dialect. The version and properties are
			// ignored.
			return new DataCursor(name, CreateRebuildOptions());
		}

		protected internal override DataAccessOptions2 CreateCapabilities() {
			return new DataAccessOptions2(this, false, false);
		}

		protected internal override string GetCatalogName2(TableRecord record) {
			// Every record maps to the fixed catalog "EvdeFen", in line with GetCatalogs.
			return "EvdeFen";
		}

		protected internal override string GetSchemaName2(TableRecord record) {
			return GetProviderName();
		}

		protected internal override string GetIdentityValueSql(string column, string catalog, string schema, string table) {
			// Only the column name is used. @@Identity is returned under that alias, for example
			// SELECT @@Identity AS Id for column Id.
			return StringHelper.FormatString("SELECT @@Identity AS {0}", new string[] { column });
		}

		protected internal override System.Data.DbType MapDbType(System.Data.DbType type) {
			// DateTime parameters are sent as DbType.Object. Every other type passes through
			// unchanged.
			if (type == System.Data.DbType.DateTime) {
				return System.Data.DbType.Object;
			}
			return type;
		}

		public override object ConvertValue(object value, int dataType, int options) {
			if (value == null) {
				return null;
			}
			// Dates before 1753 are handled here, ahead of the base conversion. For example,
			// 1700-01-01 becomes null when the InvalidDateMode bit is set in options and throws
			// otherwise. Later dates and non-date values go to base.ConvertValue.
			if (value is System.DateTime && ((System.DateTime)value).Year < 1753) {
				if ((options & RealDbDataAccess.InvalidDateMode) > 0) {
					return null;
				}
				throw ExceptionMessageBuilder.Create("SQLException", "Value [{0}] does not fall within the expected range,", new object[] { value.ToString() });
			}
			return base.ConvertValue(value, dataType, options);
		}

		public override void SetCommandTimeout(System.Data.Common.DbCommand command, int timeout) {
			// The timeout is assigned directly to the command with no adjustment.
			command.CommandTimeout = timeout;
		}

		public override EvdeFen.Sql.RebuildOptions CreateRebuildOptions() {
			// The first two patterns wrap a name in square brackets and prefix it with @. The
			// boolean arguments are passed as they stand.
			return new EvdeFen.Sql.RebuildOptions("[{0}]", "@{0}", false, true, false, false, false);
		}

		protected internal override DataAccessBase CreateLogger() {
			// The cast requires the base logger to be a TableSyncWriter, or an
			// InvalidCastException is thrown. Transactions are then turned off on it.
			TableSyncWriter writer = (TableSyncWriter)base.CreateLogger();
			writer.SetUseTransaction(false);
			return writer;
		}

		protected internal override int GetDataTypeCodeFromName(string typeName) {
			// The type name is parsed as an integer (with 0 passed as the fallback) and read as an
			// OleDbType value. For example, "3" is OleDbType.Integer, which maps to 11.
			System.Data.OleDb.OleDbType oleDbType = (System.Data.OleDb.OleDbType)StringHelper.ParseInt(typeName, 0);
			switch (oleDbType) {
			case System.Data.OleDb.OleDbType.SmallInt:
				return 10;
			case System.Data.OleDb.OleDbType.Integer:
				return 11;
			case System.Data.OleDb.OleDbType.Date:
				return 6;
			case System.Data.OleDb.OleDbType.Boolean:
				return 3;
			case System.Data.OleDb.OleDbType.Single:
				return 15;
			case System.Data.OleDb.OleDbType.Double:
				return 8;
			case System.Data.OleDb.OleDbType.Binary:
				return 1;
			case System.Data.OleDb.OleDbType.WChar:
				return 16;
			case System.Data.OleDb.OleDbType.Currency:
				return 7;
			default:
				// Any OleDbType without a case, including a parse fallback that hits no case,
				// throws with the type named in the message.
				throw this.CreateDataAccessException(string.Concat("Does not support data type: ", oleDbType, "."));
			}
		}

		protected internal override DataTypeList GetDefaultDataTypes() {
			// Several DataType codes appear twice with different sizes: 16 and 23 each have a
			// 255-size VARCHAR and an int.MaxValue LONGTEXT, and 1 has two LONGBINARY entries
			// differing only in SqlTypeName.
			DataTypeList types = new DataTypeList();
			types.Add(new DataTypeInfo2 {
				TypeName = "VARCHAR", DataType = 16, ColumnSize = 255, CreateFormat = "VARCHAR", CreateParameters = null,
				SqlTypeName = "VARCHAR", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "LONGTEXT", DataType = 16, ColumnSize = int.MaxValue, CreateFormat = "LONGTEXT", CreateParameters = null,
				SqlTypeName = "VARCHAR", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "VARCHAR", DataType = 23, ColumnSize = 255, CreateFormat = "VARCHAR", CreateParameters = null,
				SqlTypeName = "CHAR", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			// This entry is the only one with an AlternateDataType, 16, set.
			types.Add(new DataTypeInfo2 {
				TypeName = "LONGTEXT", AlternateDataType = 16, DataType = 23, ColumnSize = int.MaxValue, CreateFormat = "LONGTEXT", CreateParameters = null,
				SqlTypeName = "CHAR", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "BIT", DataType = 3, ColumnSize = 1, CreateFormat = "BIT", CreateParameters = null,
				SqlTypeName = "BIT", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "LONGBINARY", DataType = 1, ColumnSize = int.MaxValue, CreateFormat = "LONGBINARY", CreateParameters = null,
				SqlTypeName = "BINARY", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "LONGBINARY", DataType = 1, ColumnSize = int.MaxValue, CreateFormat = "LONGBINARY", CreateParameters = null,
				SqlTypeName = "VARBINARY", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "LONG", DataType = 12, ColumnSize = 19, CreateFormat = "LONG", CreateParameters = null,
				SqlTypeName = "BIGINT", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "LONG", DataType = 11, ColumnSize = 19, CreateFormat = "LONG", CreateParameters = null,
				SqlTypeName = "INTEGER", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "SHORT", DataType = 10, ColumnSize = 5, CreateFormat = "SHORT", CreateParameters = null,
				SqlTypeName = "SMALLINT", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "SINGLE", DataType = 15, ColumnSize = 24, CreateFormat = "SINGLE", CreateParameters = null,
				SqlTypeName = "FLOAT", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "DOUBLE", DataType = 8, ColumnSize = 53, CreateFormat = "DOUBLE", CreateParameters = null,
				SqlTypeName = "DOUBLE", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "CURRENCY", DataType = 7, ColumnSize = 53, CreateFormat = "CURRENCY", CreateParameters = null,
				SqlTypeName = "DECIMAL", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "DATETIME", DataType = 5, ColumnSize = 8, CreateFormat = "DATETIME", CreateParameters = null,
				SqlTypeName = "DATE", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "DATETIME", DataType = 17, ColumnSize = 8, CreateFormat = "DATETIME", CreateParameters = null,
				SqlTypeName = "TIME", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			types.Add(new DataTypeInfo2 {
				TypeName = "DATETIME", DataType = 6, ColumnSize = 8, CreateFormat = "DATETIME", CreateParameters = null,
				SqlTypeName = "TIMESTAMP", IsSearchable = true, IsNullable = true, LiteralPrefix = null, LiteralSuffix = null
			});
			return types;
		}

		/// <summary>
		/// Builds one UPDATE over a RIGHT JOIN of target A and source B. Key columns form the ON
		/// clause joined by AND, and every column, keys included, is assigned from B. For example,
		/// columns ID and Name with key index 0 give UPDATE t AS A RIGHT JOIN s AS B ON (A.ID=B.ID)
		/// SET A.ID=B.ID,A.Name=B.Name, with each name passed through QuoteIdentifier.
		/// </summary>
		private string BuildUpdateJoinSql(string targetTable, string sourceTable, ItemCollection<string> columnNames, int[] keyIndexes) {
			SqlTextBuilder joinCondition = new SqlTextBuilder();
			SqlTextBuilder assignments = new SqlTextBuilder();
			for (int i = 0; i < columnNames.GetCount(); i++) {
				string columnName = columnNames.ItemAt(i);
				// The inner loop checks every key index, so an index listed twice adds the same
				// condition twice.
				for (int k = 0; k < keyIndexes.Length; k++) {
					if (keyIndexes[k] == i) {
						if (joinCondition.GetLength() > 0) {
							joinCondition.Append(" AND ");
						}
						joinCondition.Append("A.").Append(QuoteIdentifier(columnName)).Append("=B.").Append(QuoteIdentifier(columnName));
					}
				}
				if (assignments.GetLength() > 0) {
					assignments.Append(",");
				}
				assignments.Append("A.").Append(QuoteIdentifier(columnName)).Append("=B.").Append(QuoteIdentifier(columnName));
			}
			// With no key indexes the ON clause is empty parentheses. With no columns the SET part
			// is omitted.
			return string.Concat(new string[] {
				"UPDATE ",
				targetTable,
				" AS A RIGHT JOIN ",
				sourceTable,
				" AS B ON (",
				joinCondition.ToString(),
				")",
				assignments.GetLength() > 0 ? " SET " + assignments.ToString() : ""
			});
		}

		/// <summary>
		/// Returns true when the name is non-empty and contains "sqlite" or "System.Data.OleDb",
		/// ignoring case. A null or empty name returns false.
		/// </summary>
		public static bool IsAccessProvider(string providerName) {
			return !StringHelper.IsNullOrEmpty(providerName) && (StringHelper.ContainsIgnoreCase(providerName, "sqlite") || StringHelper.ContainsIgnoreCase(providerName, "System.Data.OleDb"));
		}
	}
}
