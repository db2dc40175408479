/*
 * Adapts the shared data-access base to SQL Server. It recognises the provider by name and caps
 * identifier length when a connection opens. It builds the list of column types it offers: a
 * smaller set when the server's major version is 8 or below or can't be read, a larger one
 * otherwise. LookupTypeCode maps database type names back to type codes. RebuildSql turns
 * statements into SQL Server text: table and column renames become sp_rename calls, and queries
 * with both a limit and an offset are wrapped in ROW_NUMBER. ConvertValue range-checks dates and
 * reshapes binary nulls and time spans, while the nested SchemaRewriter shortens table names to
 * MaxIdentifierLength and turns bit defaults into 0 or 1.
 */
using EvdeFen.Sql;
using System;
using System.Data;
using System.Data.SqlTypes;
using System.Text;

namespace SqlNormalization
{
    /// <summary>
    /// Implements SQL Server specific functionalities.
    /// </summary>
    
    internal class SqlServerProvider : BaseDataAccess
    {
        #region Constants
        /// <summary>
        /// The maximum date values allowed by SQL Server DBMS.
        /// </summary>
        private static readonly DateTime MAX_DATE_VAL = new DateTime(9999, 12, 31, 23, 59, 59, 0);
        /// <summary>
        /// Lower bound of the accepted date range, checked together with MAX_DATE_VAL in
        /// ConvertValue; its year and month also serve as the base date when a TimeSpan is turned
        /// into a DateTime there.
        /// </summary>
        private static readonly DateTime MIN_DATE_VAL = new DateTime(1753, 1, 1, 0, 0, 0, 0);

        /// <summary>
        /// Type codes used by the data type mapping.
        /// </summary>
        private const int TYPE_BINARY = 1;
        private const int TYPE_BOOLEAN = 3;
        private const int TYPE_DATE = 5;
        private const int TYPE_TIMESTAMP = 6;
        private const int TYPE_DECIMAL = 7;
        private const int TYPE_DOUBLE = 8;
        private const int TYPE_UUID = 9;
        private const int TYPE_SHORT = 10;
        private const int TYPE_INTEGER = 11;
        private const int TYPE_LONG = 12;
        private const int TYPE_BYTE = 14;
        private const int TYPE_FLOAT = 15;
        private const int TYPE_STRING = 16;
        private const int TYPE_TIME = 17;
        private const int TYPE_CHAR = 23;
        private const int TYPE_DATETIMEOFFSET = 27;
        /// <summary>
        /// Used as the DATA_TYPE of the tinyint entry in GetDefaultDataTypes, with TYPE_BYTE as its
        /// subtype; LookupTypeCode returns TYPE_BYTE for tinyint.
        /// </summary>
        private const int TYPE_UNSIGNED_BYTE = 1014;
        private const int TYPE_XML = 65537;
        #endregion

        #region Constructor

        /// <summary>
        /// A constructor of Sql Server data source.
        /// </summary>
        /// <param name="connection">data connection</param>
        public SqlServerProvider(IDataConnection connection) : base(connection)
        {
        }
        #endregion

        /// <summary>
        /// Determines whether provider is Microsoft SQL Server.
        /// </summary>
        public static bool IsProviderName(string provider)
        {
            // Case-insensitive prefix test, so any provider string that begins with this name
            // matches, for example one with a version suffix; null or empty gives false.
            return !StringHelper.IsNullOrEmpty(provider) && 
                StringHelper.StartsWithIgnoreCase(provider, "System.Data.CData.SQL");
        }

        /// <summary>
        /// The limit is worked out before the base opening runs, so it is already in place during
        /// that call.
        /// </summary>
        protected internal override void OpenConnection(bool first)
        {
            // Get the maximum length allowed for table and column name. 
            // If an invalid value is given, the maximum length is set to 128 because it is the valid value for Sql Server.
            MaxIdentifierLength = StringHelper.ToInt(GetConnectionProperty("tablenamemaxsize"), 128);
            // Traced: a property of 200 becomes 128 and -1 becomes 128, while 100 stays 100.
            if (MaxIdentifierLength > 128 || MaxIdentifierLength == -1)
            {
                MaxIdentifierLength = 128;
            }

            base.OpenConnection(first);
        }
        public override RealDbOption GetRealDbOptions()
        {
            // The result is also kept in the realDbOptions2 field, so the instance returned here
            // is the same one held by the provider.
            realDbOptions2 = base.GetRealDbOptions();
            // Connection properties named here are the ones treated as key properties for this
            // provider.
            realDbOptions2.KeyProperties = new string[] { "database", "data source", "initial catalog", "server" };
            realDbOptions2.CacheSPOutputMode = RealDbOption.CACHE_MODE_BEFORE_ALL_RESULT_SET_CLOSE;
            realDbOptions2.IsRealDb = true;
            realDbOptions2.SupportsHistoryMode = true;
            return realDbOptions2;
        }

