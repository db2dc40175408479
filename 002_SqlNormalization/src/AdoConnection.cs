/*
 * Implements an ADO.NET DbConnection that opens an inner connection through a statement factory
 * and answers GetSchema requests. It either runs SQL against system tables such as sys_tables,
 * sys_tablecolumns, sys_procedures and sys_indexes, or builds static result sets in memory.
 * GetSchema first checks the collection name and restriction count against a lazily built static
 * list of collections, then dispatches to one Get* method per collection. Most of those methods
 * turn the restriction array into column filters and call a QuerySystemTable variant, which wraps
 * the raw rows in a FormulaResultSet shaped by a ColumnAlias array. Open copies the earlier inner
 * connection's properties and the logging hooks into connectionProperties before creating a new
 * inner connection, and Close or Dispose releases it under a lock.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using System.Data.Common;
using EvdeFen;
using EvdeFen.Sql;
using System.Data;
using System.Text;
namespace SqlNormalization
{
    /// <summary>
    /// Abstract base: subclasses supply ConnString and DataConnection, which Open, the option
    /// handling and every system-table query depend on.
    /// </summary>
    public abstract class AdoConnection : DbConnection, LogOptions, ITransformEvents
    {
        /// <summary>
        /// Level 5 is also the literal level that every metadata Log call in this class passes.
        /// </summary>
        public const int DefaultLogLevel = 5;
        /// <summary>
        /// Holds options set through SetConnectionOption, except Timeout and FlatProcedureResults,
        /// keyed by the name StringHelper.fb returns. An entry is added on the first set and
        /// overwritten by later sets.
        /// </summary>
        private Hashtable optionValues = new Hashtable();
        /// <summary>
        /// Lock object for Dispose, so that a Close racing the finalizer releases the inner
        /// connection only once.
        /// </summary>
        private Object syncRoot = new Object();
        /// <summary>
        /// Static cache filled by the first GetDataTypes call and then shared by every instance in
        /// the process, whichever connection built it.
        /// </summary>
        private static DataTypeList dataTypeRows;
        /// <summary>
        /// Created on first use by GetOrCreateSchemaBuilder and reused for every CreateStatement
        /// call afterwards.
        /// </summary>
        private IParameterResolver schemaBuilder;
        /// <summary>
        /// Settings built from connectionString only when BuildStaticResultSet runs without an
        /// innerConnection; Dispose clears it.
        /// </summary>
        private ConnectionSettings fallbackConnection;
        /// <summary>
        /// Static list built once by GetSchemaCollections. The catalog and user collections are in
        /// it only if the connection that first built it had relational data access.
        /// </summary>
        private static DataTypeList schemaCollections;
        private static string[] standardCollections = new string[] { Mr.v, Mr.O, Mr.a, Mr.w };
        /// <summary>
        /// Receives log messages through LogOptions.H, and Open passes it to the factory under the
        /// "_logsinkevent" property.
        /// </summary>
        internal AdoConnection.TransformHandler logSink;
        internal Object customLog = null;
        /// <summary>
        /// Called through DynamicInvoke with (this, args). If it is set when Open runs, this object
        /// is registered as the inner connection's transform-events target.
        /// </summary>
        internal Delegate transformSchemaHandler;
        private StatementFactory statementFactory;
        private SessionSettings sessionSettings;

        /// <summary>
        /// Null until Open succeeds. Most schema methods dereference it without a check, so they
        /// need an opened connection.
        /// </summary>
        internal ConnectionSettings innerConnection;

        /// <summary>
        /// Passed to the factory on Open and parsed again by GetFallbackConnection.
        /// </summary>
        internal string connectionString;
        /// <summary>
        /// connectionProperties collects everything Open forwards to the factory; options is passed
        /// as-is and stays null unless set elsewhere.
        /// </summary>
        internal PropertyBag connectionProperties, options = null;

        private bool disposed;

        /// <summary>
        /// sessionSettings is handed to the StatementFactory, so ResetSessionState affects the same
        /// settings object the factory uses.
        /// </summary>
        public AdoConnection() : base() { connectionProperties = new PropertyBag(); sessionSettings = new SessionSettings(); statementFactory = new StatementFactory(sessionSettings); disposed = false; }
        /// <summary>
        /// The finalizer swallows every exception, because throwing from the finalizer thread would
        /// end the process.
        /// </summary>
        ~AdoConnection() { try { Dispose(true); } catch { } }

        /// <summary>
        /// Takes syncRoot and returns early when already disposed, so repeated Close calls are
        /// harmless. The inner connection is released through the factory that created it. If
        /// ReleaseConn throws, the wrapped exception leaves disposed false, so a later call tries
        /// again.
        /// </summary>
        protected sealed override void Dispose(bool disposing)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(syncRoot, ref lockTaken);
                if (disposed) return;
                if (fallbackConnection != null) { fallbackConnection = null; }
                // Any release failure is rethrown through OEu.Q, which skips base.Dispose and
                // SuppressFinalize for this call.
                if (innerConnection != null) { try { tL.v(statementFactory).ReleaseConn(innerConnection); } catch (Exception e) { throw OEu.Q(e); } }
                disposed = true;
                base.Dispose(disposing);
                // Once the connection has been released, the finalizer has nothing left to do and
                // is suppressed.
                GC.SuppressFinalize(this);
            }
            finally
            {
                // lockTaken guards the exit, so the lock is released only if Monitor.Enter
                // actually acquired it.
                if (lockTaken) { Monitor.Exit(syncRoot); }
            }
        }
        internal abstract DbConnectionStringBuilder ConnString { get; }
        internal abstract DataConnection DataConnection { get; }

        /// <summary>
        /// Builds a name-to-value map from the last property bag of the inner connection's cache
        /// session, and returns an empty map before Open or when the session holds nothing. A name
        /// with a single value is keyed as-is. A name with several values is keyed name#1, name#2
        /// and so on, counting from 1. A "prefix:rest" name whose prefix is one of the metadata
        /// column names is also keyed under rest, unless rest is itself a full name. Example:
        /// "T:Id" with one value gives the keys "T:Id" and "Id". Hashtable.Add throws on a
        /// duplicate key.
        /// </summary>
        internal Hashtable BuildParameterMap()
        {
            Hashtable r = new Hashtable();
            // This local hides the connectionProperties field inside the method.
            CacheSession connectionProperties = innerConnection == null ? null : innerConnection.GetCacheSession();
            ItemCollection<IPropertyBag> dataSourceInfo = connectionProperties == null ? null : connectionProperties.L();
            if (dataSourceInfo == null || dataSourceInfo.Count == 0) { return r; }
            // Only the most recent entry in the session is read.
            var ds = dataSourceInfo[dataSourceInfo.Count - 1];
            var metaColNames = ((IResultSetMeta)(object)ds).L().e();
            List<String> ls = new List<String>(ds.Nh());
            foreach (var columnName in ds.Nh())
            {
                int i = columnName.IndexOf(":");
                string newName = null;
                string prefix = null;
                // When the prefix is not a known metadata column, newName is cleared, so no short
                // alias is produced.
                if (i > -1) { prefix = columnName.Substring(0, i); newName = columnName.Substring(i + 1); if(!metaColNames.Contains(prefix)) { newName = null; } }

                for (int j = 0; j < ds.jN(columnName); j++)
                {
                    // The count is read again on each pass, and the single-value case uses the
                    // bare name instead of a #n suffix.
                    if (ds.jN(columnName) == 1)
                    {
                        if (newName != null && !ls.Contains(newName)) { r.Add(newName, ds.Mi(columnName, j)); }
                        r.Add(columnName, ds.Mi(columnName, j));
                    }
                    else
                    {
                        if (newName != null && !ls.Contains(newName)) { r.Add(newName + "#" + (j + 1), ds.Mi(columnName, j)); }
                        r.Add(columnName + "#" + (j + 1), ds.Mi(columnName, j));
                    }
                }
            }
            return r;
        }

        /// <summary>
        /// Validates the collection name and restriction count first, so an unknown name or too
        /// many restrictions throws before any query runs. Names are compared with
        /// StringHelper.IsKeyMatch. The DataSourceInformation collection returns its in-memory
        /// table directly. Every other result set is converted by ColumnSizeCalculator.f, and any
        /// exception is rewrapped through OEu.Q.
        /// </summary>
        internal DataTable GetSchema(string c, string[] d)
        {
            ValidateRestrictions(c, d);

            IResultSet rs = null;

            // A null or empty restriction array becomes a one-element array holding null, so the
            // Get* methods can read d[0] safely. Example: GetSchema of Tables with null
            // restrictions gives {null}, the fewer-than-3 branch, and no name filter.
            if (d == null || d.Length == 0) { d = new string[1] { null }; }

            try
            {
                if (StringHelper.IsKeyMatch(c, Mr.d)) { rs = GetColumns(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.u)) { rs = GetCatalogs(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.M)) { rs = GetUsers(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.O)) { rs = GetConnectionProperties(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.v)) { return GetDataSourceInformation(); } else
                if (StringHelper.IsKeyMatch(c, Mr.n)) { rs = GetDataTypes(); } else
                if (StringHelper.IsKeyMatch(c, Mr.C)) { rs = GetForeignKeys(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.K)) { rs = GetIndexColumns(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.b)) { rs = GetIndexes(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.w)) { rs = GetMetadataCollections(); } else
                if (StringHelper.IsKeyMatch(c, Mr.E)) { rs = GetProcedureParameters(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.F)) { rs = GetProcedures(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.g)) { rs = GetReservedWords(); } else
                if (StringHelper.IsKeyMatch(c, Mr.X)) { rs = this.GetTables(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.y)) { rs = this.GetViewColumns(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.j)) { rs = GetViews(d); } else
                if (StringHelper.IsKeyMatch(c, Mr.a)) { rs = this.GetRestrictions(); }

                // A Get* method that returns null gives an empty DataTable rather than an error.
                if (rs == null) return new DataTable();

                return ColumnSizeCalculator.f(rs, c);
            }
            catch (Exception e)
            {
                throw OEu.Q(e);
            }
        }

        /// <summary>
        /// Resets disposed, so a closed connection can be opened again. Properties from an earlier
        /// inner connection are copied first, so a reopen keeps them. The logging hooks are added
        /// next, and the factory then creates a new inner connection for this edition, connection
        /// string and property bag.
        /// </summary>
        public override void Open()
        {
            disposed = false;
            if (innerConnection != null)
            {
                // Walks the previous inner connection's property keys and copies each value into
                // connectionProperties, overwriting an existing key.
                for (var it = innerConnection.connectionProperties.f(); it.pr(); )
                {
                    string key = (string)it.pE();
                    connectionProperties.H(key, innerConnection.connectionProperties.v(key));
                }
            }
            if (logSink != null) { connectionProperties.H("_logsinkevent", logSink); }
            if (customLog != null) { connectionProperties.H("CustomizedLog", customLog); }
            innerConnection = (ConnectionSettings)tL.v(statementFactory).v(ConnectionSettings2.EditionName, connectionString, connectionProperties, options);
            // Registration happens only when a handler exists at Open time; a handler assigned
            // afterwards is still called by FireTransformSchema, but only if this object was
            // registered.
            if (transformSchemaHandler != null) { innerConnection.SetTransformEvents(this); }
            // Hands the subclass's connection-string builder to whatever B() returns, when it
            // returns something.
            if (innerConnection.B() != null) { innerConnection.B().S(ConnString); }
        }

        /// <summary>
        /// Close is the same as Dispose(true): it releases the inner connection, and only a later
        /// Open creates a new one.
        /// </summary>
        public override void Close() { Dispose(true); }

        public delegate void TransformHandler(Object sender, StatusEventArgs e);

        /// <summary>
        /// Requires the Open state, then calls CommitChanges on the inner connection. Both the
        /// closed-state error and any commit failure come out through OEu.Q.
        /// </summary>
        public virtual void PrepareForExecution()
        {
            try
            {
                if (State != ConnectionState.Open)
                    throw OEu.f(OEu.d("Cannot execute a command on a closed connection."));

                innerConnection.CommitChanges();
            }
            catch (Exception e)
            {
                throw OEu.Q(e);
            }
        }

        /// <summary>
        /// Requires the Open state, then calls RollbackChanges on the inner connection, and wraps
        /// failures the same way as PrepareForExecution.
        /// </summary>
        public virtual void ExecuteBatch()
        {
            try
            {
                if (State != ConnectionState.Open)
                    throw OEu.f(OEu.d("Cannot execute a command on a closed connection."));
                innerConnection.RollbackChanges();
            }
            catch (Exception e)
            {
                throw OEu.Q(e);
            }
        }

        /// <summary>
        /// Throws once the inner connection reports caching active. A connection that was never
        /// opened passes the check.
        /// </summary>
        internal void AssertClosed()
        {
            if (innerConnection != null && innerConnection.IsCachingActive())
                throw OEu.f(ExceptionMessageBuilder.d("The connection string cannot be modified after the connection has been opened."));
        }

        /// <summary>
        /// Requires an opened inner connection with caching active, then delegates the check to
        /// VerifyConnection.
        /// </summary>
        internal void TestConnection()
        {
            if (innerConnection == null || !innerConnection.IsCachingActive())
                throw OEu.f(OEu.d("A connection must be opened before it can be tested."));
            innerConnection.VerifyConnection();
        }
        /// <summary>
        /// Reloads the session settings shared with the statement factory; it does nothing if they
        /// are null.
        /// </summary>
        internal void ResetSessionState() { if (sessionSettings != null) { sessionSettings.LoadSettings(); } }

        /// <summary>
        /// Returns the current value when parameter.v() is true; otherwise it stores the value and
        /// returns an empty string. Timeout and FlatProcedureResults are applied to DataConnection,
        /// and the second maps to its read-only flag, read back as "True" or "False". Every other
        /// name is kept in optionValues.
        /// </summary>
        internal string SetConnectionOption(wuO parameter)
        {
            if (parameter.v("Timeout"))
            {
                if (parameter.v()) { return StringHelper.nQ(DataConnection.GetTimeout()); }
                DataConnection.SetConnectionProperty("Timeout", parameter.O());
            }
            else if (parameter.v("FlatProcedureResults"))
            {
                if (parameter.v()) { return DataConnection.IsReadOnly() ? "True" : "False"; }
                DataConnection.SetReadOnly(parameter.d());
            }
            else
            {
                // The name is normalised by StringHelper.fb, so gets and sets that normalise to
                // the same key share one entry.
                string key = StringHelper.fb(parameter.u());
                if (optionValues.ContainsKey(key))
                {
                    if (parameter.v()) { return (string)optionValues[key]; }
                    optionValues[key] = parameter.n();
                }
                else if (!parameter.v()) { optionValues.Add(key, parameter.n()); }
            }

            return "";
        }
        /// <summary>
        /// Builds a statement for the collection text through the lazily created parameter
        /// resolver, bound to the subclass's DataConnection.
        /// </summary>
        internal StatementBase CreateStatement(int i, string coll)
        {
            return GetOrCreateSchemaBuilder().DT(DataConnection, i, coll);
        }
        internal IParameterResolver GetOrCreateSchemaBuilder()
        {
            return schemaBuilder == null ? schemaBuilder = DataConnection.CreateDefaultOptions() : schemaBuilder;
        }
        /// <summary>
        /// Does nothing here; it is a virtual hook for subclasses.
        /// </summary>
        internal virtual void Initialize() { }

        internal DataConnection GetDataConnectionInternal() { var dataConn = DataConnection; return dataConn; }
        /// <summary>
        /// One or two restrictions: the first is the table name and the second is ignored. Three or
        /// four: catalog, schema and table, plus the column name when there are four. Null or empty
        /// values are skipped in QuerySystemTable, so {null,"dbo","Orders"} filters only by schema
        /// and table.
        /// </summary>
        private IResultSet GetColumns(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetColumns(" + FormatRestrictions(restrictions) + ")", 5); String catalog = null, schema = null, table = null, column = null; String[] colNames, colValues; if (restrictions.Length < 3) { table = restrictions[0]; } else { if (restrictions.Length == 3 || restrictions.Length == 4) { catalog = restrictions[0]; schema = restrictions[1]; table = restrictions[2]; } } if (restrictions.Length == 4) { column = restrictions[3]; }  colNames = new string[] { "TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "ColumnName" }; colValues = new string[] { catalog, schema, table, column }; IResultSet r = QuerySystemTable("sys_tablecolumns", colNames, colValues, ColumnSizeCalculator.bvs); return r; }
        /// <summary>
        /// Needs an opened connection, because the table-type extension comes from innerConnection.
        /// </summary>
        private IResultSet GetTables(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetTables(" + FormatRestrictions(restrictions) + ")", 5); ITableTypeExtension hs = innerConnection.GetTableTypeExtension(); IResultSet ret = QueryTables(restrictions, ColumnSizeCalculator.bvq, hs); return ret; }
        /// <summary>
        /// Copies the restrictions into a four-slot array. Fewer than three filter only by table
        /// name with LIKE; otherwise catalog, schema and table filters are added for the non-null
        /// values. A fourth value of "TABLE" (case-sensitive) or "BASE TABLE" (case-insensitive)
        /// selects the extension's table types, and exactly "VIEW" selects its view types; any
        /// other value adds no type filter. One type becomes an equality test, several an IN list,
        /// and all conditions are joined with AND.
        /// </summary>
        private IResultSet QueryTables(String[] restrictions, ColumnAlias[] ds, ITableTypeExtension hs) { ItemCollection<SqlConditionNode> wheres = new ItemCollection<SqlConditionNode>(); if (restrictions != null && restrictions.Length > 0) { String[] rs = new String[4]; restrictions.CopyTo(rs, 0); if (restrictions.Length < 3) { if (rs[0] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("TableName", ComparisonType.LIKE, rs[0])); } } else { if (restrictions[0] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("CatalogName", ComparisonType.LIKE, restrictions[0])); } if (restrictions[1] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("SchemaName", ComparisonType.LIKE, restrictions[1])); } if (restrictions[2] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("TableName", ComparisonType.LIKE, restrictions[2])); } } }  string[] tts = new String[0]; if (restrictions.Length > 3 && restrictions[3] != null) { if (string.Compare("TABLE", restrictions[3]) == 0 || string.Compare("BASE TABLE", restrictions[3], true) == 0) { tts = hs.GetTableTypes(); } else if (string.Compare("VIEW", restrictions[3]) == 0) { tts = hs.GetViewTypes(); } }  if (tts != null && tts.Length > 0) { if (tts.Length == 1) { wheres.Add(SqlUtilities.CreateColumnCondition("TableType", ComparisonType.EQUAL, tts[0])); } else { wheres.Add(SqlUtilities.CreateInCondition("TableType", tts)); } }  var where = SqlUtilities.JoinConditions(wheres, SqlLogicalOperator.And); var rs2 = QuerySystemTableByCondition("sys_tables", ds, where); return rs2; }
        /// <summary>
        /// Starts from the extension's view types. With three or more restrictions, a fourth value
        /// other than exactly "VIEW" replaces them with that single type. Example:
        /// {null,"dbo","V%","MAT"} gives SchemaName LIKE dbo AND TableName LIKE V% AND (TableType =
        /// MAT). The type tests are joined with OR and then ANDed with the name filters.
        /// </summary>
        private IResultSet QueryViews(String[] restrictions, ITableTypeExtension hs) { ItemCollection<SqlConditionNode> wheres = new ItemCollection<SqlConditionNode>(); String[] tts = hs.GetViewTypes(); if (restrictions.Length < 3) { if (restrictions[0] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("TableName", ComparisonType.LIKE, restrictions[0])); } } else if (restrictions.Length >= 3) { if (restrictions[0] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("CatalogName", ComparisonType.LIKE, restrictions[0])); } if (restrictions[1] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("SchemaName", ComparisonType.LIKE, restrictions[1])); } if (restrictions[2] != null) { wheres.Add(SqlUtilities.CreateColumnCondition("TableName", ComparisonType.LIKE, restrictions[2])); } if (restrictions.Length > 3 && restrictions[3] != null) { if (string.Compare("VIEW", restrictions[3]) != 0) { tts = new string[1] { restrictions[3] }; } } }  ItemCollection<SqlConditionNode> tableTypeConditions = new ItemCollection<SqlConditionNode>(); for (int i = 0; i < tts.Length; i++) { tableTypeConditions.Add(SqlUtilities.CreateColumnCondition("TableType", ComparisonType.EQUAL, tts[i])); } if (tableTypeConditions.GetCount() != 0) { wheres.Add(SqlUtilities.JoinConditions(tableTypeConditions, SqlLogicalOperator.Or)); } var where = SqlUtilities.JoinConditions(wheres, SqlLogicalOperator.And); var rs = QuerySystemTableByCondition("sys_tables", ColumnSizeCalculator.M, where); return rs; }
        private IResultSet GetViews(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetViews(" + FormatRestrictions(restrictions) + ")", 5); ITableTypeExtension hs = innerConnection.GetTableTypeExtension(); IResultSet ret = QueryViews(restrictions, hs); return ret; }
        /// <summary>
        /// Fewer than three restrictions use only the first as the procedure name. Three give
        /// catalog, schema and name, and four add the procedure type. The extra "IncludeFunctions =
        /// true" clause is always appended, because both arrays passed to QuerySystemTable are
        /// non-null.
        /// </summary>
        private IResultSet GetProcedures(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetProcedures(" + FormatRestrictions(restrictions) + ")", 5); String catalog = null, schema = null, name = null, type = null; String[] colNames, colValues; if (restrictions.Length < 3) { name = restrictions[0]; } else if (restrictions.Length == 3) { catalog = restrictions[0]; schema = restrictions[1]; name = restrictions[2]; } else if (restrictions.Length == 4) { catalog = restrictions[0]; schema = restrictions[1]; name = restrictions[2]; type = restrictions[3]; } colNames = new string[] { "CatalogName", "SchemaName", "ProcedureName", "ProcedureType" }; colValues = new string[] { catalog, schema, name, type }; IResultSet rs = QuerySystemTable("sys_procedures", colNames, colValues, ColumnSizeCalculator.bvt, "IncludeFunctions = true"); return rs; }
        private IResultSet GetProcedureParameters(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetProcedureParameters(" + FormatRestrictions(restrictions) + ")", 5); String catalog = null, schema = null, name = null, column = null; String[] colNames, colValues; if (restrictions.Length == 1) { name = restrictions[0]; } else if (restrictions.Length == 3) { catalog = restrictions[0]; schema = restrictions[1]; name = restrictions[2]; } else if (restrictions.Length == 4) { catalog = restrictions[0]; schema = restrictions[1]; name = restrictions[2]; column = restrictions[3]; } colNames = new string[] { "CatalogName", "SchemaName", "ProcedureName", "ColumnName" }; colValues = new string[] { catalog, schema, name, column }; IResultSet rs = QuerySystemTable("sys_procedureparameters", colNames, colValues, ColumnSizeCalculator.bvu, "IncludeFunctions = true"); if (rs == null) return rs; ColumnInfo[] colInfo; colInfo = rs.GetMetadata(); if (colInfo == null) return rs; ItemList2<DataTypeList> rows = new ItemList2<DataTypeList>(); if (rs != null) { ColumnInfo[] ci = rs.GetMetadata(); int idxCatalog = FindColumnIndex(ci, "SPECIFIC_CATALOG"); int idxSchema = FindColumnIndex(ci, "SPECIFIC_SCHEMA"); int idxName = FindColumnIndex(ci, "PARAMETER_NAME"); if (idxName == -1) { throw OEu.f(ExceptionMessageBuilder.d("The column [{0}] does not exist", "PARAMETER_NAME")); } int idxSpecificName = FindColumnIndex(ci, "SPECIFIC_NAME"); if (idxSpecificName == -1) { throw OEu.f(ExceptionMessageBuilder.d("The column [{0}] does not exist", "SPECIFIC_NAME")); } int idxMode = FindColumnIndex(ci, "PARAMETER_MODE"); if (idxMode == -1) { throw OEu.f(ExceptionMessageBuilder.d("The column [{0}] does not exist", "PARAMETER_MODE")); } Hashtable seen = new Hashtable(); while (rs.Next()) { String getCat = (String)rs.GetValue(idxCatalog, 16); String getSch = (String)rs.GetValue(idxSchema, 16); String getName = ((String)rs.GetValue(idxName, 16))?.ToUpperInvariant(); String getSpecificName = ((String)rs.GetValue(idxSpecificName, 16)).ToUpperInvariant(); String m = (String)rs.GetValue(idxMode, 16); if (StringHelper.IsKeyMatch(m, "RETURN")) { continue; } String skey = getCat + "," + getSch + "," + getSpecificName + "," + getName; if (seen.ContainsKey(skey)) { String mIn = (String)rs.GetValue(idxMode, 16); DataTypeList rowModify = (DataTypeList)seen[skey]; String mCurrent = (String)rowModify.n(idxMode); if (StringHelper.IsKeyMatch(mIn, "IN") && StringHelper.IsKeyMatch(mCurrent, "OUT") || StringHelper.IsKeyMatch(mIn, "OUT") && StringHelper.IsKeyMatch(mCurrent, "IN")) { rowModify.n(idxMode, "INOUT"); } } else { DataTypeList row = new DataTypeList(); for (int i = 0; i < colInfo.Length; i++) { row.Add(rs.GetValue(i)); } seen.Add(skey, row); rows.Add(row); } } return new ResultSetBuilder(innerConnection, null).WithColumns(rs.GetMetadata(), rows).GetResultSet(); } return rs; }
        /// <summary>
        /// Same as the five-argument overload, with no extra WHERE text.
        /// </summary>
        private IResultSet QuerySystemTable(string name, string[] columns, string[] values, ColumnAlias[] schema) { IResultSet ret = QuerySystemTable(name, columns, values, schema, null); return ret; }
        private IResultSet QuerySystemTable(String name, String[] columns, String[] restrictions, ColumnAlias[] schema, String where) { QueryParameterCollection qpColl = new QueryParameterCollection(); string sql = "SELECT * FROM " + name + " ", selectCheck = "SELECT " + BuildSelectList(schema) + " FROM " + name + " "; bool first = true; if (columns != null && restrictions != null) { if (restrictions.Length != columns.Length) { throw OEu.f(OEu.d("Invalid parameters.")); } int[] indexes = MapColumnIndexes(schema, columns); for (int i = 0; i < columns.Length; ++i) { if (string.IsNullOrEmpty(restrictions[i])) continue; String gColName = columns[i]; if (indexes[i] != -1) { gColName = schema[indexes[i]].DisplayName; } if (first) { sql += " WHERE " + gColName + " LIKE @p" + i; first = false; } else { sql += " AND " + gColName + " LIKE @p" + i; } qpColl.Add(new QueryParameter("p" + i, restrictions[i])); } if (!StringHelper.IsNullOrEmpty(where)) { if (first) { sql += " WHERE " + where; } else { sql += " AND " + where; } } } StatementBase sqlExprQ = new ConnectionInfoQuery(false); sqlExprQ.SetConnection(DataConnection); sqlExprQ.SetParser(SqlParser.Parse(sql)); sqlExprQ.SetAttempt(1); sqlExprQ.ResolveTable(); sqlExprQ.SetParameters(qpColl); int tmp = sqlExprQ.GetRetryCount(); if (!DataConnection.IsCachingActive()) { if ((tmp & 2) > 0) { throw OEu.f("Cannot execute a command on a closed connection."); } } IResultSet rs = sqlExprQ.Execute(sqlExprQ.GetParameters2()); FormulaResultSet frst = null; var statement = SqlParser.Parse(selectCheck).GetStatement(); StatementFormulaContext metadataReader = new StatementFormulaContext(innerConnection, statement, rs.GetMetadata()); metadataReader.SetOption(DbOptions.SourceResolvesFunctions, "Disable"); frst = new FormulaResultSet(innerConnection, statement, rs); frst.SetColumnMapper(CreateExpressionBuilder(schema)); frst.SetColumnInfoResolver(new ArrayColumnResolver(schema)); frst.SetRowState(metadataReader); frst.SetUseAliases(false); frst.Initialize(); return frst; }
        /// <summary>
        /// Runs the same execution and FormulaResultSet wrapping as QuerySystemTable, but builds
        /// the query as a SqlSelectStatement object with a wildcard column and optional criteria,
        /// rather than as SQL text.
        /// </summary>
        private IResultSet QuerySystemTableByCondition(String name, ColumnAlias[] schema, SqlConditionNode where) { String selectCheck = "SELECT " + BuildSelectList(schema) + " FROM " + name + " "; var select = new SqlSelectStatement(null); select.SetTable(SqlTable.CreateBuilder(name).Build()); var cols = new SqlCollection<SqlColumn>(); cols.Add(new SqlWildcardColumn()); select.SetColumns(cols); if (where != null) { select.SetCriteria(where); } StatementBase sqlExprQ = new ConnectionInfoQuery(false); sqlExprQ.SetConnection(DataConnection); sqlExprQ.SetParser(new SqlParser(null, select, StatementType.SELECT)); sqlExprQ.SetAttempt(1); sqlExprQ.ResolveTable(); int tmp = sqlExprQ.GetRetryCount(); if (!DataConnection.IsCachingActive()) { if ((tmp & 2) > 0) { throw OEu.f("Cannot execute a command on a closed connection."); } } IResultSet rs = sqlExprQ.Execute(sqlExprQ.GetParameters2()); FormulaResultSet frst = null;  var statement = SqlParser.Parse(selectCheck).GetStatement(); StatementFormulaContext metadataReader = new StatementFormulaContext(innerConnection, statement, rs.GetMetadata()); metadataReader.SetOption(DbOptions.SourceResolvesFunctions, "Disable"); frst = new FormulaResultSet(innerConnection, statement, rs); frst.SetColumnMapper(CreateExpressionBuilder(schema)); frst.SetColumnInfoResolver(new ArrayColumnResolver(schema)); frst.SetRowState(metadataReader); frst.SetUseAliases(false); frst.Initialize(); return frst; }
        /// <summary>
        /// Returns the first column of the first row as a string, or an empty string when there are
        /// no rows or the value is null.
        /// </summary>
        private string ExecuteScalarString(string sql) { StatementBase sqlExprQ = CreateStatement(1, sql); IResultSet rs = sqlExprQ.Execute(sqlExprQ.GetParameters2()); if (rs.Next()) { var o = rs.GetValue(0); if (o == null) { return "";} return o.ToString(); } else { return ""; } }
        /// <summary>
        /// Builds the collection list if needed, then finds the name with IsKeyMatch. The allowed
        /// restriction count is the number of restriction specs in that collection; Tables has
        /// four, so five restrictions throw. A null restriction array is always accepted.
        /// </summary>
        private void ValidateRestrictions(string name, string[] restrictions) { GetSchemaCollections(); bool hd = false; int max = -1; foreach (ColumnGroup sc in schemaCollections) { if (StringHelper.IsKeyMatch(sc.Name, name)) { hd = true; max = sc.Columns.Length; break; } } if (!hd) { throw OEu.f(string.Format("The requested collection ({0}) is not defined.", name)); } if (restrictions != null && restrictions.Length > max) { throw OEu.f(string.Format("More restrictions were provided than the requested schema ('{0}') supports.", name)); } }
        /// <summary>
        /// Maps restrictions the same way as GetColumns and queries the same system table, but uses
        /// the ColumnSizeCalculator.q column layout.
        /// </summary>
        private IResultSet GetViewColumns(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetViewColumns(" + FormatRestrictions(restrictions) + ")", 5); String catalog = null, schema = null, table = null, column = null; String[] colNames, colValues; if (restrictions.Length < 3) { table = restrictions[0]; } else if (restrictions.Length == 3 || restrictions.Length == 4) { catalog = restrictions[0]; schema = restrictions[1]; table = restrictions[2]; } if (restrictions.Length == 4) { column = restrictions[3]; } colNames = new string[] { "TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "ColumnName" }; colValues = new string[] { catalog, schema, table, column }; IResultSet rs = QuerySystemTable("sys_tablecolumns", colNames, colValues, ColumnSizeCalculator.q); return rs; }
        /// <summary>
        /// Works only when the data access object is relational, and throws ArgumentException
        /// otherwise. Only the first restriction is passed on, and GetSchema guarantees there is at
        /// least one element, possibly null.
        /// </summary>
        private IResultSet GetCatalogs(String[] restrictions) { IDataAccess dac = DataConnection.GetDataAccess2(); IRelationalDataAccess rda = dac as IRelationalDataAccess; if (rda == null) { throw new ArgumentException("Invalid collection"); } string s = restrictions.Length > 0 ? restrictions[0] : null; IResultSet ret = rda.GetRelationalCatalogs(s); return ret; }
        /// <summary>
        /// Same relational requirement and single-restriction handling as GetCatalogs.
        /// </summary>
        private IResultSet GetUsers(String[] restrictions) { IDataAccess dac = DataConnection.GetDataAccess2(); IRelationalDataAccess rda = dac as IRelationalDataAccess; if (rda == null) { throw new ArgumentException("Invalid collection"); } string s = restrictions.Length > 0 ? restrictions[0] : null; IResultSet ret = rda.GetRelationalUsers(s); return ret; }
        /// <summary>
        /// Builds the one-row table in memory. Only the quote characters come from the server,
        /// through two sys_sqlinfo queries. The parameter marker format and the maximum parameter
        /// name length come from provider options, with defaults "@{0}" and 128. The join value
        /// 1+2+4+8 = 15 combines Inner, LeftOuter, RightOuter and FullOuter in
        /// SupportedJoinOperators.
        /// </summary>
        private DataTable GetDataSourceInformation() { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetDataSourceInformation()", 5); DataTable r = new DataTable(Mr.v); r.Columns.Add(Mh.v, typeof(String)); r.Columns.Add(Mh.u, typeof(String)); r.Columns.Add(Mh.P, typeof(bool)); r.Columns.Add(Mh.i, typeof(String)); r.Columns.Add(Mh.t, typeof(String)); r.Columns.Add(Mh.n, typeof(String)); r.Columns.Add(Mh.w, typeof(String)); r.Columns.Add(Mh.g, typeof(GroupByBehavior)); r.Columns.Add(Mh.a, typeof(String)); r.Columns.Add(Mh.O, typeof(IdentifierCase)); r.Columns.Add(Mh.X, typeof(bool)); r.Columns.Add(Mh.d, typeof(String)); r.Columns.Add(Mh.j, typeof(String)); r.Columns.Add(Mh.y, typeof(int)); r.Columns.Add(Mh.F, typeof(String)); r.Columns.Add(Mh.E, typeof(String)); r.Columns.Add(Mh.b, typeof(IdentifierCase)); r.Columns.Add(Mh.K, typeof(string)); r.Columns.Add(Mh.C, typeof(String)); r.Columns.Add(Mh.M, typeof(SupportedJoinOperators)); r.Columns.Add(Mh.Q, typeof(bool)); r.Columns.Add(Mh.r, typeof(String)); r.Columns.Add(Mh.h, typeof(bool)); r.Columns.Add(Mh.s, typeof(bool)); r.Columns.Add(Mh.L, typeof(bool)); r.Columns.Add(Mh.z, typeof(bool)); r.Columns.Add(Mh.uv, typeof(bool)); r.Columns.Add(Mh.uu, typeof(bool)); r.Columns.Add(Mh.un, typeof(bool)); r.Columns.Add(Mh.uw, typeof(String)); r.Columns.Add(Mh.ug, typeof(bool)); r.Columns.Add(Mh.ua, typeof(bool)); r.Columns.Add(Mh.uO, typeof(bool)); r.Columns.Add(Mh.uX, typeof(bool)); r.Columns.Add(Mh.ud, typeof(String)); r.Columns.Add(Mh.uj, typeof(String)); DataRow row = r.NewRow(); row[Mh.v] = "\\."; row[Mh.u] = DataSource; row[Mh.P] = "true"; row[Mh.i] = GetQuoteOpenChar(); row[Mh.t] = GetQuoteCloseChar(); row[Mh.n] = ServerVersion; row[Mh.w] = ServerVersion; row[Mh.g] = "2"; row[Mh.a] = @"(^\[\p{Lo}\p{Lu}\p{Ll}_@#][\p{Lo}\p{Lu}\p{Ll}\p{Nd}@$#_]*$)|(^\[[^\]\0]|\]\]+\]$)|(^\""[^\""\0]|\""\""+\""$)"; row[Mh.O] = "1"; row[Mh.X] = "false"; row[Mh.d] = DataProvider.OptionBuilder.GetConfigAsString(DbOptions.ParameterMarkerFormat, @"@{0}"); row[Mh.j] = @"@[\p{Lo}\p{Lu}\p{Ll}\p{Lm}_@#][\p{Lo}\p{Lu}\p{Ll}\p{Lm}\p{Nd}\uff3f_@#\$]*(?=\s+|$)"; row[Mh.y] = DataProvider.OptionBuilder.GetConfigAsInteger(DbOptions.ParameterNameMaxLength, 128); row[Mh.F] = @"^[\p{Lo}\p{Lu}\p{Ll}\p{Lm}_@#][\p{Lo}\p{Lu}\p{Ll}\p{Lm}\p{Nd}\uff3f_@#\$]*(?=\s+|$)"; row[Mh.E] = @"(([^\[]|\]\])*)"; row[Mh.b] = "1"; row[Mh.K] = ";"; row[Mh.C] = @"'(([^']|'')*)'"; row[Mh.M] = 1 + 2 + 4 + 8; row[Mh.Q] = true; row[Mh.r] = "@"; row[Mh.h] = true; row[Mh.s] = false; row[Mh.L] = true; row[Mh.z] = true; row[Mh.uv] = false; row[Mh.uu] = true; row[Mh.un] = true; row[Mh.uw] = "M"; row[Mh.ug] = true; row[Mh.ua] = false; row[Mh.uO] = true; row[Mh.uX] = true; row[Mh.ud] = DataSource; row[Mh.uj] = ServerVersion; r.Rows.Add(row); return r; }
        /// <summary>
        /// Lists every registered collection as an in-memory result set.
        /// </summary>
        private IResultSet GetMetadataCollections() { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetMetadataCollection()", 5); IResultSet r = BuildStaticResultSet(ColumnSizeCalculator.bvy, BuildMetadataCollectionRows()); return r; }
        /// <summary>
        /// Lists each collection's restriction specs as an in-memory result set.
        /// </summary>
        private IResultSet GetRestrictions() { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetRestrictions()", 5); IResultSet r = BuildStaticResultSet(ColumnSizeCalculator.N, this.BuildRestrictionRows()); return r; }
        /// <summary>
        /// Copies the restrictions; fewer than three filter by table name only, and otherwise by
        /// catalog, schema and table. The fourth value, the index name, is not applied.
        /// </summary>
        private IResultSet GetIndexes(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetIndexes(" + FormatRestrictions(restrictions) + ")", 5); String catalog = null, schema = null, table = null; String[] restrictionsReal, colNames, colValues; if (restrictions != null && restrictions.Length > 0) { restrictionsReal = new String[restrictions.Length]; restrictions.CopyTo(restrictionsReal, 0); if (restrictions.Length < 3) { table = restrictionsReal[0]; } else { catalog = restrictions[0]; schema = restrictions[1]; table = restrictions[2]; } } colNames = new string[] { "INDEX_CATALOG", "INDEX_SCHEMA", "TABLE_NAME" }; colValues = new string[] { catalog, schema, table }; IResultSet rs = QuerySystemTable("sys_indexes", colNames, colValues, ColumnSizeCalculator.bvv); return rs; }
        /// <summary>
        /// Uses the same filters and the same sys_indexes table as GetIndexes, with a different
        /// column layout. The TableUniqueKey and Name restrictions are not applied.
        /// </summary>
        private IResultSet GetIndexColumns(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetIndexColumns(" + FormatRestrictions(restrictions) + ")", 5); String catalog = null, schema = null, table = null; String[] restrictionsReal, colNames, colValues; if (restrictions != null && restrictions.Length > 0) { restrictionsReal = new String[restrictions.Length]; restrictions.CopyTo(restrictionsReal, 0); if (restrictions.Length < 3) { table = restrictionsReal[0]; } else { catalog = restrictions[0]; schema = restrictions[1]; table = restrictions[2]; } } colNames = new string[] { "INDEX_CATALOG", "INDEX_SCHEMA", "TABLE_NAME" }; colValues = new string[] { catalog, schema, table }; IResultSet rs = QuerySystemTable("sys_indexes", colNames, colValues, ColumnSizeCalculator.bvw); return rs; }
        /// <summary>
        /// Fewer than three restrictions treat the first as the constraint name. Three give
        /// catalog, schema and table, and four add the constraint name. Five pass
        /// ValidateRestrictions but match no branch, so only the fixed ForeignKeyType filter
        /// FOREIGNKEY_TYPE_IMPORT applies.
        /// </summary>
        private IResultSet GetForeignKeys(String[] restrictions) { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetForeignKeys(" + FormatRestrictions(restrictions) + ")", 5); String catalog = null, schema = null, table = null, name = null; String[] colNames, colValues; if (restrictions.Length < 3) { name = restrictions[0]; } else if (restrictions.Length == 3) { catalog = restrictions[0]; schema = restrictions[1]; table = restrictions[2]; } else if (restrictions.Length == 4) { catalog = restrictions[0]; schema = restrictions[1]; table = restrictions[2]; name = restrictions[3]; }  colNames = new string[] { "TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "CONSTRAINT_NAME", "ForeignKeyType" }; colValues = new string[] { catalog, schema, table, name, "FOREIGNKEY_TYPE_IMPORT" }; IResultSet rs = QuerySystemTable("sys_foreignkeys", colNames, colValues, ColumnSizeCalculator.bvx); return rs; }
        /// <summary>
        /// On the first call it takes type codes from the connection's data-type extension, or from
        /// ColumnSizeCalculator.Q() when there is none, and stores one row per code in the static
        /// cache. Later calls, on any instance, reuse that cache.
        /// </summary>
        private IResultSet GetDataTypes() { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetDataTypes()", 5); if (dataTypeRows == null) { DataTypeList rows = new DataTypeList(); IDataTypeExtension de = innerConnection.GetDataTypeExtension(); int[] dataTypes; if (de != null) { DataTypeInfo[] info = de.GetSupportedDataTypes(); dataTypes = new int[info.Length]; for (int i = 0; i < info.Length; i++) { dataTypes[i] = info[i].DataType; } } else { dataTypes = ColumnSizeCalculator.Q(); }  foreach (var dts in dataTypes) { rows.Add(CreateDataTypeRow(dts)); } dataTypeRows = rows; } return BuildStaticResultSet(ColumnSizeCalculator.bvz, dataTypeRows); }
        /// <summary>
        /// Returns an empty word list when no inner connection exists. Otherwise the
        /// comma-separated keyword string becomes one single-column row per word, with empty
        /// entries dropped; "SELECT,,FROM" gives two rows.
        /// </summary>
        private IResultSet GetReservedWords() { Log(LogModule.MetaSchema, "ADOConnectionImpl.GetReservedWords()", 5); if (innerConnection == null) return BuildStaticResultSet(ColumnSizeCalculator.j, new DataTypeList());
            string[] a = innerConnection.GetSqlKeywords().Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries); DataTypeList rows = new DataTypeList(); foreach (string s in a) { DataTypeList row = new DataTypeList(); row.Add(s); rows.Add(row); } return BuildStaticResultSet(ColumnSizeCalculator.j, rows); }
        /// <summary>
        /// The platform defaults to "ado" when no first restriction is given. The second
        /// restriction is parsed by StringHelper.Qc with default false, and true includes hidden
        /// properties. This result is returned without the FormulaResultSet wrapping that the other
        /// system-table queries get.
        /// </summary>
        private IResultSet GetConnectionProperties(String[] restrictions) { Log(LogModule.InfoConnect, "ADOConnectionImpl.GetConnectionProperties(" + FormatRestrictions(restrictions) + ")", 5); string p = restrictions.Length >= 1 ? restrictions[0] : null; if (p == null) { p = "ado"; } QueryParameterCollection qpColl = new QueryParameterCollection(); qpColl.Add(new QueryParameter("platform", p)); StringBuilder sb = new StringBuilder(); sb.Append("SELECT * FROM ").Append("sys_connection_props"); sb.Append(" WHERE platform = @platform "); bool includeHidden = restrictions.Length >= 2 && StringHelper.Qc(restrictions[1], false); if (includeHidden) { sb.Append(" AND visible in (true, false) "); } else { sb.Append(" AND visible in (true) "); } var expr = new ConnectionInfoQuery(false); expr.SetConnection(DataConnection); expr.SetParser(SqlParser.Parse(sb.ToString(), (Dialect)null)); expr.SetAttempt(1); expr.ResolveTable(); IResultSet r = expr.Execute(qpColl); return r;}

        /// <summary>
        /// Both quote characters cost one server query each, and a missing entry gives an empty
        /// string.
        /// </summary>
        private string GetQuoteOpenChar() { string p = ExecuteScalarString("SELECT VALUE FROM sys_sqlinfo WHERE NAME = 'IDENTIFIER_QUOTE_OPEN_CHAR'"); return p; }
        private string GetQuoteCloseChar() { string p = ExecuteScalarString("SELECT VALUE FROM sys_sqlinfo WHERE NAME = 'IDENTIFIER_QUOTE_CLOSE_CHAR'"); return p; }
        /// <summary>
        /// Creates column metadata from each alias's name and ordinal, with a fixed size of 2000.
        /// The parsed SELECT over TABLE_EMPTY only supplies a statement for the cursor wrapper; no
        /// query runs. Before Open, the fallback connection built from the connection string stands
        /// in for innerConnection.
        /// </summary>
        private IResultSet BuildStaticResultSet(ColumnAlias[] at, DataTypeList rs) { try { MetaInfo[] md = new MetaInfo[at.Length]; StringBuilder sb = new StringBuilder(); sb.Append("SELECT "); for (int i = 0; i < at.Length; ++i) { if (i > 0) { sb.Append(", "); } sb.Append(at[i].Name); md[i] = new MetaInfo(-1, "", "", "", "", at[i].Name, at[i].Name, at[i].Ordinal, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null); } sb.Append(" FROM TABLE_EMPTY"); SqlParser stmt = SqlParser.Parse(sb.ToString()); ItemList2<DataTypeList> rows = new ItemList2<DataTypeList>(); foreach (var row in rs) { rows.Add((DataTypeList)row); } ConnectionSettings con = innerConnection; if (con == null) { con = GetFallbackConnection(); } return new ResultSetBuilder(con, null).WithColumns(md, rows).WithCursorWrapper(CreateExpressionBuilder(at), new ArrayColumnResolver(at), stmt.GetStatement(), true).GetResultSet(); } catch (Exception e) {  throw OEu.Q(e); } }
        /// <summary>
        /// Copies the strings in order into a new row, keeping nulls.
        /// </summary>
        private DataTypeList ToRow(string[] restrictions) { DataTypeList restrictionRow = new DataTypeList(); for (int i = 0; i < restrictions.Length; ++i) { restrictionRow.Add(restrictions[i]); } return restrictionRow; }
        /// <summary>
        /// Formula columns become "Source() as Name" and the others "DisplayName as Name", joined
        /// with commas. Example: {Id no formula shown as ID} gives "ID as Id".
        /// </summary>
        private string BuildSelectList(ColumnAlias[] cols) { StringBuilder sb = new StringBuilder(); foreach (ColumnAlias dsc in cols) { if (sb.Length > 0) { sb.Append(","); } if (dsc.Formula != null) { sb.Append(dsc.Source + "()" + " as " + dsc.Name); } else { sb.Append(dsc.DisplayName + " as " + dsc.Name); } } return sb.ToString(); }
        /// <summary>
        /// For each requested name, records the index of the matching alias, or -1 if there is
        /// none. If several aliases match, the last one wins.
        /// </summary>
        private int[] MapColumnIndexes(ColumnAlias[] c, String[] names) { int[] indexes = new int[names.Length]; for (int i = 0; i < names.Length; ++i) { indexes[i] = -1; for (int j = 0; j < c.Length; ++j) { if (StringHelper.IsKeyMatch(names[i], c[j].Name)) { indexes[i] = j; } } }  return indexes; }
        /// <summary>
        /// Formats restrictions for log text; {null,"dbo"} becomes "null,'dbo'".
        /// </summary>
        private String FormatRestrictions(String[] arr) { StringBuilder sb = new StringBuilder(); foreach (String s in arr) { if (sb.Length > 0) { sb.Append(","); }  sb.Append(s == null ? "null" : "'" + s + "'"); } return sb.ToString(); }
        /// <summary>
        /// Values are added by position, so their order has to stay aligned with the GetDataTypes
        /// column layout. Booleans go in as strings through string.Concat, for example "True" or
        /// "False". Unsigned is true only for byte and UInt16/32/64. A single-quote prefix and
        /// suffix are set only for string, DateTime, TimeSpan and Guid.
        /// </summary>
        private DataTypeList CreateDataTypeRow(int type) { System.Type dataType = ColumnSizeCalculator.Q(type); DataTypeList row = new DataTypeList(); row.Add(ColumnSizeCalculator.n(type)); row.Add(type); row.Add(null); row.Add(null); row.Add(null); row.Add(dataType.ToString()); row.Add(null); row.Add("TRUE"); row.Add(null); row.Add(null); row.Add(string.Concat(dataType != typeof(string))); row.Add(null); row.Add(string.Concat((dataType.IsPrimitive || dataType == typeof(string)))); row.Add(null); row.Add("TRUE"); row.Add(string.Concat(dataType != typeof(object))); row.Add(null); row.Add(string.Concat(dataType == typeof(byte) || dataType == typeof(UInt16) || dataType == typeof(UInt32) || dataType == typeof(UInt64))); if (dataType == typeof(string) || dataType == typeof(DateTime) || dataType == typeof(TimeSpan) || dataType == typeof(Guid)) { row.Add("'"); row.Add("'"); } else { row.Add(null); row.Add(null); } row.Add(null); row.Add(null); return row; }
        /// <summary>
        /// Registers fifteen fixed collections with their restriction specs. The catalog and user
        /// collections are added only when the current inner connection has relational data access.
        /// The result is stored statically, so the first connection to call this decides the list
        /// for the process.
        /// </summary>
        private DataTypeList GetSchemaCollections() { if (schemaCollections == null) { DataTypeList sqls = new DataTypeList(); sqls.Add(new ColumnGroup(Mr.v, new ColumnSpec[0])); sqls.Add(new ColumnGroup(Mr.X, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Table", 2), new ColumnSpec("TableType", 3) }, 3)); sqls.Add(new ColumnGroup(Mr.n, new ColumnSpec[0])); sqls.Add(new ColumnGroup(Mr.g, new ColumnSpec[0])); sqls.Add(new ColumnGroup(Mr.O, new ColumnSpec[] { new ColumnSpec("Target", 0), new ColumnSpec("IncludeInVisible", 1) })); sqls.Add(new ColumnGroup(Mr.d, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Table", 2), new ColumnSpec("Column", 3) })); sqls.Add(new ColumnGroup(Mr.j, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Table", 2), new ColumnSpec("TableType", 3) })); sqls.Add(new ColumnGroup(Mr.y, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Table", 2), new ColumnSpec("Column", 3) })); sqls.Add(new ColumnGroup(Mr.F, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Name", 2), new ColumnSpec("RoutineType", 3) })); sqls.Add(new ColumnGroup(Mr.E, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Name", 2), new ColumnSpec("ParameterName", 3) })); sqls.Add(new ColumnGroup(Mr.b, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Table", 2), new ColumnSpec("Name", 3) })); sqls.Add(new ColumnGroup(Mr.K, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Table", 2), new ColumnSpec("TableUniqueKey", 3), new ColumnSpec("Name", 4) })); sqls.Add(new ColumnGroup(Mr.C, new ColumnSpec[] { new ColumnSpec("Catalog", 0), new ColumnSpec("Schema", 1), new ColumnSpec("Table", 2), new ColumnSpec("TableForeignKey", 3), new ColumnSpec("ColumnName", 4) })); sqls.Add(new ColumnGroup(Mr.w, new ColumnSpec[0])); sqls.Add(new ColumnGroup(Mr.a, new ColumnSpec[0])); if (innerConnection != null) { var dac = innerConnection.GetDataAccess2(); IRelationalDataAccess rda = dac as IRelationalDataAccess; if (rda != null) { sqls.Add(new ColumnGroup(Mr.u, new ColumnSpec[] { new ColumnSpec("Name", 0) })); sqls.Add(new ColumnGroup(Mr.M, new ColumnSpec[] { new ColumnSpec("Name", 0) })); } }  schemaCollections = sqls; }  return schemaCollections; }
        /// <summary>
        /// Each row holds the collection name and its restriction count twice, as strings.
        /// </summary>
        private DataTypeList BuildMetadataCollectionRows() { GetSchemaCollections(); DataTypeList ret = new DataTypeList(); foreach (ColumnGroup sqlCommand in schemaCollections) { ret.Add(ToRow(new String[] { sqlCommand.Name, "" + sqlCommand.ColumnCount, "" + sqlCommand.ColumnCount })); } return ret; }
        /// <summary>
        /// Emits one row per restriction spec: collection name, spec name, qualifier and size as a
        /// string.
        /// </summary>
        private DataTypeList BuildRestrictionRows() { GetSchemaCollections(); DataTypeList ret = new DataTypeList(); foreach (ColumnGroup sqlCommand in schemaCollections) { foreach (ColumnSpec restriction in sqlCommand.Columns) { ret.Add(ToRow(new String[] { sqlCommand.Name, restriction.Name, restriction.Qualifier, "" + restriction.Size })); } } return ret; }
        /// <summary>
        /// Returns a new MetadataExpressionBuilder as soon as any alias has a formula, and null
        /// when none does.
        /// </summary>
        private ExpressionBuilder CreateExpressionBuilder(ColumnAlias[] cs) { MetadataExpressionBuilder nl = null; for (int i = 0; i < cs.Length; ++i) { ColumnAlias c = cs[i]; if (c.Formula != null) { if (nl == null) { return new MetadataExpressionBuilder(); } } } return nl; }
        /// <summary>
        /// Matches against the alias when one is set and against the column name otherwise. It
        /// returns the first match, or -1 for a null array or no match.
        /// </summary>
        private int FindColumnIndex(ColumnInfo[] crt, String columnName) { if (crt == null) return -1; for (int j = 0; j < crt.Length; j++) { ColumnInfo ci = crt[j]; if (StringHelper.IsNullOrEmpty(ci.GetColumnAlias())) { if (StringHelper.IsKeyMatch(ci.GetColumnName(), columnName)) { return j; } } else { if (StringHelper.IsKeyMatch(ci.GetColumnAlias(), columnName)) { return j; } } } return -1; }
        /// <summary>
        /// Forwards the message to logSink when one is attached and drops it otherwise.
        /// </summary>
        void LogOptions.H(String message, int level) { if (logSink != null) { logSink(this, new StatusEventArgs(level, message)); } }
        void ITransformEvents.FireTransformSchema(TransformEventArgs args) { if (transformSchemaHandler != null) { transformSchemaHandler.DynamicInvoke(this, args); } }

        /// <summary>
        /// Created once, with every property parsed from connectionString. An empty connection
        /// string leaves it with no properties.
        /// </summary>
        private ConnectionSettings GetFallbackConnection() { if (fallbackConnection == null) { fallbackConnection = new ConnectionSettings("ADO Alternative"); if (!StringHelper.IsNullOrEmpty(connectionString)) { var c = ConnectionHelpers.ParseSettingsMap(connectionString); var e = c.y(); while (e.pr()) { String s = (String)e.pE(); var o = c.I(s); fallbackConnection.SetProperty(s, o); } } } return fallbackConnection; }
        /// <summary>
        /// Messages are dropped while there is no inner connection, that is before Open.
        /// </summary>
        private void Log(LogModule component, string content, int level) { var con = innerConnection; if (con != null) { con.GetLogger().Log(level, component, content); } }

    }
}
