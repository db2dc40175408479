/*
 * Runs a catalog request: Execute initializes the base state, applies the XMLA connection
 * properties to Properties, then passes the current Catalog to ApplyWorkspaceRequest, which hands
 * it to a procedure from DataProvider. WorkspaceCatalogExecutor reuses ApplyWorkspaceRequest with
 * a catalog it chooses itself.
 */
using System.Xml.XPath;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class CatalogExecutor : SchemaOperationBase, AuthRequest
    {
        public string GetCatalogPrefix()
        {
            return "";
        }

        public void Execute(IDocumentStore context)
        {
            Initialize(context);
            XmlaConnectionConfigurator.ApplyConnectionProperties(context, this.Properties, Connection);
            ApplyWorkspaceRequest(context, this.Catalog, this.Properties);
        }

        public void ApplyWorkspaceRequest(IDocumentStore context, string catalog, IPropertyBag properties)
        {
            DataProvider.CreateProcedure().wo(context, properties, this, catalog);
        }
    }
}
