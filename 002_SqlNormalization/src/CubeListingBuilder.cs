/*
 * Lists the cubes of each catalog by running a $system.mdschema_cubes query once for every catalog
 * the cache reports, optionally narrowed to one catalog name. Execute runs Initialize and applies
 * the connection properties before ProcessCatalogs. ProcessCatalogs sets currentCatalog and the
 * server properties for each catalog, then calls ListCubes. ListCubes builds the filtered query
 * and stores it in Properties as command_statement, with a rename map pairing CATALOG_NAME and
 * CUBE_NAME with BaseCatalogName and BaseSchemaName. It then runs the query with this object as
 * handler and keeps the session id from the response.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    class CubeListingBuilder : SchemaOperationBase, IRowHandler, CommandBase {
        #region System methods

        public string GetCommandName() {
            return "";
        }

        public void Execute(IDocumentStore clquery) {
            Initialize(clquery);

            XmlaConnectionConfigurator.ApplyConnectionProperties(clquery, Properties, Connection);

            ProcessCatalogs(clquery);
        }
        #endregion

        #region Custom methods

        public void ProcessCatalogs(IDocumentStore clquery) {
            try {
                string catalogName = GetCatalogName4(clquery);
                this.catalogs = CatalogCache.GetOrLoad(clquery, this.Properties, true);

                SchemaOperationBase.CopySessionId(this.Properties, this.Connection);

                // An empty or null catalog name turns filtering off, so every catalog in the cache
                // is listed; otherwise only names matching it are.
                bool filterCatalogName = !StringHelper.IsNullOrEmpty(catalogName);
                string[] catalogNames = this.catalogs.GetCatalogNames();
                for (int i = 0; i < catalogNames.Length; i++) {
                    // The session id is copied again before each catalog, since every ListCubes
                    // call ends by setting a new one from its response.
                    SchemaOperationBase.CopySessionId(this.Properties, this.Connection);

                    string catalogNameTemp = this.catalogs.GetName(catalogNames[i]);
                    if (filterCatalogName && !StringHelper.IsKeyMatch(catalogName, catalogNameTemp))
                    {
                        continue;
                    }
                    this.currentCatalog = catalogNameTemp;
                    XmlaEndpointHelper.AddServerProperties(this.catalogs, this.currentCatalog, this.Properties);
                    this.ListCubes(clquery);
                }
            } catch (CodedException ex) {
                // Errors flagged for retry clear the session first; every CodedException is
                // rethrown unchanged.
                if (DriverErrors.HasRetryBehavior(ex)) ClearSession();
                throw;
            }
        }

        private void ListCubes (IDocumentStore clquery) {
            // An explicit Schema takes precedence over the "schemaname" value; when both are empty
            // no CUBE_NAME filter is added and all cubes of the catalog are matched.
            string dbName = !StringHelper.IsNullOrEmpty(this.Schema) ? this.Schema : clquery.jk("schemaname");

            TextBuilder conditionsTokenList = new TextBuilder();
            // Query condition
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CUBE_SOURCE", "=", "1");
            
            // The filter uses the catalog's caption, while currentCatalog holds its name; the same
            // caption is also stored as the catalog property.
            string value = catalogs.GetCaption(this.currentCatalog);
            SchemaOperationBase.AppendFilter(conditionsTokenList, "CATALOG_NAME", "=", value);
            this.Properties.ME("catalog", value);

            if (!StringHelper.IsNullOrEmpty(dbName))
                SchemaOperationBase.AppendFilter(conditionsTokenList, "CUBE_NAME", "=", dbName);

            string sql = StringHelper.pK(CubesQuery, conditionsTokenList.ToString());
            this.Properties.ME("command_statement", sql);

            ColumnIndexMap renamemap = new ColumnIndexMap();
            renamemap.H("CATALOG_NAME", "BaseCatalogName");
            renamemap.H("CUBE_NAME", "BaseSchemaName");
            clquery.Xj("renamemap", renamemap);

            ExecuteCommand callback = new ExecuteCommand();
            XmlaEndpointHelper.AddWorkspaceObjectId(this.catalogs.GetDescription(this.currentCatalog), this.Properties);
            try {
                clquery.qw(callback, this.Properties, this);
            }
            catch (CodedException ex) {
                // Retryable errors always propagate, and so does every other error when
                // ReportMetadataExceptions is on; otherwise the failure is logged and the loop
                // goes on to the next catalog.
                if (DriverErrors.HasRetryBehavior(ex)) throw;
                if (this.Connection.Dj("ReportMetadataExceptions", false)) throw;

                this.Connection.bl(1, LogModule.MetaSchema, "Failed to list cubes from catalog '" + this.currentCatalog + "': " + StringHelper.GetMessage(ex));
            }

            // Also runs after a logged failure, taking whatever response text the callback holds.
            this.SetSessionId(callback.GetResponseText());

        }

        public void OnCubeRow(IPropertyBag condition) {
            this.Context.XN("BaseCatalogName", this.currentCatalog);

            this.Context.Na();
        }

        #region SQL
        /// <summary>
        /// The {0} slot receives the conditions text built in ListCubes.
        /// </summary>
        static readonly string CubesQuery = "select [CATALOG_NAME], [CUBE_NAME] from $system.mdschema_cubes {0}";
        #endregion

        private CatalogCache catalogs;

        private string currentCatalog;

        #endregion
    }
}
