/*
 * Runs MetadataRowsetBuilder's catalog processing after validating the catalog workspace and
 * filling the OAuth settings, in place of applying connection properties; its command name is
 * null, not empty.
 */
namespace SqlNormalization {
    class HierarchyRowsetBuilder : MetadataRowsetBuilder, CommandBase, IRowHandler {

        public new void Execute(IDocumentStore clquery) {
            Initialize(clquery);

            ConnectionSetup.ValidateCatalogWorkspace(clquery, this.Properties, GetCatalogName4(clquery));
            ConnectionSetup.PopulateOAuthSettings(clquery, this.Properties, this.Connection, true);

            ProcessCatalogs(clquery);
        }

        public new string GetCommandName() {
            return null;
        }
    }
}