        protected internal override DataAccessOptions2 CreateCapabilities()
        {
            // MaxIdentifierLength is passed by value, so the rewriter keeps the length it had at
            // creation; a later change in OpenConnection is not seen by an existing rewriter.
            return new SchemaRewriter(this, true, true, MaxIdentifierLength);
        }

        public override string GetDataAccessName()
        {
            return "CDataSQLServerDataAccess";
        }

        /// <summary>
        /// Renames are turned into sp_rename text by hand and return at once. Every other statement
        /// goes through the query modifier, if one is set, and is then built with the SQL Server
        /// dialect.
        /// </summary>
        public override string RebuildSql(SqlStatement ast)
        {
            if (ast != null && ast is SqlAlterTableStatement)
            {
                SqlAlterTableStatement stmt = (SqlAlterTableStatement)ast;
                
                if (stmt.GetAlterTableAction() is ReNameTableAction)
                {
                    // use sql server renaming table
                    ReNameTableAction action = (ReNameTableAction)stmt.GetAlterTableAction();
                    // Both names are passed as N'...' literals, so EscapeQuotes doubles any single
                    // quote in them; a table named O'Neil is written as N'O''Neil'.
                    return string.Format("EXEC sp_rename N'{0}', N'{1}'", EscapeQuotes(BuildTableName(stmt.GetTable())), EscapeQuotes(base.NormalizeIdentifier(action.GetNameToTable().GetName())));
                }
                else if (stmt.GetAlterTableAction() is EvdeFen.Sql.ReNameColumnAction)
                {
                    // use sql server renaming column
                    EvdeFen.Sql.ReNameColumnAction action = (EvdeFen.Sql.ReNameColumnAction)stmt.GetAlterTableAction();
                    // sp_rename needs the old column given as table.column, so the encoded column
                    // name is quoted and joined to the built table name before the whole string is
                    // escaped.
                    string oldColumnUri = EscapeQuotes(BuildTableName(stmt.GetTable()) + "." + rebuildOptions.QuoteIdentifierWithDot(EncodeIdentifier(action.GetSrcColumn().GetColumnName())));
                    // The third argument 'COLUMN' tells sp_rename that the first name refers to a
                    // column rather than a table.
                    return string.Format("EXEC sp_rename N'{0}', N'{1}', 'COLUMN'", oldColumnUri, EscapeQuotes(base.NormalizeIdentifier(action.GetNameToColumn().GetColumnName())));
                }
            }

            // Statements other than the two renames, including a null ast, reach this point and
            // are wrapped in a parser context for the modifier and BuildQuery.
            SqlParser ctx = new SqlParser(ast);
            if (queryModifier != null)
            {
                queryModifier.Modify(ctx);
            }

            SqlServerDialect impl = new SqlServerDialect();
            return BuildQuery(ctx, rebuildOptions, impl);
        }
        /// <summary>
        /// Naive escape mechanism
        /// </summary>
        private string EscapeQuotes(string v)
        {
            // Null and empty input are returned unchanged.
            if (string.IsNullOrEmpty(v)) return v;
            StringBuilder builder = new StringBuilder();
            for(int i = 0; i < v.Length; ++i)
            {
                char c = v[i];
                // Each single quote is appended twice, so "a'b" becomes "a''b"; all other
                // characters are copied once.
                if(c == '\'')
                {
                    builder.Append(c);
                }
                builder.Append(c);
            }
            return builder.ToString();
        }

        private string EncodeIdentifier(string identifier)
        {
            try
            {
                // Encodes with square brackets as the opening and closing delimiters.
                return sqlDialect.GetIdentifierEncoder().EncodeIdentifier(identifier, "[", "]");
            }
            catch (Exception e)
            {
                // A failed encoding does not stop the rename: a warning is logged and the raw
                // identifier is used instead.
                LogMessage(RealDbDataAccess.WarningLogLevel,
                    "Unable to encode identity '{0}' string. Error: {1}", new object[] { identifier, e.Message });
                return identifier;
            }
        }

        protected internal override ConnectionTypeInfo CreateSqlDialect(string typename, string oriTypename, KeyedMap<string, string> typenameArg)
        {
            // The arguments are not used; the same dialect name is returned for every type.
            return ConnectionTypeInfo.FromName("System.Data.CData.SQL");
        }

