/*
 * Adapts the shared real-database data access layer to SQLite. It reports one fixed catalog,
 * "EvdeFen", and one schema named after the provider, and reads table, view and column metadata
 * through ADO.NET GetSchema collections. It also builds REPLACE INTO upsert commands and empty
 * table copies, and converts values before they are written. BuildConnectionString produces a
 * "Data Source=" string, and once a connection opens, OnConnectionOpened may switch on
 * ParseViaFramework for UNC paths. PrepareUpsertCommand and SetUpsertParameters share a DataTable
 * whose columns line up one-to-one with the command parameters. A nested visitor rewrites INDEXOF
 * calls into INSTR minus one.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Reflection;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// SQLite向けDataAccess
    /// </summary>
    internal class CacheDriverChecker : RealDbDataAccess
    {

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="connection">接続</param>
        public CacheDriverChecker(IDataConnection connection) : base(connection)
        {
        }

        /// <summary>
        /// 独自のデータベースオプションを取得します。
        /// </summary>
        /// <returns>データベースオプション</returns>
        public override RealDbOption GetRealDbOptions()
        {
            // Built on the first call and cached in realDbOptions2, so every later call returns
            // the same object and any change a caller makes to it is seen by all later callers.
            if (realDbOptions2 == null)
            {
                realDbOptions2 = new RealDbOption();
                realDbOptions2.AllowMultipleConnections = false;
                // This key matches the "Data Source=" entry that BuildConnectionString writes.
                realDbOptions2.KeyProperties = new String[] { "data source" };
                realDbOptions2.SupportTransaction = true;
                realDbOptions2.IsRealDb = true;
            }
            return realDbOptions2;
        }

        /// <summary>
        /// データアクセスクラスの名前を取得します
        /// </summary>
        /// <returns>データアクセスクラスの名前</returns>
        public override string GetDataAccessName()
        {
            return "SQLiteDataAccess";
        }

        /// <summary>
        /// カタログ一覧を取得する。
        /// </summary>
        /// <returns>カタログ一覧</returns>
        public override CatalogInfo[] GetCatalogs()
        {
            ValidateOpenConnection();
            WriteLog("Invoking getCatalogs()", InfoLogLevel);
            WriteLog("Single Catalog:EvdeFen", InfoLogLevel);
            // The catalog name is fixed and equals what GetCatalogName2 returns, so catalog lists
            // and key metadata always agree.
            return new CatalogInfo[] { new CatalogInfo("EvdeFen", null) };
        }

        /// <summary>
        /// スキーマ一覧を取得する。
        /// </summary>
        /// <param name="catalog">カタログ</param>
        /// <returns>スキーマ一覧</returns>
        public override SchemaInfo[] GetSchemas(string catalog)
        {
            ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getSchemas({0})", new string[] { catalog }), InfoLogLevel);
            // A null catalog matches everything, while any catalog other than EvdeFen yields an
            // empty result.
            if (catalog != null && !StringHelper.IsKeyMatch(catalog, "EvdeFen"))
                return new SchemaInfo[0];
            // The schema name is the provider name ("SQLite"), the same value GetSchemaName2
            // returns for key metadata.
            WriteLog(StringHelper.FormatString("Single Schema. Catalog:{0}, Schema:{1}", new string[] { "EvdeFen", GetProviderName() }), InfoLogLevel);
            return new SchemaInfo[] { new SchemaInfo("EvdeFen", GetProviderName(), null) };
        }

        /// <summary>
        /// プライマリキー一覧を取得する。
        /// </summary>
        /// <param name="catalog">カタログ</param>
        /// <param name="schema">スキーマ</param>
        /// <param name="table">テーブル</param>
        /// <returns>プライマリキー一覧</returns>
        public override PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
        {
            // Catalog and schema are ignored; only the table name reaches the helper.
            return GetSqlitePrimaryKeyInfos(table);
        }

        /// <summary>
        /// 外部キー一覧を取得する。
        /// </summary>
        /// <param name="catalog">カタログ</param>
        /// <param name="schema">スキーマ</param>
        /// <param name="table">テーブル</param>
        /// <param name="direction">方向</param>
        /// <returns>外部キー一覧</returns>
        public override ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int direction)
        {
            // As with primary keys, catalog and schema are dropped and the table and direction are
            // passed on unchanged.
            return GetSqliteForeignKeyInfos(table, direction);
        }

        /// <see cref="RealDbDataAccess.TransferRows(IResultSet,SqlTable,LoadOptions)"/>
        public override ResultBuffer TransferRows(IResultSet resultSet, SqlTable table, LoadOptions originalOptions)
        {
            // All later edits act on the result of K() rather than on originalOptions, and that
            // result is what the base class receives.
            LoadOptions options = originalOptions.K();
            // When A(1) holds, bit 32 and then bit 16 are each cleared from u if J reports them,
            // with one warning logged per cleared bit. For example, u = 48 becomes 0 and logs both
            // warnings.
            if (options.A(1))
            {
                if (options.J(32))
                {
                    options.u &= ~32;
                    LogWithModule(WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()), "The column data type alteration is disabled.", new object[0]);
                }
                if (options.J(16))
                {
                    options.u &= ~16;
                    LogWithModule(WarningLogLevel, LogModule.SqlCache.WithConnId(GetUserConnectionId()), "The column size alteration is disabled.", new object[0]);
                }
            }
            // The base transfer sees the options with those bits removed.
            return base.TransferRows(resultSet, table, options);
        }

        /// <see cref="RealDbDataAccess.PrepareUpsertCommand(SqlTable,ColumnInfo[],int[],out DataTable)"/>
        public override DbCommand PrepareUpsertCommand(SqlTable table, ColumnInfo[] allColumns, int[] selectedIndices, out DataTable dataTable)
        {
            // The rebuildOptions field is used to quote column names and to name parameters in the
            // SQL text. Parameter objects are named with a fresh CreateRebuildOptions result
            // further down.
            RebuildOptions roptions = rebuildOptions;

            SqlTextBuilder csb = new SqlTextBuilder();
            SqlTextBuilder vsb = new SqlTextBuilder();
            // Entries of -1 are skipped, but parameter numbers come from the position in
            // selectedIndices. For example, {4, -1, 2} gives @p1 for column 4 and @p3 for column
            // 2, with no @p2.
            for (int i = 0; i < selectedIndices.Length; i++)
            {
                if (selectedIndices[i] == -1)
                    continue;
                ColumnInfo column = allColumns[selectedIndices[i]];
                // Separators are appended to both builders together, so the column list and the
                // value list stay the same length and order.
                if (csb.P() > 0)
                {
                    csb.Append(",");
                    vsb.Append(",");
                }
                csb.Append(roptions.QuoteIdentifierWithDot(column.GetColumnName()));
                vsb.Append(new SqlValueExpression("@p" + (i + 1)).GetValueAsNamedParameter(roptions));
            }
            string tableName = BuildTableName(table);
            // REPLACE INTO makes SQLite delete any row that conflicts on a unique key before
            // inserting. For example, columns a and b give "REPLACE INTO T (a,b) VALUES (@p1,@p2)"
            // with the name quoting and parameter form taken from roptions.
            string sql = "REPLACE INTO " + tableName + " (" + csb.ToString() + ") VALUES (" + vsb.ToString() + ")";

            RebuildOptions roptions2 = CreateRebuildOptions();
            DbCommand command = GetDbConnection().CreateCommand();
            command.CommandText = sql;
            // With UpdateRowSource.None, nothing returned by the command is copied back into the
            // DataTable rows.
            command.UpdatedRowSource = UpdateRowSource.None;

            dataTable = new DataTable();

            // This loop walks the same indices with the same i, so each parameter gets the same @p
            // number as its placeholder in the SQL.
            for (int i = 0; i < selectedIndices.Length; i++)
            {
                if (selectedIndices[i] == -1)
                    continue;
                ColumnInfo column = allColumns[selectedIndices[i]];
                DbParameter parameter = command.CreateParameter();
                parameter.SourceColumn = column.GetColumnName();
                // The column's numeric type code is cast straight to DbType.
                parameter.DbType = (DbType)column.GetDataType();
                parameter.ParameterName = new SqlValueExpression("@p" + (i + 1)).GetValueAsNamedParameter(roptions2);
                command.Parameters.Add(parameter);

                // Every DataTable column is typed object and added in parameter order, and the
                // parameter's SourceColumn carries the same name, so a row's values feed the
                // parameters by name.
                dataTable.Columns.Add(new DataColumn(column.GetColumnName(), typeof(object)));
            }
            return command;
        }

        public override void SetUpsertParameters(DataTable table, object[] values)
        {
            // The values must follow the DataTable's column order, that is, the selected columns
            // without the -1 entries. DataRowCollection.Add throws if more values are given than
            // there are columns.
            table.Rows.Add(values);
        }

        /// <see cref="RealDbDataAccess.CreateTempTable(SqlTable,SqlTable,bool,LoadOptions)"/>
        public override SqlTable CreateTempTable(SqlTable src, SqlTable distTableHint, bool overwrite, LoadOptions newCd)
        {
            // The name, catalog and schema are all normalized, but BuildTableName later keeps only
            // the name.
            string distTableName = NormalizeIdentifier(distTableHint.GetName());
            SqlTable distTable = SqlTable.CreateBuilder(NormalizeIdentifier(distTableHint.GetCatalog()), NormalizeIdentifier(distTableHint.GetSchema()), distTableName).Build();

            string distTableEsc = BuildTableName(distTable);
            string srcTableEsc = BuildTableName(src);

            // Without overwrite, an existing table of that name is kept, and the CREATE below then
            // fails in SQLite.
            if (overwrite)
            {
                string drop = StringHelper.FormatString("DROP TABLE IF EXISTS {0};\n", new string[] { distTableEsc });
                SQLQuery SQLQuery1 = new SQLQuery(new SqlParser(drop, null, StatementType.DROP), 1);
                ExecuteWithDefaultTimeout(SQLQuery1, null, 0);
            }
            // WHERE 1=0 selects no rows, so the new table takes the source's columns but is empty.
            string create = StringHelper.FormatString("CREATE TABLE {0} AS SELECT * FROM {1} WHERE 1=0;", new string[] { distTableEsc, srcTableEsc });
            SQLQuery SQLQuery = new SQLQuery(new SqlParser(create, null, StatementType.CREATE), 1);
            ExecuteWithDefaultTimeout(SQLQuery, null, 0);

            // The caller gets the normalized table, which may differ from distTableHint.
            return distTable;
        }

        /// <see cref="RealDbDataAccess.GetTables(string,string,string,bool)"/>
        protected internal override TableInfo[] GetTables(string catalog, string schema, string table, bool asTable)
        {
            ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getTables({0}, {1}, {2})", new string[] { catalog, schema, table }), InfoLogLevel);
            TableRecord reader;
            // Tables are restricted by name and by type "TABLE", and views by name only. Catalog
            // and schema are passed as null to GetSchema and are applied only by ReadTables.
            if (asTable)
                reader = new TableRecord(Connection.GetSchema("Tables", new String[] { null, null, table, "TABLE" }));
            else
                reader = new TableRecord(Connection.GetSchema("Views", new String[] { null, null, table }));
            return ReadTables(reader, catalog, schema, asTable);
        }


        /// <see cref="RealDbDataAccess.OnConnectionOpened(DbConnection)"/>
        protected internal override void OnConnectionOpened(DbConnection conn)
        {
            // The base setup runs before ParseViaFramework is considered.
            base.OnConnectionOpened(conn);
            setParseViaFramework(conn);
        }

        /// <see cref="RealDbDataAccess.GetColumns(string,string,string,string)"/>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string table, string column)
        {
            ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getColumns({0}, {1}, {2})", new string[] { catalog, schema, table }), WarningLogLevel);
            TableRecord reader = new TableRecord(Connection.GetSchema("Columns", new String[] { null, null, table }));
            // A new empty collection is passed as existColumns, so ReadColumns starts with nothing
            // recorded.
            return ReadColumns(reader, new ItemCollection<string>(), catalog, schema, table);
        }

        /// <see cref="RealDbDataAccess.GetProcedures(string, string, string)"/>
        public override SpInfo[] GetProcedures(string catalog, string schema, string procedure)
        {
            ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getProcedures({0}, {1})", new string[] { catalog, schema }), InfoLogLevel);
            // No stored procedures are reported; the call only checks the connection and logs.
            return new SpInfo[0];
        }

        /// <see cref="RealDbDataAccess.GetProcedureParameters(string, string, string)"/>
        public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
        {
            ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getProcedureParameters({0}, {1}, {2})", new string[] { catalog, schema, procedure }), InfoLogLevel);
            // Procedure parameters are likewise always an empty array.
            return new SpParameterInfo[0];
        }

        /// <see cref="RealDbDataAccess.GetProviderName()"/>
        public override string GetProviderName()
        {
            return "SQLite";
        }

        /// <see cref="RealDbDataAccess.CreateSqlDialect(string, string, KeyedMap{string, string})"/>
        protected internal override ConnectionTypeInfo CreateSqlDialect(string connectionClass, string connectionString, KeyedMap<string, string> queryString)
        {
            // The arguments are ignored, so every connection gets the same dialect.
            return ConnectionTypeInfo.Q("System.Data.SQLite");
        }

        /// <see cref="RealDbDataAccess.CreateCapabilities()"/>
        protected internal override DataAccessOptions2 CreateCapabilities()
        {
            // Both constructor flags are false: LIKE wildcard matching and bulk UPDATE are both
            // off.
            return new SqliteExpressionVisitor(this, false, false);
        }

        /// <see cref="RealDbDataAccess.GetCatalogName2(TableRecord)"/>
        protected internal override string GetCatalogName2(TableRecord reader)
        {
            // The reader is ignored, so every record gets "EvdeFen".
            return "EvdeFen";
        }

        /// <see cref="RealDbDataAccess.GetSchemaName2(TableRecord)"/>
        protected internal override string GetSchemaName2(TableRecord reader)
        {
            // The reader is ignored, so every record gets the provider name.
            return GetProviderName();
        }

        /// <see cref="RealDbDataAccess.BuildConnectionString(KeyedMap{string, string})"/>
        protected internal override string BuildConnectionString(KeyedMap<string, string> typeProps)
        {
            // "database" is tried first and "datasource" only when it is null. A database value of
            // "" is not null, so datasource is not consulted and the empty check below throws.
            string url = typeProps.v("database");
            if (url == null)
            {
                url = typeProps.v("datasource");
            }
            if (url == null || url.Length == 0)
            {
                throw new CodedException("SQLite",
                        "You must provide a value for the database to connect to.");
            }

            // If this check on the path returns false, the connection string is never built and a
            // not-found error naming the path is thrown.
            bool isExist = StringHelper.IsNullInput(new LogFile(url));
            if (!isExist)
            {
                throw new CodedException("SQLite",
                        "The specified database could not be found: "
                                + url + ".");
            }
            SqlTextBuilder connectionString = new SqlTextBuilder();
            // Only the path is carried over. For example, url C:\x.db gives "Data Source=C:\x.db",
            // and any other properties in typeProps are left out.
            connectionString.Append("Data Source=").Append(url);
            return connectionString.ToString();
        }

        /// <see cref="RealDbDataAccess.CreateColumnInfo(TableRecord, ItemCollection{string}, string, string, string)"/>
        protected internal override ColumnInfo CreateColumnInfo(TableRecord reader, ItemCollection<string> existColumns, string catalog, string schema, string table)
        {
            // Catalog, schema and table fall back to the caller's arguments when the reader
            // supplies its default.
            string cCatalog = reader.GetString("table_catalog", catalog);
            string cSchema = reader.GetString("table_schema", schema);
            string cTable = reader.GetString("table_name", table);
            string cColumn = reader.GetString("column_name");
            int cType = GetDataTypeCodeFromName(reader.GetString("data_type"));
            // The length comes from the first of datetime_precision, numeric_precision and
            // character_maximum_length that the reader yields, else 2000. For example, a text
            // column with a maximum length of 100 and no precisions gives 100.
            int cLength = reader.GetInt("datetime_precision",
                (reader.GetInt("numeric_precision",
                (reader.GetInt("character_maximum_length", 2000)))));
            // The fixed code -99 is passed, so searchability is decided from the data type name
            // alone.
            string cIsSearchable = GetIsSearchable(-99, reader.GetString("data_type"));
            // The custom attributes form a flat key, value, key, value list: "SystemDataType",
            // then the type name, then "isSearchable", then its value.
            ItemCollection<string> cCustomAttrs = new ItemCollection<string>();
            cCustomAttrs.Add("SystemDataType");
            cCustomAttrs.Add(RealDbDataAccess.GetTypeName(cType));
            cCustomAttrs.Add("isSearchable");
            cCustomAttrs.Add(cIsSearchable);

            // Nullability, read-only, primary key and autoincrement come from the reader's flag
            // columns. The other flags and the 0 are fixed for every column.
            return new ColumnInfo(reader.GetInt("ordinal_position"), cCatalog, cSchema, cTable,
                cColumn, cType, 0, cLength,
                ColumnSizeCalculator.d(cType, cLength), reader.GetInt("numeric_scale"),
                false, true, false,
                reader.GetBool("isnullable"), reader.GetBool("ISREADONLY"), reader.GetBool("PRIMARY_KEY"),
                reader.GetBool("AUTOINCREMENT"),
                null, null, cCustomAttrs);
        }

        /// <see cref="RealDbDataAccess.CreatePrimaryKeyInfo(TableRecord, string, string)"/>
        protected internal override PrimaryKeyInfo CreatePrimaryKeyInfo(TableRecord reader, string catalog, string table)
        {
            // Catalog and schema always come from the fixed overrides, not from the record or the
            // arguments.
            return new PrimaryKeyInfo(reader.GetShort("KEY_SEQ"), reader.GetString("PK_NAME"),
                GetCatalogName2(reader), GetSchemaName2(reader), reader.GetString("TABLE_NAME"),
                reader.GetString("COLUMN_NAME"), null);
        }

        /// <see cref="RealDbDataAccess.BuildForeignKeyInfo(TableRecord, string, string)"/>
        protected internal override ForeignKeyInfo BuildForeignKeyInfo(TableRecord reader, string catalog, string table)
        {
            // Both the referenced and the referencing side get the same fixed catalog and schema;
            // only table and column names come from the record.
            return new ForeignKeyInfo(reader.GetShort("KEY_SEQ"),
                GetCatalogName2(reader), GetSchemaName2(reader), reader.GetString("PKTABLE_NAME"), reader.GetString("PKCOLUMN_NAME"),
                GetCatalogName2(reader), GetSchemaName2(reader), reader.GetString("FKTABLE_NAME"), reader.GetString("FKCOLUMN_NAME"),
                reader.GetString("PK_NAME"), reader.GetString("FK_NAME"),
                reader.GetInt("DEFERRABILITY"), null);
        }

        /// <see cref="RealDbDataAccess.GetIdentityValueSql(string, string, string, string)"/>
        protected internal override string GetIdentityValueSql(string column, string catalog, string schema, string table)
        {
            // The largest existing value in the column is returned under the column's own name.
            // For example, column id on table T gives "SELECT MAX(id) AS id FROM " followed by the
            // bare table name from BuildTableName.
            return StringHelper.FormatString("SELECT MAX({0}) AS {1} FROM {2}", new string[] { column, column, BuildTableName(SqlTable.CreateBuilder(catalog, schema, table).Build()) });
        }

        /// <see cref="RealDbDataAccess.MapDbType(DbType)"/>
        protected internal override DbType MapDbType(DbType type)
        {
            // Boolean is sent as Int32; every other type passes through unchanged.
            switch (type)
            {
                case DbType.Boolean:
                    return DbType.Int32;
            }
            return type;
        }

        /// <see cref="RealDbDataAccess.ConvertValue(object, int, int)"/>
        public override object ConvertValue(object value, int asqtype, int javatype)
        {
            // Null returns null before any conversion, including the base one.
            if (value == null)
                return null;
            switch (asqtype)
            {
                case 17:
                    // For type code 17, the value is returned as a string by one of three
                    // branches. Any other value type leaves the switch and goes to the bool check
                    // and the base conversion.
                    if (value is TimeSpanValue)
                        return value.ToString();
                    if (value is System.TimeSpan)
                        return ((System.TimeSpan)value).ToString("hh':'mm':'ss'.'fff");
                    if (value is DateValue)
                    {
                        DateValue b_0 = (DateValue)value;
                        // The Ticks of uj() minus a fixed offset become a TimeSpan. Only its hour,
                        // minute, second and millisecond parts are written, so whole days are
                        // dropped.
                        System.TimeSpan ts = new System.TimeSpan(b_0.uj().Ticks - 621355968000000000L);
                        return string.Format("{0:d2}:{1:d2}:{2:d2}.{3:d3}", 
                            ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds);
                    }
                    break;
            }
            // For type code 3, true becomes 1 and false becomes 0 before the base conversion runs.
            if (asqtype == 3 && value is bool)
            {
                bool b = (bool)value;
                value = b ? 1 : 0;
            }
            return base.ConvertValue(value, asqtype, javatype);
        }

        /// <see cref="RealDbDataAccess.CreateLogger()"/>
        protected internal override DataAccessBase CreateLogger()
        {
            // The "Verbosity" connection property sets the level, which defaults to ErrorLogLevel.
            // When the property is empty or parsing throws a CodedException, the default is kept.
            String verbosityStr = dataConnection.GetConnectionProperty("Verbosity");
            int verbosity = ErrorLogLevel;
            if (!StringHelper.IsNullOrEmpty(verbosityStr))
            {
                try
                {
                    verbosity = StringHelper.ParseInt(verbosityStr, verbosity);
                }
                catch (CodedException)
                {
                }
            }
            // The logger is built around this data access and the connection's logger. Its own
            // writes are made with transactions switched off.
            TableSyncWriter newLogger = new TableSyncWriter(this, dataConnection.GetLogger(), verbosity, 2);
            newLogger.SetUseTransaction(false);
            return newLogger;
        }
        /// <see cref="RealDbDataAccess.GetDefaultDataTypes()"/>
        protected internal override DataTypeList GetDefaultDataTypes()
        {
            // There are fifteen entries. N and t hold the same name in each, while f differs, so
            // one N is shared by several entries: INT by BIT, INTEGER and SMALLINT; REAL by FLOAT,
            // DOUBLE and DECIMAL; BLOB by BINARY, VARBINARY and UUID. F is set only on the CHAR
            // and UUID entries.
            DataTypeList list = new DataTypeList();
            DataTypeInfo2 typeInfo;

            typeInfo = new DataTypeInfo2();
            typeInfo.N = "TEXT";
            typeInfo.q = 16;
            typeInfo.A = int.MaxValue;
            typeInfo.t = "TEXT";
            typeInfo.L = null;
            typeInfo.f = "VARCHAR";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "TEXT";
            typeInfo.F = 16;
            typeInfo.q = 23;
            typeInfo.A = int.MaxValue;
            typeInfo.t = "TEXT";
            typeInfo.L = null;
            typeInfo.f = "CHAR";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "INT";
            typeInfo.q = 3;
            typeInfo.A = 10;
            typeInfo.t = "INT";
            typeInfo.L = null;
            typeInfo.f = "BIT";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "BLOB";
            typeInfo.q = 1;
            typeInfo.A = int.MaxValue;
            typeInfo.t = "BLOB";
            typeInfo.L = null;
            typeInfo.f = "BINARY";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "BLOB";
            typeInfo.q = 1;
            typeInfo.A = int.MaxValue;
            typeInfo.t = "BLOB";
            typeInfo.L = null;
            typeInfo.f = "VARBINARY";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "BIGINT";
            typeInfo.q = 12;
            typeInfo.A = 10;
            typeInfo.t = "BIGINT";
            typeInfo.L = null;
            typeInfo.f = "BIGINT";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "INT";
            typeInfo.q = 11;
            typeInfo.A = 10;
            typeInfo.t = "INT";
            typeInfo.L = null;
            typeInfo.f = "INTEGER";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "INT";
            typeInfo.q = 10;
            typeInfo.A = 10;
            typeInfo.t = "INT";
            typeInfo.L = null;
            typeInfo.f = "SMALLINT";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "REAL";
            typeInfo.q = 15;
            typeInfo.A = 53;
            typeInfo.t = "REAL";
            typeInfo.L = null;
            typeInfo.f = "FLOAT";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "REAL";
            typeInfo.q = 8;
            typeInfo.A = 53;
            typeInfo.t = "REAL";
            typeInfo.L = null;
            typeInfo.f = "DOUBLE";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "REAL";
            typeInfo.q = 7;
            typeInfo.A = 53;
            typeInfo.t = "REAL";
            typeInfo.L = null;
            typeInfo.f = "DECIMAL";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "DATE";
            typeInfo.q = 5;
            typeInfo.A = 3;
            typeInfo.t = "DATE";
            typeInfo.L = null;
            typeInfo.f = "DATE";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "DATETIME";
            typeInfo.q = 17;
            typeInfo.A = 5;
            typeInfo.t = "DATETIME";
            typeInfo.L = null;
            typeInfo.f = "TIME";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "DATETIME";
            typeInfo.q = 6;
            typeInfo.A = 8;
            typeInfo.t = "DATETIME";
            typeInfo.L = null;
            typeInfo.f = "TIMESTAMP";
            typeInfo.v = true;
            typeInfo.u = true;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            typeInfo = new DataTypeInfo2();
            typeInfo.N = "BLOB";
            typeInfo.q = 9;
            typeInfo.F = 1;
            typeInfo.A = 16;
            typeInfo.t = "BLOB";
            typeInfo.L = null;
            typeInfo.f = "UUID";
            // The UUID entry is the only one with v and u false.
            typeInfo.v = false;
            typeInfo.u = false;
            typeInfo.B = null;
            typeInfo.p = null;
            list.Add(typeInfo);
            return list;
        }

        /// <see cref="RealDbDataAccess.GetDataTypeCodeFromName(string)"/>
        protected internal override int GetDataTypeCodeFromName(string name)
        {
            // When the blob check passes, the code 1 is returned; every other name goes to the
            // base lookup.
            if (StringHelper.Qg(name, "blob"))
            {
                return 1;
            }
            return base.GetDataTypeCodeFromName(name);
        }

        /// <see cref="RealDbDataAccess.BuildTableName(SqlTable)"/>
        public override string BuildTableName(SqlTable A) {
            // Catalog, schema and alias are discarded, so the base class always quotes a bare
            // name. For example, EvdeFen.SQLite.T is built as just T.
            SqlTable table = SqlTable.CreateBuilder(null, null, A.GetName()).SetAlias(null).Build();
            return base.BuildTableName(table);
        }

        /// <summary>
        /// ParseViaFramework に true を指定することで、SQLiteでUNC(SMB)のディレクトリパスが指定された場合
        /// の無用なエラー（接続が不安定になる等）を防止します
        /// </summary>
        /// <param name="conn"></param>
        private void setParseViaFramework(DbConnection conn)
        {
            // The current connection string is parsed into keys, and only the "datasource" and
            // "data source" keys are examined. A value starting with a backslash, such as
            // \\host\share\file, counts as UNC.
            DbConnectionStringBuilder csb = new DbConnectionStringBuilder();
            csb.ConnectionString = conn.ConnectionString;
            bool hasUNC = false;
            foreach (String key in csb.Keys)
            {
                if (!StringHelper.IsKeyMatch("datasource", key) &&
                        !StringHelper.IsKeyMatch("data source", key))
                    continue;
                String val = csb[key] as String;
                if (val != null && val.StartsWith("\\"))
                {
                    hasUNC = true;
                }
            }
            if (hasUNC)
            {
                try
                {
                    // The property is found by reflection. When the connection type has no public
                    // instance ParseViaFramework, nothing happens.
                    PropertyInfo pi = conn.GetType().GetProperty("ParseViaFramework",
                        BindingFlags.Instance | BindingFlags.Public);
                    if (pi != null)
                    {
                        pi.SetValue(conn, true, null);
                    }
                }
                catch (System.Exception th)
                {
                    // A failure is only logged at info level, so opening the connection still
                    // succeeds.
                    WriteLog(StringHelper.FormatString("Setting ParseViaFramework is failed. Error:{0}", new string[] { StringHelper.GetMessage(th) }), InfoLogLevel);
                }
            }
        }


        /// <summary>
        /// 指定された文字列はSQLiteのURLと認識できるかを判定する。
        /// </summary>
        /// <param name="l">接続クラス</param>
        /// <returns>SQLiteのURLと認識できるとき{@code true}、それ以外のとき{@code false}</returns>
        public static bool SetCustomDialect(string l)
        {
            // Returns true only for a non-empty string that passes either of the two Qg checks;
            // null or "" gives false.
            return !StringHelper.IsNullOrEmpty(l) && (StringHelper.Qg(l, "sqlite") || StringHelper.Qg(l, "System.Data.SQLite"));
        }

        /// <summary>
        /// SQL変換クラス
        /// </summary>
        private sealed class SqliteExpressionVisitor : DataAccessOptions2
        {

            /// <summary>
            /// コンストラクタ
            /// </summary>
            /// <param name="dataAccess">データアクセスクラス</param>
            /// <param name="enableLikeMatchWildcards">LIKE句のワイルドカードマッチングを有効にする場合はtrue</param>
            /// <param name="supportsBulkUpdate">UPDATEのバルクアップデートがサポートされている場合はtrue</param>
            public SqliteExpressionVisitor(RealDbDataAccess dataAccess, bool enableLikeMatchWildcards, bool supportsBulkUpdate) :
                base(dataAccess, enableLikeMatchWildcards, supportsBulkUpdate)
            {
            }

            /// <see cref="DataAccessOptions2.Visit(SqlExpression)"/>
            protected override SqlExpression Visit(SqlExpression expr)
            {
                // INDEXOF(...) becomes INSTR(...) - 1 with the same parameters, alias and OVER
                // clause. For example, INSTR('abc','b') is 2, giving 1, and a missing substring
                // gives 0 - 1 = -1. The rewritten node is returned without passing through
                // base.Visit.
                if (expr is SqlFormulaColumn)
                {
                    SqlFormulaColumn c = (SqlFormulaColumn)expr;
                    if (StringHelper.IsKeyMatch(c.GetColumnName(), "INDEXOF"))
                    {
                        var c2 = new SqlFormulaColumn("INSTR", c.GetAlias(), c.GetParameters(), c.HasAlias(), c.GetOverClause());
                        return new SqlOperationExpression(SqlOperationType.MINUS, c2, new SqlValueExpression(SqlValueType.NUMBER, "1"));
                    }
                }
                return base.Visit(expr);
            }

            /// <see cref="DataAccessOptions2.Visit(SqlColumn)"/>
            protected override SqlColumn Visit(SqlColumn expr)
            {
                // This is the same rewrite for column positions. The subtraction is wrapped in
                // SqlOperationColumn because this overload must return a SqlColumn.
                if (expr is SqlFormulaColumn)
                {
                    SqlFormulaColumn c = (SqlFormulaColumn)expr;
                    if (StringHelper.IsKeyMatch(c.GetColumnName(), "INDEXOF"))
                    {
                        var c2 = new SqlFormulaColumn("INSTR", c.GetAlias(), c.GetParameters(), c.HasAlias(), c.GetOverClause());

                        return new SqlOperationColumn(new SqlOperationExpression(SqlOperationType.MINUS,
                                c2, new SqlValueExpression(SqlValueType.NUMBER, "1")));
                    }
                }
                return base.Visit(expr);
            }

            /// <see cref="DataAccessOptions2.Visit(SqlColumnDefinition)"/>
            protected override SqlColumnDefinition Visit(SqlColumnDefinition v)
            {
                // The base translation runs first, so the collation decision applies to its
                // result.
                SqlColumnDefinition result = base.Visit(v);
                // When values are not stored case-sensitively, a clone of the translated definition
                // is given NOCASE collation. Any changes that base.Visit made to the result are
                // kept in that case.
                if (!this.E.StoreValueAsCaseSensitive)
                {
                    result = (SqlColumnDefinition)result.Clone();
                    result.COLLATE = "NOCASE";
                }
                return result;
            }
        }
    }
}
