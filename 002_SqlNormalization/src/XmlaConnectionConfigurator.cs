using System.Security.Principal;
using System.Transactions;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Handles setting up properties for the request manager.
    /// </summary>
	internal class XmlaConnectionConfigurator
    {
        /// <summary>
        /// Handles initializing variables for requests.
        /// </summary>
        /// <param name="store">The driver connection.</param>
        /// <param name="properties">The request properties.</param>
        /// <param name="connection">The driver connection.</param>
        public static void ApplyConnectionProperties(IDocumentStore store, IPropertyBag properties, DataConnection connection)
        {
            // *** Handle the request data in the base class ***
            ConnectionHelpers.AddConnectionOptions(properties, connection);
            
            // *** We need to check and make sure the user and password are set because many rest requests need either the access tokens or these values ***
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("user")) == false)
            {
                properties.ME("user", connection.GetConnectionProperty("user"));
            }

            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("password")) == false)
            {
                properties.ME("password", connection.GetConnectionProperty("password"));
            }
            
            // *** Special properties for connecting through the rest service ***
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("ExtraProperties")) == false)
            {
                properties.ME("properties", connection.GetConnectionProperty("ExtraProperties"));
            }

            // *** Attempt to get the url, if this is null an error should be thrown as well--it is required ***
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("url")) == false)
            {
                properties.ME("url", connection.GetConnectionProperty("url"));
            }
            else
            {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.PROVIDER, ErrorCodes.CORE_CONNECTION_CONFIG, StringHelper.FormatString("Property '{0}' must be set to initiate a connection.", new string[] { "Url" })));
            }

            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("authscheme")) == false)
            {
                properties.ME("authscheme", connection.GetConnectionProperty("authscheme"));
            }
            
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("catalog")) == false)
            {
                properties.ME("catalog", connection.GetConnectionProperty("catalog"));
            }

            SchemaOperationBase.CopySessionId(properties, connection);
        } // End ApplyConnectionProperties method
    }
} // End namespace SqlNormalization