        protected internal override DataTypeList GetDefaultDataTypes()
        {
            DataTypeList dataTypes = new DataTypeList();
            // Stays 0 when the version query throws, so the entries for major version 8 and below
            // are produced in that case.
            int serverVersion = 0;
            try
            {
                var version = GetServerVersion();
                serverVersion = version.MajorVersion;
            }
            catch (Exception ex)
            {
                LogMessage(RealDbDataAccess.WarningLogLevel, "[Sql Server] Retrieveing server version is failed. Error:{0}", new object[] { StringHelper.GetMessage(ex) });
            }

            // nvarchar, nvarchar(size)
            var type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "nvarchar";
            type.DATA_TYPE = TYPE_STRING;
            // 8000 / 2 gives 4000, the character count of the sized nvarchar entry.
            type.COLUMN_SIZE = 8000 / 2;
            type.CREATE_PARAM = "nvarchar({0})";
            type.DEFAULT_PARAM = "length";
            type.JDBC_TYPE_NAME = "VARCHAR";
            type.IsFixedLength = false;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            type.OracleTypeNames = new[] { "nvarchar", "varchar" };
            dataTypes.Add(type);
            // char, char(size)
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "nchar";
            type.DATA_TYPE = TYPE_CHAR;
            type.COLUMN_SIZE = 8000 / 2;
            type.CREATE_PARAM = "nchar({0})";
            type.DEFAULT_PARAM = "length";
            type.JDBC_TYPE_NAME = "CHAR";
            type.IsFixedLength = false;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            type.OracleTypeNames = new[] { "char", "nchar" };
            dataTypes.Add(type);
            // Entries added only for major versions above 8: nvarchar with no size for string and
            // char data, and XML.
            if (serverVersion > 8)
            {
                // nvarchar(max)(varchar)
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "nvarchar";
                type.DATA_TYPE = TYPE_STRING;
                type.COLUMN_SIZE = Int32.MaxValue;
                type.CREATE_PARAM = "nvarchar";
                type.DEFAULT_PARAM = "max length";
                type.JDBC_TYPE_NAME = "VARCHAR";
                // This entry and other whole-length entries below (varbinary, image) have no size
                // placeholder in CREATE_PARAM and are marked fixed-length, unlike the sized forms.
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                type.OracleTypeNames = new[] { "nvarchar", "varchar", "char", "nchar" };
                dataTypes.Add(type);
                // nvarchar(max)(char)
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "nvarchar";
                // Registers the unsized nvarchar under TYPE_CHAR as well, with TYPE_STRING as its
                // subtype, so char columns also have a large form.
                type.SUBTYPE_CODE = TYPE_STRING;
                type.DATA_TYPE = TYPE_CHAR;
                type.COLUMN_SIZE = Int32.MaxValue;
                type.CREATE_PARAM = "nvarchar";
                type.DEFAULT_PARAM = "max length";
                type.JDBC_TYPE_NAME = "CHAR";
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                type.OracleTypeNames = new[] { "nvarchar", "varchar", "char", "nchar" };
                dataTypes.Add(type);

                // XML
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "XML";
                type.SUBTYPE_CODE = TYPE_XML;
                type.DATA_TYPE = TYPE_XML;
                type.COLUMN_SIZE = Int32.MaxValue;
                type.CREATE_PARAM = "XML";
                type.DEFAULT_PARAM = null;
                type.JDBC_TYPE_NAME = "XML";
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                dataTypes.Add(type);
            }

            // bit
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "bit";
            type.DATA_TYPE = TYPE_BOOLEAN;
            type.COLUMN_SIZE = 1;
            type.CREATE_PARAM = "bit";
            type.DEFAULT_PARAM = null;
            type.JDBC_TYPE_NAME = "BIT";
            type.IsFixedLength = true;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            type.OracleTypeNames = new[] { "bit" };
            dataTypes.Add(type);

            // binary, varbinary, varbinary(size)
            if (serverVersion > 8)
            {
                // binary
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "binary";
                type.DATA_TYPE = TYPE_BINARY;
                type.COLUMN_SIZE = 8000;
                type.CREATE_PARAM = "binary({0})";
                type.DEFAULT_PARAM = "length";
                type.JDBC_TYPE_NAME = "BINARY";
                type.IsFixedLength = false;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                dataTypes.Add(type);
                // varbinary(max)
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "varbinary";
                type.DATA_TYPE = TYPE_BINARY;
                type.COLUMN_SIZE = Int32.MaxValue;
                type.CREATE_PARAM = "varbinary";
                type.DEFAULT_PARAM = "max length";
                type.JDBC_TYPE_NAME = "BINARY";
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                dataTypes.Add(type);
                // varbinary
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "varbinary";
                type.DATA_TYPE = TYPE_BINARY;
                type.COLUMN_SIZE = 4000;
                type.CREATE_PARAM = "varbinary({0})";
                type.DEFAULT_PARAM = "length";
                type.JDBC_TYPE_NAME = "VARBINARY";
                type.IsFixedLength = false;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                type.OracleTypeNames = new[] { "image", "varbinary" };
                dataTypes.Add(type);
                // varbinary(max)
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "varbinary";
                type.DATA_TYPE = TYPE_BINARY;
                type.COLUMN_SIZE = Int32.MaxValue;
                type.CREATE_PARAM = "varbinary";
                type.DEFAULT_PARAM = "max length";
                type.JDBC_TYPE_NAME = "VARBINARY";
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                type.OracleTypeNames = new[] { "image", "varbinary" };
                dataTypes.Add(type);
            }
            else
            {
                // image
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "image";
                type.DATA_TYPE = TYPE_BINARY;
                type.COLUMN_SIZE = Int32.MaxValue;
                type.CREATE_PARAM = "image";
                type.DEFAULT_PARAM = null;
                type.JDBC_TYPE_NAME = "BINARY";
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                type.OracleTypeNames = new[] { "image", "binary" };
                dataTypes.Add(type);
                // image
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "image";
                type.DATA_TYPE = TYPE_BINARY;
                type.COLUMN_SIZE = Int32.MaxValue;
                type.CREATE_PARAM = "image";
                type.DEFAULT_PARAM = null;
                type.JDBC_TYPE_NAME = "VARBINARY";
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                type.OracleTypeNames = new[] { "image", "varbinary" };
                dataTypes.Add(type);
            }

            // bigint
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "bigint";
            type.DATA_TYPE = TYPE_LONG;
            type.COLUMN_SIZE = 19;
            type.CREATE_PARAM = "bigint";
            type.DEFAULT_PARAM = null;
            type.JDBC_TYPE_NAME = "BIGINT";
            type.IsFixedLength = true;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            dataTypes.Add(type);
            // int
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "int";
            type.DATA_TYPE = TYPE_INTEGER;
            type.COLUMN_SIZE = 10;
            type.CREATE_PARAM = "int";
            type.DEFAULT_PARAM = null;
            type.JDBC_TYPE_NAME = "INTEGER";
            type.IsFixedLength = true;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            dataTypes.Add(type);
            // smallint
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "smallint";
            type.DATA_TYPE = TYPE_SHORT;
            type.COLUMN_SIZE = 5;
            type.CREATE_PARAM = "smallint";
            type.DEFAULT_PARAM = null;
            type.JDBC_TYPE_NAME = "SMALLINT";
            type.IsFixedLength = true;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            dataTypes.Add(type);
            // tinyint
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "tinyint";
            // tinyint is listed with TYPE_UNSIGNED_BYTE as its data type and TYPE_BYTE as its
            // subtype.
            type.SUBTYPE_CODE = TYPE_BYTE;
            type.DATA_TYPE = TYPE_UNSIGNED_BYTE;
            type.COLUMN_SIZE = 5;
            type.CREATE_PARAM = "tinyint";
            type.DEFAULT_PARAM = null;
            type.JDBC_TYPE_NAME = "UNSIGNED TINYINT";
            type.IsFixedLength = true;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            dataTypes.Add(type);
            // float
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "float";
            type.DATA_TYPE = TYPE_FLOAT;
            // The first float entry is tied to TYPE_FLOAT with size 24 and the second to
            // TYPE_DOUBLE with size 53; both create through float({0}).
            type.COLUMN_SIZE = 24;
            type.CREATE_PARAM = "float({0})";
            type.DEFAULT_PARAM = "precision";
            type.JDBC_TYPE_NAME = "FLOAT";
            type.IsFixedLength = true;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            type.OracleTypeNames = new[] { "float", "real" };
            dataTypes.Add(type);
            // float
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "float";
            type.DATA_TYPE = TYPE_DOUBLE;
            type.COLUMN_SIZE = 53;
            type.CREATE_PARAM = "float({0})";
            type.DEFAULT_PARAM = "precision";
            type.JDBC_TYPE_NAME = "DOUBLE";
            type.IsFixedLength = true;
            type.IsLiteralSupported = true;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            type.OracleTypeNames = new[] { "double", "float" };
            dataTypes.Add(type);
            // decimal(p,s)
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "decimal";
            type.DATA_TYPE = TYPE_DECIMAL;
            type.COLUMN_SIZE = 38;
            type.CREATE_PARAM = "decimal({0},{1})";
            type.DEFAULT_PARAM = "precision, scale";
            type.JDBC_TYPE_NAME = "DECIMAL";
            type.IsFixedLength = true;
            // decimal is the only numeric entry marked as not supporting literals, and the only
            // one with a scale range (0 to 38).
            type.IsLiteralSupported = false;
            type.Maximum_Scale = "38";
            type.Minimum_Scale = "0";
            type.OracleTypeNames = new[] { "decimal", "money", "numeric"};
            dataTypes.Add(type);
            
            // Above version 8 the date and time codes get the date and time types. Otherwise both
            // fall back to datetime2({0}) with scale 7.
            if(serverVersion > 8)
            {
                // date
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "date";
                type.DATA_TYPE = TYPE_DATE;
                type.COLUMN_SIZE = 3;
                type.CREATE_PARAM = "date";
                type.DEFAULT_PARAM = null;
                type.JDBC_TYPE_NAME = "DATE";
                type.IsFixedLength = true;
                type.IsLiteralSupported = true;
                type.Minimum_Scale = null;
                type.Maximum_Scale = null;
                type.OracleTypeNames = new[] {"date"};
                dataTypes.Add(type);
                // time
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "time";
                type.DATA_TYPE = TYPE_TIME;
                type.COLUMN_SIZE = 7;
                type.CREATE_PARAM = "time({0})";
                type.DEFAULT_PARAM = "scale";
                type.JDBC_TYPE_NAME = "TIME";
                type.IsFixedLength = true;
                type.IsLiteralSupported = false;
                type.Maximum_Scale = null;
                type.Minimum_Scale = null;
                type.OracleTypeNames = new[] { "time" };
                dataTypes.Add(type);
            }
            else
            {
                // date
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "datetime2";
                type.DATA_TYPE = TYPE_DATE;
                type.COLUMN_SIZE = 7;
                type.CREATE_PARAM = "datetime2({0})";
                type.DEFAULT_PARAM = "scale";
                type.JDBC_TYPE_NAME = "DATE";
                type.IsFixedLength = true;
                type.IsLiteralSupported = false;
                type.Maximum_Scale = null;
                type.Minimum_Scale = null;
                type.OracleTypeNames = new[] { "date" };
                dataTypes.Add(type);
                // time
                type = new DataTypeInfo2();
                type.DESCRIBE_NAME = "datetime2";
                type.DATA_TYPE = TYPE_TIME;
                type.COLUMN_SIZE = 7;
                type.CREATE_PARAM = "datetime2({0})";
                type.DEFAULT_PARAM = "scale";
                type.JDBC_TYPE_NAME = "TIME";
                type.IsFixedLength = true;
                type.IsLiteralSupported = false;
                type.Maximum_Scale = null;
                type.Minimum_Scale = null;
                type.OracleTypeNames = new[] { "time" };
                dataTypes.Add(type);
            }

            // uniqueidentifier
            type = new DataTypeInfo2();
            type.DESCRIBE_NAME = "uniqueidentifier";
            type.DATA_TYPE = TYPE_UUID;
            type.COLUMN_SIZE = 16;
            type.CREATE_PARAM = "uniqueidentifier";
            type.DEFAULT_PARAM = null;
            type.JDBC_TYPE_NAME = "UUID";
            type.IsFixedLength = false;
            type.IsLiteralSupported = false;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            type.OracleTypeNames = new[] { "uniqueidentifier" };
            dataTypes.Add(type);
            // timestamp
            type = new DataTypeInfo2();
            // The timestamp code always maps to datetime2, whatever the server version.
            type.DESCRIBE_NAME = "datetime2";
            type.DATA_TYPE = TYPE_TIMESTAMP;
            type.COLUMN_SIZE = 7;
            type.CREATE_PARAM = "datetime2({0})";
            type.DEFAULT_PARAM = "scale";
            type.JDBC_TYPE_NAME = "TIMESTAMP";
            type.IsFixedLength = true;
            type.IsLiteralSupported = false;
            type.Minimum_Scale = null;
            type.Maximum_Scale = null;
            type.OracleTypeNames = new[] {"datetime", "datetime2", "smalldatetime"};
            dataTypes.Add(type);
            return dataTypes;
        }

