/*
 * Defines system tables for the SQL layer. Each is a SystemTableBase subclass that declares its
 * columns in Initialize and produces its rows on demand in BuildRows. sys_tableTypes lists table
 * and view types, and sys_sqlinfo reports connection capabilities as NAME/VALUE pairs.
 * sys_querystats lists entries found in ResultCache2, sys_syncstatus lists replication status, and
 * sys_identity reports per-row outcomes of the last write on the connection. Most tables build
 * each row against a schema from MergeColumns and IndexColumnsByName and use their static column
 * index constants for placement, so those constants must agree with the order the columns are
 * declared in. Most BuildRows methods cast the incoming IDataAccess to ConnectionAccessor to reach
 * the DataConnection.
 */
using System;

using EvdeFen.Sql;
using EvdeFen.Sql.Data;

namespace SqlNormalization
{
    /// <summary>
    /// Exposes the table types a connection supports as Name/Type pairs, with one row per table
    /// type and one per view type.
    /// </summary>
    internal sealed class TableTypesTable : SystemTableBase
    {
        public TableTypesTable()
            : base("sys_tableTypes")
        {
        }


        /// <summary>
        /// Declares the Name and Type columns at the slots given by NameColumn and TypeColumn. The
        /// base call comes last, after both slots are set.
        /// </summary>
        public override void Initialize()
        {
            this.Columns = new ColumnInfo[2];
            this.Columns[TableTypesTable.NameColumn] = new MetaInfo(TableTypesTable.NameColumn, (Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen"), (Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA"), (Naming.L ? StringHelper.fc(TableName) : TableName), (Naming.L ? StringHelper.fc(TableName) : TableName), (Naming.L ? StringHelper.fc("Name") : "Name"), (Naming.L ? StringHelper.fc("Name") : "Name"), 16, 0, 50, 0, 0, false, false, false, false, false, false, false, null, null, null);
            this.Columns[TableTypesTable.TypeColumn] = new MetaInfo(TableTypesTable.TypeColumn, (Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen"), (Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA"), (Naming.L ? StringHelper.fc(TableName) : TableName), (Naming.L ? StringHelper.fc(TableName) : TableName), (Naming.L ? StringHelper.fc("Type") : "Type"), (Naming.L ? StringHelper.fc("Type") : "Type"), 16, 0, 50, 0, 0, false, false, false, false, false, false, false, null, null, null);

            base.Initialize();
        }


        /// <summary>
        /// Uses the connection's table type extension when there is one, and otherwise one TABLE
        /// and one VIEW type. Every table type becomes a row typed TABLE and every view type a row
        /// typed VIEW, with tables first. For example, an extension returning two table types and
        /// one view type yields three rows.
        /// </summary>
        public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h)
        {
            DataConnection connection = (DataConnection)((ConnectionAccessor)a).GetConnection();
            // A null extension is the case that selects the built-in TABLE and VIEW defaults
            // below.
            ITableTypeExtension ext = ((DataConnection)connection).GetTableTypeExtension();
            string[] tableTypes;
            string[] viewTypes;
            if (ext != null)
            {
                tableTypes = ext.GetTableTypes();
                viewTypes = ext.GetViewTypes();
            }
            else
            {
                tableTypes = new string[] { "TABLE" };
                viewTypes = new string[] { "VIEW" };
            }

            ItemCollection<IPropertyBag> result = new ItemCollection<IPropertyBag>();
            // The schema is built once and shared by every row, since all rows have the same two
            // columns.
            ColumnInfo[] columns = this.MergeColumns(this.Columns, null);
            PropertyBag schema = this.IndexColumnsByName(columns);
            for (int i = 0; i < tableTypes.Length; i++)
            {
                // Values are added in column order, so the name must be added before the type to
                // line up with NameColumn and TypeColumn.
                DataTypeList row = new DataTypeList(columns.Length);
                row.Add(tableTypes[i]); //name
                // The Type column holds the category, not the name. A table type such as a system
                // table variant is still reported as TABLE here.
                row.Add("TABLE"); //type
                IPropertyBag tableTypesRow = new IResultSetMeta(new RowSource("", new RowDefinition(false, schema, row, null)), true);
                result.Add(tableTypesRow);
            }

            for (int i = 0; i < viewTypes.Length; i++)
            {
                DataTypeList row = new DataTypeList(columns.Length);
                row.Add(viewTypes[i]); //name
                row.Add("VIEW"); //type
                IPropertyBag tableTypesRow = new IResultSetMeta(new RowSource("", new RowDefinition(false, schema, row, null)), true);
                result.Add(tableTypesRow);
            }

            return result;
        }

