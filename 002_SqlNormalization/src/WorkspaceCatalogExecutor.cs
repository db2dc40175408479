/*
 * Runs a catalog request against a chosen workspace, with OAuth settings populated by
 * ConnectionSetup instead of the XMLA configurator. With no connection catalog the first workspace
 * is used. Otherwise the first workspace whose ExtractCatalogName returns non-null for the catalog
 * is used, and no match throws CORE_CONNECTION_CONFIG. The chosen workspace's properties are
 * written before ApplyWorkspaceRequest runs, and the workspace id and name properties are emptied
 * afterwards.
 */
using System.Xml.XPath;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class WorkspaceCatalogExecutor : CatalogExecutor, AuthRequest
    {
        public void Execute(IDocumentStore context)
        {
            Initialize(context);
            ConnectionSetup.PopulateOAuthSettings(context, this.Properties, Connection, true);
            string catalog = Connection.GetConnectionProperty("catalog");
            WorkspaceCatalog workspaces = WorkspaceCatalog.FromConnection(Connection);
            string workspaceKey = null;
            string catalogName = null;
            if (StringHelper.IsNullOrEmpty(catalog))
            {
                // With no catalog the first key is used and the catalog name passed on stays null;
                // an empty key array makes this index throw IndexOutOfRangeException.
                workspaceKey = workspaces.GetWorkspaceKeys()[0];
                catalogName = null;
            }
            else
            {
                string[] keys = workspaces.GetWorkspaceKeys();
                int i = 0;
                // Keys are tried in order, and the first one that yields a catalog name wins.
                while (i < keys.Length)
                {
                    string key = keys[i];
                    catalogName = workspaces.ExtractCatalogName(key, catalog);
                    if (catalogName != null)
                    {
                        workspaceKey = key;
                        break;
                    }
                    i++;
                }
                if (catalogName == null)
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.METADATA, ErrorCodes.CORE_CONNECTION_CONFIG, "Could not find a workspace that matches the connection catalog " + catalog));
                }
            }
            workspaces.WriteWorkspaceProperties(workspaceKey, this.Properties);
            ApplyWorkspaceRequest(context, catalogName, this.Properties);
            this.Properties.ME("_workspaceObjectID", "");
            this.Properties.ME("_workspaceName", "");
        }
    }
}