        /// <summary>
        /// Builds parameter metadata from one catalogue row, reading lower-case catalogue column
        /// names with fallbacks for missing values.
        /// </summary>
        protected internal override SpParameterInfo CreateSpParameterInfo(TableRecord list, string tableCatalogName, string tableSchemaName, string tableSpecificName)
        {
            string specific_name = list.GetString("specific_name");
            if (string.IsNullOrEmpty(specific_name))
            {
                // Rows that carry PROCEDURE_NAME instead of specific_name are still accepted.
                specific_name = list.GetString("PROCEDURE_NAME");
            }
            string parameter_schema = list.GetString("specific_schema", tableSchemaName);
            string parameter_name = list.GetString("parameter_name");
            // The leading '@' is stripped here and added back only in the bracketed full name, so
            // "@id" in procedure p is stored as id with full name [cat].[schema].[p].[@id].
            parameter_name = parameter_name.StartsWith("@") ? parameter_name.Substring(1) : parameter_name;
            int data_type = GetDataTypeCodeFromName(list.GetString("data_type"));
            // The size falls back in order from datetime precision to numeric precision to
            // character length, ending at 2000 if none is given.
            int parameter_unit = list.GetInt("datetime_precision", list.GetInt("numeric_precision", list.GetInt("character_maximum_length", 2000)));
            if (data_type == TYPE_BOOLEAN)
            {
                // Boolean parameters always get a size of 1, whatever the row reports.
                parameter_unit = 1;
            }
            int parameter_mode = GetParameterDirection(list.GetString("parameter_mode")); 
            int parameter_index = list.GetInt("ordinal_position");
            return new SpParameterInfo(parameter_index,
                    string.Format("[{0}].[{1}].[{2}].[@{3}]", tableCatalogName,
                        parameter_schema, specific_name, parameter_name),
                    tableCatalogName,
                    parameter_schema,
                    specific_name, parameter_name, parameter_mode, data_type,
                    parameter_unit,
                    ColumnSizeCalculator.GetColumnSize(data_type, parameter_unit),
                    list.GetInt("numeric_scale"), false, false,
                    RealDbDataAccess.GetTypeName(data_type), null, null);
        }


