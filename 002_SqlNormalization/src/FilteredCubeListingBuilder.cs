/*
 * Lists cubes the same way as CubeListingBuilder, but before ProcessCatalogs it validates the
 * catalog workspace and fills the OAuth settings instead of applying connection properties.
 */
namespace SqlNormalization {
    class FilteredCubeListingBuilder : CubeListingBuilder, CommandBase {

        public new string GetCommandName() {
            return "";
        }

        public new void Execute(IDocumentStore clquery) {
            Initialize(clquery);

            ConnectionSetup.ValidateCatalogWorkspace(clquery, this.Properties, GetCatalogName4(clquery));
            ConnectionSetup.PopulateOAuthSettings(clquery, this.Properties, this.Connection, true);

            ProcessCatalogs(clquery);
        }
    }
}
