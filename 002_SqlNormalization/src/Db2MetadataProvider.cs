/*
 * Provides DB2 and AS400 database access on top of RealDbDataAccess: it reads catalogs, schemas,
 * tables, columns, procedures and keys, maps DB2 type names and provider type numbers to the
 * shared internal type codes, and builds connection strings plus DB2-specific SQL for rename,
 * drop, merge and table copies. Two fields carry state between calls: catalogName is captured when
 * the connection opens and is stamped onto most metadata results, and isAs400 chooses between the
 * AS400 and the plain DB2 code paths. Most lookup methods upper-case their identifier arguments
 * first when the rebuild options report upper-case storage. The nested ExpressionRewriter is
 * returned as this provider's capabilities object and turns INDEXOF formulas into DB2 LOCATE
 * arithmetic.
 */
using System;
using System.Data;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal partial class Db2MetadataProvider : RealDbDataAccess {

        /// <summary>
        /// Name of the only catalog this provider reports. It is set in OpenConnection from
        /// Connection.Database, but only when OpenOnInitialize is true, and stays null otherwise.
        /// GetCatalogs returns it, GetSchemas filters on it, and column, foreign key and primary
        /// key results take it in place of any catalog read from the server rows.
        /// </summary>
        private string catalogName;
        /// <summary>
        /// Chooses the AS400 branches in GetColumns, CreateColumnInfo, MergeTable and
        /// GetProviderName. It starts as the constructor argument, and DetectAs400 may later set it
        /// to true; no code here ever sets it back to false.
        /// </summary>
        private bool isAs400;

        /// <summary>
        /// Starts with isAs400 off; DetectAs400 can still turn it on when the connection is opened.
        /// </summary>
        public Db2MetadataProvider(IDataConnection context) : this(context, false) { }
        public Db2MetadataProvider(IDataConnection context, bool isAs400) : base(context) { this.isAs400 = isAs400; }

        /// <summary>
        /// Adds two flags read from connection properties to the base options. ParseBool falls back
        /// to false, so a missing or unreadable property leaves that flag off. The upper-case flag
        /// is the one this class checks before nearly every identifier lookup.
        /// </summary>
        public override RebuildOptions CreateRebuildOptions() {
            RebuildOptions returnOptions = base.CreateRebuildOptions();
            
            returnOptions.SetStoresLowercaseIdentifiers(StringHelper.ParseBool(this.GetConnectionProperty("storeslowercaseidentifiers"), false));
            returnOptions.SetStoresUpperCaseIdentifiers(StringHelper.ParseBool(this.GetConnectionProperty("storesuppercaseidentifiers"), false));

            return returnOptions;
        }

        public override RealDbOption GetRealDbOptions() {
            // Built lazily and cached in the base field, so the key properties and IsRealDb are
            // applied once and later calls return the same object.
            if (base.realDbOptions2 == null) {
                base.realDbOptions2 = base.GetRealDbOptions();
                // The database and server connection properties are what identify a DB2 connection
                // for these options.
                base.realDbOptions2.KeyProperties = new String[] { "database", "server" };
                base.realDbOptions2.IsRealDb = true;
            }

            return base.realDbOptions2;
        }

        public override string GetDataAccessName() {
            return "DB2DataAccess";
        }

        /// <summary>
        /// Answers without querying the server: the result is always a single entry holding the
        /// catalog name captured at open, which is null if OpenConnection did not capture it.
        /// </summary>
        public override CatalogInfo[] GetCatalogs() {
            this.ValidateOpenConnection();
            base.WriteLog("Invoking getCatalogs()", RealDbDataAccess.InfoLogLevel);

            base.WriteLog("Single Catalog:" + this.catalogName, RealDbDataAccess.InfoLogLevel);
            return new CatalogInfo[] { new CatalogInfo(catalogName, null) };
        }

        public override SchemaInfo[] GetSchemas(string catalog)
        {
            base.ValidateOpenConnection();

            // With upper-case storage on, a catalog argument of "sample" becomes "SAMPLE" before
            // it is compared with catalogName and logged.
            catalog = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(catalog) : catalog;
            base.WriteLog(StringHelper.FormatString("Invoking getSchemas({0})", new object[1] { catalog }), RealDbDataAccess.InfoLogLevel);

            // A null catalog means no filter. Any other catalog that does not match the connected
            // one returns an empty array, because this provider exposes only one catalog.
            if (catalog != null && !StringHelper.IsKeyMatch(catalog, this.catalogName))
            {
                return new SchemaInfo[0];
            }

            // Reads the ADO.NET "Schemas" collection and pairs each TABLE_SCHEMA value with
            // catalogName; a value that is not a string becomes null through the "as" cast.
            DataTable schemata = base.Connection.GetSchema("Schemas");
            SchemaInfo[] allSchemata = new SchemaInfo[schemata.Rows.Count];
            for(int i = 0; i < schemata.Rows.Count; i++)
            {
                DataRow row = schemata.Rows[i];
                allSchemata[i] = new SchemaInfo(this.catalogName, row["TABLE_SCHEMA"] as string, null);
                base.WriteLog(StringHelper.FormatString("SchemaInfo Catalog:{0}, Schema:{1}", new object[2]{allSchemata[i].GetCatalogName(), allSchemata[i].GetSchemaName()}), RealDbDataAccess.InfoLogLevel);
            }
            base.WriteLog(("Success getSchemas. SchemaCount:" + allSchemata.Length), RealDbDataAccess.InfoLogLevel);
            return allSchemata;
        }

        /// <summary>
        /// Only the table name goes through QuoteIfMixedCase, so "Orders" is sent as "\"Orders\""
        /// while "ORDERS" is sent unchanged. Unlike GetPrimaryKeys, nothing is upper-cased here.
        /// </summary>
        internal override ItemCollection<string> GetPrimaryKeyList(string catalog, string schema, string table)
        {
            return ReadPrimaryKeyNames(new TableRecord(this.Connection.GetSchema("PrimaryKeys", new string[] { catalog, schema, QuoteIfMixedCase(table) })), catalog, schema, table);
        }

        /// <summary>
        /// The fourth restriction picks either TABLE or VIEW, so a single call never returns both
        /// kinds. This method neither upper-cases its arguments nor checks the connection.
        /// </summary>
        protected internal override TableInfo[] GetTables(string catalog, string schema, string tableName, bool isTable)
        {
            return this.ReadTables(new TableRecord(this.Connection.GetSchema("Tables", new string[] { catalog, schema, tableName,
                isTable ? "TABLE" : "VIEW"})), catalog, schema, isTable);
        }

        /// <summary>
        /// Upper-cases the three name parts when the options call for it, then reads columns in one
        /// of two ways: the AS400 path quotes the identifiers and hands them to the base
        /// implementation, and the DB2 path queries SYSCAT.COLUMNS directly. DropTable and
        /// MergeTable depend on this method.
        /// </summary>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string tableName, string columnName)
        {
            this.ValidateOpenConnection();

            catalog = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(catalog) : catalog;
            schema = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(schema) : schema;
            tableName = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(tableName) : tableName;

            // On AS400 every part, including columnName, goes through QuoteIdentifier before the
            // base lookup runs.
            if (this.isAs400)
            {
                return base.GetColumns(this.QuoteIdentifier(catalog), this.QuoteIdentifier(schema), this.QuoteIdentifier(tableName), this.QuoteIdentifier(columnName));
            }

            // This call is logged at WarningLogLevel, while the other "Invoking" messages in this
            // class use InfoLogLevel.
            base.WriteLog(StringHelper.FormatString("Invoking getColumns({0}, {1}, {2})", new object[3] { catalog, schema, tableName }), RealDbDataAccess.WarningLogLevel);
            QueryParameterCollection parameters = new QueryParameterCollection();

            // The selected columns (TABSCHEMA, TABNAME, COLNAME, TYPENAME, KEYSEQ, LENGTH, COLNO,
            // SCALE, NULLS, IDENTITY) are exactly the ones the DB2 branch of CreateColumnInfo
            // reads back.
            SqlTextBuilder queryBuilder = new SqlTextBuilder("SELECT TABSCHEMA AS ").Append("TABSCHEMA");
            queryBuilder.Append(", TABNAME, COLNAME, TYPENAME, KEYSEQ, LENGTH, COLNO, SCALE, NULLS, IDENTITY FROM SYSCAT.COLUMNS WHERE ");
            // The schema condition is added only when a schema is given. Schema "HR" and table
            // "EMP" produce "... WHERE TABSCHEMA=@TABLE_SCHEMA AND TABNAME=@TABLE_NAME ORDER BY
            // COLNO"; with no schema, only the TABNAME condition stays. The table name is always
            // bound, and the columnName argument plays no part in this query.
            if (!StringHelper.IsNullOrEmpty(schema))
            {
                parameters.Add(new QueryParameter("TABLE_SCHEMA", schema));
                queryBuilder.Append("TABSCHEMA=").Append("@TABLE_SCHEMA").Append(" AND ");
            }
            parameters.Add(new QueryParameter("TABLE_NAME", tableName));
            queryBuilder.Append("TABNAME=").Append("@TABLE_NAME").Append(" ORDER BY COLNO");

            TableRecord dataReader = base.ExecuteSimpleQuery(queryBuilder.ToString(), parameters);
            
            // The key-column list is null on this path. The DB2 branch of CreateColumnInfo takes
            // the key flag from KEYSEQ and never reads that list.
            return this.ReadColumns(dataReader, (ItemCollection<string>)null, catalog, schema, tableName);
        }

        /// <summary>
        /// After upper-casing, the foreignKeyType value decides where the table goes in the six
        /// restrictions of the ForeignKeys collection.
        /// </summary>
        public override ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int foreignKeyType)
        {
            this.ValidateOpenConnection();
            catalog = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(catalog) : catalog;
            schema = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(schema) : schema;
            table = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(table) : table;
            base.WriteLog(StringHelper.FormatString("Invoking getForeignKeys({0}, {1}, {2}, {3})",
                new string[4] { catalog, schema, table, string.Concat(foreignKeyType) }), RealDbDataAccess.InfoLogLevel);

            // With foreignKeyType 1 the catalog, schema and table fill restriction slots 3 to 5.
            // With any other value they fill slots 0 to 2, and the other three slots stay null.
            TableRecord dataReader = (foreignKeyType == 1) ? new TableRecord(base.Connection.GetSchema("ForeignKeys",
                new string[6] { null, null, null, catalog, schema, table })) :
                new TableRecord(base.Connection.GetSchema("ForeignKeys", new string[6] { catalog, schema, table, null, null, null }));

            // No catalog is passed on, because BuildForeignKeyInfo fills both catalog fields from
            // catalogName.
            return this.ReadForeignKeys(dataReader, schema, table);
        }

        /// <summary>
        /// Upper-cases the names, then reads the three-restriction PrimaryKeys collection. Unlike
        /// GetForeignKeys, this method does not call ValidateOpenConnection first.
        /// </summary>
        public override PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
        {
            catalog = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(catalog) : catalog;
            schema = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(schema) : schema;
            table = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(table) : table;
            base.WriteLog(StringHelper.FormatString("Invoking getPrimaryKeys({0}, {1}, {2})",
                new string[3] { catalog, schema, table }), RealDbDataAccess.InfoLogLevel);

            TableRecord dataReader = new TableRecord(base.Connection.GetSchema("PrimaryKeys", new string[3] { catalog, schema, table }));
            
            return ReadPrimaryKeys(dataReader, schema, table);
        }

        /// <summary>
        /// If an inner data access exists, it builds the SQL. Otherwise an ALTER TABLE rename
        /// becomes a DB2 RENAME TABLE statement, and every other statement goes through a dialect
        /// builder set up from rebuildOptions.
        /// </summary>
        public override string RebuildSql(SqlStatement query)
        {
            RealDbDataAccess parent = this.GetInnerDataAccess();
            if (parent != null)
            {
                return parent.RebuildSql(query);
            }

            // The "is" test already rules out null, so a null query moves on to the general
            // builder path.
            if (query != null && query is SqlAlterTableStatement)
            {
                SqlAlterTableStatement altertab = (SqlAlterTableStatement)query;
                if (altertab.GetAlterTableAction() is ReNameTableAction)
                {
                    ReNameTableAction renameAction = (ReNameTableAction)altertab.GetAlterTableAction();
                    // Only the bare new name is quoted. Renaming table T to "T2" gives "RENAME
                    // TABLE " followed by BuildTableName(T), then " TO " and
                    // QuoteIdentifier("T2"), with no schema before the new name.
                    return StringHelper.FormatString("RENAME TABLE {0} TO {1}",
                        new Object[] { BuildTableName(altertab.GetTable()),  QuoteIdentifier(renameAction.GetNameToTable().GetName())} );
                }
            }

            // The parser wraps the statement so that an optional query modifier can act on it
            // before the SQL is built.
            SqlParser CDQuery = new SqlParser(query);

            if (this.queryModifier != null) {
                this.queryModifier.Modify(CDQuery);
            }

            // The dialect and the builder are both configured from the same rebuildOptions, so
            // identifier case rules match the ones used by the metadata lookups.
            SqlDialect dialect = new SqlDialect(this.rebuildOptions);
            SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder(dialect);
            sqlBuilder.SetBuildOptions(this.rebuildOptions);
            
            return sqlBuilder.Build(query);
        }
        
        /// <summary>
        /// The caller's options are cloned, so their UseBulkLoad value is left as it was, while
        /// this provider always transfers rows with bulk load turned off.
        /// </summary>
        public override ResultBuffer TransferRows(IResultSet resultSet, SqlTable table, LoadOptions parameters)
        {
            LoadOptions legacyParameters = parameters.Clone();
            legacyParameters.UseBulkLoad = false;
            
            return base.TransferRows(resultSet, table, legacyParameters);
        }

        /// <summary>
        /// Drops the table only when GetColumns finds at least one column for it. Any exception
        /// during that check, or an empty result, counts as "not there", so nothing is executed and
        /// nothing is thrown.
        /// </summary>
        public override void DropTable(SqlTable table, bool breakOnError)
        {
            bool exists = false;
            try
            {
                ColumnInfo[] columns = this.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName(), null);
                if (columns != null && columns.Length > 0)
                {
                    exists = true;
                }
            }
            catch (Exception e) { }
            if (exists)
            {
                // The DROP statement is built with the default builder (no DB2 dialect), parsed
                // again, and run as a query. In the finally block the result set is closed before
                // the statement, and errors from either close are ignored so they cannot hide an
                // error from the execution itself.
                SqlDropStatement sqlDropStatement = new SqlDropStatement(null);
                sqlDropStatement.SetTable(table);
                SqlBuilder builder = SqlBuilder.CreateBuilder();
                builder.SetStatement(sqlDropStatement);
                SQLQuery sql = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
                IDataStatement stmt = null;
                IResultSet rs = null;
                try {
                    stmt = this.CreateStatement(sql);
                    rs = this.ExecuteQuery(stmt, new QueryParameterCollection(), 0);
                } finally {
                    if (rs != null)
                    {
                        try { rs.Close(); }
                        catch (Exception e) { }
                    }
                    if (stmt != null)
                    {
                        try { stmt.Close(); }
                        catch (Exception e) { }
                    }
                }
            }
        }

        /// <summary>
        /// Builds one MERGE statement from the target table's column list and the columns the load
        /// options mark as merge keys, then runs it with the default timeout.
        /// </summary>
        public override void MergeTable(SqlTable innerTable, SqlTable table, LoadOptions parameters)
        {
            // AS400 connections skip the server version check; plain DB2 connections that fail it
            // get UnsupportedOperationException, with the provider name in the message.
            if (!this.isAs400 && !base.IsServerVersionSupported())
            {
                throw new UnsupportedOperationException(ErrorMessages.FormatMessage("The merge operation is not supported in {0} data base.", new object[] { this.GetProviderName() }));
            }
            
            // Uses the same normalization of catalog, schema and table name as CreateTempTable, so
            // both methods address the same physical table.
            String tabName = base.NormalizeIdentifier(table.GetName());
            SqlTable mergeTable = SqlTable.CreateBuilder(
                base.NormalizeIdentifier(table.GetCatalog()), base.NormalizeIdentifier(table.GetSchema()), tabName).Build();

            // The column list comes from GetColumns, so the upper-casing and the AS400 path apply
            // here as well.
            ColumnInfo[] columns = this.GetColumns(
                mergeTable.GetCatalog(), mergeTable.GetSchema(), mergeTable.GetName(), null);
            ItemCollection<string> columnNames = new ItemCollection<string>();
            ItemCollection<int> pkColumnIndexes = new ItemCollection<int>();
            for (int i = 0, len = columns.Length; i < len; i++)
            {
                ColumnInfo column = columns[i];
                columnNames.Add(column.GetColumnName());
                // Each key index is the column's position in the columns array, which is the same
                // position it has in columnNames. BuildMergeSql relies on that match.
                if (SqlSchemaHelper.IsMergeKeyColumn(column, parameters))
                {
                    pkColumnIndexes.Add(i);
                }
            }
            int[] pkIndexes = new int[pkColumnIndexes.GetCount()];
            for (int i = 0; i < pkIndexes.Length; i++)
            {
                pkIndexes[i] = pkColumnIndexes.ItemAt(i);
            }

            // The normalized target is MERGE INTO and innerTable is the USING source. The SQL is
            // parsed with an UNKNOWN statement type and run without parameters.
            String sql = this.BuildMergeSql(this.BuildTableName(mergeTable), this.BuildTableName(innerTable), columnNames, pkIndexes);
            SqlParser parser = new SqlParser(sql, null, StatementType.UNKNOWN);
            base.ExecuteWithDefaultTimeout(new SQLQuery(parser, 1), null, 0);
        }

        /// <summary>
        /// Creates the normalized table as a copy of innerTable's structure, using DB2's CREATE
        /// TABLE ... LIKE ... INCLUDING IDENTITY COLUMN ATTRIBUTES, and returns that normalized
        /// table rather than innerTable.
        /// </summary>
        public override SqlTable CreateTempTable(SqlTable innerTable, SqlTable table, bool breakOnError, LoadOptions parameters)
        {
            String tabName = base.NormalizeIdentifier(table.GetName());
            SqlTable mergeTable = SqlTable.CreateBuilder(
                base.NormalizeIdentifier(table.GetCatalog()), base.NormalizeIdentifier(table.GetSchema()), tabName).Build();

            // The whole built name string is upper-cased, so any quoted parts inside it are
            // upper-cased too.
            String allocationTable = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(BuildTableName(mergeTable)) : BuildTableName(mergeTable);
            String allocationInnerTable = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(BuildTableName(innerTable)) : BuildTableName(innerTable);

            // The old table is dropped first only when breakOnError is true; otherwise the CREATE
            // is sent whether or not the table already exists.
            if (breakOnError)
            {
                this.DropTableIfExists(mergeTable);
            }

            String sql = "CREATE TABLE {0} LIKE {1} INCLUDING IDENTITY COLUMN ATTRIBUTES";

            base.ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser(StringHelper.FormatString(sql, new string[2] { allocationTable, allocationInnerTable }), null, StatementType.UNKNOWN), 1), null, 0);

            return mergeTable;
        }

        /// <summary>
        /// The base class opens the connection first, because both capturing Connection.Database
        /// and running the AS400 probes need a live connection. Both happen only when
        /// OpenOnInitialize is set.
        /// </summary>
        protected internal override void OpenConnection(bool isWindowClose)
        {
            base.OpenConnection(isWindowClose);
            if (this.OpenOnInitialize)
            {
                this.catalogName = base.Connection.Database;
                this.DetectAs400();
            }
        }

        public override string GetProviderName()
        {
            // This name also shows up in the unsupported-merge error message built in MergeTable.
            return this.isAs400 ? "AS400" : "DB2";
        }

        /// <summary>
        /// DB2 and AS400 connections both get the IBM.Data.DB2 provider info.
        /// </summary>
        protected internal override ConnectionTypeInfo CreateSqlDialect(string catalog, string schema, KeyedMap<string, string> properties)
        {
            if (!this.isAs400)
            {
                return ConnectionTypeInfo.ForProvider("IBM.Data.DB2");
            }
            return ConnectionTypeInfo.ForProvider("IBM.Data.DB2");
        }

        /// <summary>
        /// The capabilities object is the nested ExpressionRewriter; the two true flags go straight
        /// to its base constructor.
        /// </summary>
        protected internal override DataAccessOptions2 CreateCapabilities() {
            return new ExpressionRewriter(this, true, true);
        }

        /// <summary>
        /// Server and port are required and throw CodedException when null or empty; database, user
        /// and password are added only when present. Values are appended verbatim, so server
        /// "host1", port "50000" and database "SAMPLE" give "Server=host1:50000;Database=SAMPLE;".
        /// </summary>
        protected internal override String BuildConnectionString(KeyedMap<string, string> connectedProps)
        {
            SqlTextBuilder connStr = new SqlTextBuilder();
            
            String server = (String) connectedProps.Get("server");
            if (server == null || server.Length <= 0) {
                throw new CodedException("DB2", "You must provide a server to connect.");
            }
            connStr.Append("Server=").Append(server).Append(":");

            String port = (String) connectedProps.Get("port");
            if (port == null || port.Length <= 0) {
                throw new CodedException("DB2", "To connect please provide a value for port.");
            }
            connStr.Append(port).Append(";");

            String database = (String) connectedProps.Get("database");
            if (database != null && database.Length > 0) {
                connStr.Append("Database=").Append(database).Append(";");
            }

            String user = (String) connectedProps.Get("user");
            if (user != null && user.Length > 0) {
                connStr.Append("UID=").Append(user).Append(";");
            }

            String pwd = (String) connectedProps.Get("password");
            if (pwd != null && pwd.Length > 0) {
                connStr.Append("PWD=").Append(pwd).Append(";");
            }

            return connStr.ToString();
        }

        /// <summary>
        /// Builds one ColumnInfo from a metadata row. AS400 rows use information-schema style
        /// lower-case column names, and DB2 rows use the SYSCAT.COLUMNS columns selected in
        /// GetColumns.
        /// </summary>
        protected internal override ColumnInfo CreateColumnInfo(TableRecord dataReader, ItemCollection<string> keyColumns, string catalog, string schema, string table) {
            if (this.isAs400) {
                // Positive ordinal positions are lowered by one, so 1 becomes 0 and 3 becomes 2,
                // while 0 stays 0.
                int ordinal = dataReader.GetInt("ordinal_position");
                if (ordinal > 0) {
                    ordinal--;
                }
                String catalogName = dataReader.GetString("table_catalog", catalog);
                String schemaName = dataReader.GetString("table_schema", schema);
                String tableName = dataReader.GetString("table_name", table);
                String name = dataReader.GetString("column_name");
                int dataType = GetDataTypeCodeFromName(dataReader.GetString("data_type"));
                bool isIdentity = dataReader.GetInt("is_identity", 0) > 0;
                // Each read uses the next one as its default: datetime_precision, then
                // numeric_precision, then character_maximum_length, and finally 2000.
                int precision = dataReader.GetInt("datetime_precision", dataReader.GetInt("numeric_precision", dataReader.GetInt("character_maximum_length", 2000)));
                String isSearchable = GetIsSearchable(-99, dataReader.GetString("data_type"));
                // The attribute list alternates name and value: SystemDataType with the type name,
                // RealDbExtendDataType with its value, then isSearchable with its value.
                ItemCollection<String> attrs = new ItemCollection<String>();
                attrs.Add("SystemDataType");
                attrs.Add(RealDbDataAccess.GetTypeName(dataType));
                attrs.Add("RealDbExtendDataType");
                attrs.Add("" + GetRealDbExtendDataType(RealDbDataAccess.GetTypeName(dataType), dataType));
                attrs.Add("isSearchable");
                attrs.Add(isSearchable);
                // For type code 3 the precision is forced to 1, so the display size is worked out
                // from 1 instead of from the length read from the row.
                if (dataType == 3) {
                    precision = 1;
                }
                // The key flag comes from membership in keyColumns, so this branch needs the
                // caller's list. The read-only flag comes from the row's ISREADONLY column.
                return new ColumnInfo(ordinal, catalogName, schemaName, tableName, name, dataType, 0, precision, ColumnSizeCalculator.GetDisplaySize(dataType, precision), dataReader.GetInt("numeric_scale"), false, true, false, StringHelper.ParseBool(dataReader.GetString("is_nullable"), false), dataReader.GetBool("ISREADONLY"), keyColumns.Contains(name), isIdentity, null, null, attrs);
            }
            // The catalog is always the catalogName field, and schema and table fall back to the
            // arguments when the row has no value.
            String tabSchema = dataReader.GetString("tabschema", schema);
            String tabName = dataReader.GetString("tabname", table);
            String colName = dataReader.GetString("colname");
            String typeName = dataReader.GetString("typename");
            String isSearchable2 = GetIsSearchable(-99, typeName);
            ItemCollection<String> attrs2 = new ItemCollection<String>();
            attrs2.Add("isSearchable");
            attrs2.Add(isSearchable2);
            attrs2.Add("SystemDataType");
            attrs2.Add(typeName);
            // The type code comes from GetSqlTypeCode, so any type name not listed there becomes
            // 16.
            int typeCode = GetSqlTypeCode(typeName);
            // A column counts as a key when KEYSEQ is above 0 (a missing value defaults to 0).
            // IDENTITY and NULLS are parsed as booleans with false as the fallback, and LENGTH
            // defaults to 2000.
            bool isIdentityColumn = StringHelper.ParseBool(dataReader.GetString("identity"), false);
            bool isKey = dataReader.GetInt("keyseq", 0) > 0;
            int length = dataReader.GetInt("length", 2000);
            // COLNO is used as the ordinal exactly as read, with none of the decrementing done in
            // the AS400 branch.
            return new ColumnInfo(dataReader.GetInt("COLNO"), catalogName, tabSchema, tabName, colName, typeCode, 0, length, ColumnSizeCalculator.GetDisplaySize(typeCode, length), dataReader.GetInt("scale"), false, true, false, StringHelper.ParseBool(dataReader.GetString("nulls"), false), false, isKey, isIdentityColumn, null, null, attrs2);
        }

        /// <summary>
        /// For logical type 3, bool values become the ints 1 or 0, which fits the SMALLINT entry
        /// registered with type code 3 in GetDefaultDataTypes; a value of any other kind falls
        /// through to the base conversion.
        /// </summary>
        public override Object ConvertValue(Object obj, int logicalType, int jdbcType) {
            if (logicalType == 3) {
                if (obj is bool) {
                    return ((bool)obj) ? 1 : 0;
                }
            } else if (logicalType == 9) {
                // Type code 9 is the VARCHAR(36) entry in GetDefaultDataTypes, so its values are
                // sent as their string form.
                return obj.ToString();
            } else if (obj == null && (logicalType == 1 || logicalType == 1 || logicalType == 1)) {
                // A null value of type code 1 becomes the driver's DB2Blob.Null object instead of
                // a plain null.
                return this.GetBlobNull();
            }

            return base.ConvertValue(obj, logicalType, jdbcType);
        }

        /// <summary>
        /// Code 6, which GetSqlTypeCode gives to TIMESTAMP, is read with the StoreGmtDateTime
        /// setting; code 1 is read as bytes; every other code goes to the base reader.
        /// </summary>
        protected internal override Object ReadFieldValue(IDataReader dataReader, int ordinal, int num) {
            if (num == 6) {
                return ReadValue(dataReader, ordinal, base.StoreGmtDateTime);
            } else if (num == 1 || num == 1 || num == 1) {
                return this.ReadBytes(dataReader, ordinal);
            }
            return base.ReadFieldValue(dataReader, ordinal, num);
        }

        /// <summary>
        /// Matches DB2 type names case-insensitively. "integer" gives 11, DECFLOAT shares 7 with
        /// DECIMAL, all binary kinds give 1, and any unlisted name such as "GRAPHIC" falls through
        /// to 16, the same code as the character types.
        /// </summary>
        protected internal int GetSqlTypeCode(String str) {
            if (StringHelper.EqualsIgnoreCase(str, "SMALLINT")) {
                return 10;
            } else if (StringHelper.EqualsIgnoreCase(str, "INT") || StringHelper.EqualsIgnoreCase(str, "INTEGER")) {
                return 11;
            } else if (StringHelper.EqualsIgnoreCase(str, "BIGINT")) {
                return 12;
            } else if (StringHelper.EqualsIgnoreCase(str, "DECIMAL") || StringHelper.EqualsIgnoreCase(str, "NUMERIC")) {
                return 7;
            } else if (StringHelper.EqualsIgnoreCase(str, "DOUBLE")) {
                return 8;
            } else if (StringHelper.EqualsIgnoreCase(str, "REAL") || StringHelper.EqualsIgnoreCase(str, "FLOAT")) {
                return 15;
            } else if (StringHelper.EqualsIgnoreCase(str, "DATE")) {
                return 5;
            } else if (StringHelper.EqualsIgnoreCase(str, "TIME")) {
                return 17;
            } else if (StringHelper.EqualsIgnoreCase(str, "TIMESTAMP")) {
                return 6;
            } else if (StringHelper.EqualsIgnoreCase(str, "CHARACTER")) {
                return 16;
            } else if (StringHelper.EqualsIgnoreCase(str, "VARCHAR") || StringHelper.EqualsIgnoreCase(str, "LONG VARCHAR") || StringHelper.EqualsIgnoreCase(str, "CLOB")) {
                return 16;
            } else if (StringHelper.EqualsIgnoreCase(str, "BLOB")) {
                return 1;
            } else if (StringHelper.EqualsIgnoreCase(str, "BOOLEAN")) {
                return 3;
            } else if (StringHelper.EqualsIgnoreCase(str, "DECFLOAT")) {
                return 7;
            } else if (StringHelper.EqualsIgnoreCase(str, "BINARY")) {
                return 1;
            } else if (StringHelper.EqualsIgnoreCase(str, "VARBINARY")) {
                return 1;
            }
            return 16;
        }

        /// <summary>
        /// Catalog and schema come from the row and fall back to the arguments when the row has
        /// none.
        /// </summary>
        protected internal override SpInfo CreateSpInfo(TableRecord resultSet, string catalog, string schema) {
            string proceName = resultSet.GetString("procedure_name");
            return new SpInfo(resultSet.GetString("procedure_catalog", catalog), resultSet.GetString("procedure_schema", schema), 
                proceName, resultSet.GetString("procedure_type_name"), null, null);
        }

        protected internal override SpParameterInfo CreateSpParameterInfo(TableRecord resultSet, string catalogName, string schemaName, string procName)
        {
            string tableCat = resultSet.GetString("procedure_catalog", catalogName);
            string tableSchem = resultSet.GetString("procedure_schema", schemaName);
            string tableName = resultSet.GetString("procedure_name", procName);
            string colName = resultSet.GetString("column_name");

            string sqlTypeName = resultSet.GetString("sql_type_name");
            int dataType = GetDataTypeCodeFromName(sqlTypeName);

            int precision = resultSet.GetInt("column_size", 2000);

            int ordinalPosition = resultSet.GetInt("ordinal_position");

            return new SpParameterInfo(ordinalPosition, StringHelper.FormatString("[{0}].[{1}].[{2}].[@{3}]",
                new object[4] { tableCat, tableSchem, tableName, colName}), tableCat, tableSchem, 
                tableName, colName, resultSet.GetInt("column_type", 0), dataType, precision, ColumnSizeCalculator.GetDisplaySize(dataType, precision), 
                resultSet.GetInt("numeric_scale"), false, false, GetTypeName(dataType), null, null);
        }
        
        /// <summary>
        /// Returns the name unchanged when it is null or empty, already starts with a double quote,
        /// or equals its upper-case form. "EMP" stays EMP, while "Emp" and "emp" both become
        /// quoted.
        /// </summary>
        private String QuoteIfMixedCase(String name)
        {
            if (StringHelper.IsNullOrEmpty(name) || name.StartsWith("\"") || name.ToUpper().Equals(name))
            {
                return name;
            }
            return "\"" + name + "\"";
        }

        /// <summary>
        /// Reads the current identity value as MAX over the column. Column ID on table ORDERS gives
        /// "SELECT MAX(ID) AS ID FROM " followed by the built and possibly upper-cased table name;
        /// the column itself is not quoted.
        /// </summary>
        protected internal override String GetIdentityValueSql(string column, string catalog, string schema, string table)
        {
            String allocationName = BuildTableName(SqlTable.CreateBuilder(catalog, schema, table).Build());

            allocationName = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(allocationName) : allocationName;
            column = base.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(column) : column;

            return StringHelper.FormatString("SELECT MAX({0}) AS {1} FROM {2}", new string[3] { column, column, allocationName });
        }
        
        /// <summary>
        /// Returns 21 fixed type descriptions. Some type names appear more than once with different
        /// codes or sizes: CLOB under codes 16 and 23, SMALLINT under 3 and 10, BLOB twice under 1.
        /// Entries whose CreateParameters is "length" put the length into the {0} of CreateFormat.
        /// </summary>
        protected internal override DataTypeList GetDefaultDataTypes()
        {
            DataTypeList arrayList = new DataTypeList();
            
            DataTypeInfo2 item = new DataTypeInfo2();
            item.TypeName = "VARCHAR";
            item.TypeCode = 16;
            item.MaxSize = 4000;
            item.CreateFormat = "VARCHAR({0})";
            item.CreateParameters = "length";
            item.LocalTypeName = "VARCHAR";
            item.IsFixedSize = false;
            item.IsSearchable = true;
            item.DefaultPrecision = null;
            item.DefaultScale = null;
            arrayList.Add(item);

            // This CLOB form takes no length and is limited to 1048576; the next entry allows a
            // CLOB({0}) with a length up to 2147483647.
            DataTypeInfo2 item2 = new DataTypeInfo2();
            item2.TypeName = "CLOB";
            item2.TypeCode = 16;
            item2.MaxSize = 1048576;
            item2.CreateFormat = "CLOB";
            item2.CreateParameters = null;
            item2.LocalTypeName = "VARCHAR";
            item2.IsFixedSize = true;
            item2.IsSearchable = true;
            item2.DefaultPrecision = null;
            item2.DefaultScale = null;
            arrayList.Add(item2);

            DataTypeInfo2 item3 = new DataTypeInfo2();
            item3.TypeName = "CLOB";
            item3.TypeCode = 16;
            item3.MaxSize = 2147483647;
            item3.CreateFormat = "CLOB({0})";
            item3.CreateParameters = "length";
            item3.LocalTypeName = "VARCHAR";
            item3.IsFixedSize = false;
            item3.IsSearchable = true;
            item3.DefaultPrecision = null;
            item3.DefaultScale = null;
            arrayList.Add(item3);

            // Entries four to six share type code 23 with local name CHAR; the VARCHAR and CLOB
            // variants of that group also give BaseTypeCode 16.
            DataTypeInfo2 item4 = new DataTypeInfo2();
            item4.MaxSize = 255;
            item4.CreateFormat = "CHARACTER({0})";
            item4.CreateParameters = "length";
            item4.LocalTypeName = "CHAR";
            item4.IsFixedSize = false;
            item4.IsSearchable = true;
            item4.DefaultPrecision = null;
            item4.DefaultScale = null;
            item4.TypeCode = 23;
            item4.TypeName = "CHARACTER";
            arrayList.Add(item4);

            DataTypeInfo2 item5 = new DataTypeInfo2();
            item5.MaxSize = 32704;
            item5.BaseTypeCode = 16;
            item5.CreateFormat = "VARCHAR({0})";
            item5.CreateParameters = "length";
            item5.LocalTypeName = "CHAR";
            item5.IsFixedSize = false;
            item5.IsSearchable = true;
            item5.DefaultPrecision = null;
            item5.DefaultScale = null;
            item5.TypeCode = 23;
            item5.TypeName = "VARCHAR";
            arrayList.Add(item5);

            DataTypeInfo2 item6 = new DataTypeInfo2();
            item6.MaxSize = 2147483647;
            item6.BaseTypeCode = 16;
            item6.CreateFormat = "CLOB({0})";
            item6.CreateParameters = "length";
            item6.LocalTypeName = "CHAR";
            item6.IsFixedSize = false;
            item6.IsSearchable = true;
            item6.DefaultPrecision = null;
            item6.DefaultScale = null;
            item6.TypeCode = 23;
            item6.TypeName = "CLOB";
            arrayList.Add(item6);

            // SMALLINT registered under type code 3 with local name BIT. This is the target of the
            // bool-to-1/0 conversion in ConvertValue.
            DataTypeInfo2 item7 = new DataTypeInfo2();
            item7.TypeName = "SMALLINT";
            item7.TypeCode = 3;
            item7.MaxSize = 5;
            item7.CreateFormat = "SMALLINT";
            item7.CreateParameters = null;
            item7.LocalTypeName = "BIT";
            item7.IsFixedSize = true;
            item7.IsSearchable = true;
            item7.DefaultPrecision = null;
            item7.DefaultScale = null;
            arrayList.Add(item7);

            // Fixed BLOB limited to 1048576; the next entry is the sized BLOB({0}) up to
            // 2147483647.
            DataTypeInfo2 item8 = new DataTypeInfo2();
            item8.TypeName = "BLOB";
            item8.TypeCode = 1;
            item8.MaxSize = 1048576;
            item8.CreateFormat = "BLOB";
            item8.CreateParameters = null;
            item8.LocalTypeName = "BINARY";
            item8.IsFixedSize = true;
            item8.IsSearchable = true;
            item8.DefaultPrecision = null;
            item8.DefaultScale = null;
            arrayList.Add(item8);

            DataTypeInfo2 item9 = new DataTypeInfo2();
            item9.TypeName = "BLOB";
            item9.TypeCode = 1;
            item9.MaxSize = 2147483647;
            item9.CreateFormat = "BLOB({0})";
            item9.CreateParameters = "length";
            item9.LocalTypeName = "BINARY";
            item9.IsFixedSize = false;
            item9.IsSearchable = true;
            item9.DefaultPrecision = null;
            item9.DefaultScale = null;
            arrayList.Add(item9);

            // A code 1 entry named BINARY whose create format is VARBINARY({0}), limited to 32704.
            DataTypeInfo2 item10 = new DataTypeInfo2();
            item10.MaxSize = 32704;
            item10.CreateFormat = "VARBINARY({0})";
            item10.CreateParameters = "length";
            item10.LocalTypeName = "VARBINARY";
            item10.IsFixedSize = false;
            item10.IsSearchable = true;
            item10.DefaultPrecision = null;
            item10.DefaultScale = null;
            item10.TypeCode = 1;
            item10.TypeName = "BINARY";
            arrayList.Add(item10);

            DataTypeInfo2 item11 = new DataTypeInfo2();
            item11.MaxSize = 2147483647;
            item11.CreateFormat = "BLOB({0})";
            item11.CreateParameters = "length";
            item11.LocalTypeName = "VARBINARY";
            item11.IsSearchable = true;
            item11.IsFixedSize = false;
            item11.DefaultPrecision = null;
            item11.DefaultScale = null;
            item11.TypeCode = 1;
            item11.TypeName = "BLOB";
            arrayList.Add(item11);

            DataTypeInfo2 item12 = new DataTypeInfo2();
            item12.TypeName = "BIGINT";
            item12.TypeCode = 12;
            item12.MaxSize = 20;
            item12.CreateFormat = "BIGINT";
            item12.CreateParameters = null;
            item12.LocalTypeName = "BIGINT";
            item12.IsFixedSize = true;
            item12.IsSearchable = true;
            item12.DefaultPrecision = null;
            item12.DefaultScale = null;
            arrayList.Add(item12);

            DataTypeInfo2 item13 = new DataTypeInfo2();
            item13.TypeName = "INT";
            item13.TypeCode = 11;
            item13.MaxSize = 10;
            item13.CreateFormat = "INT";
            item13.CreateParameters = null;
            item13.LocalTypeName = "INTEGER";
            item13.IsFixedSize = true;
            item13.IsSearchable = true;
            item13.DefaultPrecision = null;
            item13.DefaultScale = null;
            arrayList.Add(item13);

            DataTypeInfo2 item14 = new DataTypeInfo2();
            item14.TypeName = "SMALLINT";
            item14.TypeCode = 10;
            item14.MaxSize = 5;
            item14.CreateFormat = "SMALLINT";
            item14.CreateParameters = null;
            item14.LocalTypeName = "SMALLINT";
            item14.IsFixedSize = true;
            item14.IsSearchable = true;
            item14.DefaultPrecision = null;
            item14.DefaultScale = null;
            arrayList.Add(item14);

            DataTypeInfo2 item15 = new DataTypeInfo2();
            item15.TypeName = "REAL";
            item15.TypeCode = 15;
            item15.MaxSize = 24;
            item15.CreateFormat = "REAL";
            item15.CreateParameters = null;
            item15.LocalTypeName = "FLOAT";
            item15.IsFixedSize = true;
            item15.IsSearchable = true;
            item15.DefaultPrecision = null;
            item15.DefaultScale = null;
            arrayList.Add(item15);

            DataTypeInfo2 item16 = new DataTypeInfo2();
            item16.TypeName = "DOUBLE";
            item16.TypeCode = 8;
            item16.MaxSize = 53;
            item16.CreateFormat = "DOUBLE";
            item16.CreateParameters = null;
            item16.LocalTypeName = "DOUBLE";
            item16.IsFixedSize = true;
            item16.IsSearchable = true;
            item16.DefaultPrecision = null;
            item16.DefaultScale = null;
            arrayList.Add(item16);

            // DECIMAL is created with two parameters and defaults to precision 31 and scale 0, so
            // DECIMAL(31, 0) when neither is given. It is marked as not searchable.
            DataTypeInfo2 item17 = new DataTypeInfo2();
            item17.TypeName = "DECIMAL";
            item17.TypeCode = 7;
            item17.MaxSize = 31;
            item17.CreateFormat = "DECIMAL({0}, {1})";
            item17.CreateParameters = "precision, scale";
            item17.LocalTypeName = "DECIMAL";
            item17.IsFixedSize = true;
            item17.IsSearchable = false;
            item17.DefaultPrecision = "31";
            item17.DefaultScale = "0";
            arrayList.Add(item17);

            DataTypeInfo2 item18 = new DataTypeInfo2();
            item18.TypeName = "DATE";
            item18.TypeCode = 5;
            item18.MaxSize = 10;
            item18.CreateFormat = "DATE";
            item18.CreateParameters = null;
            item18.LocalTypeName = "DATE";
            item18.IsFixedSize = true;
            item18.IsSearchable = true;
            item18.DefaultPrecision = null;
            item18.DefaultScale = null;
            arrayList.Add(item18);

            DataTypeInfo2 item19 = new DataTypeInfo2();
            item19.TypeName = "TIME";
            item19.TypeCode = 17;
            item19.MaxSize = 8;
            item19.CreateFormat = "TIME";
            item19.CreateParameters = null;
            item19.LocalTypeName = "TIME";
            item19.IsFixedSize = true;
            item19.IsSearchable = true;
            item19.DefaultPrecision = null;
            item19.DefaultScale = null;
            arrayList.Add(item19);

            DataTypeInfo2 item20 = new DataTypeInfo2();
            item20.TypeName = "TIMESTAMP";
            item20.TypeCode = 6;
            item20.MaxSize = 32;
            item20.CreateFormat = "TIMESTAMP";
            item20.CreateParameters = null;
            item20.LocalTypeName = "TIMESTAMP";
            item20.IsFixedSize = true;
            item20.IsSearchable = true;
            item20.DefaultPrecision = null;
            item20.DefaultScale = null;
            arrayList.Add(item20);

            // Type code 9 is stored as VARCHAR of up to 36 characters, using base code 16 and
            // local name UUID.
            DataTypeInfo2 item21 = new DataTypeInfo2();
            item21.TypeName = "VARCHAR(36)";
            item21.TypeCode = 9;
            item21.BaseTypeCode = 16;
            item21.MaxSize = 36;
            item21.CreateFormat = "VARCHAR({0})";
            item21.CreateParameters = null;
            item21.LocalTypeName = "UUID";
            item21.IsFixedSize = false;
            item21.IsSearchable = false;
            item21.DefaultPrecision = null;
            item21.DefaultScale = null;
            arrayList.Add(item21);

            return arrayList;
        }

        /// <summary>
        /// Both the primary and foreign catalogs are set to catalogName; the catalog argument is
        /// not used, and every other part comes from the standard ForeignKeys column names.
        /// </summary>
        protected internal override ForeignKeyInfo BuildForeignKeyInfo(TableRecord resultSet, String catalog, String schema)
        {
            return new ForeignKeyInfo(resultSet.GetShort("KEY_SEQ"),this.catalogName, resultSet.GetString("PKTABLE_SCHEMA"), resultSet.GetString("PKTABLE_NAME"), resultSet.GetString("PKCOLUMN_NAME"), 
                catalogName, resultSet.GetString("FKTABLE_SCHEMA"), resultSet.GetString("FKTABLE_NAME"), resultSet.GetString("FKCOLUMN_NAME"),
                resultSet.GetString("PK_NAME"), resultSet.GetString("FK_NAME"), resultSet.GetInt("DEFERRABILITY"), null);
        }

        /// <summary>
        /// The catalog is always catalogName, while key sequence, key name, schema, table and
        /// column come from the row.
        /// </summary>
        protected internal override PrimaryKeyInfo CreatePrimaryKeyInfo(TableRecord resultSet, String catalog, String schema) {
            return new PrimaryKeyInfo(resultSet.GetShort("KEY_SEQ"), resultSet.GetString("PK_NAME"),
                this.catalogName, resultSet.GetString("TABLE_SCHEMA"), resultSet.GetString("TABLE_NAME"), resultSet.GetString("COLUMN_NAME"), null);
        }

        /// <summary>
        /// Builds one MetaInfo per result column from the reader's schema table, and returns an
        /// empty list when the reader gives no schema table.
        /// </summary>
        protected internal override ItemCollection<MetaInfo> ReadMetaInfos(IDataReader dataReader, SqlStatement sQLStatement) {
            ItemCollection<MetaInfo> list = new ItemCollection<MetaInfo>();

            DataTable oleDbSchemaTable = dataReader.GetSchemaTable();
            if (oleDbSchemaTable == null) {
                return list;
            }

            int fieldCount = dataReader.FieldCount;
            bool hasDataTypeColumn = oleDbSchemaTable.Columns.Contains("DataTypeName");
            for (int i = 0; i < fieldCount; i++) {
                int ordinal = i;
                DataRow row = oleDbSchemaTable.Rows[ordinal];
                
                String catalogName = null;
                // DataRow throws when the named column is missing from its table, so
                // BaseCatalogName is read inside a try and stays null when it is absent.
                try {
                    catalogName = row["BaseCatalogName"] as string;
                } catch (Exception e) { }

                String schemaName = row["BaseSchemaName"] as string;
                String tableName = null;
                String tableAlias = null;
                // Table name and alias are taken from the parsed statement only when its column
                // count equals the reader's field count, so that position i refers to the same
                // column in both.
                if (sQLStatement != null && sQLStatement.GetColumns() != null && sQLStatement.GetColumns().Size() == fieldCount) {
                    SqlTable sqlTable = RealDbDataAccess.GetResolvedTable(sQLStatement, i);
                    if (sqlTable != null) {
                        tableName = sqlTable.GetName();
                        tableAlias = sqlTable.GetAlias();
                    }
                }
                if (tableName == null) {
                    tableAlias = tableName;
                }

                String columnName = row["ColumnName"] as String;
                bool keyStatus = false;
                // The optional schema-table columns are checked with IndexOf before they are read,
                // and each one has a fallback. IsNullable, for example, defaults to the opposite
                // of the key flag.
                keyStatus = (oleDbSchemaTable.Columns.IndexOf("IsKey") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsKey"], false) : false;
                // ProviderType must hold an int, and it goes through MapProviderType, which throws
                // for the three types it rejects.
                int providerType = MapProviderType((int) row["ProviderType"]);
                string typeName = ColumnFactory.GetTypeName(providerType);
                ItemCollection<string> attrs = new ItemCollection<string>();
                attrs.Add("SystemDataType");
                attrs.Add(typeName);
                // The ordinal comes from the Ordinal column when present, otherwise from the loop
                // index. The column name is used both as the name and as the label.
                list.Add(new MetaInfo((oleDbSchemaTable.Columns.IndexOf("Ordinal") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["Ordinal"], i) : i, catalogName, schemaName, tableName, tableAlias,
                    columnName, columnName, providerType, 0, (oleDbSchemaTable.Columns.IndexOf("ColumnSize") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["ColumnSize"], 0) : 0,
                    (oleDbSchemaTable.Columns.IndexOf("NumericPrecision") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["NumericPrecision"], 0) : 0, 
                    (oleDbSchemaTable.Columns.IndexOf("NumericScale") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["NumericScale"], 0) : 0,
                    false, false, false, (oleDbSchemaTable.Columns.IndexOf("IsNullable") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsNullable"], !keyStatus) : !keyStatus, 
                    (oleDbSchemaTable.Columns.IndexOf("IsReadOnly") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsReadOnly"], false) : false, keyStatus,
                    (oleDbSchemaTable.Columns.IndexOf("IsAutoIncrement") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsAutoIncrement"], false) : false, null, null, attrs));
            }
            
            return list;
        }

        /// <summary>
        /// Case-insensitive match on "db2" or "IBM.Data.DB2"; null or empty input gives false.
        /// </summary>
        public static bool IsDb2Provider(String str) {
            return !StringHelper.IsNullOrEmpty(str) && (StringHelper.EqualsIgnoreCase(str, "db2" ) || StringHelper.EqualsIgnoreCase(str, "IBM.Data.DB2"));
        }

        /// <summary>
        /// Drops the table inside a compound SQL block whose continue handler for SQLSTATE '42704'
        /// has an empty body, so that condition raised by the DROP is absorbed and the block
        /// completes, while any other error still reaches the caller.
        /// </summary>
        private void DropTableIfExists(SqlTable table) {
            string tabName = this.BuildTableName(table);
            tabName = this.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(tabName) : tabName;

            string str = new SqlTextBuilder().Append("BEGIN\n")
                .Append("  DECLARE CONTINUE HANDLER FOR SQLSTATE '42704'\n")
                .Append("  BEGIN END;\n")
                .Append("  EXECUTE IMMEDIATE 'DROP TABLE {0}';\n")
                .Append("END\n").ToString();

            // The possibly upper-cased name is put inside the single-quoted EXECUTE IMMEDIATE
            // text.
            string sql = StringHelper.FormatString(str, new object[1] { tabName });
            base.ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser(sql, null, StatementType.UNKNOWN), 1), new QueryParameterCollection(), 0);
        }

        /// <summary>
        /// First probe: if SYSPROC.ENV_GET_INST_INFO can be queried, isAs400 keeps its current
        /// value. If it fails and QSYS2.TABLES can be queried (WHERE 1 = 0 returns no rows, so only
        /// the object's presence is tested), the connection is marked as AS400. If both fail, the
        /// first error is thrown out of OpenConnection. A null connection skips all of this.
        /// </summary>
        private void DetectAs400() {
            if (base.Connection != null) {
                try {
                    base.ExecuteSimpleQuery("SELECT SERVICE_LEVEL FROM TABLE(SYSPROC.ENV_GET_INST_INFO())", new QueryParameterCollection());
                } catch (Exception e) {
                    try {
                        base.ExecuteSimpleQuery("SELECT * FROM QSYS2.TABLES WHERE 1 = 0", new QueryParameterCollection());
                        this.isAs400 = true;
                    } catch (Exception e2) {
                        throw e;
                    }
                }
            }
        }

        /// <summary>
        /// Walks the columns once and fills four pieces: key conditions, update assignments, the
        /// insert column list and the insert values. With columns ID and NAME, key index 0 and q
        /// standing for QuoteIdentifier, it gives "MERGE INTO T A USING S B ON (A.q(ID)=B.q(ID))
        /// WHEN MATCHED THEN UPDATE SET A.q(NAME)=B.q(NAME) WHEN NOT MATCHED THEN INSERT
        /// (q(ID),q(NAME)) VALUES (B.q(ID),B.q(NAME))".
        /// </summary>
        private String BuildMergeSql(String mergeTable, String innerTable, ItemCollection<string> columnNames, int[] primaryKeyIndexes)
        {
            SqlTextBuilder sqlPK = new SqlTextBuilder();
            SqlTextBuilder sqlUpd = new SqlTextBuilder();
            SqlTextBuilder sqlIns = new SqlTextBuilder();
            SqlTextBuilder sqlInsVal = new SqlTextBuilder();

            mergeTable = this.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(mergeTable) : mergeTable;
            innerTable = this.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(innerTable) : innerTable;

            for (int i = 0; i < columnNames.GetCount(); i++)
            {
                String cName = columnNames.ItemAt(i);
                cName = this.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.ToUpper(cName) : cName;

                if (sqlIns.GetLength() > 0) 
                    sqlIns.Append(",");

                sqlIns.Append(QuoteIdentifier(cName));

                bool isPk = false;
                // Checks whether column i is one of the key positions; the inner loop stops at the
                // first match, so a repeated index adds its condition only once.
                for (int j = 0; j < primaryKeyIndexes.Length; j++)
                {
                    if (primaryKeyIndexes[j] == i)
                    {
                        isPk = true;
                        if (sqlPK.GetLength() > 0)
                        {
                            sqlPK.Append(" AND ");
                        }
                        sqlPK.Append("A.").Append(QuoteIdentifier(cName)).Append("=B.").Append(QuoteIdentifier(cName));
                        break;
                    }
                }

                // Only non-key columns are updated. When every column is a key, the update list
                // stays empty and the WHEN MATCHED clause is left out.
                if (!isPk)
                {
                    if (sqlUpd.GetLength() > 0)
                        sqlUpd.Append(",");

                    sqlUpd.Append("A.").Append(QuoteIdentifier(cName)).Append("=B.").Append(QuoteIdentifier(cName));
                }

                if (sqlInsVal.GetLength() > 0)
                    sqlInsVal.Append(",");

                sqlInsVal.Append("B.").Append(QuoteIdentifier(cName));
            }
            
            return "MERGE INTO " + mergeTable + " A USING " + innerTable + " B ON (" + sqlPK.ToString() + ")" +
                (sqlUpd.GetLength() > 0 ? (" WHEN MATCHED THEN UPDATE SET " + sqlUpd.ToString()) : "") +
                   " WHEN NOT MATCHED THEN INSERT (" + sqlIns.ToString() + ") VALUES (" + sqlInsVal.ToString() + ")";
        }
        
        /// <summary>
        /// Reads the static DB2Blob.Null field by reflection from the assembly of the live
        /// connection's type, and caches it in the static blobNull. Without a connection it returns
        /// whatever is already cached, which may be null. A lookup failure is logged and rethrown
        /// as a plain Exception.
        /// </summary>
        private object GetBlobNull() {
            if (blobNull == null && Connection != null) {
                try
                {
                    blobNull = this.Connection.GetType().Assembly.GetType("IBM.Data.DB2Types.DB2Blob").GetField("Null").GetValue(null);
                }
                catch (Exception e)
                {
                    WriteLog("Getting the DB2 Binrary Null object is failed.", RealDbDataAccess.ErrorLogLevel);
                    throw new Exception("Getting the DB2 Binrary Null object is failed.");
                }
            }

            return blobNull;
        }

        /// <summary>
        /// Casts the provider's type number to Db2SqlType and groups the values by internal code.
        /// INVALID, DATALINK and XML throw, and any value not listed maps to 16.
        /// </summary>
        private int MapProviderType(int num) {
            Db2SqlType type = (Db2SqlType) num;
            switch (type) {
                case Db2SqlType.SMALLINT:
                    return 10;
                case Db2SqlType.INTEGER:
                    return 11;
                case Db2SqlType.BIGINT:
                    return 12;
                case Db2SqlType.REAL:
                case Db2SqlType.REAL370:
                    return 15;
                case Db2SqlType.DOUBLE:
                case Db2SqlType.FLOAT:
                    return 8;
                case Db2SqlType.DECIMAL:
                case Db2SqlType.NUMERIC:
                case Db2SqlType.DECFLOAT:
                    return 7;
                case Db2SqlType.DATE:
                    return 5;
                case Db2SqlType.TIME:
                    return 17;
                case Db2SqlType.TIMESTAMP:
                    return 6;
                case Db2SqlType.CHAR:
                case Db2SqlType.VARCHAR:
                case Db2SqlType.LONGVARCHAR:
                case Db2SqlType.GRAPHIC:
                case Db2SqlType.VARGRAPHIC:
                case Db2SqlType.LONGVARGRAPHIC:
                case Db2SqlType.CLOB:
                case Db2SqlType.DBCLOB:
                    return 16;
                case Db2SqlType.BINARY:
                case Db2SqlType.VARBINARY:
                case Db2SqlType.LONGVARBINARY:
                case Db2SqlType.BLOB:
                case Db2SqlType.ROWID:
                    return 1;
                case Db2SqlType.INVALID:
                case Db2SqlType.DATALINK:
                case Db2SqlType.XML:
                    throw new Exception("Invalid DataType. Type:" + type);
                default:
                    return 16;
            }
        }
        /// <summary>
        /// Static, so the first successful lookup is shared by every instance in the process.
        /// </summary>
        private static Object blobNull = null;

        /// <summary>
        /// Capabilities object that rewrites INDEXOF(text, search) into LOCATE(search, text) - 1.
        /// LOCATE returns a 1-based position and 0 when nothing is found, so INDEXOF('abc', 'b')
        /// becomes 2 - 1 = 1 and a miss becomes -1.
        /// </summary>
        private sealed class ExpressionRewriter : DataAccessOptions2 {
            public ExpressionRewriter(RealDbDataAccess sQLGenerator, bool z, bool z2) : base(sQLGenerator, z, z2) {
            }

            protected override SqlExpression Visit(SqlExpression expression) {
                if (expression is SqlFormulaColumn) {
                    SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn) expression;
                    if (StringHelper.IsKeyMatch(sqlFormulaColumn.GetColumnName(), "INDEXOF")) {
                        SqlCollection<SqlExpression> parameters = sqlFormulaColumn.GetParameters();
                        SqlExpression param1 = parameters.Get(0);
                        SqlExpression param2 = parameters.Get(1);
                        // The two arguments are swapped in place inside the original parameter
                        // collection, which the new LOCATE node then reuses.
                        parameters.Set(0, param2);
                        parameters.Set(1, param1);
                        // The LOCATE node keeps the original alias, its alias flag and its OVER
                        // clause.
                        SqlFormulaColumn locate = new SqlFormulaColumn("LOCATE", sqlFormulaColumn.GetAlias(), parameters, sqlFormulaColumn.HasAlias(), sqlFormulaColumn.GetOverClause());
                        return new SqlOperationExpression(SqlOperationType.MINUS, locate, new SqlValueExpression(SqlValueType.NUMBER, "1"));
                    }
                }
                return base.Visit(expression);
            }

            /// <summary>
            /// Same rewrite for the case where the formula sits in a column position. The
            /// subtraction is wrapped in SqlOperationColumn so the result is still a SqlColumn;
            /// every other column goes to the base visitor.
            /// </summary>
            protected override SqlColumn Visit(SqlColumn column) {
                if (column is SqlFormulaColumn) {
                    SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn) column;
                    if (StringHelper.IsKeyMatch(sqlFormulaColumn.GetColumnName(), "INDEXOF")) {
                        SqlCollection<SqlExpression> parameters = sqlFormulaColumn.GetParameters();
                        SqlExpression param1 = parameters.Get(0);
                        SqlExpression param2 = parameters.Get(1);
                        parameters.Set(0, param2);
                        parameters.Set(1, param1);
                        SqlFormulaColumn locate = new SqlFormulaColumn("LOCATE", sqlFormulaColumn.GetAlias(), parameters, sqlFormulaColumn.HasAlias(), sqlFormulaColumn.GetOverClause());
                        return new SqlOperationColumn(new SqlOperationExpression(SqlOperationType.MINUS, locate, new SqlValueExpression(SqlValueType.NUMBER, "1")));
                    }
                }
                return base.Visit(column);
            }
        }
    }
}