        public override DataTypeInfo2 FindDataType(string typename,
                int length, int precision, int scale, bool nullable)
        {
            string typenameParam = typename;
            // A BINARY request is looked up as VARBINARY; all other names go to the base lookup
            // unchanged.
            if (StringHelper.IsKeyMatch(typename, "BINARY"))
            {
                typenameParam = "VARBINARY";
            }
            return base.FindDataType(typenameParam, length, precision, scale,
                nullable);
        }

        public override string GetTemporaryKeyword(bool temporary)
        {
            // No temporary-table keyword is emitted, whatever the flag.
            return "";
        }

        /// <summary>
        /// Tries the base drop first. If that throws, it builds a plain DROP statement for the same
        /// table, parses it and runs it with the default timeout. Only an error from that second
        /// attempt reaches the caller; the first error is not rethrown.
        /// </summary>
        public override void DropTable(SqlTable table, bool cascade)
        {
            bool success = false;
            Exception lastError = null;
            try
            {
                base.DropTable(table, cascade);
                success = true;
            }
            catch (Exception e)
            {
                lastError = e;
            }
            if (!success)
            {
                SqlDropStatement stmt = new SqlDropStatement(null);
                stmt.SetTable(table);
                SqlBuilder builder = SqlBuilder.CreateBuilder();
                builder.SetStatement(stmt);
                SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
                try
                {
                    ExecuteWithDefaultTimeout(query, null, 0);
                }
                catch (Exception e)
                {
                    lastError = e;
                    throw;
                }
            }
        }

