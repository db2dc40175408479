/*
 * Lists cube dimensions, and the measures, as VIEW-type tables for every catalog that matches the
 * requested catalog name. Execute runs the base Initialize and applies the connection properties,
 * then calls this class's Initialize, which loops over the catalogs and calls ProcessCube for
 * each. ProcessCube reads ShowHiddenEntities, resets schemaNames and runs the dimension query with
 * this object as row handler; OnRow records each row's BaseSchemaName. The SplitMeasures setting
 * then decides between querying measure groups and writing one Measures view per recorded schema
 * name.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    class DimensionListingBuilder : SchemaOperationBase, CommandBase, IRowHandler {
        #region System methods

        public string GetCommandName() {
            return "";
        }

        public void Execute(IDocumentStore clquery) {
            base.Initialize(clquery);

            XmlaConnectionConfigurator.ApplyConnectionProperties(clquery, this.Properties, this.Connection);

            // Resolves to this class's Initialize, not the base one called above; this is where
            // the catalog loop lives.
            Initialize(clquery);
        }
        #endregion

        #region Custom methods

        public void Initialize(IDocumentStore clquery) {
            string catalogName = base.GetCatalogName4(clquery);
            string dbName = clquery.jk("schemaname");

            this.catalogs = CatalogCache.GetOrLoad(clquery, this.Properties, true);

            // With no catalog name every catalog is processed; otherwise only names matching it.
            bool filterCatalogName = !StringHelper.IsNullOrEmpty(catalogName);
            string[] catalogNames = this.catalogs.GetCatalogNames();
            for (int i = 0; i < catalogNames.Length; i++) {
                SchemaOperationBase.CopySessionId(this.Properties, this.Connection);

                string catalogNameTemp = this.catalogs.GetName(catalogNames[i]);
                if (filterCatalogName && !StringHelper.IsKeyMatch(catalogName, catalogNameTemp))
                    continue;

                this.currentCatalog = catalogNameTemp;

                XmlaEndpointHelper.AddServerProperties(this.catalogs, this.currentCatalog, this.Properties);

                this.ProcessCube(clquery, dbName);
            }
        }

        public void ProcessCube(IDocumentStore clquery, string dbName)
        {
            try
            {
                bool isViewTable = ConnectionHelpers.IsViewTable(clquery);
                // When the request does not target views, nothing is queried or written for this
                // catalog.
                if (!isViewTable)
                {
                    return;
                }

                this.Properties.ME("catalog", this.catalogs.GetCaption(currentCatalog));

                XmlaEndpointHelper.AddWorkspaceObjectId(this.catalogs.GetDescription(currentCatalog), this.Properties);

                this.showHidden = Connection.Dj("ShowHiddenEntities", false);
                // Recreated for each catalog, so the Measures entries below only reflect cubes
                // seen in this catalog's dimension rows.
                this.schemaNames = new KeyValueMap<string, string>();

                this.LoadDimensions(clquery);

                bool splitMeasures = Connection.Dj("SplitMeasures", false);
                if (splitMeasures) {
                    LoadMeasureGroups(clquery);
                } else {
                    // Without SplitMeasures, one Measures view with unique name [Measures] is
                    // written for each schema name that OnRow collected.
                    var measures = StringHelper.fp<string, string>(this.schemaNames);
                    for (int i = 0; i < measures.Length; i++)
                    {
                        clquery.XN("TableName", "Measures");
                        clquery.XN("other:uniquename", "[Measures]");
                        clquery.XN("BaseSchemaName", measures[i]);
                        clquery.XN("BaseCatalogName", this.currentCatalog);
                        clquery.XN("TableType", "VIEW");
                        clquery.Na();
                    }
                }
            }
            catch (CodedException ex) {
                if (DriverErrors.HasRetryBehavior(ex)) { ClearSession(); }
                // Retryable errors clear the session first; every CodedException is rethrown as a
                // refined METADATA error with SQL_QUERY_NOT_SUPPORTED, marked non-fatal for
                // metadata.
                throw DriverErrors.Refine(ex, new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.METADATA, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, StringHelper.GetMessage(ex))).SetFatalForMetadata(false);
            }  
        }

        private void LoadDimensions(IDocumentStore clquery) {
            string sql = BuildDimensionQuery(clquery);
            this.Properties.ME("command_statement", sql);

            ColumnIndexMap renamemap = CreateRenameMap(false);
            clquery.Xj("renamemap", renamemap);

            ExecuteCommand callback = new ExecuteCommand();
            clquery.qw(callback, this.Properties, this);
            // Keeps the session id from this response for the next request.
            this.SetSessionId(callback.GetResponseText());
        }

        private void LoadMeasureGroups(IDocumentStore clquery) {
            string sql = BuildMeasureGroupQuery(clquery);
            this.Properties.ME("command_statement", sql);

            ColumnIndexMap renamemap = CreateRenameMap(true);
            clquery.Xj("renamemap", renamemap);

            ExecuteCommand callback = new ExecuteCommand();
            clquery.qw(callback, this.Properties, this);
            this.SetSessionId(callback.GetResponseText());
        }

        #region SQL

        private string BuildDimensionQuery(IDocumentStore clquery) {
            TextBuilder conditionsTokenList = new TextBuilder();
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CATALOG_NAME", "=", catalogs.GetCaption(currentCatalog));
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CUBE_NAME", "=", clquery.jk("schemaname"));
            // The [Measures] dimension is excluded here because ProcessCube handles measures
            // separately.
            SchemaOperationBase.AppendFilter(conditionsTokenList, "DIMENSION_UNIQUE_NAME", "<>", "[Measures]");
            // Hidden dimensions are left out unless ShowHiddenEntities is set.
            if (!showHidden) {
                conditionsTokenList.Append(" AND [DIMENSION_IS_VISIBLE]");
            }

            return StringHelper.pK(DimensionsQuery, conditionsTokenList.ToString());
        }

        private string BuildMeasureGroupQuery(IDocumentStore clquery) {
            TextBuilder conditionsTokenList = new TextBuilder();
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CATALOG_NAME", "=", catalogs.GetCaption(currentCatalog));
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CUBE_NAME", "=", clquery.jk("schemaname"));
            if (!showHidden) {
                // The visibility condition needs a leading 'where' when no filter comes before it,
                // and ' and' otherwise.
                if (conditionsTokenList.P() == 0)
                    conditionsTokenList.Append("where [MEASURE_IS_VISIBLE]");
                else
                    conditionsTokenList.Append(" and [MEASURE_IS_VISIBLE]");
            }
            return StringHelper.pK(MeasureGroupsQuery, conditionsTokenList.ToString());
        }

        private ColumnIndexMap CreateRenameMap(bool splitMeasures) {
            ColumnIndexMap renamemap = new ColumnIndexMap();

            renamemap.H("CATALOG_NAME", "BaseCatalogName");
            renamemap.H("CUBE_NAME", "BaseSchemaName");
            renamemap.H("DIMENSION_UNIQUE_NAME", "other:uniquename");
            renamemap.H("DESCRIPTION", "Description");

            // In split mode MEASUREGROUP_NAME supplies TableName, so each measure group becomes
            // its own table; otherwise DIMENSION_CAPTION names the table.
            if (splitMeasures) {
                renamemap.H("MEASUREGROUP_NAME", "TableName");
                renamemap.H("MEASURE_DISPLAY_FOLDER", "other:display_folder");
            }
            else {
                renamemap.H("DIMENSION_CAPTION", "TableName");
            }

            return renamemap;
        }
        #endregion


        public void OnRow(IPropertyBag condition) {
            IPropertyBag clquery =  this.Context.Np();

            bool splitMeasures = Connection.Dj("SplitMeasures", false);
            // In split mode a row is dropped when SchemaOperationBase.SplitMeasures rejects the
            // current context.
            if (splitMeasures && !SchemaOperationBase.SplitMeasures(this.Context)) {
                return;
            }

            clquery.ja(true);
            clquery.jj(condition.NZ());
            clquery.jU(condition.pk());

            string schemaName = clquery.jl("BaseSchemaName");
            if (!StringHelper.IsNullOrEmpty(schemaName)) {
                // The name is passed as both key and value, so the map acts as a set of cube names
                // for the Measures rows.
                this.schemaNames.v(schemaName, schemaName);
            }
            // BaseCatalogName is set to the catalog name, not the caption used in the query
            // filter.
            clquery.ME("BaseCatalogName", currentCatalog);
            clquery.ME("TableType", "VIEW");

            this.Context.Na();
        }

        #endregion

        #region Private fields

        private KeyValueMap<string, string> schemaNames;

        private CatalogCache catalogs;

        private string currentCatalog = null;

        private bool showHidden;

        static readonly string DimensionsQuery = "select [CATALOG_NAME], [CUBE_NAME], [DIMENSION_CAPTION], [DIMENSION_UNIQUE_NAME], [DESCRIPTION] from $system.mdschema_dimensions {0}";

        /// <summary>
        /// Every row carries the constant '[Measures]' as DIMENSION_UNIQUE_NAME, and distinct
        /// removes repeated rows.
        /// </summary>
        static readonly string MeasureGroupsQuery = "select distinct [CATALOG_NAME], [CUBE_NAME], [MEASUREGROUP_NAME], [MEASURE_DISPLAY_FOLDER], '[Measures]' AS [DIMENSION_UNIQUE_NAME], [DESCRIPTION] from $system.mdschema_measures {0}";
        #endregion
    }
}