        /// <summary>
        /// Positions of the two columns; Initialize and the add order in BuildRows both depend on
        /// them.
        /// </summary>
        public static readonly int NameColumn = 0;
        public static readonly int TypeColumn = 1;
    }
    /// <summary>
    /// Reports what the connection supports as NAME/VALUE rows, built from known options, database
    /// options and connection settings. The rows can be narrowed by a single WHERE condition on one
    /// column.
    /// </summary>
    internal sealed class SqlInfoTable : SystemTableBase
    {
        public SqlInfoTable()
            : base("sys_sqlinfo")
        {
        }


        /// <summary>
        /// Declares the NAME and VALUE columns at the indexes set in the static constructor, which
        /// has run before any instance is created.
        /// </summary>
        public override void Initialize()
        {
            this.Columns = new ColumnInfo[2];
            this.Columns[SqlInfoTable.NameColumn] = this.CreateBooleanColumn(NameColumn, "NAME", 255);
            this.Columns[SqlInfoTable.ValueColumn] = this.CreateBooleanColumn(ValueColumn, "VALUE", 2000);

            base.Initialize();
        }


        /// <summary>
        /// Builds every info row first, then filters only when the criteria is a single SqlCriteria
        /// with a general column on its left, an operator and a right side. Any other criteria,
        /// including none, returns all rows unfiltered.
        /// </summary>
        public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h)
        {
            DataConnection connection = (DataConnection)((ConnectionAccessor)a).GetConnection();
            connection.GetDataAccess2();

            ItemCollection<IPropertyBag> result = this.BuildInfoRows(connection);
            SqlConditionNode criteria = g.GetCriteria();
            if (criteria is SqlCriteria) {
                SqlCriteria condition = (SqlCriteria)criteria;
                if (condition.GetLeft() is SqlGeneralColumn && condition.GetOperatorAsString() != null && condition.GetRight() != null) {
                    // The right side is evaluated to a string, so a condition such as NAME =
                    // 'COUNT' keeps the rows whose NAME field passes the checks in FilterRows
                    // against COUNT.
                    result = SqlInfoTable.FilterRows(condition.GetResolvedLeftName(), condition.GetOperatorAsString(), condition.GetRight().Evaluate().GetValueAsString(null), result);
                }
            }
            return result;
        }

        /// <summary>
        /// Builds one row per capability in a fixed order. Values come from known options mapped to
        /// YES/NO or fixed lists, from database options with defaults, and from connection
        /// settings. The DIALECT row is the only conditional one, so the row count can differ by
        /// one between connections.
        /// </summary>
        private ItemCollection<IPropertyBag> BuildInfoRows(DataConnection a)
        {
            ItemCollection<IPropertyBag> rows = new ItemCollection<IPropertyBag>();

            ColumnInfo[] columns = this.MergeColumns(this.Columns, null);
            PropertyBag schema = this.IndexColumnsByName(columns);

            // The aggs option alone turns on the full list. Otherwise each aggregate is listed
            // only if its own key is a known option, in key order. For example, with only count
            // and max known the value lists COUNT and MAX; with none known it lists no names.
            if (a.IsKnownOption("aggs")) {
                rows.Add(this.CreateRow(schema, "AGGREGATE_FUNCTIONS", "AVG, COUNT, MAX, MIN, SUM, DISTINCT, COUNTDISTINCT"));
            } else {
                SqlTextBuilder buffer = new SqlTextBuilder();
                // AggregateFunctionKeys and AggregateFunctionNames are read by the same index, so
                // the two arrays must stay equal in length and order.
                for (int i = 0; i < SqlInfoTable.AggregateFunctionKeys.Length; i++)
                {
                    if (a.IsKnownOption(SqlInfoTable.AggregateFunctionKeys[i])) {
                        if (buffer.P() > 0) {
                            buffer.Append(", ");
                        }
                        buffer.Append(SqlInfoTable.AggregateFunctionNames[i]);
                    }
                }
                rows.Add(this.CreateRow(schema, "AGGREGATE_FUNCTIONS", buffer.ToString()));
            }
            rows.Add(this.CreateRow(schema, "COUNT", (a.IsKnownOption("count") ? "YES" : "NO")));
            // The value is CREATE_TABLE rather than YES when the create option is known.
            rows.Add(this.CreateRow(schema, "CREATE_TABLE", (a.IsKnownOption("create") ? "CREATE_TABLE" : "NO")));
            // The quote characters fall back to square brackets when the database options set
            // none.
            rows.Add(this.CreateRow(schema, "IDENTIFIER_QUOTE_OPEN_CHAR", a.GetDbOptionString(DbOptions.IdentifierOpenQuote, "[")));
            rows.Add(this.CreateRow(schema, "IDENTIFIER_QUOTE_CLOSE_CHAR", a.GetDbOptionString(DbOptions.IdentifierCloseQuote, "]")));
            SqlTextBuilder sqlOperators = new SqlTextBuilder();
            // GetSupportedOperators is called twice here. A null result leaves SUPPORTED_OPERATORS
            // with no operators instead of failing.
            if (SqlInfoTable.GetSupportedOperators() != null) {
                string[] array = SqlInfoTable.GetSupportedOperators();
                for (int j = 0; j < array.Length; j++)
                {
                    string value = array[j];
                    if (sqlOperators.P() > 0) {
                        sqlOperators.Append(", ");
                    }
                    sqlOperators.Append(value);
                }
            }
            rows.Add(this.CreateRow(schema, "SUPPORTED_OPERATORS", sqlOperators.ToString()));
            // GROUP_BY is NO unless groupby is known. In that case groupbynorelation picks
            // NO_RELATION over EQUALS_SELECT, and groupbycollate appends SQL_GB_COLLATE. For
            // example, groupby plus groupbycollate gives EQUALS_SELECT, SQL_GB_COLLATE.
            string groupBy = "NO";
            if (a.IsKnownOption("groupby")) {
                groupBy = "";
                if (a.IsKnownOption("groupbynorelation")) {
                    groupBy = "NO_RELATION";
                }
                else {
                    groupBy = "EQUALS_SELECT";
                }
                if (a.IsKnownOption("groupbycollate")) {
                    groupBy += ", SQL_GB_COLLATE";
                }
            }
            rows.Add(this.CreateRow(schema, "GROUP_BY", groupBy));
            string ojCapabilities = "";
            // joins is checked first, so when both joins and joinsfull are known the shorter list
            // wins. With neither option, both OJ_CAPABILITIES and OUTER_JOINS report NO.
            if (a.IsKnownOption("joins")) {
                ojCapabilities = "LEFT, RIGHT, FULL, INNER";
            } else if (a.IsKnownOption("joinsfull")) {
                ojCapabilities = "NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
            }
            rows.Add(this.CreateRow(schema, "OJ_CAPABILITIES", ((a.IsKnownOption("joins") || a.IsKnownOption("joinsfull")) ? ojCapabilities : "NO")));
            rows.Add(this.CreateRow(schema, "OUTER_JOINS", ((a.IsKnownOption("joins") || a.IsKnownOption("joinsfull")) ? "YES" : "NO")));
            string subQueries = "";
            // subqueriesfull takes precedence over subqueries. With neither option the empty
            // string is mapped to NO when the row is added.
            if (a.IsKnownOption("subqueriesfull")) {
                subQueries = "COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
            } else if (a.IsKnownOption("subqueries")) {
                subQueries = "COMPARISON, EXISTS, IN";
            }
            rows.Add(this.CreateRow(schema, "SUBQUERIES", (StringHelper.IsNullOrEmpty(subQueries) ? "NO" : subQueries)));
            // Each function list comes from a database option and is normalized by its Format
            // method. A built-in default list replaces it when the option is empty.
            rows.Add(this.CreateRow(schema, "STRING_FUNCTIONS", SqlInfoTable.FormatStringFunctions(a.GetDbOptionText(DbOptions.StringFunctions))));
            rows.Add(this.CreateRow(schema, "NUMERIC_FUNCTIONS", SqlInfoTable.FormatNumericFunctions(a.GetDbOptionText(DbOptions.NumericFunctions))));
            rows.Add(this.CreateRow(schema, "TIMEDATE_FUNCTIONS", SqlInfoTable.FormatTimeDateFunctions(a.GetDbOptionText(DbOptions.TimeDateFunctions))));
            rows.Add(this.CreateRow(schema, "REPLICATION_SKIP_TABLES", a.GetDbOptionString(DbOptions.ReplicationSkipTables, null)));
            rows.Add(this.CreateRow(schema, "REPLICATION_TIMECHECK_COLUMNS", a.GetDbOptionString(DbOptions.ReplicationTimeCheckColumns, null)));
            rows.Add(this.CreateRow(schema, "IDENTIFIER_PATTERN", a.GetDbOptionString(DbOptions.IdentifierPattern, null)));
            rows.Add(this.CreateRow(schema, "SUPPORT_TRANSACTION", (a.GetDbOptionBool(DbOptions.SupportTransaction, false) ? "YES" : "NO")));
            // A DIALECT row is added only for a non-null value that is not a Dialect object, and
            // that value is cast to string for the row.
            object dialect = a.GetDbOptionValue(DbOptions.Dialect);
            if (dialect != null && !(dialect is Dialect)) {
                rows.Add(this.CreateRow(schema, "DIALECT", (string)dialect));
            }
            rows.Add(this.CreateRow(schema, "KEY_PROPERTIES", a.GetDbOptionString(DbOptions.KeyProperties, null)));
            rows.Add(this.CreateRow(schema, "SUPPORTS_MULTIPLE_SCHEMAS", (a.GetDbOptionBool(DbOptions.SupportsMultipleSchemas, false) ? "YES" : "NO")));
            rows.Add(this.CreateRow(schema, "SUPPORTS_MULTIPLE_CATALOGS", (a.GetDbOptionBool(DbOptions.SupportsMultipleCatalogs, false) ? "YES" : "NO")));
            // Uppercasing gives DATASYNCVERSION and DATASYNCCATEGORY, matching the all-uppercase
            // style of the other names in this table.
            rows.Add(this.CreateRow(schema, "DataSyncVersion".ToUpper(), ConnectionSettings2.GetSetting("DataSyncVersion")));
            rows.Add(this.CreateRow(schema, "DataSyncCategory".ToUpper(), ConnectionSettings2.GetSetting("DataSyncCategory")));
            // This row and a few others use lowercase true/false, while most flags here use
            // YES/NO.
            rows.Add(this.CreateRow(schema, "SUPPORTSENHANCEDSQL", (SqlInfoTable.SupportsEnhancedSql(a) ? "true" : "false")));
            rows.Add(this.CreateRow(schema, "SUPPORTS_BATCH_OPERATIONS", (a.IsKnownOption("bulkinsert") || a.IsKnownOption("bulkupdate") || a.IsKnownOption("bulkdelete") ? "YES" : "NO")));
            rows.Add(this.CreateRow(schema, "SQL_CAP", SqlInfoTable.GetSqlCapabilities()));
            rows.Add(this.CreateRow(schema, "APP_CFG", ConnectionSettings2.GetSetting("AppCfg")));
            rows.Add(this.CreateRow(schema, "PREFERRED_CACHE_OPTIONS", (string)a.GetDbOption(DbOptions.PreferredCacheOptions)));
            rows.Add(this.CreateRow(schema, "ENABLE_EF_ADVANCED_QUERY", (a.GetDbOptionBool(DbOptions.EnableEFAdvancedQuery, false) ? "YES" : "NO")));
            rows.Add(this.CreateRow(schema, "PSEUDO_COLUMNS", a.GetDbOptionString(DbOptions.PseudoColumns, null)));
            rows.Add(this.CreateRow(schema, "MERGE_ALWAYS", (a.GetDbOptionBool(DbOptions.MergeAlways, false) ? "true" : "false")));
            rows.Add(this.CreateRow(schema, "REPLICATION_MIN_DATE_QUERY", a.GetDbOptionString(DbOptions.ReplicationMinDateQuery, null)));
            rows.Add(this.CreateRow(schema, "REPLICATION_MIN_FUNCTION", a.GetDbOptionString(DbOptions.ReplicationMinFunction, null)));
            rows.Add(this.CreateRow(schema, "REPLICATION_START_DATE", a.GetDbOptionString(DbOptions.ReplicationStartDate, null)));
            rows.Add(this.CreateRow(schema, "REPLICATION_MAX_DATE_QUERY", a.GetDbOptionString(DbOptions.ReplicationMaxDateQuery, null)));
            rows.Add(this.CreateRow(schema, "REPLICATION_MAX_FUNCTION", a.GetDbOptionString(DbOptions.ReplicationMaxFunction, null)));
            rows.Add(this.CreateRow(schema, "IGNORE_INTERVALS_ON_INITIAL_REPLICATE", a.GetDbOptionString(DbOptions.IgnoreIntervalsOnInitialReplicate, null)));
            rows.Add(this.CreateRow(schema, "CHECKCACHE_USE_PARENTID", (a.GetDbOptionBool(DbOptions.CheckCacheUseParentId, false) ? "true" : "false")));
            // A null option gives an empty value, and StringHelper is not called.
            string[] createSchemaProcedures = a.GetDbOptionStringsOr(DbOptions.CreateSchemaProcedures, null);
            rows.Add(this.CreateRow(schema, "CREATE_SCHEMA_PROCEDURES", (createSchemaProcedures != null ? StringHelper.um(",", createSchemaProcedures) : "")));
            rows.Add(this.CreateRow(schema, "ALLOW_MULTIPLE_SCHEMAS", (a.GetDbOptionBool(DbOptions.AllowMultipleSchemas, false) ? "YES" : "NO")));
            rows.Add(this.CreateRow(schema, "RealDB".ToUpper(), ConnectionSettings2.GetSetting("RealDB")));
            // CACHE_METADATA_TABLES defaults to true, unlike every other boolean database option
            // read here, which defaults to false.
            rows.Add(this.CreateRow(schema, "CACHE_METADATA_TABLES", (a.GetDbOptionBool(DbOptions.CacheMetadataTables, true) ? "true" : "false")));
            // SCHEMA_PROPERTY falls back to the text schema when the option is not set.
            rows.Add(this.CreateRow(schema, "SCHEMA_PROPERTY", a.GetDbOptionString(DbOptions.SchemaProperty, "schema")));

            return rows;
        }

        /// <summary>
        /// Returns a new collection holding the rows of k that pass the test on column a with
        /// operator g and value h; k itself is not modified. Rows whose field is null are dropped,
        /// and LIKE is tried before equality. When neither branch applies, the flag stays false and
        /// the row is dropped.
        /// </summary>
        private static ItemCollection<IPropertyBag> FilterRows(string a, string g, string h, ItemCollection<IPropertyBag> k)
        {
            ItemCollection<IPropertyBag> rows = new ItemCollection<IPropertyBag>();
            // The enumerator is disposed in the finally block, so it is released even if a match
            // test throws.
            ItemEnumerator<IPropertyBag> enumerator = k.GetItemEnumerator();

            try
            {
                while (enumerator.MoveNext()) {
                    IPropertyBag row = enumerator.Current;
                    string field = row.jl(a);
                    if (field != null) {
                        bool flag = false;
                        // h goes through StringHelper.fe before the LIKE test, while the equality
                        // branch uses h as given.
                        if (StringSlicer.O(g, "LIKE")) {
                            flag = LikeMatcher.H(field, StringHelper.fe(h));
                        } else if (g.Equals("=")) {
                            flag = StringSlicer.O(field, h);
                        }
                        if (flag) {
                            rows.Add(row);
                        }
                    }
                }
            }
            finally {
                if (enumerator != null) {
                    ((IDisposable)enumerator).Dispose();
                }
            }
            return rows;
        }

        /// <summary>
        /// Builds one NAME/VALUE row against schema a from the strings g and h and wraps it in an
        /// IResultSetMeta over a RowSource. The two index constants decide which slot each string
        /// takes.
        /// </summary>
        private IPropertyBag CreateRow(PropertyBag a, string g, string h)
        {
            DataTypeList row = new DataTypeList(a.P());
            row.c(a.P());
            row.n(SqlInfoTable.NameColumn, g);
            row.n(SqlInfoTable.ValueColumn, h);
            return new IResultSetMeta(new RowSource("", new RowDefinition(false, a, row, null)), true);
        }

        private static string[] GetSupportedOperators()
        {
            return ConnectionSettings2.ComparisonOperators();
        }

        /// <summary>
        /// Normalizes a configured list: each piece StringHelper.uV yields for a comma is trimmed
        /// and uppercased, and the pieces are rejoined with a bare comma, so a piece ' left '
        /// becomes LEFT. A null or empty option returns the default string function list instead.
        /// </summary>
        private static string FormatStringFunctions(string a)
        {
            string result;
            if (!StringHelper.IsNullOrEmpty(a)) {
                SqlTextBuilder val = new SqlTextBuilder();
                string[] array = StringHelper.uV(a, ',');
                for (int i = 0; i < array.Length; i++)
                {
                    string text = array[i];
                    string value = text.Trim();
                    if (val.P() > 0) {
                        val.Append(",");
                    }
                    val.Append(value.ToUpper());
                }
                result = val.ToString();
            } else {
                result = "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
            }
            return result;
        }

        /// <summary>
        /// Applies the same normalization as FormatStringFunctions, but falls back to a numeric
        /// function default list.
        /// </summary>
        private static string FormatNumericFunctions(string a)
        {
            string result;
            if (!StringHelper.IsNullOrEmpty(a)) {
                SqlTextBuilder val = new SqlTextBuilder();
                string[] array = StringHelper.uV(a, ',');
                for (int i = 0; i < array.Length; i++)
                {
                    string text = array[i];
                    string value = text.Trim();
                    if (val.P() > 0) {
                        val.Append(",");
                    }
                    val.Append(value.ToUpper());
                }
                result = val.ToString();
            } else {
                result = "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
            }
            return result;
        }

        /// <summary>
        /// Applies the same normalization as FormatStringFunctions, but falls back to a short date
        /// and time function default list.
        /// </summary>
        private static string FormatTimeDateFunctions(string a)
        {
            string result;
            if (!StringHelper.IsNullOrEmpty(a)) {
                SqlTextBuilder val = new SqlTextBuilder();
                string[] array = StringHelper.uV(a, ',');
                for (int i = 0; i < array.Length; i++)
                {
                    string text = array[i];
                    string value = text.Trim();
                    if (val.P() > 0) {
                        val.Append(",");
                    }
                    val.Append(value.ToUpper());
                }
                result = val.ToString();
            } else {
                result = "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
            }
            return result;
        }

        /// <summary>
        /// Walks the IDataAccess chain from GetDataAccess2 through GetNext and returns true if any
        /// link is an ExecModel. The walk continues past a match to the end of the chain. An
        /// exception from GetNext ends the walk and keeps any match found before it.
        /// </summary>
        private static bool SupportsEnhancedSql(DataConnection a)
        {
            bool flag = false;
            IDataAccess dataAccess = a.GetDataAccess2();
            while (dataAccess != null) {
                if (dataAccess is ExecModel) {
                    flag = true;
                }
                try {
                    dataAccess = dataAccess.GetNext();
                }
                catch (Exception) {
                    dataAccess = null;
                }
            }
            return flag;
        }

        private static string GetSqlCapabilities()
        {
            return ConnectionSettings2.SupportedFeatures();
        }

        /// <summary>
        /// Sets the column indexes and the two parallel aggregate arrays. Key i is the known-option
        /// name that BuildInfoRows checks, and name i is the text reported for it.
        /// </summary>
        static SqlInfoTable()
        {
            SqlInfoTable.NameColumn = 0;
            SqlInfoTable.ValueColumn = 1;
            string[] array = new string[7];
            array[0] = "avg";
            array[1] = "count";
            array[2] = "max";
            array[3] = "min";
            array[4] = "sum";
            array[5] = "distinct";
            array[6] = "countdistinct";
            SqlInfoTable.AggregateFunctionKeys = array;
            array = new string[7];
            array[0] = "AVG";
            array[1] = "COUNT";
            array[2] = "MAX";
            array[3] = "MIN";
            array[4] = "SUM";
            array[5] = "DISTINCT";
            array[6] = "COUNTDISTINCT";
            SqlInfoTable.AggregateFunctionNames = array;
        }

        public static readonly int NameColumn;

        public static readonly int ValueColumn;

        /// <summary>
        /// Option keys checked in BuildInfoRows; entry i must line up with entry i of
        /// AggregateFunctionNames.
        /// </summary>
        public static readonly string[] AggregateFunctionKeys;

        public static readonly string[] AggregateFunctionNames;
    }
    /// <summary>
    /// Lists entries found in ResultCache2, optionally narrowed by Id and ConnectionId filters
    /// taken from the query, with one row per entry.
    /// </summary>
    internal sealed class QueryStatsTable : SystemTableBase
    {
        public QueryStatsTable()
            : base("sys_querystats")
        {
        }

        public override void Initialize()
        {
            this.Columns = new ColumnInfo[5];
            this.Columns[QueryStatsTable.IdColumn] = this.CreateBooleanColumn(IdColumn, "Id", 255);
            this.Columns[QueryStatsTable.SqlColumn] = this.CreateBooleanColumn(SqlColumn, "Sql", 255);
            this.Columns[QueryStatsTable.StartTimeColumn] = this.CreateFloatColumn(StartTimeColumn, "StartTime");
            this.Columns[QueryStatsTable.IsRunningColumn] = this.CreateBitColumn(IsRunningColumn, "IsRunning");
            this.Columns[QueryStatsTable.AffectedRowsColumn] = this.CreateBigIntColumn(AffectedRowsColumn, "AffectedRows");
            base.Initialize();
        }

        /// <summary>
        /// GetPrimaryFilter pulls the Id and ConnectionId values from the query and its parameters.
        /// The connection id is passed first, which matches the parameter order of BuildStatsRows.
        /// </summary>
        public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection k)
        {
            string field = this.GetPrimaryFilter(g, "Id", k);
            string field2 = this.GetPrimaryFilter(g, "ConnectionId", k);
            return this.BuildStatsRows(field2, field);
        }

        private ItemCollection<IPropertyBag> BuildStatsRows(string a, string g)
        {
            ItemCollection<IPropertyBag> rows = new ItemCollection<IPropertyBag>();
            // The connection id and query id go to FindEntries, and each returned entry becomes
            // one row, in the order returned.
            CacheEntry2[] array = ResultCache2.FindEntries(a, g);
            CacheEntry2[] array2 = array;
            for (int i = 0; i < array2.Length; i++)
            {
                CacheEntry2 info = array2[i];
                rows.Add(this.CreateRow(info));
            }
            return rows;
        }

        /// <summary>
        /// Rebuilds the schema for each row. StartTime is null when Options is null, and otherwise
        /// the result of oY with the pattern yyyy-MM-dd HH:mm:ss. IsRunning is Flagged as true or
        /// false, and AffectedRows is Tally turned into text by string.Concat.
        /// </summary>
        private IPropertyBag CreateRow(CacheEntry2 a)
        {
            ColumnInfo[] columns = this.MergeColumns(this.Columns, null);
            PropertyBag schema = this.IndexColumnsByName(columns);
            DataTypeList row = new DataTypeList(columns.Length);
            row.c(columns.Length);
            row.n(QueryStatsTable.IdColumn, a.Id);
            row.n(QueryStatsTable.SqlColumn, a.OriginalText);
            row.n(QueryStatsTable.StartTimeColumn, (a.Options == null ? (string)null : a.Options.oY("yyyy-MM-dd HH:mm:ss")));
            row.n(QueryStatsTable.IsRunningColumn, (a.Flagged ? "true" : "false"));
            row.n(QueryStatsTable.AffectedRowsColumn, string.Concat(a.Tally));
            return new IResultSetMeta(new RowSource("", new RowDefinition(false, schema, row, null)), true);
        }

        /// <summary>
        /// Column positions, used both in Initialize and in CreateRow.
        /// </summary>
        public static readonly int IdColumn = 0;

        public static readonly int SqlColumn = 1;

        public static readonly int StartTimeColumn = 2;

        public static readonly int IsRunningColumn = 3;

        public static readonly int AffectedRowsColumn = 4;
    }
    /// <summary>
    /// Reports replication status rows for the connection, optionally limited to one replicate
    /// statement passed as the Query filter.
    /// </summary>
    internal sealed class SyncStatusTable : SystemTableBase
    {
        public SyncStatusTable()
            : base("sys_syncstatus")
        {
        }


        public override void Initialize()
        {
            this.Columns = new ColumnInfo[10];
            this.Columns[SyncStatusTable.ReplicateIdColumn] = this.CreateBooleanColumn(ReplicateIdColumn, "ReplicateId", 255);
            this.Columns[SyncStatusTable.SourceColumn] = this.CreateBooleanColumn(SourceColumn, "Source", 4000);
            this.Columns[SyncStatusTable.DestinationColumn] = this.CreateBooleanColumn(DestinationColumn, "Destination", 4000);
            this.Columns[SyncStatusTable.QueryColumn] = this.CreateBooleanColumn(QueryColumn, "Query", 4000);
            this.Columns[SyncStatusTable.LastModTimeColumn] = this.CreateFloatColumn(LastModTimeColumn, "LastModTime");
            this.Columns[SyncStatusTable.LastRunTimeColumn] = this.CreateFloatColumn(LastRunTimeColumn, "LastRunTime");
            this.Columns[SyncStatusTable.StatusColumn] = this.CreateBooleanColumn(StatusColumn, "Status", 255);
            this.Columns[SyncStatusTable.InfoColumn] = this.CreateBooleanColumn(InfoColumn, "Info", 255);
            this.Columns[SyncStatusTable.AffectedRowsColumn] = this.CreateBigIntColumn(AffectedRowsColumn, "AffectedRows");
            this.Columns[SyncStatusTable.OtherColumn] = this.CreateBooleanColumn(OtherColumn, "Other", 4000);

            base.Initialize();
        }


        /// <summary>
        /// The Query filter, when present, is SQL text that BuildStatusRows parses into a replicate
        /// statement.
        /// </summary>
        public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h)
        {
            DataConnection connection = (DataConnection)((ConnectionAccessor)a).GetConnection();
            string field = this.GetPrimaryFilter(g, "Query", h);
            return this.BuildStatusRows(field, connection);
        }

        private ItemCollection<IPropertyBag> BuildStatusRows(string a, DataConnection g)
        {
            ItemCollection<IPropertyBag> rows = new ItemCollection<IPropertyBag>();

            SqlReplicateStatement sqlReplicateStatement = null;
            // Only a non-empty filter is parsed; otherwise status.G receives null.
            if (!StringHelper.IsNullOrEmpty(a)) {
                sqlReplicateStatement = SqlParser.Parse(a).GetReplicate();
            }

            ReplicateStatus status = ReplicateStatus.K(g, g.GetServerInfo());
            status.G(sqlReplicateStatement);

            // One row is added per pass, and the loop ends when status.K() returns false, so the
            // row count depends entirely on ReplicateStatus.
            while (status.K()) {
                // Unlike the other tables, values are set by column name on a bag from
                // BulkCopyRequestFactory rather than by index. The names used here are the same as
                // those declared in Initialize.
                IPropertyBag row = BulkCopyRequestFactory.P();
                row.ME("ReplicateId", status.Q());
                row.ME("Source", status.n());
                row.ME("Destination", status.S());
                row.ME("Query", status.f());
                // Missing times stay null. Present ones use the pattern yyyy-MM-dd'T'HH:mm:ssZ,
                // which differs from the pattern in QueryStatsTable.
                if (status.e() != null) {
                    row.ME("LastModTime", status.e().oY("yyyy-MM-dd'T'HH:mm:ssZ"));
                }
                else {
                    row.ME("LastModTime", null);
                }
                if (status.L() != null) {
                    row.ME("LastRunTime", status.L().oY("yyyy-MM-dd'T'HH:mm:ssZ"));
                }
                else {
                    row.ME("LastRunTime", null);
                }
                row.ME("Status", status.W());
                row.ME("Info", status.d());
                // The count becomes text through string.Concat, as in QueryStatsTable.
                row.ME("AffectedRows", string.Concat(status.P()));
                row.ME("Other", status.G());
                rows.Add(row);
            }
            return rows;
        }

        public static readonly int ReplicateIdColumn = 0;

        public static readonly int SourceColumn = 1;

        public static readonly int DestinationColumn = 2;

        public static readonly int QueryColumn = 3;

        public static readonly int LastModTimeColumn = 4;

        public static readonly int LastRunTimeColumn = 5;

        public static readonly int StatusColumn = 6;

        public static readonly int InfoColumn = 7;

        public static readonly int AffectedRowsColumn = 8;

        public static readonly int OtherColumn = 9;
    }
    /// <summary>
    /// Reports per-row outcomes of the last write on the connection: an id, the batch, the kind of
    /// operation and an error message for rows that failed.
    /// </summary>
    internal sealed class IdentityTable : SystemTableBase
    {
        public IdentityTable()
            : base("sys_identity")
        {
        }
        public override void Initialize()
        {
            this.Columns = new ColumnInfo[4];
            this.Columns[IdentityTable.IdColumn] = this.CreateBooleanColumn(IdColumn, "Id", 255);
            this.Columns[IdentityTable.BatchColumn] = this.CreateBooleanColumn(BatchColumn, "Batch", 255);
            this.Columns[IdentityTable.OperationColumn] = this.CreateBooleanColumn(OperationColumn, "Operation", 255);
            this.Columns[IdentityTable.MessageColumn] = this.CreateBooleanColumn(MessageColumn, "Message", 255);

            base.Initialize();
        }
        /// <summary>
        /// Reads the connection's cache session and returns no rows when there is none. When the
        /// session holds cached rows, it reads them directly. Otherwise it queries the
        /// LastResultInfo table through the session connection and builds rows from that result
        /// set. Both paths use the same batch, operation and message rules.
        /// </summary>
        public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h)
        {
            DataConnection connection = (DataConnection)((ConnectionAccessor)a).GetConnection();
            CacheSession response = connection.GetCacheSession();
            IDataStatement dataStatement = null;
            IResultSet resultSet = null;
            ItemCollection<IPropertyBag> rows = new ItemCollection<IPropertyBag>();
            ColumnInfo[] columns = this.MergeColumns(this.Columns, null);
            PropertyBag schema = this.IndexColumnsByName(columns);
            if (response != null) {
                // The id column is the key column of the session's table; an empty name means no
                // key column was found.
                string pClIdColumnName = IdentityTable.FindKeyColumnName(response.J(), connection);
                ItemCollection<IPropertyBag> cachedRows = response.L();
                string batch = response.B();
                SqlParser statement = response.G();
                // Operation stays UNKNOWN when there is no statement or its type is not INSERT,
                // UPDATE, DELETE or UPSERT.
                string operation = "UNKNOWN";
                if (statement != null) {
                    if (statement.GetStatementType() == EvdeFen.Sql.StatementType.INSERT) {
                        operation = "INSERTED";
                    } else if (statement.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE) {
                        operation = "UPDATED";
                    } else if (statement.GetStatementType() == EvdeFen.Sql.StatementType.DELETE) {
                        operation = "DELETED";
                    } else if (statement.GetStatementType() == EvdeFen.Sql.StatementType.UPSERT) {
                        operation = "UPSERTED";
                    }
                }

                if (cachedRows != null) {
                    ItemEnumerator<IPropertyBag> enumerator = cachedRows.GetItemEnumerator();
                    try {
                        while (enumerator.MoveNext()) {
                            IPropertyBag cached = enumerator.Current;
                            DataTypeList row = new DataTypeList(columns.Length);
                            row.c(columns.Length);
                            // Cached rows fall back to a field named Id when no key column was
                            // found.
                            row.n(IdentityTable.IdColumn, cached.jl(StringHelper.IsNullOrEmpty(pClIdColumnName) ? "Id" : pClIdColumnName));
                            row.n(IdentityTable.BatchColumn, batch);
                            row.n(IdentityTable.OperationColumn, operation);
                            // For rows the Success check rejects, a message is written only when
                            // ErrorMessage is non-empty. With a status code it reads code:message,
                            // so 400 and Bad request give 400:Bad request; without one it is just
                            // FAILED.
                            if (!StringHelper.Qc(cached.jl("Success"), false)) {
                                string message = cached.jl("ErrorMessage");
                                string statusCode = cached.jl("ErrorStatusCode");
                                if (!StringHelper.IsNullOrEmpty(message)) {
                                    string value2 = (StringHelper.IsNullOrEmpty(statusCode) ? "FAILED" : (statusCode + ":" + message));
                                    row.n(IdentityTable.MessageColumn, value2);
                                }
                            }
                            IPropertyBag resultRow = new IResultSetMeta(new RowSource("", new RowDefinition(false, schema, row, null)), true);
                            rows.Add(resultRow);
                        }
                    }
                    finally {
                        // Disposed in the finally block, so the enumerator is released even if
                        // building a row throws.
                        if (enumerator != null) {
                            ((IDisposable)enumerator).Dispose();
                        }
                    }
                } else {
                    // Any failure while building or running the LastResultInfo query closes
                    // whatever was opened and returns the rows gathered so far, which at this
                    // point is none.
                    BulkRowsTable p = connection.GetSessionConnection();
                    ColumnCollection resultColumns;
                    try {
                        SqlTable table = SqlTable.CreateBuilder("LastResultInfo").Build();
                        dataStatement = p.CreateSelectStatement(table);
                        IDataAccess execute = p.GetAccess(table);
                        resultSet = execute.ExecuteQuery(dataStatement, null, 0);
                        resultColumns = new ColumnCollection(resultSet.GetMetadata());
                    }
                    catch (Exception ex) {
                        if (resultSet != null) {
                            resultSet.Close();
                        }
                        if (dataStatement != null) {
                            dataStatement.Close();
                        }
                        return rows;
                    }

                    try {
                        int successColIdx = resultColumns.IndexOfColumn("Success", null);
                        int errorStatusCodeColIdx = resultColumns.IndexOfColumn("ErrorStatusCode", null);
                        int errorMessageColIdx = resultColumns.IndexOfColumn("ErrorMessage", null);
                        // -1 marks that there is no key column. In that case the Id slot is left
                        // unset for every row, unlike the cached path, which falls back to Id.
                        int pClIdIdIdx = (StringHelper.IsNullOrEmpty(pClIdColumnName) ? -1 : resultColumns.IndexOfColumn(pClIdColumnName, null));
                        while (resultSet.Next()) {
                            DataTypeList row = new DataTypeList(columns.Length);
                            row.c(columns.Length);
                            if (pClIdIdIdx > -1) {
                                row.n(IdentityTable.IdColumn, (string)resultSet.GetValue(pClIdIdIdx, 16));
                            }
                            row.n(IdentityTable.BatchColumn, batch);
                            row.n(IdentityTable.OperationColumn, operation);
                            // The Success value is cast to bool. A failed row follows the same
                            // message rule as the cached path, reading the message and status code
                            // as text.
                            if (!((bool)resultSet.GetValue(successColIdx, 3))) {
                                string message = (string)resultSet.GetValue(errorMessageColIdx, 16);
                                string statusCode = (string)resultSet.GetValue(errorStatusCodeColIdx, 16);
                                if (!StringHelper.IsNullOrEmpty(message)) {
                                    string value2 = (StringHelper.IsNullOrEmpty(statusCode) ? "FAILED" : (statusCode + ":" + message));
                                    row.n(IdentityTable.MessageColumn, value2);
                                }
                            }
                            IPropertyBag resultRow = new IResultSetMeta(new RowSource("", new RowDefinition(false, schema, row, null)), true);
                            rows.Add(resultRow);
                        }
                    }
                    finally {
                        // Errors from Close are swallowed here, so an exception raised in the read
                        // loop is the one that propagates.
                        try {
                            resultSet.Close();
                        }
                        catch (Exception ex2) {
                        }
                    }
                }
            }
            return rows;
        }
        /// <summary>
        /// Returns the name of the first column flagged as a key for table a, looked up through g.
        /// It returns an empty string when a is null, when no column is a key, or when GetColumns
        /// or any check throws.
        /// </summary>
        public static string FindKeyColumnName(SqlTable a, IDataConnection g)
        {
            string text = "";
            try {
                if (a != null) {
                    ColumnInfo[] columns = g.GetColumns(a.GetCatalog(), a.GetSchema(), a.GetName());
                    ColumnInfo[] array = columns;
                    for (int i = 0; i < array.Length; i++) {
                        ColumnInfo columnInfo = array[i];
                        if (columnInfo.GetIsKey()) {
                            text = columnInfo.GetColumnName();
                            break;
                        }
                    }
                }
            }
            catch (Exception ex) {
            }
            return text;
        }

        public static readonly int IdColumn = 0;

        public static readonly int BatchColumn = 1;

        public static readonly int OperationColumn = 2;

        public static readonly int MessageColumn = 3;
    }
}