        protected internal override int GetDataTypeCodeFromName(string typeName)
        {
            // Type codes come only from the prefix matching in LookupTypeCode.
            return LookupTypeCode(typeName);
        }

        protected internal override DataAccessBase CreateLogger()
        {
            // The Verbosity connection property, when present and numeric, sets the log threshold;
            // otherwise the error level is used.
            string logLevel = dataConnection.GetConnectionProperty("Verbosity");
            int logLevelimit = RealDbDataAccess.ErrorLogLevel;
            if (!string.IsNullOrEmpty(logLevel))
            {
                try
                {
                    logLevelimit = StringHelper.ToInt(logLevel, logLevelimit);
                }
                catch(CodedException)
                { }
            }
            return new TableSyncWriter(this, dataConnection.GetLogger(), logLevelimit);
        }

        protected internal override bool IsCustomTypeSupported(string typeName)
        {
            // Only TINYINT is reported as a supported custom type.
            return StringHelper.IsKeyMatch(typeName, "TINYINT");
        }

        /// <summary>
        /// Converts through the base except for binary values. Date-type results are then
        /// range-checked, and any TimeSpan result is reshaped after the switch.
        /// </summary>
        public override object ConvertValue(object value, int type, int options)
        {
            object newValue = value;
            switch (type)
            {
                case TYPE_DATE:
                case TYPE_TIMESTAMP:
                case TYPE_DATETIMEOFFSET:
                    newValue = base.ConvertValue(value, type, options);
                    if (newValue is DateTime)
                    {
                        DateTime dt = (DateTime)newValue;

                        // The comparison uses the converted value, while the error message shows
                        // the original value.
                        if (dt > MAX_DATE_VAL || dt < MIN_DATE_VAL)
                        {
                            // With the InvalidDateMode flag set, an out-of-range date becomes
                            // null; without it an exception is thrown.
                            if ((options & RealDbDataAccess.InvalidDateMode) > 0)
                            {
                                newValue = null;
                            }
                            else
                            {
                                throw ErrorMessages.CreateException("RealDbException",
                                    "Data time [{0}] does not fall within the expected range.",
                                    new object[] { value.ToString() });
                            }
                        }
                    }
                    break;
                case TYPE_BINARY:
                    // Null binary values become SqlBinary.Null. Non-null binary values are
                    // returned as given, without a base conversion.
                    if (value == null)
                    {
                        newValue = SqlBinary.Null;
                    }
                    break;
                default:
                    newValue = base.ConvertValue(value, type, options);
                    break;
            }
            // SQL Server's time type is from 1900-01-01 00:00:00.000000 to 9999-12-31 23:59:59.9999999
            // However, since the representation type of time such as java.sql.Time or .NET TimeSpan is
            // from 0 to 24 hour a day, it is not able to interconvert date and time.
            if (newValue is TimeSpan)
            {
                TimeSpan ts = (TimeSpan)newValue;
                // With ModeFour the time is sent as text, so 01:02:03.456 becomes "01:02:03.456".
                if ((options & RealDbDataAccess.ModeFour) > 0)
                {
                    newValue = ts.ToString(@"hh\:mm\:ss\.fff");
                }
                else
                {
                    // Without ModeFour the span is put on the MIN_DATE_VAL base date, with Days +
                    // 1 as the day of the month: 1.02:03:04.005 gives 1753-01-02 02:03:04.005.
                    newValue = new DateTime(MIN_DATE_VAL.Year, MIN_DATE_VAL.Month, ts.Days + 1, ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds);
                }
            }
            return newValue;
        }

        protected internal override int GetRealDbExtendDataType(string typeName, int columnType)
        {
            // XML type names get the XML code; all others go to the base mapping.
            if (StringHelper.IsKeyMatch("XML", typeName))
            {
                return TYPE_XML;
            }
            return base.GetRealDbExtendDataType(typeName, columnType);
        }

