/*
 * Connects the generic data-access layer to DB2 through the CData driver, plus a minimal Dynamics
 * 365 provider. Metadata calls validate the open connection, log, and then read driver system
 * tables (sys_catalogs, sys_tablecolumns, SYS_FOREIGNKEYS) or call CData helpers of the base
 * class. Bulk loading uses CreateTempTable to clone a table's structure and MergeTable to fold a
 * staging table into its target with a generated MERGE statement. Identifier casing for both steps
 * comes from one shared static RebuildOptions instance. IndexOfRewriter rewrites INDEXOF calls
 * into DB2's LOCATE before queries are sent.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// DB2 provider: overrides the RealDbDataAccess hooks for metadata, connection strings, type
    /// mapping, value conversion and bulk-load SQL. It also supplies the rewriting capabilities
    /// object.
    /// </summary>
    class Db2Provider : RealDbDataAccess
    {
        public Db2Provider(EvdeFen.Sql.IDataConnection id) : base(id)
        {
        }

        /// <summary>
        /// Returns false for null or empty input. Otherwise the answer depends on StringHelper.Qg
        /// matching s against either "db2" or the full CData provider name.
        /// </summary>
        public static bool IsDb2Name(string s)
        {
            return (!StringHelper.IsNullOrEmpty(s) && (StringHelper.Qg(s, "db2") || StringHelper.Qg(s, "System.Data.CData.DB2")));
        }

        /// <summary>
        /// Hands out the shared static _rebuildOptions rather than a new object, so every
        /// Db2Provider and every caller sees the same instance.
        /// </summary>
        public override RebuildOptions CreateRebuildOptions()
        {
            return _rebuildOptions;
        }

        /// <summary>
        /// Takes the base options, stores them in the inherited realDbOptions2 field, then marks
        /// them as CData, multi-catalog, multi-schema, transactional and real-DB. The same object
        /// is returned, so the stored field and the caller share it. "database" and "server" are
        /// declared as the key connection properties.
        /// </summary>
        public override RealDbOption GetRealDbOptions()
        {
            this.realDbOptions2 = base.GetRealDbOptions();
            realDbOptions2.IsCDataDriver = true;
            realDbOptions2.KeyProperties = new string[] {
                "database",
                "server"};
            realDbOptions2.SupportsMultipleCatalogs = true;
            realDbOptions2.SupportsMultipleSchemas = true;
            realDbOptions2.SupportTransaction = true;
            realDbOptions2.IsRealDb = true;
            return realDbOptions2;
        }

        public override string GetDataAccessName()
        {
            return "CDataDB2DataAccess";
        }

        /// <summary>
        /// One row of sys_catalogs per catalog, with only CatalogName selected. ReadCatalogs from
        /// the base class turns the rows into CatalogInfo objects.
        /// </summary>
        public override CatalogInfo[] GetCatalogs()
        {
            base.ValidateOpenConnection();
            WriteLog("Invoking getCatalogs()", RealDbDataAccess.InfoLogLevel);
            return ReadCatalogs(this.ExecuteSimpleQuery("SELECT CatalogName FROM sys_catalogs", null));
        }

        public override SchemaInfo[] GetSchemas(string s)
        {
            base.ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getSchemas({0})", s), RealDbDataAccess.InfoLogLevel);
            return this.GetCDataSchemaInfos(s);
        }
        public override ColumnInfo[] GetColumns(string c, string s, string t, string p)
        {
            base.ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getColumns({0}, {1}, {2})", c, s, t), RealDbDataAccess.WarningLogLevel);
            try
            {
                SqlTextBuilder wandTextBuilder = new SqlTextBuilder();
                QueryParameterCollection qpc = new QueryParameterCollection();
                // The catalog filter is the first that can be added, so it never needs " AND ".
                if(!(c == null))
                {
                    if(wandTextBuilder.P() == 0)
                    {
                        wandTextBuilder.Append(" WHERE ");
                    }
                    wandTextBuilder.Append(" CatalogName LIKE @catalog");
                    qpc.Add(new QueryParameter("catalog", c));
                }
                if(!(s == null))
                {
                    if(wandTextBuilder.P() == 0)
                    {
                        wandTextBuilder.Append(" WHERE ");
                    }
                    else
                    {
                        wandTextBuilder.Append(" AND ");
                    }
                    wandTextBuilder.Append(" SchemaName LIKE @schema");
                    qpc.Add(new QueryParameter("schema", s));
                }
                if(!(t == null))
                {
                    if(wandTextBuilder.P() == 0)
                    {
                        wandTextBuilder.Append(" WHERE ");
                    }
                    else
                    {
                        wandTextBuilder.Append(" AND ");
                    }
                    wandTextBuilder.Append(" TableName LIKE @table");
                    qpc.Add(new QueryParameter("table", t));
                }
                // MV(0, ...) receives the SELECT text only after every filter clause has been
                // appended.
                wandTextBuilder.MV(0, "SELECT * FROM sys_tablecolumns");
                TableRecord bqr = null;
                try
                {
                    DriverNameSet[] fks = null;
                    // Foreign keys are looked up only when the retrieve-keys flag is set in the
                    // column options and a table name was given. Otherwise fks stays null and no
                    // remote names are filled in.
                    if((GetRetrieveColumnsOptions() & RealDbDataAccess.RetrieveKeysFlag) != 0)
                    {
                        if(!StringHelper.IsNullOrEmpty(t))
                        {
                            fks = GetForeignKeyColumns(c, s, t);
                        }
                    }
                    bqr = this.ExecuteSimpleQuery(wandTextBuilder.ToString(), qpc);
                    ColumnInfo[] cis = ReadColumnInfos(bqr, fks);
                    foreach(ColumnInfo columnInfo in cis)
                    {
                        if(columnInfo != null)
                        {
                            WriteLog(StringHelper.FormatString("ColumnInfo Catalog:{0}, Schema:{1}, Name:{2}, TypeName:{3}, TypeCode:{4}, Size:{5}, Precision:{6}, Scale:{7}, IsKey:{8}", 
                                    columnInfo.GetCatalogName(), 
                                    columnInfo.GetSchemaName(), 
                                    columnInfo.GetColumnName(), 
                                    columnInfo.GetDataTypeName(), 
                                    columnInfo.GetDataType().ToString(), 
                                    columnInfo.GetColumnSize().ToString(), 
                                    columnInfo.GetPrecision().ToString(), 
                                    columnInfo.GetScale().ToString(), 
                                    columnInfo.GetIsKey().ToString()), RealDbDataAccess.WarningLogLevel);
                        }
                    }
                    // The finally block still runs on this return, so the reader is closed before
                    // the array reaches the caller.
                    return cis;
                }
                finally
                {
                    if(!(bqr == null))
                    {
                        bqr.Close();
                    }
                }
            }
            catch(Exception e)
            {
                throw new CodedException("DB2DataContext", ErrorFormatter.K(e));
            }
        }

        public override PrimaryKeyInfo[] GetPrimaryKeys(string c, string s, string t)
        {
            base.ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getPrimaryKeys({0}, {1}, {2})", c, s, t), RealDbDataAccess.InfoLogLevel);
            return GetCDataPrimaryKeyInfos(c, s, t);
        }

        public override ForeignKeyInfo[] GetForeignKeys(string c, string s, string t, int rt)
        {
            base.ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getForeignKeys({0}, {1}, {2}, {3})", c, s, t, rt.ToString()), RealDbDataAccess.InfoLogLevel);
            return GetCDataForeignKeyInfos(c, s, t, rt);
        }

        /// <summary>
        /// The destination name parts are normalized first. Its columns are then read through
        /// GetColumns, which requires an open connection and can throw a CodedException. The MERGE
        /// is built from those columns and run once. keys holds positions into colls; both are
        /// filled in the same loop, so index i always names the same column in both.
        /// </summary>
        public override void MergeTable(SqlTable st, SqlTable dt, LoadOptions d)
        {
            string s = NormalizeIdentifier(dt.GetName());
            SqlTable dt2 = SqlTable.CreateBuilder(NormalizeIdentifier(dt.GetCatalog()), NormalizeIdentifier(dt.GetSchema()), s).Build();
            ColumnInfo[] cols = this.GetColumns(dt2.GetCatalog(), dt2.GetSchema(), dt2.GetName(), null);
            ItemCollection<int> keyls = new ItemCollection<int>();
            ItemCollection<string> colls = new ItemCollection<string>();
            for(int i = 0; i < cols.Length; ++i)
            {
                ColumnInfo ci = cols[i];
                colls.Add(ci.GetColumnName());
                // Which columns act as match keys is decided by SqlSchemaHelper.IsMergeKeyColumn
                // using the load options d, not by the column's own IsKey value.
                if(SqlSchemaHelper.IsMergeKeyColumn(ci, d))
                {
                    keyls.Add(i);
                }
            }
            int[] keys = new int[keyls.GetCount()];
            for(int n = 0; n < keys.Length; ++n)
            {
                keys[n] = keyls.ItemAt(n);
            }
            string q = this.BuildMergeQuery(this.BuildTableName(dt2), this.BuildTableName(st), colls, keys);

            this.ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser(q, null, StatementType.UNKNOWN), 1), null, 0);
        }

        /// <summary>
        /// Both table names are normalized and rendered with BuildTableName. The destination is
        /// then created with DB2's CREATE TABLE ... LIKE, which copies the source's column
        /// definitions. The normalized destination SqlTable is returned for later MergeTable calls.
        /// </summary>
        public override SqlTable CreateTempTable(SqlTable sourceTable, SqlTable destinationTable, bool bOverwrite, LoadOptions d)
        {
            string ds = BuildTableName(EvdeFen.Sql.SqlTable.CreateBuilder(NormalizeIdentifier(sourceTable.GetCatalog()), NormalizeIdentifier(sourceTable.GetSchema()), NormalizeIdentifier(sourceTable.GetName())).Build());
            SqlTable dt = EvdeFen.Sql.SqlTable.CreateBuilder(NormalizeIdentifier(destinationTable.GetCatalog()), NormalizeIdentifier(destinationTable.GetSchema()), NormalizeIdentifier(destinationTable.GetName())).Build();
            string ds2 = BuildTableName(dt);
            // With bOverwrite, the DROP runs inside a compound statement whose CONTINUE HANDLER
            // absorbs SQLSTATE '42704' from the dynamic DROP, so that one condition does not abort
            // the block. CREATE TABLE runs after it in a separate call.
            if(bOverwrite)
            {
                ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser("BEGIN\n  DECLARE CONTINUE HANDLER FOR SQLSTATE '42704' BEGIN END;\n  EXECUTE IMMEDIATE 'DROP TABLE " + ds2 + "';\nEND\n", null, StatementType.UNKNOWN), 1), null, 0);
            }
            string q = "CREATE TABLE {0} LIKE {1}";
            ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser(StringHelper.FormatString(q, ds2, ds), null, StatementType.UNKNOWN), 1), null, 0);
            return dt;
        }

        public override string GetProviderName()
        {
            return "DB2";
        }

        /// <summary>
        /// All three arguments are ignored; the dialect is always the one for the CData DB2 name.
        /// </summary>
        protected internal override ConnectionTypeInfo CreateSqlDialect(string s, string c, KeyedMap<string, string> p)
        {
            return ConnectionTypeInfo.Q("System.Data.CData.DB2");
        }

        /// <summary>
        /// The returned capabilities object is the IndexOfRewriter below, constructed with both
        /// flags true.
        /// </summary>
        protected internal override DataAccessOptions2 CreateCapabilities()
        {
            return new Db2Provider.IndexOfRewriter(this, true, true);
        }

        /// <summary>
        /// Server and port are required: a null or empty value throws a CodedException before
        /// anything else is built. Database, user and password are appended only when non-empty, in
        /// that fixed order. For example, server "h" and port "50000" alone give
        /// "Server=h;Port=50000;".
        /// </summary>
        protected internal override string BuildConnectionString(KeyedMap<string, string> properties)
        {
            SqlTextBuilder wandTextBuilder = new SqlTextBuilder();
            string se = properties.v("server");
            if (!(se != null && se.Length > 0))
            {
                throw new CodedException("DB2", "You must provide a server to connect.");
            }
            wandTextBuilder.Append("Server=").Append(se).Append(";");

            string po = properties.v("port");
            if (!(po != null && po.Length > 0))
            {
                throw new CodedException("DB2", "To connect please provide a value for port.");
            }
            wandTextBuilder.Append("Port=").Append(po).Append(";");

            string da = properties.v("database");
            if (da != null && da.Length > 0)
            {
                wandTextBuilder.Append("Database=").Append(da).Append(";");
            }

            string us = properties.v("user");
            if (us != null && us.Length > 0)
            {
                wandTextBuilder.Append("User=").Append(us).Append(";");
            }

            string ps = properties.v("password");
            if (ps != null && ps.Length > 0)
            {
                wandTextBuilder.Append("Password=").Append(ps).Append(";");
            }

            return wandTextBuilder.ToString();
        }

        /// <summary>
        /// Builds a statement that reads the current maximum of column c from the table. For
        /// example, c = "ID" and a rendered table T give "SELECT MAX(ID) AS ID FROM T". When the
        /// shared options report upper-case identifiers, both the rendered table text and c pass
        /// through StringHelper.fc first.
        /// </summary>
        protected internal override string GetIdentityValueSql(string c, string s, string t, string it)
        {
            string ts = BuildTableName(SqlTable.CreateBuilder(s, t, it).Build());
            ts = _rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ts) : ts;
            c = _rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(c) : c;
            return StringHelper.FormatString("SELECT MAX({0}) AS {0} FROM {1}", c, ts);
        }

        /// <summary>
        /// Each braced block builds one DataTypeInfo2 and appends it, so the list order matches the
        /// order of the blocks. Several entries share a t template, such as VARCHAR({0}), BLOB({0})
        /// or CLOB({0}), and differ only in f, A or F. Two SMALLINT entries also exist, one with f
        /// "BIT" and one with f "SMALLINT". Editing one block does not change its siblings.
        /// </summary>
        protected internal override DataTypeList GetDefaultDataTypes()
        {
            DataTypeList dtedo = new DataTypeList();
            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 4000;
                dme.t = "VARCHAR({0})";
                dme.L = "length";
                dme.f = "VARCHAR";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 16;
                dme.N = "VARCHAR";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 1048576;
                dme.t = "CLOB";
                dme.L = null;
                dme.f = "VARCHAR";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 16;
                dme.N = "CLOB";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = int.MaxValue;
                dme.t = "CLOB({0})";
                dme.L = "length";
                dme.f = "VARCHAR";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 16;
                dme.N = "CLOB";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 255;
                dme.t = "CHARACTER({0})";
                dme.L = "length";
                dme.f = "CHAR";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 23;
                dme.N = "CHARACTER";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 32704;
                dme.F = 16;
                dme.t = "VARCHAR({0})";
                dme.L = "length";
                dme.f = "CHAR";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 23;
                dme.N = "VARCHAR";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = int.MaxValue;
                dme.F = 16;
                dme.t = "CLOB({0})";
                dme.L = "length";
                dme.f = "CHAR";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 23;
                dme.N = "CLOB";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 5;
                dme.t = "SMALLINT";
                dme.L = null;
                dme.f = "BIT";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 3;
                dme.N = "SMALLINT";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 255;
                dme.t = "BINARY({0})";
                dme.L = "length";
                dme.f = "BINARY";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 1;
                dme.N = "BINARY";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 32704;
                dme.t = "VARBINARY({0})";
                dme.L = "length";
                dme.f = "BINARY";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 1;
                dme.N = "VARBINARY";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 1048576;
                dme.t = "BLOB";
                dme.L = null;
                dme.f = "BINARY";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 1;
                dme.N = "BLOB";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = int.MaxValue;
                dme.t = "BLOB({0})";
                dme.L = "length";
                dme.f = "BINARY";
                dme.u = true;
                dme.v = false;
                dme.B = null;
                dme.p = null;
                dme.q = 1;
                dme.N = "BLOB";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 32704;
                dme.t = "VARBINARY({0})";
                dme.L = "length";
                dme.f = "VARBINARY";
                dme.v = false;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 1;
                dme.N = "BINARY";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = int.MaxValue;
                dme.t = "BLOB({0})";
                dme.L = "length";
                dme.f = "VARBINARY";
                dme.u = true;
                dme.v = false;
                dme.B = null;
                dme.p = null;
                dme.q = 1;
                dme.N = "BLOB";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 20;
                dme.t = "BIGINT";
                dme.L = null;
                dme.f = "BIGINT";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 12;
                dme.N = "BIGINT";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 10;
                dme.t = "INT";
                dme.L = null;
                dme.f = "INTEGER";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 11;
                dme.N = "INT";
                dtedo.Add(dme);
            }


            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 5;
                dme.t = "SMALLINT";
                dme.L = null;
                dme.f = "SMALLINT";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 10;
                dme.N = "SMALLINT";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 24;
                dme.t = "REAL";
                dme.L = null;
                dme.f = "FLOAT";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 15;
                dme.N = "REAL";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 53;
                dme.t = "DOUBLE";
                dme.L = null;
                dme.f = "DOUBLE";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 8;
                dme.N = "DOUBLE";
                dtedo.Add(dme);
            }

            {
                // This is the only entry with two template slots. L names both ("precision,
                // scale"), and B and p hold the values "31" and "0".
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 31;
                dme.t = "DECIMAL({0}, {1})";
                dme.L = "precision, scale";
                dme.v = true;
                dme.f = "DECIMAL";
                dme.u = false;
                dme.B = "31";
                dme.p = "0";
                dme.q = 7;
                dme.N = "DECIMAL";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 10;
                dme.t = "DATE";
                dme.L = null;
                dme.f = "DATE";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 5;
                dme.N = "DATE";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.A = 8;
                dme.t = "TIME";
                dme.L = null;
                dme.f = "TIME";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dme.q = 17;
                dme.N = "TIME";
                dtedo.Add(dme);
            }

            {
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.N = "TIMESTAMP";
                dme.q = 6;
                dme.A = 32;
                dme.t = "TIMESTAMP";
                dme.L = null;
                dme.f = "TIMESTAMP";
                dme.v = true;
                dme.u = true;
                dme.B = null;
                dme.p = null;
                dtedo.Add(dme);
            }

            {
                // This entry's N includes a length, "VARCHAR(36)", and L is null even though t has
                // a {0} slot.
                DataTypeInfo2 dme = new DataTypeInfo2();
                dme.N = "VARCHAR(36)";
                dme.q = 9;
                dme.F = 16;
                dme.A = 36;
                dme.t = "VARCHAR({0})";
                dme.L = null;
                dme.f = "UUID";
                dme.v = false;
                dme.u = false;
                dme.B = null;
                dme.p = null;
                dtedo.Add(dme);
            }

            return dtedo;
        }

        /// <summary>
        /// For iType 9 the value becomes its ToString() text, and null stays null. Every other type
        /// code goes to the base conversion, and format is used only on that path.
        /// </summary>
        public override object ConvertValue(object v, int iType, int format)
        {
            object o;
            if(9 == iType)
            {
                o = v == null ? null : v.ToString();
            }
            else
            {
                o = base.ConvertValue(v, iType, format);
            }
            return o;
        }

        /// <summary>
        /// One ColumnInfo is produced per row, in the order the reader returns them. The fields
        /// come from named columns of sys_tablecolumns. For foreign-key columns, remoteName becomes
        /// four quoted parts joined by dots: referenced catalog, schema, table and column, taken
        /// from a DriverNameSet's Second to Fifth names. The first DriverNameSet whose FirstName
        /// matches the column name wins. Matching uses the column name alone, because fks was
        /// fetched for the same table.
        /// </summary>
        private ColumnInfo[] ReadColumnInfos(TableRecord reader, DriverNameSet[] fks)
        {
            ItemCollection<ColumnInfo> columns = new ItemCollection<ColumnInfo>();
            while(reader.Read())
            {
                string baseColumn = reader.GetString("ColumnName");
                string table = reader.GetString("TableName");
                string schema = reader.GetString("SchemaName");
                string catalog = reader.GetString("CatalogName");
                int length = reader.GetInt("Length", 2000);
                int type = reader.GetInt("DataType", -99);
                string typeName = reader.GetString("DataTypeName");
                string remoteName = null;
                if(fks != null)
                {
                    foreach(DriverNameSet fk in fks)
                    {
                        if(StringHelper.IsKeyMatch(fk.FirstName, baseColumn))
                        {
                            SqlTextBuilder sb = new SqlTextBuilder();
                            sb.Append(_rebuildOptions.QuoteIdentifierWithDot(fk.SecondName));
                            sb.Append(".").Append(_rebuildOptions.QuoteIdentifierWithDot(fk.ThirdName));
                            sb.Append(".").Append(_rebuildOptions.QuoteIdentifierWithDot(fk.FourthName));
                            sb.Append(".").Append(_rebuildOptions.QuoteIdentifierWithDot(fk.FifthName));
                            remoteName = sb.ToString();
                            break;
                        }
                    }
                }
                // The property list is a pair: the literal "SystemDataType" followed by the
                // driver's type name for this column.
                ItemCollection<string> props = new ItemCollection<string>();
                props.Add("SystemDataType");
                props.Add(typeName);
                // IsNullable arrives as a string and goes through StringHelper.Qc with false. The
                // other flags are read directly as booleans.
                columns.Add(new ColumnInfo(reader.GetInt("Ordinal"), catalog, schema, table, baseColumn, type,
                                            2, length, 
                                            reader.GetInt("NumericPrecision"), reader.GetInt("NumericScale"), 
                                            reader.GetBool("IsGeneratedColumn"), true, 
                                            reader.GetBool("IsHidden"), StringHelper.Qc(reader.GetString("IsNullable"), false), 
                                            reader.GetBool("IsReadOnly"), reader.GetBool("IsKey"), 
                                            reader.GetBool("IsAutoIncrement"), reader.GetString("Description"), 
                                            remoteName, props));
            }
            return columns.ToArrayOf(typeof(ColumnInfo));
        }

        /// <summary>
        /// Equality filters are used here, unlike the LIKE filters in GetColumns, so pattern
        /// characters are matched literally. A null argument drops that level's filter. Each row
        /// yields a DriverNameSet in the order column, referenced catalog, schema, table, column,
        /// and ReadColumnInfos depends on that order. The reader is closed in finally even if
        /// reading fails.
        /// </summary>
        private DriverNameSet[] GetForeignKeyColumns(string c, string s, string t)
        {
            SqlTextBuilder sb = new SqlTextBuilder();
            QueryParameterCollection qpc = new QueryParameterCollection();
            if(!(c == null))
            {
                // No filter can precede the catalog clause, so " WHERE" is written with it
                // directly.
                sb.Append(" WHERE CatalogName = @catalog");
                qpc.Add(new EvdeFen.Sql.QueryParameter("catalog", c));
            }

            if(!(s == null))
            {
                if(sb.P() == 0)
                {
                    sb.Append(" WHERE");
                }
                else
                {
                    sb.Append(" AND");
                }
                sb.Append(" SchemaName = @schema");
                qpc.Add(new EvdeFen.Sql.QueryParameter("schema", s));
            }

            if(!(t == null))
            {
                if(sb.P() == 0)
                {
                    sb.Append(" WHERE");
                }
                else
                {
                    sb.Append(" AND");
                }
                sb.Append(" TableName = @table");
                qpc.Add(new EvdeFen.Sql.QueryParameter("table", t));
            }

            sb.MV(0, "SELECT * FROM SYS_FOREIGNKEYS");
            TableRecord sdr = null;
            try
            {
                sdr = this.ExecuteSimpleQuery(sb.ToString(), qpc);
                ItemCollection<DriverNameSet> _fks = new ItemCollection<DriverNameSet>();
                while(sdr.Read())
                {
                    string column = sdr.GetString("ColumnName");
                    string ref_catalog = sdr.GetString("ReferencedCatalogName");
                    string ref_schema = sdr.GetString("ReferencedSchemaName");
                    string ref_table = sdr.GetString("ReferencedTableName");
                    string ref_column = sdr.GetString("ReferencedColumnName");

                    _fks.Add(new DriverNameSet(column, ref_catalog, ref_schema, ref_table, ref_column));
                }
                return _fks.ToArrayOf(typeof(DriverNameSet));
            }
            finally
            {
                if(sdr != null)
                {
                    sdr.Close();
                }
            }
        }

        /// <summary>
        /// Static, so one options object is shared by all instances and threads.
        /// CreateRebuildOptions, GetIdentityValueSql, ReadColumnInfos and BuildMergeQuery all read
        /// it.
        /// </summary>
        private static RebuildOptions _rebuildOptions = RebuildOptions.DB2.Clone();

        /// <summary>
        /// Walks the columns once and fills four builders. sb holds the insert column list, keysb
        /// the ON conditions, updatesb the SET list for non-key columns, and insertsb2 the
        /// B.-prefixed insert values. For example, columns [ID, NAME] with keys [0] give "ON
        /// (A.ID=B.ID) WHEN MATCHED THEN UPDATE SET A.NAME=B.NAME WHEN NOT MATCHED THEN INSERT
        /// (ID,NAME) VALUES (B.ID,B.NAME)", with each name passed through QuoteIdentifier.
        /// </summary>
        private string BuildMergeQuery(string dtt, string stt, ItemCollection<string> colls, int[] keys)
        {
            // When the shared options report upper-case identifiers, both table names and every
            // column name pass through StringHelper.fc before being written.
            dtt = _rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(dtt) : dtt;
            stt = _rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(stt) : stt;
            SqlTextBuilder sb = new SqlTextBuilder();
            SqlTextBuilder keysb = new SqlTextBuilder();
            SqlTextBuilder updatesb = new SqlTextBuilder();
            SqlTextBuilder insertsb2 = new SqlTextBuilder();
            for(int n = 0; n < colls.GetCount(); ++n)
            {
                string c = colls.ItemAt(n);
                c = _rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(c) : c;
                if(sb.P() > 0)
                {
                    sb.Append(",").Append(QuoteIdentifier(c));
                }
                else
                {
                    sb.Append(QuoteIdentifier(c));
                }
                bool iskey = false;
                // A column is a key only if its position n appears in keys. The scan stops at the
                // first hit, so a duplicate position in keys adds the column to keysb once.
                for(int i = 0; i < keys.Length; ++i)
                {
                    if(keys[i] == n)
                    {
                        iskey = true;
                        if(keysb.P() > 0)
                        {
                            keysb.Append(" AND ").Append("A.").Append(QuoteIdentifier(c)).Append("=B.").Append(QuoteIdentifier(c));
                        }
                        else
                        {
                            keysb.Append("A.").Append(QuoteIdentifier(c)).Append("=B.").Append(QuoteIdentifier(c));
                        }
                        break;
                    }
                }
                if(!iskey)
                {
                    if(updatesb.P() > 0)
                    {
                        updatesb.Append(",").Append("A.").Append(QuoteIdentifier(c)).Append("=B.").Append(QuoteIdentifier(c));
                    }
                    else
                    {
                        updatesb.Append("A.").Append(QuoteIdentifier(c)).Append("=B.").Append(QuoteIdentifier(c));
                    }
                }
                if(insertsb2.P() > 0)
                {
                    insertsb2.Append(",").Append("B.").Append(QuoteIdentifier(c));
                }
                else
                {
                    insertsb2.Append("B.").Append(QuoteIdentifier(c));
                }
            }
            // If every column is a key, updatesb stays empty and the WHEN MATCHED clause is left
            // out entirely. The INSERT branch is always present.
            return $@"MERGE INTO {dtt} A USING {stt} B ON ({keysb.ToString()})" + (updatesb.P() > 0 ? " WHEN MATCHED THEN UPDATE SET " + updatesb.ToString() : "") + $@" WHEN NOT MATCHED THEN INSERT ({sb.ToString()}) VALUES ({insertsb2.ToString()})";
        }

        /// <summary>
        /// Rewrites INDEXOF(x, y) into LOCATE(y, x) - 1. DB2's LOCATE takes the search string first
        /// and returns a 1-based position, or 0 when absent. So INDEXOF('hello', 'l') becomes
        /// LOCATE('l', 'hello') - 1 = 3 - 1 = 2, and a miss gives -1. The two Visit overloads apply
        /// the same rewrite to expressions and to select-list columns. Both expect at least two
        /// parameters, and anything other than an INDEXOF formula goes to the base visitor.
        /// </summary>
        private sealed class IndexOfRewriter : DataAccessOptions2
        {
            public IndexOfRewriter(RealDbDataAccess dc, bool oC, bool udg) : base(dc, oC, udg)
            {
            }

            protected override SqlExpression Visit(SqlExpression ti)
            {
                if(ti is SqlFormulaColumn)
                {
                    SqlFormulaColumn f = (SqlFormulaColumn)ti;
                    if(StringHelper.IsKeyMatch(f.GetColumnName(), "INDEXOF"))
                    {
                        SqlCollection<SqlExpression> acl = f.GetParameters();
                        SqlExpression sce = acl.Get(0);
                        SqlExpression sce2 = acl.Get(1);
                        acl.Set(0, sce2);
                        acl.Set(1, sce);
                        // The new LOCATE call keeps the original alias, its has-alias flag and its
                        // OVER clause, so its output naming and windowing stay the same.
                        SqlFormulaColumn r = new SqlFormulaColumn("LOCATE", f.GetAlias(), acl, f.HasAlias(), f.GetOverClause());
                        return new SqlOperationExpression(SqlOperationType.MINUS, r, new SqlValueExpression(SqlValueType.NUMBER, "1"));
                    }
                }

                return base.Visit(ti);
            }

            protected override SqlColumn Visit(SqlColumn ti)
            {
                if(ti is SqlFormulaColumn)
                {
                    SqlFormulaColumn f = (SqlFormulaColumn)ti;
                    if(StringHelper.IsKeyMatch(f.GetColumnName(), "INDEXOF"))
                    {
                        SqlCollection<SqlExpression> acl = f.GetParameters();
                        SqlExpression sce = acl.Get(0);
                        SqlExpression sce2 = acl.Get(1);
                        acl.Set(0, sce2);
                        acl.Set(1, sce);
                        SqlFormulaColumn r = new SqlFormulaColumn("LOCATE", f.GetAlias(), acl, f.HasAlias(), f.GetOverClause());
                        // In column position, the subtraction must be wrapped in
                        // SqlOperationColumn, because this overload returns SqlColumn rather than
                        // SqlExpression.
                        return new SqlOperationColumn(new SqlOperationExpression(SqlOperationType.MINUS, r, new SqlValueExpression(SqlValueType.NUMBER, "1")));
                    }
                }

                return base.Visit(ti);
            }
        }
    }

    /// <summary>
    /// Dynamics 365 provider: adds only its names and turns on real-DB mode at initialization; all
    /// other behavior comes from BaseDataAccess.
    /// </summary>
    class Dynamics365Provider : BaseDataAccess
    {
        public Dynamics365Provider(EvdeFen.Sql.IDataConnection id) : base(id)
        {
        }


        public override string GetProviderName()
        {
            return "Dynamics365";
        }

        /// <summary>
        /// The base initialization runs first, and EnableRealDb runs after it.
        /// </summary>
        protected internal override void OnInitialize(bool v)
        {
            base.OnInitialize(v);
            this.EnableRealDb();
        }
        
        /// <summary>
        /// Returns false for null or empty input. Otherwise the answer depends on StringHelper.Qg
        /// matching s against "Dynamics365" or the full CData provider name.
        /// </summary>
        public static bool IsDynamics365Name(string s)
        {
            return (!StringHelper.IsNullOrEmpty(s) && (StringHelper.Qg(s, "Dynamics365") || StringHelper.Qg(s, "System.Data.CData.Dynamics365")));
        }

        /// <summary>
        /// Stores the options in the inherited realDbOptions2 field and sets IsRealDb on that same
        /// object.
        /// </summary>
        private void EnableRealDb()
        {
            realDbOptions2 = GetRealDbOptions();
            realDbOptions2.IsRealDb = true;
        }

        public override string GetDataAccessName()
        {
            return "CDATADynamics365DataAccess";
        }
    }
}
