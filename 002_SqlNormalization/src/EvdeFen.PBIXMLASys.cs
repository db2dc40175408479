/*
 * Builds the rows of five metadata system tables (sys_tables, sys_procedures, sys_functions,
 * sys_tablecolumns and sys_keycolumns) from catalog calls on the connection behind an IDataAccess.
 * Each class fixes its column positions in static fields and fills the base Columns array in
 * Initialize in that order. In BuildRows, each class reads filter values from the query, asks the
 * DataConnection for table, procedure, column or key metadata, and turns each returned item into a
 * row. Every row uses one layout: the fixed columns merged with the columns from LoadCustomColumns
 * and indexed by name. FillRowValues writes the custom cells after the fixed cells are set.
 * Connection errors are rethrown when IsRecoverableError is true; otherwise, in all classes but
 * SysFunctionsTable, IsFatalForMetadata2 being true ends the call with an empty result.
 */
namespace SqlNormalization {
    
    
    /// <summary>
    /// Represents the sys_tables system table for the EvdeFen.PowerBI.XMLA API.
    /// </summary>
    internal sealed class SysTablesTable : SystemTableBase {
        
        /// <summary>
        /// Each index field gives the position of its column in Columns and in every row's cell
        /// list, so the nine values 0 to 8 must match the order used in Initialize.
        /// </summary>
        public static readonly int CatalogNameColumn = 0;
        
        public static readonly int SchemaNameColumn = 1;
        
        public static readonly int TableNameColumn = 2;
        
        public static readonly int TableTypeColumn = 3;
        
        public static readonly int DescriptionColumn = 4;
        
        public static readonly int IsInsertableColumn = 5;
        
        public static readonly int IsUpdateableColumn = 6;
        
        public static readonly int IsDeletableColumn = 7;
        
        public static readonly int IsStandardTableColumn = 8;
        
        /// <summary>
        /// Default Constructor.
        /// </summary>
        public SysTablesTable() : 
                base("sys_tables") {
        }

        /// <summary>
        /// Initialize the system table columns.
        /// </summary>
        public override void Initialize() {
            // The array length of 9 must equal the number of index fields above; each slot is
            // filled by the index constant, not by position in this method.
            base.Columns = new EvdeFen.Sql.ColumnInfo[9];
            // The text-like columns are built with CreateBooleanColumn plus a length, such as 255
            // or 512, while the flag columns further down use CreateBitColumn.
            base.Columns[CatalogNameColumn] = this.CreateBooleanColumn(CatalogNameColumn, "CatalogName", 255);
            base.Columns[SchemaNameColumn] = this.CreateBooleanColumn(SchemaNameColumn, "SchemaName", 255);
            base.Columns[TableNameColumn] = this.CreateBooleanColumn(TableNameColumn, "TableName", 512);
            base.Columns[TableTypeColumn] = this.CreateBooleanColumn(TableTypeColumn, "TableType", 512);
            base.Columns[DescriptionColumn] = this.CreateBooleanColumn(DescriptionColumn, "Description", 512);
            base.Columns[IsInsertableColumn] = this.CreateBitColumn(IsInsertableColumn, "IsInsertable");
            base.Columns[IsUpdateableColumn] = this.CreateBitColumn(IsUpdateableColumn, "IsUpdateable");
            base.Columns[IsDeletableColumn] = this.CreateBitColumn(IsDeletableColumn, "IsDeletable");
            base.Columns[IsStandardTableColumn] = this.CreateBitColumn(IsStandardTableColumn, "IsStandardTable");
            // The base Initialize runs only after all nine slots are set, so it sees a complete
            // Columns array.
            base.Initialize();
        }
        
        /// <summary>
        /// Get DbOptions setting for this system table.
        /// </summary>
        protected internal override System.Nullable<EvdeFen.Sql.DbOptions> GetDbOptions() {
            // The value is the same constant for every connection; it does not depend on the query
            // or on connection state.
            return new System.Nullable<EvdeFen.Sql.DbOptions>(EvdeFen.Sql.DbOptions.CustomizedSysTables);
        }

        /// <summary>
        /// Get the column metadata
        /// </summary>
        /// <param name="dataAccess">IDataAccess object</param>
        /// <returns>List of supported columns</returns>
        public override EvdeFen.Sql.ColumnInfo[] GetColumns(EvdeFen.Sql.IDataAccess dataAccess) {
            // The IDataAccess is cast to ConnectionAccessor and the connection it returns to
            // DataConnection; any other implementation fails the cast here.
            DataConnection connection = ((DataConnection)(((ConnectionAccessor)(dataAccess)).GetConnection()));
            // The advertised layout is built the same way as in BuildRows: custom columns, then
            // the optional extra-info column, merged after the fixed nine. This keeps the
            // announced columns and the row cells at the same positions.
            ColumnDescriptor2[] extraInfos = this.LoadCustomColumns(dataAccess);
            // The extra-info column is appended only when the IncludeExtraInfo property is true;
            // its default is false.
            extraInfos = base.AppendExtraInfoColumn(extraInfos, connection.GetBoolProperty("IncludeExtraInfo", false));
            return this.MergeColumns(Columns, extraInfos);
        }