        private string BuildQuery(SqlParser ctx, RebuildOptions options, Dialect dialect)
        {
            SqlQueryStatement stmt = ctx.GetSelect();
            SqlBuilder builder = SqlBuilder.CreateBuilder(dialect);
            builder.SetBuildOptions(options);

            string query;
            // Rewriting happens only when both a limit and an offset are above zero. Other
            // queries, including limit-only ones, are built unchanged.
            if (stmt != null && stmt.GetLimit() > 0 && stmt.GetOffset() > 0)
            {
                // ROW_NUMBER needs an ORDER BY inside its OVER clause, so a paged query without
                // one is rejected.
                if (stmt.GetOrderBy().Size() <= 0)
                {
                    throw new Exception("SQL Server requires OrderBy clause to be set when Limit is used.");
                }
                int offset = stmt.GetOffset();
                int limit = stmt.GetLimit();
                stmt.SetLimitExpr(new SqlValueExpression(
                    SqlValueType.NUMBER, (stmt.GetLimit() + offset) + ""));
                stmt.SetLimitExpr(new SqlValueExpression(
                    SqlValueType.NUMBER, limit + ""));
                StringBuilder ret = new StringBuilder();
                SqlCollection<SqlColumn> columns = stmt.GetColumns();
                // The outer select reads each column by its alias from RowConstrainedResult. The
                // middle select numbers the rows using the original ordering and reads the same
                // aliases from InnerQueryResult.
                ret.Append("SELECT ").Append(BuildColumnList(columns, "RowConstrainedResult", options)).Append(" FROM (SELECT ROW_NUMBER() OVER (")
                        .Append(BuildOrderBy(stmt, options)).Append(") AS RowNum, ")
                        .Append(BuildColumnList(columns, "InnerQueryResult", options)).Append(" FROM ");
                // The inner query is a copy stripped of order, limit and offset, so paging and
                // ordering are applied only by the wrapper.
                SqlQueryStatement query2 = (SqlQueryStatement)stmt.Clone();
                query2.SetOrderBy(null);
                query2.SetLimitExpr(null);
                query2.SetOffsetExpr(null);
                ret.Append("(").Append(builder.Build(query2)).Append(") AS InnerQueryResult");
                // With offset 20 and limit 10 this gives RowNum >= 21 AND RowNum < 31, so rows 21
                // to 30 are returned in RowNum order.
                ret.Append(") AS RowConstrainedResult WHERE RowNum >= ").Append(offset + 1)
                        .Append(" AND RowNum < ").Append((limit + offset + 1)).Append(" ORDER BY RowNum");
                query = ret.ToString();
            }
            else
            {
                query = builder.Build(ctx.GetStatement());
            }
            return query;
        }

        /// <summary>
        /// Gives a comma-separated list in which each column is referenced by its alias, qualified
        /// by the given derived-table alias, for example [alias].[col1], [alias].[col2].
        /// </summary>
        private string BuildColumnList(SqlCollection<SqlColumn> columns, string alias, RebuildOptions options)
        {
            StringBuilder ret = new StringBuilder();
            foreach (SqlColumn column in columns)
            {
                if (ret.Length > 0)
                {
                    ret.Append(", ");
                }
                ret.Append(options.QuoteIdentifierWithDot(alias)).Append(".").Append(options.QuoteIdentifierWithDot(column.GetAlias()));
            }
            return ret.ToString();
        }

        /// <summary>
        /// Uses the resolved column name of each sort item, so the clause can be placed inside the
        /// OVER clause in BuildQuery.
        /// </summary>
        private string BuildOrderBy(SqlQueryStatement stmt, RebuildOptions options)
        {
            string orderBy = "ORDER BY ";

            for(int i = 0; i < stmt.GetOrderBy().Size(); ++i)
            {
                string comma = ",";
                var spec = stmt.GetOrderBy().Get(i);
                var columnUri = options.QuoteIdentifierWithDot(spec.GetResolvedColumnName());
                bool asc = spec.GetOrder() == SortOrder.Asc;
                if (i == 0) comma = "";
                // Items are joined with a bare comma and each ends in a space: two items give
                // "ORDER BY a ASC ,b DESC ".
                orderBy += comma + columnUri + (asc ? " ASC " : " DESC ");
            }
            return orderBy;
        }

