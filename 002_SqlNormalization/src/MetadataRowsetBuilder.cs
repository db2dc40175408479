/*
 * Builds column metadata for one cube table from $system.mdschema_* queries: measures, hierarchy
 * captions and levels, plus one or more reference columns. ProcessCatalogs walks the matching
 * catalogs and calls LoadCatalogMetadata, which resolves the cube and the requested table, then
 * runs the measure, hierarchy and level queries through RunQuery with this object as row handler.
 * Each Load method sets the measureMode and hierarchyMode flags before its query, and those flags
 * steer OnRow to WriteMeasureRow, CacheHierarchy or WriteLevelRow. Hierarchies must load before
 * levels, because level rows copy the hierarchy name and display folder from the cache that
 * CacheHierarchy fills.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
    class MetadataRowsetBuilder : SchemaOperationBase, CommandBase, IRowHandler {
        #region System methods

        public string GetCommandName() {
            return "";
        }

        public void Execute(IDocumentStore clquery) {
            Initialize(clquery);

            XmlaConnectionConfigurator.ApplyConnectionProperties(clquery, this.Properties, this.Connection);

            ProcessCatalogs(clquery);
        }

        #endregion

        #region Custom methods

        public void ProcessCatalogs(IDocumentStore clquery) {
            try {
                string catalogName = GetCatalogName4(clquery);
                this.catalogs = CatalogCache.GetOrLoad(clquery, this.Properties, true);


                // Both settings are read once per ProcessCatalogs call and apply to every catalog.
                this.expressionInDescription = this.Connection.Dj("ExpressionInDescription", false);
                this.showHidden = this.Connection.Dj("ShowHiddenEntities", false);

                // An empty catalog name means all catalogs are processed.
                bool filterCatalogName = !StringHelper.IsNullOrEmpty(catalogName);
                string[] catalogNames = this.catalogs.GetCatalogNames();
                for (int i = 0; i < catalogNames.Length; i++) {
                    SchemaOperationBase.CopySessionId(this.Properties, this.Connection);
                    string catalogNameTemp = this.catalogs.GetName(catalogNames[i]);
                    if (filterCatalogName && !StringHelper.IsKeyMatch(catalogName, catalogNameTemp)) {
                        continue;
                    }
                    this.currentCatalog = catalogNameTemp;

                    XmlaEndpointHelper.AddServerProperties(catalogs, currentCatalog, Properties);

                    this.LoadCatalogMetadata(clquery);
                }
            } catch (CodedException ex) {
                if (DriverErrors.HasRetryBehavior(ex)) { ClearSession(); }
                // Retryable errors clear the session first; every CodedException becomes a refined
                // METADATA error with SQL_QUERY_NOT_SUPPORTED, marked non-fatal for metadata.
                // Other exception types pass through this handler.
                throw DriverErrors.Refine(ex, new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.METADATA, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, StringHelper.GetMessage(ex))).SetFatalForMetadata(false);
            }
        }

        #region Metadata phase

        /// <summary>
        /// Runs once per matching catalog: it resolves the cube and the requested table, runs the
        /// metadata queries in the order they depend on, and ends with the reference column
        /// entries.
        /// </summary>
        private void LoadCatalogMetadata(IDocumentStore clquery) {
            // An explicit Schema takes precedence over the "schemaname" value; an empty result can
            // still be filled from the matched view below.
            if(!StringHelper.IsNullOrEmpty(this.Schema)) {
                this.schemaName = this.Schema;
            }
            else {
                this.schemaName = clquery.jk("schemaname");
            }

            // Fetch the unique name of the dimension table to be read.
            string dimensionTableUniqueName = null;

            includeJoins = this.Connection.Dj("IncludeJoinColumns", includeJoins);

            // Fetch the dimension.
            if (!StringHelper.IsNullOrEmpty(clquery.jk("tablename"))) {
                try {
                    EvdeFen.Sql.TableInfo[] tableEntries = this.Connection.GetViews(this.currentCatalog, this.schemaName, clquery.jk("tablename"));
                    // When no view matches the requested table, the method returns before any
                    // query or reference column, so this catalog contributes nothing.
                    if (tableEntries.Length <= 0)
                        return;

                    EvdeFen.Sql.TableInfo tableEntry = tableEntries[0];
                    // Only the first matching view is used; its other:uniquename decides whether a
                    // dimension or the measures table is described.
                    dimensionTableUniqueName = tableEntry.GetExtraInfo("other:uniquename");
                    if (StringHelper.IsNullOrEmpty(this.schemaName))
                        this.schemaName = tableEntry.GetSchemaName();

                    // Maps the unique name to the table name so level rows can fill TableName;
                    // LoadLevels later adds entries for every view.
                    this.dimensionTables.v(dimensionTableUniqueName, tableEntry.GetTableName());
                }
                catch (CodedException) { throw; }
                catch (Exception ex) {
                    throw DriverErrors.ToOmException(ex);
                }
            }

            // Populate the metadata
            this.Properties.ME("catalog", this.catalogs.GetCaption(currentCatalog));

            XmlaEndpointHelper.AddWorkspaceObjectId(this.catalogs.GetDescription(currentCatalog), this.Properties);

            this.splitMeasures = this.Connection.Dj("SplitMeasures", false);

            SchemaOperationBase.CopySessionId(this.Properties, this.Connection);

            // If it's not a measures table then include hierarchies and isDisplayFolder levels.
            // It is important to check for 'null' to ensure that we don't add the hierarchy levels when combined with incJoins
            if (dimensionTableUniqueName != null && dimensionTableUniqueName.Equals("[Measures]") && splitMeasures == false) {
                this.LoadMeasures(clquery, null);
            }
            else {
                if (dimensionTableUniqueName != null) {
                    // In split mode the table may be a measure group, so its measures are queried
                    // by table name before hierarchies and levels; without split mode a dimension
                    // table gets hierarchies and levels only.
                    if (splitMeasures == true)
                        this.LoadMeasures(clquery, clquery.jk("tablename"));
                    this.LoadHierarchies(clquery);
                    this.LoadLevels(clquery);
                }
                else {
                    // With no table name all three kinds are loaded, with hierarchies ahead of
                    // levels so the cache is ready when level rows arrive.
                    this.LoadMeasures(clquery, null);
                    this.LoadHierarchies(clquery);
                    this.LoadLevels(clquery);
                }
            }

            // Get API name to be used in the joins
            String apiName = clquery.jk("tablename");
            // With IncludeJoinColumns each view of the cube is described by the values below, with
            // ColumnName set to its table name plus Id. For view Product this is ProductId, with
            // References [catalog].[cube].[Product].[ProductId] unless Product is the requested
            // table itself. Any exception in this block is discarded, leaving the views described
            // so far.
            if (includeJoins) {
                try {
                    EvdeFen.Sql.TableInfo[] views = this.Connection.GetViews(currentCatalog, schemaName, null);
                    for (int i = 0; i < views.Length; i++) {
                        this.Context.XN("BaseCatalogName", views[i].GetCatalogName());
                        this.Context.XN("BaseSchemaName", views[i].GetSchemaName());
                        this.Context.XN("ColumnName", views[i].GetTableName() + "Id");
                        this.Context.XN("IsReadOnly", "true");
                        this.Context.XN("TableName", apiName);
                        this.Context.XN("other:leveluniquename", "EVDEFEN_REFERENCE");
                        this.Context.XN("DataTypeName", "string");
                        this.Context.XN("ColumnSize", "1");

                        if (!StringHelper.IsKeyMatch(views[i].GetTableName(), apiName))
                            this.Context.XN("References", "[" + views[i].GetCatalogName() + "].[" + views[i].GetSchemaName() + "].[" + views[i].GetTableName() + "].[" + views[i].GetTableName() + "Id]");
                        
                        this.Context.Na();
                        }
                }
                catch (Exception ex)
                {
                }
            } else {
                // Without join columns a single MeasuresId entry is described for the requested
                // table; its References is [catalog].[cube].[Measures].[MeasuresId] unless the
                // requested table is Measures.
                this.Context.XN("BaseCatalogName", currentCatalog);
                this.Context.XN("BaseSchemaName", schemaName);
                this.Context.XN("ColumnName", "MeasuresId");
                this.Context.XN("IsReadOnly", "true");
                this.Context.XN("TableName", apiName);
                this.Context.XN("other:leveluniquename", "EVDEFEN_REFERENCE");
                this.Context.XN("DataTypeName", "string");
                this.Context.XN("ColumnSize", "1");

                if (!StringHelper.IsKeyMatch("Measures", apiName))
                    this.Context.XN("References", "[" + currentCatalog + "].[" + schemaName + "].[Measures].[MeasuresId]");

                this.Context.Na();
            }
        }

        private void LoadHierarchies(IDocumentStore clquery) {
            // hierarchyMode routes rows to CacheHierarchy; the cache is reset so later level rows
            // only see this query's hierarchies.
            this.hierarchyMode = true;
            this.measureMode = false;
            this.hierarchies = new KeyValueMap<string, IPropertyBag>();

            string sql = this.BuildHierarchyQuery(clquery);

            this.Properties.ME("command_statement", sql);

            ColumnIndexMap renamemap = this.CreateRenameMap("hierarchy");
            clquery.Xj("renamemap", renamemap);

            this.RunQuery(clquery);
            // Cleared afterwards so that later rows are not cached as hierarchies.
            this.hierarchyMode = false;
        }

        private void LoadLevels(IDocumentStore clquery) {
            try {
                // Records every view's unique name against its table name so level rows from any
                // dimension can find their TableName; failures are ignored and leave the map as it
                // was.
                EvdeFen.Sql.TableInfo[] views = this.Connection.GetViews(currentCatalog, schemaName, null);
                foreach(EvdeFen.Sql.TableInfo view in views) {
                    string uniqueName = view.GetExtraInfo("other:uniquename");
                    if (uniqueName != null)
                        this.dimensionTables.v(uniqueName, view.GetTableName());
                }
            }
            catch (Exception) {
            }

            // With both flags false, OnRow hands rows to WriteLevelRow.
            this.measureMode = false;
            this.hierarchyMode = false;
            // levelNames starts empty for each level query, so name suffixes restart for each
            // catalog.
            this.levelNames = new KeyValueMap<string, KeyValueMap<string, string>>();
            string sql = this.BuildLevelQuery(clquery);
            this.Properties.ME("command_statement", sql);

            ColumnIndexMap renamemap = this.CreateRenameMap("dimension");
            clquery.Xj("renamemap", renamemap);

            this.RunQuery(clquery);
        }

        private void LoadMeasures(IDocumentStore clquery, string tableName) {
            // measureMode stays true after this query; LoadHierarchies and LoadLevels set it false
            // before their own queries.
            this.measureMode = true;
            string sql = this.BuildMeasureQuery(clquery, tableName);

            this.Properties.ME("command_statement", sql);

            ColumnIndexMap renamemap = this.CreateRenameMap("measure");
            clquery.Xj("renamemap", renamemap);
            this.RunQuery(clquery);
        }

        private void RunQuery(IDocumentStore clquery) {
            ExecuteCommand callback = new ExecuteCommand();
            clquery.qw(callback, this.Properties, this);

            // Stores the session id from this response for the next query.
            this.SetSessionId(callback.GetResponseText());
        }

        #region SQL

        private string BuildLevelQuery(IDocumentStore clquery) {
            TextBuilder conditionsTokenList = new TextBuilder();
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CATALOG_NAME", "=", catalogs.GetCaption(currentCatalog));

            if (!StringHelper.IsNullOrEmpty(this.schemaName)) {
                SchemaOperationBase.AppendFilter(conditionsTokenList, "CUBE_NAME", "=", this.schemaName);
            }

            // For dimension/hierarchy metadata, query based on the dimension name.
            EvdeFen.Sql.TableInfo dimensionInfo = ConnectionHelpers.GetTableInfo(this.Connection, currentCatalog, this.schemaName, clquery.jk("tablename"), true, false);

            // Only levels of the requested table's dimension are returned, and the (All) level is
            // left out.
            SchemaOperationBase.AppendFilter(conditionsTokenList, "DIMENSION_UNIQUE_NAME", "=", dimensionInfo.GetExtraInfo("other:uniquename"));
            SchemaOperationBase.AppendFilter(conditionsTokenList, "LEVEL_NAME", "<>", "(All)");

            // Hidden levels are excluded unless ShowHiddenEntities is set.
            if (!this.showHidden) {
                conditionsTokenList.Append(" AND [LEVEL_IS_VISIBLE]");
            }
            return StringHelper.pK(LevelsQuery, conditionsTokenList.ToString());
        }

        private string BuildHierarchyQuery(IDocumentStore clquery) {
            TextBuilder conditionsTokenList = new TextBuilder();
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CATALOG_NAME", "=", catalogs.GetCaption(currentCatalog));
            if (!StringHelper.IsNullOrEmpty(schemaName)) {
                SchemaOperationBase.AppendFilter(conditionsTokenList, "CUBE_NAME", "=", this.schemaName);
            }

            //  For dimension/hierarchy metadata, query based on the dimension name.
            EvdeFen.Sql.TableInfo dimensionInfo = ConnectionHelpers.GetTableInfo(this.Connection, currentCatalog, this.schemaName, clquery.jk("tablename"), true, false);

            // Only hierarchies of the requested table's dimension are read; hierarchies get no
            // visibility filter.
            SchemaOperationBase.AppendFilter(conditionsTokenList, "DIMENSION_UNIQUE_NAME", "=", dimensionInfo.GetExtraInfo("other:uniquename"));

            return StringHelper.pK(HierarchiesQuery, conditionsTokenList.ToString());
        }

        private string BuildMeasureQuery(IDocumentStore clquery, string measureGroup) {

            // For fetching measures
            TextBuilder conditionsTokenList = new TextBuilder();
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CATALOG_NAME", "=", catalogs.GetCaption(currentCatalog));
            // CUBE_NAME is added here even when schemaName is empty, whereas the level and
            // hierarchy queries add it only when schemaName is set.
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CUBE_NAME", "=", this.schemaName);

            bool isDisplayFolder = false;
            // A named measure group is looked up to learn whether it is a display folder, which
            // decides the column filtered further down.
            if (!StringHelper.IsNullOrEmpty(measureGroup)) {
                EvdeFen.Sql.TableInfo measuresInfo = ConnectionHelpers.GetTableInfo(this.Connection, currentCatalog, this.schemaName, measureGroup, true, false);
                if (measuresInfo != null)
                    isDisplayFolder = StringHelper.Qc(measuresInfo.GetExtraInfo("other:isdisplayfolder"), false);
            }
            if (!this.showHidden) {
                // Visibility needs a leading 'where' when no filter comes before it, and ' and'
                // otherwise.
                if (conditionsTokenList.P() == 0)
                    conditionsTokenList.Append("where [MEASURE_IS_VISIBLE]");
                else
                    conditionsTokenList.Append(" and [MEASURE_IS_VISIBLE]");
            }
            // In split mode the table named Measures stands for ungrouped measures: with the
            // display-folder flag it keeps measures whose MEASUREGROUP_NAME is empty, otherwise
            // those whose MEASURE_DISPLAY_FOLDER is empty.
            if (splitMeasures && StringHelper.IsKeyMatch(measureGroup, "Measures")) {
                if(isDisplayFolder)
                    conditionsTokenList.Append(" and [MEASUREGROUP_NAME] = '' ");
                else
                    conditionsTokenList.Append(" and [MEASURE_DISPLAY_FOLDER] = '' ");
            }
            else {
                // Other tables are matched on display folder or on measure group name, according
                // to isDisplayFolder.
                if (isDisplayFolder)
                    SchemaOperationBase.AppendFilter(conditionsTokenList, "MEASURE_DISPLAY_FOLDER", "=", measureGroup);
                else
                    SchemaOperationBase.AppendFilter(conditionsTokenList, "MEASUREGROUP_NAME", "=" , measureGroup);
            }
            string baseQuery = MeasuresQuery;

            return StringHelper.pK(baseQuery, conditionsTokenList.ToString());
        }

        #endregion

        private ColumnIndexMap CreateRenameMap(string mode) {
            ColumnIndexMap   renamemap = new ColumnIndexMap();
            //Common Properties
            renamemap.H("CATALOG_NAME", "BaseCatalogName");
            renamemap.H("CUBE_NAME", "BaseSchemaName");
            renamemap.H("DESCRIPTION", "Description");

            // The modes "measure" and "dimension" add their own column pairs; any other mode, as
            // LoadHierarchies uses, maps caption, unique name and display folder.
            if (StringHelper.IsKeyMatch(mode, "measure")) {
                renamemap.H("EXPRESSION", "EXPRESSION");
                renamemap.H("MEASURE_NAME", "ColumnName");
                renamemap.H("MEASURE_UNIQUE_NAME", "other:leveluniquename");
                renamemap.H("DATA_TYPE", "DATA_TYPE");
                renamemap.H("NUMERIC_SCALE", "NUMERIC_SCALE");
                renamemap.H("NUMERIC_PRECISION", "NUMERIC_PRECISION");
                renamemap.H("MEASURE_DISPLAY_FOLDER", "other:display_folder");
            }
            else if (StringHelper.IsKeyMatch(mode, "dimension")) {
                renamemap.H("DIMENSION_CAPTION", "TableName");
                renamemap.H("LEVEL_DBTYPE", "DATA_TYPE");
                renamemap.H("DIMENSION_UNIQUE_NAME", "DIMENSION_UNIQUE_NAME");
                renamemap.H("DIMENSION_CAPTION", "DIMENSION_CAPTION");
                renamemap.H("HIERARCHY_UNIQUE_NAME", "HIERARCHY_UNIQUE_NAME");
                renamemap.H("LEVEL_UNIQUE_NAME", "LEVEL_UNIQUE_NAME");
                renamemap.H("LEVEL_NUMBER", "LEVEL_NUMBER");
                renamemap.H("LEVEL_CAPTION", "LEVEL_CAPTION");
                renamemap.H("LEVEL_DBTYPE", "LEVEL_DBTYPE");
                renamemap.H("LEVEL_NAME_SQL_COLUMN_NAME", "LEVEL_NAME_SQL_COLUMN_NAME");
                renamemap.H("LEVEL_CARDINALITY", "LEVEL_CARDINALITY");
            }
            else {
                // HIERARCHY_CAPTION is paired with HIERARCHY_NAME, the key that CacheHierarchy
                // reads.
                renamemap.H("HIERARCHY_CAPTION", "HIERARCHY_NAME");
                renamemap.H("HIERARCHY_UNIQUE_NAME", "HIERARCHY_UNIQUE_NAME");
                renamemap.H("HIERARCHY_DISPLAY_FOLDER", "other:display_folder");
            }
            return renamemap;
        }

        /// <summary>
        /// registeredColumns is created once per instance and not cleared in this class, so a level
        /// SQL column name is accepted only the first time across all catalogs and dimensions;
        /// later rows with it are skipped.
        /// </summary>
        private bool TryRegisterColumn(string hash) {
            if (this.registeredColumns.ContainsKey(hash)) {
                return false;
            }
            registeredColumns.v(hash, hash);
            return true;
        }

        /// <summary>
        /// Makes each level caption unique within its dimension by appending 2, 3 and so on:
        /// captions Year, Year and Year become Year, Year2 and Year3. levelNames must already
        /// exist, and LoadLevels creates it before its query.
        /// </summary>
        private string GetUniqueColumnName(string dimensionUniqueName, string levelColumnName) {
            KeyValueMap<string, string> names = null;

            if (this.levelNames.ContainsKey(dimensionUniqueName)) {
                names = this.levelNames.v(dimensionUniqueName);
            }else {
                names = new KeyValueMap<string, string>();
                this.levelNames.v(dimensionUniqueName, names);
            }

            string newName = levelColumnName;
            for (int i=2; names.ContainsKey(newName); ++i) {
                newName = levelColumnName + i;
            }
            names.v(newName, levelColumnName);
            return newName;
        }
        /// <summary>
        /// A null code, or one not listed below, returns defaultType; every listed code maps to a
        /// fixed type name.
        /// </summary>
        private string MapLevelDbType(string levelDBType, string defaultType)
        {
            string fs = defaultType;
            if (levelDBType == null)
                fs = defaultType;
            else if (levelDBType.Equals("0"))
                fs = "string";
            else if (levelDBType.Equals("2"))   // Small Int
                fs = "short";
            else if (levelDBType.Equals("3"))   // Int
                fs = "integer";
            else if (levelDBType.Equals("4"))   // Real4
                fs = "float";
            else if (levelDBType.Equals("5"))   // Real8
                fs = "double";
            else if (levelDBType.Equals("6"))   // Currency
                fs = "decimal";
            else if (levelDBType.Equals("7"))   // Date
                fs = "date";
            else if (levelDBType.Equals("8"))   // BSTR
                fs = "string";
            else if (levelDBType.Equals("11"))  // Boolean
                fs = "boolean";
            else if (levelDBType.Equals("14"))  // Decimal
                fs = "decimal";
            else if (levelDBType.Equals("16") || levelDBType.Equals("17"))  // TinyInt, UnsignedTinyInt
                fs = "short";
            else if (levelDBType.Equals("18"))  // UnsignedSmallInt
                fs = "short";
            else if (levelDBType.Equals("19"))  // UnsignedInt
                fs = "integer";
            else if (levelDBType.Equals("20"))  // BigInt
                fs = "long";
            else if (levelDBType.Equals("21"))  // UnsignedBigInt
                fs = "long";
            else if (levelDBType.Equals("72"))  // GUID
                fs = "long";
            else if (levelDBType.Equals("129"))  // CHAR
                fs = "string";
            else if (levelDBType.Equals("130"))  // WCHAR
                fs = "string";
            else if (levelDBType.Equals("131"))  // NUMERIC
                fs = "double";
            else if (levelDBType.Equals("133"))  // DBDATE
                fs = "date";
            else if (levelDBType.Equals("134"))  // DBTIME
                fs = "time";
            else if (levelDBType.Equals("135"))  // DBTIMESTAMP
                fs = "datetime";

            return fs;
        }
        #endregion
        #endregion
        #region Overridable method implementations

        public void OnRow(IPropertyBag condition) {
            // status stays true for measure rows, so each measure row reaches the Context call
            // below; false from the other handlers skips that call.
            bool status = true;

            if (measureMode) {
                WriteMeasureRow(this.Context, condition);
            } else if (hierarchyMode) {
                status = this.CacheHierarchy(this.Context, condition);
            } else {
                status = this.WriteLevelRow(this.Context, condition);
            }

            if (!status) {
                // Do nothing
            } else {
                this.Context.Na();
            }
        }

        /// <summary>
        /// Caches the hierarchy name and display folder by HIERARCHY_UNIQUE_NAME for WriteLevelRow;
        /// returning false makes OnRow skip its Context call for hierarchy rows.
        /// </summary>
        public bool CacheHierarchy(IDocumentStore clquery, IPropertyBag condition) {
            IPropertyBag levelMetadata = clquery.NV();

            levelMetadata.ME("other:hierarchy_name", condition.jl("HIERARCHY_NAME"));
            levelMetadata.ME("other:display_folder", condition.jl("other:display_folder"));

            this.hierarchies.v(condition.jl("HIERARCHY_UNIQUE_NAME"), levelMetadata);

            return false;
        }

        public bool WriteLevelRow(IDocumentStore clquery, IPropertyBag condition) {
            // Add to metadata collection.
            if (StringHelper.IsNullOrEmpty(condition.jl("LEVEL_NAME_SQL_COLUMN_NAME"))) {
                return false;
            }
            // Rows without LEVEL_NAME_SQL_COLUMN_NAME were dropped above; a name already
            // registered by any earlier row is dropped here.
            if (!TryRegisterColumn(condition.jl("LEVEL_NAME_SQL_COLUMN_NAME"))) {
                return false;
            }
            clquery.Np().ja(true);
            clquery.Np().jj(condition.NZ());
            clquery.Np().jU(condition.pk());

            clquery.XN("BaseCatalogName", currentCatalog);

            // The caption, made unique within its dimension, becomes the column name.
            clquery.XN("ColumnName", this.GetUniqueColumnName(condition.jl("DIMENSION_UNIQUE_NAME"), condition.jl("LEVEL_CAPTION")));
            clquery.XN("IsReadOnly", "true");
            // TableName comes from dimensionTables, filled from the requested view and from every
            // view in LoadLevels.
            clquery.XN("TableName", this.dimensionTables.v(condition.jl("DIMENSION_UNIQUE_NAME")));
            clquery.XN("other:leveluniquename", condition.jl("LEVEL_UNIQUE_NAME"));
            clquery.XN("other:hierarchyuniquename", condition.jl("HIERARCHY_UNIQUE_NAME"));

            // Hierarchy name and display folder are added only when LoadHierarchies cached the
            // hierarchy.
            if (this.hierarchies.ContainsKey(condition.jl("HIERARCHY_UNIQUE_NAME"))) {
                IPropertyBag levelMetadata = this.hierarchies.v(condition.jl("HIERARCHY_UNIQUE_NAME"));
                clquery.XN("other:hierarchy_name", levelMetadata.jl("other:hierarchy_name"));
                clquery.XN("other:display_folder", levelMetadata.jl("other:display_folder"));
            }
            clquery.XN("other:levelnumber", condition.jl("LEVEL_NUMBER"));
            clquery.XN("other:levelcardinality", condition.jl("LEVEL_CARDINALITY"));



            // if DataType is exposed then Load the MemberKeys otherwise load Dimension so that Level Names can be displayed.
            if (this.Connection.Dj("ExposeMemberKeys", false) && condition.jl("LEVEL_DBTYPE") != null) {
                // The key path marks the column as Measure and maps LEVEL_DBTYPE, with string as
                // the default.
                this.WriteKeyProperty(clquery, condition);
                return true;
            }
            else {
                // The attribute path always uses string with size 250, whatever LEVEL_DBTYPE
                // holds.
                clquery.XN("DataTypeName", "string");
                clquery.XN("ColumnSize", "250");
                clquery.XN("other:olaptype", "DimensionAttribute");
                clquery.XN("IsReadOnly", "true");
                clquery.XN("other:dimension_name", this.dimensionTables.v(condition.jl("DIMENSION_UNIQUE_NAME")));
                return true;
            }
        }

        public void WriteMeasureRow(IDocumentStore clquery, IPropertyBag condition) {

            clquery.Np().ja(true);
            clquery.Np().jj(condition.NZ());
            clquery.Np().jU(condition.pk());

            String expression = condition.jl("EXPRESSION");
            // With ExpressionInDescription the description becomes "description | expression": Net
            // sales and [Sales]-[Returns] give "Net sales | [Sales]-[Returns]". An empty
            // description is replaced by the expression alone, and an empty expression leaves the
            // description unchanged.
            if (this.expressionInDescription) {
                String description = condition.jl("Description");
                if (!StringHelper.IsNullOrEmpty(description)) {
                    if (!StringHelper.IsNullOrEmpty(expression))
                        description = description + " | " + expression;
                } else
                    description = expression;

                clquery.XN("Description", description);
            }

            // MeasureExpression and IsReadOnly are set before the split check, so they are present
            // even when the method returns early.
            clquery.XN("MeasureExpression", expression);
            clquery.XN("IsReadOnly", "true");

            // In split mode a row rejected by SchemaOperationBase.SplitMeasures stops here without
            // catalog, table or type values, and OnRow still makes its Context call afterwards.
            if (splitMeasures && !SchemaOperationBase.SplitMeasures(clquery))
                return;

            clquery.XN("BaseCatalogName", currentCatalog);

            // The first measure row fills an empty schemaName, which then holds for the rest of
            // this catalog, including the MeasuresId reference path.
            if (StringHelper.IsNullOrEmpty(schemaName))
                schemaName = condition.jl("BaseSchemaName");

            // Without SplitMeasures every measure goes in the Measures table; in split mode no
            // TableName is set here.
            if (!Connection.Dj("SplitMeasures", false))
            {
                clquery.XN("TableName", "Measures");
            }

            clquery.XN("other:olaptype", "Measure");

            //Handle the cases for rest of the types
            string dataType = condition.jl("DATA_TYPE");
            // DATA_TYPE is mapped with double as the default. Currency then gets precision 19 and
            // scale 4, Boolean a size of 250, and any other type copies NUMERIC_PRECISION, plus
            // NUMERIC_SCALE unless that is -1.
            clquery.XN("DataTypeName", MapLevelDbType(condition.jl("DATA_TYPE"), "double"));
            if (dataType.Equals("6")) {  // Currency
                clquery.XN("NumericPrecision", "19");
                clquery.XN("NumericScale", "4");
            }
            else if (dataType.Equals("11"))  // Boolean
                clquery.XN("ColumnSize", "250");
            else {
                String numericScale = condition.jl("NUMERIC_SCALE");
                clquery.XN("NumericPrecision", condition.jl("NUMERIC_PRECISION"));
                if (!numericScale.Equals("-1"))
                    clquery.XN("NumericScale", condition.jl("NUMERIC_SCALE"));
            }
        }

        public void WriteKeyProperty(IDocumentStore clquery, IPropertyBag condition) {
            clquery.XN("other:olaptype", "Measure");

            // String levels get ColumnSize 250 and any other mapped type gets -1.
            string dataType = MapLevelDbType(condition.jl("LEVEL_DBTYPE"), "string");
            clquery.XN("DataTypeName", dataType);
            if (dataType.Equals("string")) {
                clquery.XN("ColumnSize", "250");
            } else {
                clquery.XN("ColumnSize", "-1");
            }

            // Builds an MDX expression for the level member's key. For hierarchy [Date].[Calendar]
            // and level [Date].[Calendar].[Year] it reads
            // ANCESTOR([Date].[Calendar].CURRENTMEMBER,
            // [Date].[Calendar].[Year]).PROPERTIES('KEY'), split across four lines.
            String newName = "ANCESTOR(\n    " + condition.jl("HIERARCHY_UNIQUE_NAME") + ".CURRENTMEMBER,\n    " + condition.jl("LEVEL_UNIQUE_NAME") + "\n).PROPERTIES('KEY')";
            clquery.XN("other:keyproperty", newName);
        }

        #endregion

        #region Private fields

        private CatalogCache catalogs;

        private string currentCatalog;

        /// <summary>
        /// Starts true, so rows that arrive before any Load method sets the flags are handled as
        /// measures.
        /// </summary>
        private bool measureMode = true;

        private bool hierarchyMode = false;

        /// <summary>
        /// Overwritten from IncludeJoinColumns for each catalog.
        /// </summary>
        private bool includeJoins = false;

        /// <summary>
        /// Set for each catalog from SplitMeasures in LoadCatalogMetadata; read by
        /// BuildMeasureQuery and WriteMeasureRow.
        /// </summary>
        private bool splitMeasures = false;
        // Reference object for the dimension/hierarchy/etc. metadata object.
        private KeyValueMap<string, string> dimensionTables = new KeyValueMap<string, string>();

        /// <summary>
        /// Level SQL column names already written; see TryRegisterColumn.
        /// </summary>
        private KeyValueMap<string, string> registeredColumns = new KeyValueMap<string, string>();

        // Reference object for the level object.
        private KeyValueMap<string, KeyValueMap<string, string>> levelNames = null;

        /// <summary>
        /// Replaced with an empty map at the start of each hierarchy query.
        /// </summary>
        private KeyValueMap<string, IPropertyBag> hierarchies = new KeyValueMap<string, IPropertyBag>();

        /// <summary>
        /// The cube name, used as the CUBE_NAME filter and in References paths.
        /// </summary>
        private string schemaName = null;

        private bool expressionInDescription = false;

        private bool showHidden = false;

        /// <summary>
        /// LEVEL_CARDINALITY is reduced by one in the query itself, so a level reporting 11 gives
        /// 10. Rows come sorted by caption, which decides which duplicate caption keeps the plain
        /// name.
        /// </summary>
        static readonly string LevelsQuery = "select [CATALOG_NAME], [CUBE_NAME], [DIMENSION_UNIQUE_NAME], [HIERARCHY_UNIQUE_NAME], [LEVEL_UNIQUE_NAME], [LEVEL_NUMBER], [LEVEL_CAPTION], [LEVEL_DBTYPE], [LEVEL_NAME_SQL_COLUMN_NAME], ([LEVEL_CARDINALITY]-1) AS LEVEL_CARDINALITY, [DESCRIPTION]  from $system.mdschema_levels  {0} ORDER BY [LEVEL_CAPTION]";

        /// <summary>
        /// Sorted by MEASURE_NAME; DESCRIPTION is paired with Description, the key WriteMeasureRow
        /// reads.
        /// </summary>
        static readonly string MeasuresQuery = "select [MEASURE_UNIQUE_NAME], [MEASURE_NAME], [DATA_TYPE], [NUMERIC_SCALE], [NUMERIC_PRECISION],  [CATALOG_NAME], [CUBE_NAME], [MEASUREGROUP_NAME], [DESCRIPTION], [EXPRESSION], [MEASURE_DISPLAY_FOLDER] from $system.mdschema_measures {0} ORDER BY [MEASURE_NAME]";

        static readonly string HierarchiesQuery = "select [CATALOG_NAME], [CUBE_NAME], [HIERARCHY_UNIQUE_NAME], [HIERARCHY_CAPTION], [DESCRIPTION], [HIERARCHY_DISPLAY_FOLDER] from $system.mdschema_hierarchies {0}";
        #endregion
    }
}