        /// <summary>
        /// Get XMLA tables from the data model
        /// </summary>
        /// <param name="dataAccess">IDataAccess object</param>
        /// <param name="query">Query object</param>
        /// <param name="parameters">Parameter collection</param>
        /// <returns>Result set</returns>
        public override ItemCollection<IPropertyBag> BuildRows(EvdeFen.Sql.IDataAccess dataAccess, EvdeFen.Sql.SqlQueryStatement query, EvdeFen.Sql.QueryParameterCollection parameters) {
            DataConnection connection = ((DataConnection)(((ConnectionAccessor)(dataAccess)).GetConnection()));
            // The full-metadata option for "Tables" decides how filters are read. When it is set,
            // each of catalog, schema and table becomes a one-element array holding
            // GetPrimaryFilter's value. When it is not set, GetFilterValues may supply several
            // values per name.
            bool fullMetadata = ConnectionHelpers.HasFullMetadataOption(((ConnectionBase)(connection)), "Tables");
            string[] catalogs;
            string[] single;
            if (!fullMetadata) {
                catalogs = this.GetFilterValues(query, "CatalogName", parameters);
            }
            else {
                // A new one-element array is made for each name, so catalogs, schemas and table
                // never share an array instance even though the same local variable is reused.
                single = new string[1];
                single[0] = this.GetPrimaryFilter(query, "CatalogName", parameters);
                catalogs = single;
            }
            string[] schemas;
            if (!fullMetadata) {
                schemas = this.GetFilterValues(query, "SchemaName", parameters);
            }
            else {
                single = new string[1];
                single[0] = this.GetPrimaryFilter(query, "SchemaName", parameters);
                schemas = single;
            }
            string[] table;
            if (!fullMetadata) {
                table = this.GetFilterValues(query, "TableName", parameters);
            }
            else {
                single = new string[1];
                single[0] = this.GetPrimaryFilter(query, "TableName", parameters);
                table = single;
            }
            // Table types are read with GetParameterValues whatever the full-metadata option says,
            // and the same array goes unchanged to every GetTables2 call.
            string[] tableTypes = this.GetParameterValues(query, "TableType", parameters);
            // One flags object is shared by all GetTables2 calls. Two fields come from DbOptions
            // with a default of true: EnableStreaming from ExpandCatalogSchemas and LogQueries
            // from SortTables. The others are fixed values.
            ExecutionFlags flags = new ExecutionFlags();
            flags.EnableStreaming = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
            flags.TrimValues = false;
            flags.ReadOnly = true;
            flags.UseSsl = true;
            flags.IgnoreCase = true;
            flags.LogQueries = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SortTables, true);
            flags.ShowWarnings = true;
            TableCollection tableInfos = new TableCollection();
            // CombineTriples turns the three filter arrays into catalog, schema and table triples.
            // Each triple gets its own GetTables2 call, and the results are appended in triple
            // order. For example, three triples mean three calls.
            ItemCollection<string[]> triples = this.CombineTriples(catalogs, schemas, table);
            int i = 0;
            for (; (i < triples.GetCount()); i = (i + 1)) {
                string[] bees = triples.ItemAt(i);
                try {
                    tableInfos.AddRange(connection.GetTables2(bees[0], bees[1], bees[2], tableTypes, flags));
                }
                catch (System.Exception ex) {
                    // When IsRecoverableError is true the exception propagates unchanged.
                    // Otherwise, a fatal metadata error drops the tables collected so far and
                    // returns an empty result. Any other error is passed over and the loop moves
                    // on to the next triple.
                    if ((this.IsRecoverableError(dataAccess, ex) != false)) {
                        throw;
                    }
                    if ((DriverErrors.IsFatalForMetadata2(ex) != false)) {
                        return new ItemCollection<IPropertyBag>();
                    }
                }
            }
            // If no triple produced tables, an empty collection is returned before the layout is
            // built.
            if ((tableInfos.GetCount() == 0)) {
                return new ItemCollection<IPropertyBag>();
            }
            ItemCollection<IPropertyBag> rs = new ItemCollection<IPropertyBag>();
            // The layout is rebuilt here exactly as GetColumns builds it, so cell indexes agree
            // with the columns reported to callers.
            ColumnDescriptor2[] extraInfos = this.LoadCustomColumns(dataAccess);
            extraInfos = base.AppendExtraInfoColumn(extraInfos, connection.GetBoolProperty("IncludeExtraInfo", false));
            EvdeFen.Sql.ColumnInfo[] designColumns = this.MergeColumns(Columns, extraInfos);
            // The name index of the merged layout is built once and shared by every row.
            PropertyBag schema = this.IndexColumnsByName(designColumns);
            for (i = 0; (i < tableInfos.GetCount()); i = (i + 1)) {
                EvdeFen.Sql.TableInfo info = tableInfos.TableAt(i);
                // Each row gets one cell per merged column. SetSize is called before any SetValue,
                // so every index of the fixed and custom columns exists in the list.
                DataTypeList cells = new DataTypeList(designColumns.Length);
                cells.SetSize(designColumns.Length);
                // A table counts as a view when its type matches "VIEW" under IsKeyMatch; this
                // choice drives the second argument of the three permission cells below.
                bool isView = StringHelper.IsKeyMatch("VIEW", info.GetTableType());
                cells.SetValue(CatalogNameColumn, info.GetCatalogName());
                cells.SetValue(SchemaNameColumn, info.GetSchemaName());
                cells.SetValue(TableNameColumn, info.GetTableName());
                cells.SetValue(TableTypeColumn, info.GetTableType());
                cells.SetValue(DescriptionColumn, info.GetRemark());
                // For views, all three permission cells pass "false" with the extra info. For
                // other tables, insert and delete pass null and update passes "true". For example,
                // a table with no IsUpdateable extra info and type "TABLE" resolves with "true".
                cells.SetValue(IsInsertableColumn, this.ResolveBooleanValue(info.GetExtraInfo("IsInsertable"), (isView ? "false" : null)));
                cells.SetValue(IsUpdateableColumn, this.ResolveBooleanValue(info.GetExtraInfo("IsUpdateable"), (isView ? "false" : "true")));
                cells.SetValue(IsDeletableColumn, this.ResolveBooleanValue(info.GetExtraInfo("IsDeletable"), (isView ? "false" : null)));
                // IsStandardTable always becomes the literal "true" or "false"; a missing or
                // unparsable extra-info value gives "false".
                cells.SetValue(IsStandardTableColumn, (StringHelper.ToBoolean(info.GetExtraInfo("IsStandardTable"), false) ? "true" : "false"));
                // Custom cells are filled only after the fixed ones, from the same TableInfo.
                this.FillRowValues(extraInfos, cells, info);
                // Every row wraps its own cell list with the shared name index and an empty
                // row-source name.
                IPropertyBag row = new IResultSetMeta(new RowSource("", new RowDefinition(false, schema, cells, null)), true);
                rs.Add(row);
            }
            return rs;
        }
    }
    
    
    /// <summary>
    /// Represents the sys_procedures system table for the EvdeFen.PowerBI.XMLA API.
    /// </summary>
    internal sealed class SysProceduresTable : SystemTableBase {
        
        /// <summary>
        /// Ten index fields, 0 to 9, which Initialize and BuildRows use as positions in Columns and
        /// in each row's cells.
        /// </summary>
        public static readonly int CatalogNameColumn = 0;
        
        public static readonly int SchemaNameColumn = 1;
        
        public static readonly int ProcedureNameColumn = 2;
        
        public static readonly int DescriptionColumn = 3;
        
        public static readonly int ProcedureTypeColumn = 4;
        
        public static readonly int SpecificNameColumn = 5;
        
        public static readonly int IsEvdeFenProvidedColumn = 6;
        
        public static readonly int StoredProcedureTypeColumn = 7;
        
        public static readonly int ProcedureKindColumn = 8;
        
        public static readonly int IncludeFunctionsColumn = 9;
        
        /// <summary>
        /// Default Constructor.
        /// </summary>
        public SysProceduresTable() : 
                base("sys_procedures") {
        }

        /// <summary>
        /// Initialize the system table columns.
        /// </summary>
        public override void Initialize() {
            // The array length of 10 must match the index fields. ProcedureKind is created as an
            // integer column, and IncludeFunctions goes through CreateBitColumnWithOptions with
            // true.
            base.Columns = new EvdeFen.Sql.ColumnInfo[10];
            base.Columns[CatalogNameColumn] = this.CreateBooleanColumn(CatalogNameColumn, "CatalogName", 255);
            base.Columns[SchemaNameColumn] = this.CreateBooleanColumn(SchemaNameColumn, "SchemaName", 255);
            base.Columns[ProcedureNameColumn] = this.CreateBooleanColumn(ProcedureNameColumn, "ProcedureName", 255);
            base.Columns[DescriptionColumn] = this.CreateBooleanColumn(DescriptionColumn, "Description", 512);
            base.Columns[ProcedureTypeColumn] = this.CreateBooleanColumn(ProcedureTypeColumn, "ProcedureType", 512);
            base.Columns[SpecificNameColumn] = this.CreateBooleanColumn(SpecificNameColumn, "SpecificName", 255);
            base.Columns[IsEvdeFenProvidedColumn] = this.CreateBitColumn(IsEvdeFenProvidedColumn, "IsEvdeFenProvided");
            base.Columns[StoredProcedureTypeColumn] = this.CreateBooleanColumn(StoredProcedureTypeColumn, "StoredProcedureType", 255);
            base.Columns[ProcedureKindColumn] = this.CreateIntegerColumn(ProcedureKindColumn, "ProcedureKind");
            base.Columns[IncludeFunctionsColumn] = this.CreateBitColumnWithOptions(IncludeFunctionsColumn, "IncludeFunctions", true);
            base.Initialize();
        }
        
        /// <summary>
        /// Get DbOptions setting for this system table.
        /// </summary>
        protected internal override System.Nullable<EvdeFen.Sql.DbOptions> GetDbOptions() {
            // The same option value is returned by SysFunctionsTable.
            return new System.Nullable<EvdeFen.Sql.DbOptions>(EvdeFen.Sql.DbOptions.CustomizedProcedures);
        }

        /// <summary>
        /// Get XMLA procedures from the data model
        /// </summary>
        /// <param name="dataAccess">IDataAccess object</param>
        /// <param name="query">Query object</param>
        /// <param name="parameters">Parameter collection</param>
        /// <returns>Result set</returns>
        public override ItemCollection<IPropertyBag> BuildRows(EvdeFen.Sql.IDataAccess dataAccess, EvdeFen.Sql.SqlQueryStatement query, EvdeFen.Sql.QueryParameterCollection parameters) {
            DataConnection connection = ((DataConnection)(((ConnectionAccessor)(dataAccess)).GetConnection()));
            // Every filter here is read as a single primary value; unlike sys_tables there is no
            // multi-value path.
            string catalog = this.GetPrimaryFilter(query, "CatalogName", parameters);
            string schema = this.GetPrimaryFilter(query, "SchemaName", parameters);
            string procedure = this.GetPrimaryFilter(query, "ProcedureName", parameters);
            string procedureType = this.GetPrimaryFilter(query, "ProcedureType", parameters);
            string storedProcedureType = this.GetPrimaryFilter(query, "StoredProcedureType", parameters);
            // IncludeFunctions is read as a filter value and parsed with a default of false, so
            // only a query that sets it makes the function lookup run.
            bool includeFunctions = StringHelper.ToBoolean(this.GetPrimaryFilter(query, "IncludeFunctions", parameters), false);
            // ExpandCatalogSchemas and SortProcedures, each defaulting to true, feed two of the
            // join flags; the other three are fixed.
            JoinFlags procedureFlags = new JoinFlags();
            procedureFlags.IncludeNulls = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
            procedureFlags.IncludeCount = false;
            procedureFlags.IsOrdered = true;
            procedureFlags.UseIndex = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SortProcedures, true);
            procedureFlags.IsCached = true;
            EvdeFen.Sql.SpInfo[] infos = null;
            try {
                // Catalog, schema and procedure name are passed as read, so a null filter reaches
                // GetProcedures3 as null.
                infos = connection.GetProcedures3(catalog, schema, procedure, procedureFlags);
            }
            catch (System.Exception ex) {
                // A recoverable error is rethrown, and a fatal one ends with an empty result. Any
                // other error leaves infos null, and the function lookup below can still supply
                // rows.
                if ((this.IsRecoverableError(dataAccess, ex) != false)) {
                    throw;
                }
                if ((DriverErrors.IsFatalForMetadata2(ex) != false)) {
                    return new ItemCollection<IPropertyBag>();
                }
            }
            if ((includeFunctions != false)) {
                // These flags are built from the same two options, in the same way, as in
                // SysFunctionsTable.BuildRows, so both tables read functions with equal settings.
                ColumnFlags functionFlags = new ColumnFlags();
                functionFlags.IsVisible = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
                functionFlags.IsEditable = false;
                functionFlags.IsHidden = true;
                functionFlags.IsRequired = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SortProcedures, true);
                functionFlags.IsLocked = true;
                EvdeFen.Sql.SpInfo[] functions = null;
                try {
                    // The procedure-name filter is reused as the function-name filter.
                    functions = connection.ReadProcedures(catalog, schema, procedure, functionFlags);
                }
                catch (System.Exception functionError) {
                    if ((this.IsRecoverableError(dataAccess, functionError) != false)) {
                        throw;
                    }
                    // A fatal error here discards any procedures already read and returns an empty
                    // result.
                    if ((DriverErrors.IsFatalForMetadata2(functionError) != false)) {
                        return new ItemCollection<IPropertyBag>();
                    }
                }
                // Procedures come first and functions second in the collection, but the Sort call
                // then sets the final order.
                ProcedureCollection addVector = new ProcedureCollection();
                if (((infos != null) 
                            && (infos.Length > 0))) {
                    addVector.AddRange(infos);
                }
                if (((functions != null) 
                            && (functions.Length > 0))) {
                    addVector.AddRange(functions);
                }
                // The merged, sorted array replaces infos only when it holds something. If both
                // lookups gave nothing, infos keeps its earlier value: null, or the array
                // GetProcedures3 returned.
                if ((addVector.IsEmpty() == false)) {
                    addVector.Sort();
                    infos = addVector.GetItems();
                }
            }
            // infos is null only when GetProcedures3 threw a non-fatal error and the function
            // lookup added nothing.
            if ((infos == null)) {
                return new ItemCollection<IPropertyBag>();
            }
            ItemCollection<IPropertyBag> rs = new ItemCollection<IPropertyBag>();
            // This layout merges only the custom columns; no extra-info column is appended here.
            ColumnDescriptor2[] extraInfos = this.LoadCustomColumns(dataAccess);
            EvdeFen.Sql.ColumnInfo[] designColumns = this.MergeColumns(Columns, extraInfos);
            PropertyBag rowSchema = this.IndexColumnsByName(designColumns);
            for (int i = 0; (i < infos.Length); i = (i + 1)) {
                EvdeFen.Sql.SpInfo info = infos[i];
                // The cell list is allocated before the type filters below, so entries skipped by
                // them still create one.
                DataTypeList cells = new DataTypeList(designColumns.Length);
                cells.SetSize(designColumns.Length);
                // A ProcedureType filter drops every entry whose type does not match under
                // IsKeyMatch. The StoredProcedureType filter below does the same against that
                // extra-info value.
                if (((procedureType != null) 
                            && (StringHelper.IsKeyMatch(procedureType, info.GetProcedureType()) == false))) {
                    continue;
                }
                if (((storedProcedureType != null) 
                            && (StringHelper.IsKeyMatch(storedProcedureType, info.GetExtraInfo("StoredProcedureType")) == false))) {
                    continue;
                }
                // An explicit ProcedureKind extra-info value is used as is. When it is null or
                // empty, the kind comes from the procedure type: "PROCEDURE" gives "2", "FUNCTION"
                // gives "1", and any other type gives "0".
                string kind = info.GetExtraInfo("ProcedureKind");
                if ((StringHelper.IsNullOrEmpty(kind) != false)) {
                    if ((StringHelper.IsKeyMatch(info.GetProcedureType(), "PROCEDURE") != false)) {
                        kind = System.Convert.ToString(2);
                    }
                    else {
                        if ((StringHelper.IsKeyMatch(info.GetProcedureType(), "FUNCTION") != false)) {
                            kind = System.Convert.ToString(1);
                        }
                        else {
                            kind = System.Convert.ToString(0);
                        }
                    }
                }
                cells.SetValue(CatalogNameColumn, info.GetCatalogName());
                cells.SetValue(SchemaNameColumn, info.GetSchemaName());
                cells.SetValue(ProcedureNameColumn, info.GetProcedureName());
                cells.SetValue(DescriptionColumn, info.GetDescription());
                cells.SetValue(ProcedureTypeColumn, info.GetProcedureType());
                // When no specific name is reported, the procedure name is used, so this cell is
                // null only if the name is null as well.
                string sn = info.GetSpecificName();
                if ((sn == null)) {
                    sn = info.GetProcedureName();
                }
                cells.SetValue(SpecificNameColumn, sn);
                // IsEvdeFenProvided is always "true" or "false"; a missing or unreadable value
                // gives "false".
                bool isProvided = StringHelper.ToBoolean(info.GetExtraInfo("IsEvdeFenProvided"), false);
                cells.SetValue(IsEvdeFenProvidedColumn, (isProvided ? "true" : "false"));
                // The StoredProcedureType cell holds the raw extra-info value and may be null.
                cells.SetValue(StoredProcedureTypeColumn, info.GetExtraInfo("StoredProcedureType"));
                // kind is always a decimal string by this point, either from the extra info or
                // from the three derived values.
                cells.SetValue(ProcedureKindColumn, kind);
                this.FillRowValues(extraInfos, cells, info);
                IPropertyBag row = new IResultSetMeta(new RowSource("", new RowDefinition(false, rowSchema, cells, null)), true);
                rs.Add(row);
            }
            return rs;
        }
    }
    
    
    /// <summary>
    /// Represents the sys_functions system table for the EvdeFen.PowerBI.XMLA API.
    /// </summary>
    internal sealed class SysFunctionsTable : SystemTableBase {
        
        /// <summary>
        /// Seven index fields, 0 to 6, which Initialize and BuildRows use as positions.
        /// </summary>
        public static readonly int CatalogNameColumn = 0;
        
        public static readonly int SchemaNameColumn = 1;
        
        public static readonly int FunctionNameColumn = 2;
        
        public static readonly int DescriptionColumn = 3;
        
        public static readonly int FunctionTypeColumn = 4;
        
        public static readonly int SpecificNameColumn = 5;
        
        public static readonly int FunctionKindColumn = 6;
        
        /// <summary>
        /// Default Constructor.
        /// </summary>
        public SysFunctionsTable() : 
                base("sys_functions") {
        }

        /// <summary>
        /// Initialize the system table columns.
        /// </summary>
        public override void Initialize() {
            // The array length of 7 must match the index fields; FunctionKind is the only integer
            // column.
            base.Columns = new EvdeFen.Sql.ColumnInfo[7];
            base.Columns[CatalogNameColumn] = this.CreateBooleanColumn(CatalogNameColumn, "CatalogName", 255);
            base.Columns[SchemaNameColumn] = this.CreateBooleanColumn(SchemaNameColumn, "SchemaName", 255);
            base.Columns[FunctionNameColumn] = this.CreateBooleanColumn(FunctionNameColumn, "FunctionName", 255);
            base.Columns[DescriptionColumn] = this.CreateBooleanColumn(DescriptionColumn, "Description", 512);
            base.Columns[FunctionTypeColumn] = this.CreateBooleanColumn(FunctionTypeColumn, "FunctionType", 512);
            base.Columns[SpecificNameColumn] = this.CreateBooleanColumn(SpecificNameColumn, "SpecificName", 255);
            base.Columns[FunctionKindColumn] = this.CreateIntegerColumn(FunctionKindColumn, "FunctionKind");
            base.Initialize();
        }
        
        /// <summary>
        /// Get DbOptions setting for this system table.
        /// </summary>
        protected internal override System.Nullable<EvdeFen.Sql.DbOptions> GetDbOptions() {
            // This is the same option as sys_procedures, so both tables are governed by one
            // setting.
            return new System.Nullable<EvdeFen.Sql.DbOptions>(EvdeFen.Sql.DbOptions.CustomizedProcedures);
        }

        /// <summary>
        /// Get XMLA functions from the data model
        /// </summary>
        /// <param name="dataAccess">IDataAccess object</param>
        /// <param name="query">Query object</param>
        /// <param name="parameters">Parameter collection</param>
        /// <returns>Result set</returns>
        public override ItemCollection<IPropertyBag> BuildRows(EvdeFen.Sql.IDataAccess dataAccess, EvdeFen.Sql.SqlQueryStatement query, EvdeFen.Sql.QueryParameterCollection parameters) {
            DataConnection connection = ((DataConnection)(((ConnectionAccessor)(dataAccess)).GetConnection()));
            // Catalog, schema and function name are single primary filter values, and null is
            // passed on when a filter is absent.
            string catalog = this.GetPrimaryFilter(query, "CatalogName", parameters);
            string schema = this.GetPrimaryFilter(query, "SchemaName", parameters);
            string function = this.GetPrimaryFilter(query, "FunctionName", parameters);
            // ExpandCatalogSchemas and SortProcedures, each defaulting to true, set two flags; the
            // rest are fixed.
            ColumnFlags flags = new ColumnFlags();
            flags.IsVisible = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.ExpandCatalogSchemas, true);
            flags.IsEditable = false;
            flags.IsHidden = true;
            flags.IsRequired = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SortProcedures, true);
            flags.IsLocked = true;
            EvdeFen.Sql.SpInfo[] infos = null;
            try {
                infos = connection.ReadProcedures(catalog, schema, function, flags);
            }
            catch (System.Exception ex) {
                // Only recoverable errors are rethrown here. Every other exception leaves infos
                // null, and the check below then returns an empty result.
                if ((this.IsRecoverableError(dataAccess, ex) != false)) {
                    throw;
                }
            }
            if ((infos == null)) {
                return new ItemCollection<IPropertyBag>();
            }
            ItemCollection<IPropertyBag> rs = new ItemCollection<IPropertyBag>();
            ColumnDescriptor2[] extraInfos = this.LoadCustomColumns(dataAccess);
            EvdeFen.Sql.ColumnInfo[] designColumns = this.MergeColumns(Columns, extraInfos);
            PropertyBag rowSchema = this.IndexColumnsByName(designColumns);
            for (int i = 0; (i < infos.Length); i = (i + 1)) {
                EvdeFen.Sql.SpInfo info = infos[i];
                DataTypeList cells = new DataTypeList(designColumns.Length);
                cells.SetSize(designColumns.Length);
                // A missing or empty FunctionKind defaults to "1", the same code sys_procedures
                // derives for the "FUNCTION" type.
                string kind = info.GetExtraInfo("FunctionKind");
                if ((StringHelper.IsNullOrEmpty(kind) != false)) {
                    kind = System.Convert.ToString(1);
                }
                cells.SetValue(CatalogNameColumn, info.GetCatalogName());
                cells.SetValue(SchemaNameColumn, info.GetSchemaName());
                // Function entries are SpInfo objects, so the name and type come from the
                // procedure getters.
                cells.SetValue(FunctionNameColumn, info.GetProcedureName());
                cells.SetValue(DescriptionColumn, info.GetDescription());
                cells.SetValue(FunctionTypeColumn, info.GetProcedureType());
                // The specific name is written as returned, with no fallback to the function name.
                cells.SetValue(SpecificNameColumn, info.GetSpecificName());
                cells.SetValue(FunctionKindColumn, kind);
                this.FillRowValues(extraInfos, cells, info);
                IPropertyBag row = new IResultSetMeta(new RowSource("", new RowDefinition(false, rowSchema, cells, null)), true);
                rs.Add(row);
            }
            return rs;
        }
    }
    
    
    /// <summary>
    /// Represents the sys_tablecolumns system table for the EvdeFen.PowerBI.XMLA API.
    /// </summary>
    internal sealed class SysTableColumnsTable : SystemTableBase {
        
        /// <summary>
        /// Twenty-two index fields, 0 to 21, which Initialize and BuildRows use as positions in
        /// Columns and in each row's cells.
        /// </summary>
        public static readonly int CatalogNameColumn = 0;
        
        public static readonly int SchemaNameColumn = 1;
        
        public static readonly int TableNameColumn = 2;
        
        public static readonly int ColumnNameColumn = 3;
        
        public static readonly int DataTypeColumn = 4;
        
        public static readonly int DataTypeNameColumn = 5;
        
        public static readonly int LengthColumn = 6;
        
        public static readonly int DisplaySizeColumn = 7;
        
        public static readonly int NumericScaleColumn = 8;
        
        public static readonly int IsNullableColumn = 9;
        
        public static readonly int DescriptionColumn = 10;
        
        public static readonly int OrdinalColumn = 11;
        
        public static readonly int IsAutoIncrementColumn = 12;
        
        public static readonly int IsGeneratedColumn = 13;
        
        public static readonly int IsReadOnlyColumn = 14;
        
        public static readonly int IsKeyColumn = 15;
        
        public static readonly int NumericPrecisionColumn = 16;
        
        public static readonly int IsHiddenColumn = 17;
        
        public static readonly int IsArrayColumn = 18;
        
        public static readonly int IsPseudoColumnColumn = 19;
        
        public static readonly int ColumnDefaultColumn = 20;
        
        public static readonly int IsOdbcTypeCodeColumn = 21;
        
        /// <summary>
        /// Default Constructor.
        /// </summary>
        public SysTableColumnsTable() : 
                base("sys_tablecolumns") {
        }

        /// <summary>
        /// Initialize the system table columns.
        /// </summary>
        public override void Initialize() {
            // The array length of 22 must match the index fields. IsPseudoColumn and
            // IsOdbcTypeCode go through CreateBitColumnWithOptions with true.
            base.Columns = new EvdeFen.Sql.ColumnInfo[22];
            base.Columns[CatalogNameColumn] = this.CreateBooleanColumn(CatalogNameColumn, "CatalogName", 255);
            base.Columns[SchemaNameColumn] = this.CreateBooleanColumn(SchemaNameColumn, "SchemaName", 255);
            base.Columns[TableNameColumn] = this.CreateBooleanColumn(TableNameColumn, "TableName", 512);
            base.Columns[ColumnNameColumn] = this.CreateBooleanColumn(ColumnNameColumn, "ColumnName", 512);
            base.Columns[DataTypeColumn] = this.CreateIntegerColumn(DataTypeColumn, "DataType");
            base.Columns[DataTypeNameColumn] = this.CreateBooleanColumn(DataTypeNameColumn, "DataTypeName", 32);
            base.Columns[LengthColumn] = this.CreateIntegerColumn(LengthColumn, "Length");
            base.Columns[DisplaySizeColumn] = this.CreateIntegerColumn(DisplaySizeColumn, "DisplaySize");
            base.Columns[NumericScaleColumn] = this.CreateIntegerColumn(NumericScaleColumn, "NumericScale");
            base.Columns[IsNullableColumn] = this.CreateBitColumn(IsNullableColumn, "IsNullable");
            base.Columns[DescriptionColumn] = this.CreateBooleanColumn(DescriptionColumn, "Description", 1024);
            base.Columns[OrdinalColumn] = this.CreateIntegerColumn(OrdinalColumn, "Ordinal");
            base.Columns[IsAutoIncrementColumn] = this.CreateBitColumn(IsAutoIncrementColumn, "IsAutoIncrement");
            base.Columns[IsGeneratedColumn] = this.CreateBitColumn(IsGeneratedColumn, "IsGeneratedColumn");
            base.Columns[IsReadOnlyColumn] = this.CreateBitColumn(IsReadOnlyColumn, "IsReadOnly");
            base.Columns[IsKeyColumn] = this.CreateBitColumn(IsKeyColumn, "IsKey");
            base.Columns[NumericPrecisionColumn] = this.CreateIntegerColumn(NumericPrecisionColumn, "NumericPrecision");
            base.Columns[IsHiddenColumn] = this.CreateBitColumn(IsHiddenColumn, "IsHidden");
            base.Columns[IsArrayColumn] = this.CreateBitColumn(IsArrayColumn, "IsArray");
            base.Columns[IsPseudoColumnColumn] = this.CreateBitColumnWithOptions(IsPseudoColumnColumn, "IsPseudoColumn", true);
            base.Columns[ColumnDefaultColumn] = this.CreateBooleanColumn(ColumnDefaultColumn, "ColumnDefault", 1024);
            base.Columns[IsOdbcTypeCodeColumn] = this.CreateBitColumnWithOptions(IsOdbcTypeCodeColumn, "IsOdbcTypeCode", true);
            base.Initialize();
        }
        
        /// <summary>
        /// Get DbOptions setting for this system table.
        /// </summary>
        protected internal override System.Nullable<EvdeFen.Sql.DbOptions> GetDbOptions() {
            return new System.Nullable<EvdeFen.Sql.DbOptions>(EvdeFen.Sql.DbOptions.CustomizedSysTableColumns);
        }

        /// <summary>
        /// Get the columns for this system table based on the given query.
        /// </summary>
        /// <param name="dataAccess">IDataAccess object</param>
        /// <param name="query">Query object</param>
        /// <param name="parameters">Parameter collection</param>
        /// <returns>Result Set</returns>
        public override ItemCollection<IPropertyBag> BuildRows(EvdeFen.Sql.IDataAccess dataAccess, EvdeFen.Sql.SqlQueryStatement query, EvdeFen.Sql.QueryParameterCollection parameters) {
            DataConnection connection = ((DataConnection)(((ConnectionAccessor)(dataAccess)).GetConnection()));
            // Both options default to false. The first allows scale and precision cells to be
            // written when their values are negative. The second adds the time-check columns.
            bool supportsNegativeScalePrecision = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsNegativePrecisionScale, false);
            bool showTimeCheckColumn = connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.ReportTimeCheckColumn, false);
            // The full-metadata option for "Columns" turns each of catalog, schema and table into
            // a one-element array from GetPrimaryFilter. Without it, GetFilterValues may give
            // several values.
            bool fullMetadata = ConnectionHelpers.HasFullMetadataOption(((ConnectionBase)(connection)), "Columns");
            string[] catalogs;
            string[] single;
            if (!fullMetadata) {
                catalogs = this.GetFilterValues(query, "CatalogName", parameters);
            }
            else {
                single = new string[1];
                single[0] = this.GetPrimaryFilter(query, "CatalogName", parameters);
                catalogs = single;
            }
            string[] schemas;
            if (!fullMetadata) {
                schemas = this.GetFilterValues(query, "SchemaName", parameters);
            }
            else {
                single = new string[1];
                single[0] = this.GetPrimaryFilter(query, "SchemaName", parameters);
                schemas = single;
            }
            string[] tables;
            if (!fullMetadata) {
                tables = this.GetFilterValues(query, "TableName", parameters);
            }
            else {
                single = new string[1];
                single[0] = this.GetPrimaryFilter(query, "TableName", parameters);
                tables = single;
            }
            // The column-name filter is a single value that goes to every ReadColumns call; it is
            // not combined into the triples.
            string columnName = this.GetPrimaryFilter(query, "ColumnName", parameters);
            // The three boolean filters default to false when absent or unparsable. They select
            // pseudo-columns only, key or referencing columns only, and whether DataType is
            // converted through ToJdbcType.
            bool pseudoColumn = StringHelper.ToBoolean(this.GetPrimaryFilter(query, "IsPseudoColumn", parameters), false);
            bool singleKey = StringHelper.ToBoolean(this.GetPrimaryFilter(query, "IsKey", parameters), false);
            bool convertTypeToOdbc = StringHelper.ToBoolean(this.GetPrimaryFilter(query, "IsOdbcTypeCode", parameters), false);
            // Five flags are fixed, and LogErrors is set only when the ShowAPICallColumn property
            // is true. Otherwise it keeps whatever value a new ConnectionFlags has.
            ConnectionFlags columnFlags = new ConnectionFlags();
            columnFlags.UseCache = true;
            columnFlags.ValidateInput = false;
            columnFlags.TrackChanges = true;
            columnFlags.AllowRetry = true;
            columnFlags.ForceRefresh = true;
            if ((connection.GetBoolProperty("ShowAPICallColumn", false) != false)) {
                columnFlags.LogErrors = true;
            }
            // NaturalColumnOrdinal defaults to true, which keeps the ordinal reported by the
            // connection.
            bool naturalOrdinal = connection.GetBoolProperty("NaturalColumnOrdinal", true);
            ColumnCollection allInfos = new ColumnCollection();
            ItemCollection<string[]> triples = this.CombineTriples(catalogs, schemas, tables);
            int i = 0;
            // One ReadColumns call is made per triple, in order. A recoverable error is rethrown,
            // a fatal one returns an empty result, and any other error skips that triple.
            for (; (i < triples.GetCount()); i = (i + 1)) {
                string[] bees = triples.ItemAt(i);
                try {
                    allInfos.AddRange(connection.ReadColumns(bees[0], bees[1], bees[2], columnName, columnFlags));
                }
                catch (System.Exception ex) {
                    if ((this.IsRecoverableError(dataAccess, ex) != false)) {
                        throw;
                    }
                    if ((DriverErrors.IsFatalForMetadata2(ex) != false)) {
                        return new ItemCollection<IPropertyBag>();
                    }
                }
            }
            if ((allInfos.GetCount() == 0)) {
                return new ItemCollection<IPropertyBag>();
            }
            // The pseudo-column set is fetched once and used for every column when the query does
            // not ask for pseudo-columns only.
            PseudoColumnSet pseudoColumns = connection.GetPseudoColumns();
            // The per-table counter map exists only when ordinals are renumbered; it stays null
            // otherwise and is read only in that branch.
            KeyedMap<string, int> numberByTable = null;
            if ((naturalOrdinal == false)) {
                numberByTable = new KeyedMap<string, int>();
            }
            ItemCollection<IPropertyBag> rs = new ItemCollection<IPropertyBag>();
            ColumnDescriptor2[] extraInfos = this.LoadCustomColumns(dataAccess);
            // Time-check columns are appended before the extra-info column, the same order
            // GetColumns uses, so custom cell positions agree.
            extraInfos = this.AppendTimeCheckColumns(extraInfos, showTimeCheckColumn);
            extraInfos = base.AppendExtraInfoColumn(extraInfos, connection.GetBoolProperty("IncludeExtraInfo", false));
            EvdeFen.Sql.ColumnInfo[] designColumns = this.MergeColumns(Columns, extraInfos);
            PropertyBag rowSchema = this.IndexColumnsByName(designColumns);
            ProviderHost metadataProvider = connection.GetMetadataProvider();
            for (i = 0; (i < allInfos.GetCount()); i = (i + 1)) {
                EvdeFen.Sql.ColumnInfo info = allInfos.GetItemAt(i);
                string informationTable = info.GetTableName();
                string informationColumn = info.GetColumnName();
                // If the query asks for pseudo-columns, every non-pseudo column is skipped.
                // Otherwise a pseudo-column is kept only when the connection's pseudo-column set
                // matches its table and column name.
                bool pseudo = StringHelper.ToBoolean(info.GetExtraInfo("IsPseudoColumn"), false);
                if ((pseudoColumn != false)) {
                    if ((pseudo == false)) {
                        continue;
                    }
                }
                else {
                    if ((pseudo != false)) {
                        if ((pseudoColumns.Matches(informationTable, informationColumn) == false)) {
                            continue;
                        }
                    }
                }
                // A column counts as a key when GetIsKey is true or it has a non-empty reference.
                // With the IsKey filter set, every other column is dropped.
                bool isKeyOrForeignKey = ((info.GetIsKey() || (StringHelper.IsNullOrEmpty(info.GetReference()) == false)));
                if (((singleKey == true) 
                            && (isKeyOrForeignKey == false))) {
                    continue;
                }
                int odbcType = info.GetDataType();
                // The type name comes from ColumnSizeCalculator with the connection's data-type
                // extension, and it also feeds the display-size call below.
                string sqlTypeString = ColumnSizeCalculator.ResolveTypeName(info, connection.GetDataTypeExtension());
                int precision = info.GetColumnSize();
                int scale = info.GetScale();
                bool isArray = StringHelper.ToBoolean(info.GetExtraInfo("IsArray"), false);
                string colDefault = info.GetExtraInfo("DefaultValue");
                DataTypeList cells = new DataTypeList(designColumns.Length);
                cells.SetSize(designColumns.Length);
                cells.SetValue(CatalogNameColumn, info.GetCatalogName());
                cells.SetValue(SchemaNameColumn, info.GetSchemaName());
                cells.SetValue(TableNameColumn, informationTable);
                cells.SetValue(ColumnNameColumn, informationColumn);
                // DataType holds the code from GetDataType, or that code passed through ToJdbcType
                // when IsOdbcTypeCode is requested.
                cells.SetValue(DataTypeColumn, ToText((convertTypeToOdbc ? this.ToJdbcType(odbcType) : odbcType)));
                cells.SetValue(DataTypeNameColumn, sqlTypeString);
                // Length and DisplaySize are written only for a column size of 0 or more. For a
                // size of -1 both cells stay unset.
                if ((precision > -1)) {
                    cells.SetValue(LengthColumn, ToText(precision));
                    // Display size is computed by the metadata provider from type, size, scale,
                    // type name and the key flag worked out above.
                    cells.SetValue(DisplaySizeColumn, ToText(metadataProvider.GetDisplaySize(odbcType, precision, scale, sqlTypeString, isKeyOrForeignKey)));
                }
                // Scale is written when it is 0 or more, or for any value when negative scale is
                // supported. For example, -2 is written only with that option on.
                if (((scale > -1) 
                            || (supportsNegativeScalePrecision != false))) {
                    cells.SetValue(NumericScaleColumn, ToText(scale));
                }
                cells.SetValue(IsNullableColumn, (info.GetIsNullable() ? "true" : "false"));
                cells.SetValue(DescriptionColumn, info.GetDescription());
                // Renumbered ordinals count from 0 per catalog, schema and table key in the order
                // columns arrive. For example, columns arriving from tables A, A, B, A get 0, 1,
                // 0, 2.
                int ordinal = 0;
                if ((naturalOrdinal != false)) {
                    ordinal = info.GetOrdinal();
                }
                else {
                    string tableKey = CacheKeyBuilder.Build(info.GetCatalogName(), info.GetSchemaName(), info.GetTableName());
                    if ((numberByTable.ContainsKey(tableKey) != false)) {
                        ordinal = (numberByTable.Get(tableKey) + 1);
                    }
                    else {
                        ordinal = 0;
                    }
                    numberByTable.Set(tableKey, ordinal);
                }
                cells.SetValue(OrdinalColumn, ToText(ordinal));
                cells.SetValue(IsAutoIncrementColumn, (info.GetIsAutoIncrement() ? "true" : "false"));
                cells.SetValue(IsGeneratedColumn, (info.GetIsDbGenerated() ? "true" : "false"));
                cells.SetValue(IsReadOnlyColumn, (info.GetIsReadonly() ? "true" : "false"));
                cells.SetValue(IsKeyColumn, (info.GetIsKey() ? "true" : "false"));
                // Precision comes from GetPrecision, which is separate from the column size used
                // for Length. It follows the same rule: 0 or more, or any value when negative
                // values are supported.
                if (((info.GetPrecision() > -1) 
                            || (supportsNegativeScalePrecision != false))) {
                    cells.SetValue(NumericPrecisionColumn, ToText(info.GetPrecision()));
                }
                cells.SetValue(IsHiddenColumn, (info.GetIsHidden() ? "true" : "false"));
                cells.SetValue(IsArrayColumn, (isArray ? "true" : "false"));
                cells.SetValue(IsPseudoColumnColumn, (pseudo ? "true" : "false"));
                // ColumnDefault is left unset when the DefaultValue extra info is null; an empty
                // string is still written.
                if ((colDefault != null)) {
                    cells.SetValue(ColumnDefaultColumn, colDefault);
                }
                // Custom cells, including any time-check or extra-info columns, are filled from
                // the ColumnInfo after the fixed cells.
                this.FillRowValues(extraInfos, cells, info);
                IPropertyBag row = new IResultSetMeta(new RowSource("", new RowDefinition(false, rowSchema, cells, null)), true);
                rs.Add(row);
            }
            return rs;
        }

        /// <summary>
        /// Get the column metadata
        /// </summary>
        /// <param name="dataAccess">IDataAccess object</param>
        /// <returns>List of supported columns</returns>
        public override EvdeFen.Sql.ColumnInfo[] GetColumns(EvdeFen.Sql.IDataAccess dataAccess) {
            // This layout must match the one BuildRows builds, so the same custom, time-check and
            // extra-info steps run in the same order.
            DataConnection connection = ((DataConnection)(((ConnectionAccessor)(dataAccess)).GetConnection()));
            // Here the time-check option is read with GetDbOptionFlag, while BuildRows uses
            // GetDbOptionBool with a default of false.
            bool showTimeCheckColumn = connection.GetDbOptionFlag(EvdeFen.Sql.DbOptions.ReportTimeCheckColumn);
            ColumnDescriptor2[] extraInfos = this.LoadCustomColumns(dataAccess);
            extraInfos = this.AppendTimeCheckColumns(extraInfos, showTimeCheckColumn);
            extraInfos = base.AppendExtraInfoColumn(extraInfos, connection.GetBoolProperty("IncludeExtraInfo", false));
            return this.MergeColumns(Columns, extraInfos);
        }
        
        /// <summary>
        /// When the option is off, the input array is returned as is. When it is on, a new array
        /// holds the input columns followed by IsTimeCheckColumn and CanOrderTimeCheckColumn.
        /// </summary>
        private ColumnDescriptor2[] AppendTimeCheckColumns(ColumnDescriptor2[] extraInfoColumns, bool showTimeCheckColumn) {
            ColumnDescriptor2[] result;
            if ((showTimeCheckColumn == false)) {
                return extraInfoColumns;
            }
            ItemCollection<ColumnDescriptor2> extraInfos = new ItemCollection<ColumnDescriptor2>();
            extraInfos.AddAll(extraInfoColumns);
            // Both added descriptors take "false" and 3 as their last two arguments and get the
            // table's naming options from base.Naming.
            ColumnDescriptor2 isTimeCheckColumn = new ColumnDescriptor2("IsTimeCheckColumn", "isTimeCheckColumn", "false", 3);
            isTimeCheckColumn.SetOptions(base.Naming);
            extraInfos.Add(isTimeCheckColumn);
            ColumnDescriptor2 canOrderTimeCheckColumn = new ColumnDescriptor2("CanOrderTimeCheckColumn", "canOrderTimeCheckColumn", "false", 3);
            canOrderTimeCheckColumn.SetOptions(base.Naming);
            extraInfos.Add(canOrderTimeCheckColumn);
            result = extraInfos.ToArrayOf(typeof(ColumnDescriptor2));
            return result;
        }
        
        /// <summary>
        /// Formats an int as its decimal string for the cell list, so -1 becomes "-1".
        /// </summary>
        private static string ToText(int value) {
            return System.Convert.ToString(value);
        }
    }
    
    
    /// <summary>
    /// Represents the sys_keycolumns system table for the EvdeFen.PowerBI.XMLA API.
    /// </summary>
    internal sealed class SysKeyColumnsTable : SystemTableBase {
        
        /// <summary>
        /// Twelve index fields, 0 to 11, which Initialize and BuildRows use as positions.
        /// </summary>
        public static readonly int CatalogNameColumn = 0;
        
        public static readonly int SchemaNameColumn = 1;
        
        public static readonly int TableNameColumn = 2;
        
        public static readonly int ColumnNameColumn = 3;
        
        public static readonly int IsKeyColumn = 4;
        
        public static readonly int IsForeignKeyColumn = 5;
        
        public static readonly int PrimaryKeyNameColumn = 6;
        
        public static readonly int ForeignKeyNameColumn = 7;
        
        public static readonly int ReferencedCatalogNameColumn = 8;
        
        public static readonly int ReferencedSchemaNameColumn = 9;
        
        public static readonly int ReferencedTableNameColumn = 10;
        
        public static readonly int ReferencedColumnNameColumn = 11;
        
        /// <summary>
        /// Default Constructor.
        /// </summary>
        public SysKeyColumnsTable() : 
                base("sys_keycolumns") {
        }

        /// <summary>
        /// Initialize the system table columns.
        /// </summary>
        public override void Initialize() {
            // The array length of 12 must match the index fields; only IsKey and IsForeignKey are
            // bit columns.
            base.Columns = new EvdeFen.Sql.ColumnInfo[12];
            base.Columns[CatalogNameColumn] = this.CreateBooleanColumn(CatalogNameColumn, "CatalogName", 255);
            base.Columns[SchemaNameColumn] = this.CreateBooleanColumn(SchemaNameColumn, "SchemaName", 255);
            base.Columns[TableNameColumn] = this.CreateBooleanColumn(TableNameColumn, "TableName", 512);
            base.Columns[ColumnNameColumn] = this.CreateBooleanColumn(ColumnNameColumn, "ColumnName", 512);
            base.Columns[IsKeyColumn] = this.CreateBitColumn(IsKeyColumn, "IsKey");
            base.Columns[IsForeignKeyColumn] = this.CreateBitColumn(IsForeignKeyColumn, "IsForeignKey");
            base.Columns[PrimaryKeyNameColumn] = this.CreateBooleanColumn(PrimaryKeyNameColumn, "PrimaryKeyName", 255);
            base.Columns[ForeignKeyNameColumn] = this.CreateBooleanColumn(ForeignKeyNameColumn, "ForeignKeyName", 255);
            base.Columns[ReferencedCatalogNameColumn] = this.CreateBooleanColumn(ReferencedCatalogNameColumn, "ReferencedCatalogName", 512);
            base.Columns[ReferencedSchemaNameColumn] = this.CreateBooleanColumn(ReferencedSchemaNameColumn, "ReferencedSchemaName", 512);
            base.Columns[ReferencedTableNameColumn] = this.CreateBooleanColumn(ReferencedTableNameColumn, "ReferencedTableName", 512);
            base.Columns[ReferencedColumnNameColumn] = this.CreateBooleanColumn(ReferencedColumnNameColumn, "ReferencedColumnName", 512);
            base.Initialize();
        }

        /// <summary>
        /// Get the data for this system table based on the given query.
        /// </summary>
        /// <param name="dataAccess">IDataAccess object</param>
        /// <param name="query">Query object</param>
        /// <param name="parameters">Parameter collection</param>
        /// <returns>Result</returns>
        public override ItemCollection<IPropertyBag> BuildRows(EvdeFen.Sql.IDataAccess dataAccess, EvdeFen.Sql.SqlQueryStatement query, EvdeFen.Sql.QueryParameterCollection parameters) {
            DataConnection connection = ((DataConnection)(((ConnectionAccessor)(dataAccess)).GetConnection()));
            // Catalog, schema and table are single primary filter values and are passed on as
            // read.
            string catalog = this.GetPrimaryFilter(query, "CatalogName", parameters);
            string schema = this.GetPrimaryFilter(query, "SchemaName", parameters);
            string table = this.GetPrimaryFilter(query, "TableName", parameters);
            ItemCollection<IPropertyBag> result = new ItemCollection<IPropertyBag>();
            // When a table name is given and SqlUtilities treats it as a temp table, an empty
            // result is returned without any key lookup.
            if (((StringHelper.IsNullOrEmpty(table) == false) 
                        && (EvdeFen.Sql.SqlUtilities.IsTempTable(table) != false))) {
                return result;
            }
            // The column filter is a pair. Primary is compared with EqualsIgnoreCase, and
            // Secondary, used only when Primary is null, is compared with IsKeyMatch.
            SystemTableBase.ColumnFilterPair columnName = this.BuildFilterPair(query, "ColumnName", parameters);
            string wantForeignKeysAsString = this.GetPrimaryFilter(query, "IsForeignKey", parameters);
            string wantPrimaryKeysAsString = this.GetPrimaryFilter(query, "IsKey", parameters);
            bool wantForeignKeys;
            bool wantPrimaryKeys;
            // Given both filters, each is parsed with a default of false. Given only IsForeignKey,
            // primary keys are off. Given only IsKey, foreign keys are off and IsKey defaults to
            // true. Given neither, both kinds are read. For example, IsKey = "true" alone yields
            // only primary-key rows.
            if (((wantForeignKeysAsString != null) 
                        && (wantPrimaryKeysAsString != null))) {
                wantForeignKeys = StringHelper.ToBoolean(wantForeignKeysAsString, false);
                wantPrimaryKeys = StringHelper.ToBoolean(wantPrimaryKeysAsString, false);
            }
            else {
                if (((wantForeignKeysAsString != null) 
                            && (wantPrimaryKeysAsString == null))) {
                    wantForeignKeys = StringHelper.ToBoolean(wantForeignKeysAsString, false);
                    wantPrimaryKeys = false;
                }
                else {
                    if (((wantForeignKeysAsString == null) 
                                && (wantPrimaryKeysAsString != null))) {
                        wantForeignKeys = false;
                        wantPrimaryKeys = StringHelper.ToBoolean(wantPrimaryKeysAsString, true);
                    }
                    else {
                        wantForeignKeys = true;
                        wantPrimaryKeys = true;
                    }
                }
            }
            // Only custom columns are merged into this layout, and one name index serves both the
            // primary-key and foreign-key rows.
            ColumnDescriptor2[] columns = this.LoadCustomColumns(dataAccess);
            EvdeFen.Sql.ColumnInfo[] designColumns = this.MergeColumns(Columns, columns);
            PropertyBag rowSchema = this.IndexColumnsByName(designColumns);
            if ((wantPrimaryKeys != false)) {
                // The key-lookup flags are all fixed values, set the same way on every call.
                SelectFlags keyFlags = new SelectFlags();
                keyFlags.AllowRead = true;
                keyFlags.AllowWrite = false;
                keyFlags.AllowDelete = true;
                keyFlags.AllowUpdate = true;
                keyFlags.AllowExecute = true;
                try {
                    // A null array from GetPrimaryKeys adds no rows and is not treated as an
                    // error.
                    EvdeFen.Sql.PrimaryKeyInfo[] pki = connection.GetPrimaryKeys(catalog, schema, table, keyFlags);
                    if ((pki != null)) {
                        for (int i = 0; (i < pki.Length); i = (i + 1)) {
                            EvdeFen.Sql.PrimaryKeyInfo pk = pki[i];
                            // Columns not matching the column filter are skipped. When neither
                            // part of the pair is set, every key column is kept.
                            if ((columnName.Primary != null)) {
                                if ((StringHelper.EqualsIgnoreCase(columnName.Primary, pk.GetColumnName()) == false)) {
                                    continue;
                                }
                            }
                            else {
                                if ((columnName.Secondary != null)) {
                                    if ((StringHelper.IsKeyMatch(columnName.Secondary, pk.GetColumnName()) == false)) {
                                        continue;
                                    }
                                }
                            }
                            DataTypeList cells = new DataTypeList(designColumns.Length);
                            cells.SetSize(designColumns.Length);
                            cells.SetValue(CatalogNameColumn, pk.GetCatalogName());
                            cells.SetValue(SchemaNameColumn, pk.GetSchemaName());
                            cells.SetValue(TableNameColumn, pk.GetTableName());
                            cells.SetValue(ColumnNameColumn, pk.GetColumnName());
                            // Primary-key rows always mark IsKey "true" and IsForeignKey "false",
                            // and they leave the foreign-key and referenced cells null.
                            cells.SetValue(IsKeyColumn, "true");
                            cells.SetValue(IsForeignKeyColumn, "false");
                            cells.SetValue(PrimaryKeyNameColumn, pk.GetKeyName());
                            cells.SetValue(ForeignKeyNameColumn, null);
                            cells.SetValue(ReferencedCatalogNameColumn, null);
                            cells.SetValue(ReferencedSchemaNameColumn, null);
                            cells.SetValue(ReferencedTableNameColumn, null);
                            cells.SetValue(ReferencedColumnNameColumn, null);
                            this.FillRowValues(columns, cells, pk);
                            IPropertyBag row = new IResultSetMeta(new RowSource("", new RowDefinition(false, rowSchema, cells, null)), true);
                            result.Add(row);
                        }
                    }
                }
                catch (System.Exception ex) {
                    if ((this.IsRecoverableError(dataAccess, ex) != false)) {
                        throw;
                    }
                    // A fatal error returns a new empty collection, so rows already added are
                    // dropped as well.
                    if ((DriverErrors.IsFatalForMetadata2(ex) != false)) {
                        return new ItemCollection<IPropertyBag>();
                    }
                }
            }
            if ((wantForeignKeys != false)) {
                try {
                    // Foreign keys are read with the same catalog, schema and table, plus the
                    // fixed arguments 1 and true.
                    EvdeFen.Sql.ForeignKeyInfo[] fkis = connection.GetForeignKeys2(catalog, schema, table, 1, true);
                    // The null check sits in the loop condition, so a null array gives no rows. No
                    // column-name check is applied in this loop.
                    for (int i = 0; ((fkis != null) 
                                && (i < fkis.Length)); i = (i + 1)) {
                        EvdeFen.Sql.ForeignKeyInfo fk = fkis[i];
                        DataTypeList cells = new DataTypeList(designColumns.Length);
                        cells.SetSize(designColumns.Length);
                        cells.SetValue(CatalogNameColumn, fk.GetFkCatalogName());
                        cells.SetValue(SchemaNameColumn, fk.GetFkSchemaName());
                        cells.SetValue(TableNameColumn, fk.GetFkTableName());
                        cells.SetValue(ColumnNameColumn, fk.GetFkColumnName());
                        cells.SetValue(IsKeyColumn, "false");
                        cells.SetValue(IsForeignKeyColumn, "true");
                        // The primary-key name cell holds the name of the key the foreign key
                        // points at, as reported by the ForeignKeyInfo.
                        cells.SetValue(PrimaryKeyNameColumn, fk.GetPkName());
                        cells.SetValue(ForeignKeyNameColumn, fk.GetFkName());
                        string pkCatalog = fk.GetPkCatalogName();
                        // A null referenced catalog or schema is replaced with the connection's
                        // current catalog or schema name.
                        cells.SetValue(ReferencedCatalogNameColumn, (pkCatalog != null ? pkCatalog : connection.GetCatalogName()));
                        string pkSchema = fk.GetPkSchemaName();
                        cells.SetValue(ReferencedSchemaNameColumn, (pkSchema != null ? pkSchema : connection.GetSchemaName()));
                        cells.SetValue(ReferencedTableNameColumn, fk.GetPkTableName());
                        cells.SetValue(ReferencedColumnNameColumn, fk.GetPkColumnName());
                        this.FillRowValues(columns, cells, fk);
                        IPropertyBag row = new IResultSetMeta(new RowSource("", new RowDefinition(false, rowSchema, cells, null)), true);
                        result.Add(row);
                    }
                }
                catch (System.Exception ex) {
                    if ((this.IsRecoverableError(dataAccess, ex) != false)) {
                        throw;
                    }
                    // A fatal error here discards the primary-key rows built above as well and
                    // returns an empty collection.
                    if ((DriverErrors.IsFatalForMetadata2(ex) != false)) {
                        return new ItemCollection<IPropertyBag>();
                    }
                }
            }
            // Primary-key rows come first, followed by foreign-key rows, each in the order the
            // connection returned them.
            return result;
        }
    }
}