        #region Methods
        /// <summary>
        /// Matching is by case-insensitive prefix and the first matching branch wins, so the order
        /// of the checks decides the result.
        /// </summary>
        protected internal int LookupTypeCode(string databaseType)
        {
            int jdbcType;

            if (StringHelper.StartsWithIgnoreCase(databaseType, "bit"))
            {
                //boolean
                jdbcType = TYPE_BOOLEAN;

            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "datetimeoffset") || StringHelper.StartsWithIgnoreCase(databaseType, "datetime2") || StringHelper.StartsWithIgnoreCase(databaseType, "datetime") || StringHelper.StartsWithIgnoreCase(databaseType, "smalldatetime"))
            {
                // The datetime variants are tested before the plain "date" prefix, so datetime2
                // and smalldatetime map to timestamp rather than date.
                jdbcType = TYPE_TIMESTAMP;

            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "date"))
            {
                //date
                jdbcType = TYPE_DATE;

            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "time") && !StringHelper.StartsWithIgnoreCase(databaseType, "timestamp"))
            {
                //time
                jdbcType = TYPE_TIME;

            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "decimal") || StringHelper.StartsWithIgnoreCase(databaseType, "money") || StringHelper.StartsWithIgnoreCase(databaseType, "smallmoney") || StringHelper.StartsWithIgnoreCase(databaseType, "numeric"))
            {
                //decimal
                jdbcType = TYPE_DECIMAL;

            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "varbinary") || StringHelper.StartsWithIgnoreCase(databaseType, "image"))
            {
                //blob( varbinary, image )
                jdbcType = TYPE_BINARY;

            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "binary") || StringHelper.StartsWithIgnoreCase(databaseType, "hierarchyid") || StringHelper.StartsWithIgnoreCase(databaseType, "geography") || StringHelper.StartsWithIgnoreCase(databaseType, "timestamp"))
            {
                //binary
                jdbcType = TYPE_BINARY;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "bigint"))
            {
                //long
                jdbcType = TYPE_LONG;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "int"))
            {
                //int
                jdbcType = TYPE_INTEGER;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "smallint"))
            {
                //short
                jdbcType = TYPE_SHORT;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "tinyint"))
            {
                // byte
                jdbcType = TYPE_BYTE;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "real"))
            {
                //float
                jdbcType = TYPE_FLOAT;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "float"))
            {
                //double
                jdbcType = TYPE_DOUBLE;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "uniqueidentifier"))
            {
                //UUID
                jdbcType = TYPE_UUID;
            } else if (StringHelper.StartsWithIgnoreCase(databaseType, "char") || StringHelper.StartsWithIgnoreCase(databaseType, "nchar"))
            {
                //char, nchar
                jdbcType = TYPE_CHAR;
            } else
            {
                // varchar, nvarchar, text
                jdbcType = TYPE_STRING;
            }

            return jdbcType;
        }
        #endregion

        #region Inner Classes
        /// <summary>
        /// Overridden rewriter class which can reflect the feature of SQL Server.
        /// </summary>
        internal sealed class SchemaRewriter : DataAccessOptions2
        {
            /// <summary>
            /// Maximum table-name length given to LimitTableNameTo for every table and column
            /// visited.
            /// </summary>
            private int tableNameLength = -1;

            public SchemaRewriter(RealDbDataAccess connection, bool boolean0, bool boolean2, int tableNameLength)
                : base(connection, boolean0, boolean2)
            {
                this.tableNameLength = tableNameLength;
            }

            protected override SqlColumnDefinition Visit(SqlColumnDefinition x)
            {
                if (!StringHelper.IsNullOrEmpty(x.DataType))
                {
                    if (StringHelper.IsKeyMatch(x.DataType, "bit"))
                    {
                        // bit columns take numeric defaults, so a "true" or "false" default
                        // becomes "1" or "0"; other defaults are kept.
                        if (StringHelper.IsKeyMatch(x.DefaultValue, "true"))
                        {
                            x.DefaultValue = "1";
                        }
                        else if (StringHelper.IsKeyMatch(x.DefaultValue, "false"))
                        {
                            x.DefaultValue = "0";
                        }
                    }
                }
                return base.Visit(x);
            }

            protected override SqlColumn Visit(SqlColumn x)
            {
                if ((x is SqlGeneralColumn) && x.GetTable() != null)
                {
                    // LimitTableNameTo is compared by reference. When it hands back a different
                    // table, the column is rebuilt against it, keeping its name, value expression
                    // and any alias.
                    SqlTable nameAdjustedTable = RealDbDataAccess.LimitTableNameTo(x.GetTable(), tableNameLength);
                    if (nameAdjustedTable != x.GetTable())
                    {
                        if (x is SqlWildcardColumn)
                        {
                            x = new SqlWildcardColumn(nameAdjustedTable);
                        }
                        else
                        {
                            if (x.HasAlias())
                            {
                                x = new SqlGeneralColumn(nameAdjustedTable, x.GetColumnName(), x.GetAlias(),
                                        x.GetValueExpr());
                            }
                            else
                            {
                                x = new SqlGeneralColumn(nameAdjustedTable, x.GetColumnName(), x.GetValueExpr());
                            }
                        }
                    }
                }
                return base.Visit(x);
            }

            protected override SqlTable Visit(SqlTable xe)
            {
                SqlTable nameAdjustedTable = RealDbDataAccess.LimitTableNameTo(xe, tableNameLength);
                // Only the adjusted table goes on to the base visitor when a new one was produced;
                // otherwise the original is passed through.
                return nameAdjustedTable != xe ? base.Visit(nameAdjustedTable) : base.Visit(xe);
            }
        }
        #endregion
    }
}
