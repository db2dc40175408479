/*
 * Executes a query with its OAuth settings populated through ConnectionSetup, not through the XMLA
 * configurator that QueryExecutor.Execute uses, then runs the shared ExecuteQuery. Pass-through
 * statements need a connection catalog to choose the workspace, and a missing or empty one throws
 * CORE_CONNECTION_CONFIG before any query runs.
 */
using System.Xml.XPath;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class MdxQueryExecutor : QueryExecutor, AuthRequest, BatchBase
    {
        public void Execute(IDocumentStore context)
        {
            Initialize(context);
            ConnectionSetup.PopulateOAuthSettings(context, this.Properties, Connection, true);
            bool isPassThrough = ConnectionHelpers.ShouldPassThrough(Connection, (IDataStatement)context.jo("statement"));
            if (isPassThrough)
            {
                string catalogName = Connection.GetCatalogName();
                if (StringHelper.IsNullOrEmpty(catalogName))
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.CORE_CONNECTION_CONFIG, "Cannot execute MDX query without a connection Catalog set. Do not know what workspace to use."));
                }
            }
            ExecuteQuery(context);
        }
    }
}
