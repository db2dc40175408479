/*
 * A variant of DimensionListingBuilder whose Execute runs the SchemaOperationBase Initialize,
 * validates the catalog workspace and fills the OAuth settings, then calls the derived Initialize
 * that loops over the catalogs.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    class FilteredDimensionListingBuilder : DimensionListingBuilder, CommandBase {        
        public new void Execute(IDocumentStore clquery) {

            ((SchemaOperationBase)this).Initialize(clquery);

            ConnectionSetup.ValidateCatalogWorkspace(clquery, this.Properties, GetCatalogName4(clquery));
            ConnectionSetup.PopulateOAuthSettings(clquery, this.Properties, this.Connection, true);

            Initialize(clquery);
        }

        public new string GetCommandName() {
            return "";
        }
    }
}
