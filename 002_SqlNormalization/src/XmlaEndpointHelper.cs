using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// The request helper for this driver.
    /// </summary>
	internal class XmlaEndpointHelper
    {

        /// <summary>
        /// Builds the XMLA service url.
        /// </summary>
        /// <param name="server">The server of the service.</param>
        /// <returns></returns>
        public static string BuildXmlaUrl(string server)
        {
            if (server == null)
            {
                return null;
            }
            else
            {
                return "https://" + server + "/webapi/xmla";
            }
        }


        /// <summary>
        /// Sets the url and server values from the catalog cache.
        /// </summary>
        /// <param name="cache">The catalog cache.</param>
        /// <param name="catalog">The catalog.</param>
        /// <param name="properties">The connection properties.</param>
        public static void AddServerProperties(CatalogCache cache, string catalog, IPropertyBag properties)
        {
            if (StringHelper.IsNullOrEmpty(catalog))
            {
                return;
            }
            
            // *** Sets the url and the azureserver if they are required ***
            string temp = cache.GetSource(catalog);
            if (StringHelper.IsNullOrEmpty(temp) == false)
            {
                properties.ME("url", BuildXmlaUrl(temp));
            }
            temp = cache.GetVersion(catalog);
            if (StringHelper.IsNullOrEmpty(temp) == false)
            {
                properties.ME("azureserver", temp);
            }
        }


        /// <summary>
        /// Cleans up the service urls
        /// </summary>
        /// <param name="url">The url.</param>
        /// <param name="useRest">Whether this is a rest service.</param>
        /// <returns></returns>
        public static string NormalizeServerUrl(string url, bool useRest)
        {
            if (StringHelper.IsNullOrEmpty(url) == false)
            {
                // *** Now we look for either the prefix for the rest service or for the native connection and automatically reset the connection to the rest equivalent ***
                string strUrlTest = (url).ToLower();
                string[] strNonRestPrefixes = new string[] { "pbidedicated://", "powerbi://", "http://", "https://" };
                string[] strRestPrefixes = new string[] { "asazure://", "http://", "https://" };
                string[] strArray = (useRest ? strNonRestPrefixes : strRestPrefixes);
                foreach (string prefix in strArray)
                {
                    if (strUrlTest.StartsWith(prefix))
                    {
                        url = url.Substring(prefix.Length);
                        break;
                    }
                }
                
                if (url.IndexOf('/') > -1)
                {
                    url = url.Substring(0, url.IndexOf('/'));
                }
                
                url = "https://" + url;

            }

            return (url);
        }

        
        /// <summary>
        /// Handles the workspaceobjectid if the connection contains it.
        /// </summary>
        /// <param name="objectId">The object id to use and set.</param>
        /// <param name="properties">The container to store this in.</param>
        public static void AddWorkspaceObjectId(string objectId, IPropertyBag properties)
        {
            // *** Handle adding the workspace object id as a default if it was provided in the driver connection ***
            if (StringHelper.IsNullOrEmpty(objectId))
            {
                return;
            }

            properties.ME("_workspaceObjectID", objectId);
        }

        
        /// <summary>
        /// Handles resolving the cluster names for special services.
        /// </summary>
        /// <param name="store">The connection being used.</param>
        /// <param name="properties">The properties of the connection.</param>
        /// <param name="baseUrl">The url to use to resolve the url.</param>
        /// <param name="serverName">The server name to set.</param>
        /// <param name="useRest">Whether this connection will use a rest connection.</param>
        public static void ResolveClusterEndpoint(IDocumentStore store, IPropertyBag properties, string baseUrl, string serverName, bool useRest)
        {
            // *** This sets the cluster name on the original connection as well to limit the amount of requests    ***
            // *** That would need to be sent to the system.                                                       ***
            DataConnection connection = (DataConnection)store.jo("connection");
            
            string tempserver = null;
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_clustername")))
            {
                string body = "{\"databaseName\":null,";
                // *** If we are using a rest service set the premiumPublicXmlaEndpoint to true so the proper url will be used ***
                if (useRest)
                {
                    body = body + "\"premiumPublicXmlaEndpoint\":true,";
                }
                body = body + "\"serverName\":\"" + StringHelper.ui(serverName, false) + "\"}";
                properties.ME("usejson", "true");
                properties.ME("contenttype", "application/json");
                properties.ME("xpath", "/json");
                properties.ME("postdata", body);
                properties.ME("azureserver", (string)null);
                properties.ME("url", baseUrl + "/webapi/clusterResolve");

                IPropertyBag[] rsresult = store.Xa(new XmlaRequestCommand(), properties);

                tempserver = rsresult[0].jl("");

                // *** If we are using the rest service don't set the actual url to the server, just store it in a hidden attribute for later use in the request ***
                if (useRest)
                {
                    properties.ME("_rawFQDN", tempserver);
                }
                else
                {
                    connection.SetConnectionProperty("_clustername", tempserver);
                }

                properties.ME("url", BuildXmlaUrl(tempserver));
                
                string tenantid = rsresult[0].jl("tenantid");
                if (StringHelper.IsNullOrEmpty(tenantid) == false)
                {
                    connection.SetConnectionProperty("_tenantid", rsresult[0].jl("tenantid"));
                }

                // *** The azureserver is set so the xmla request handler can read it ***
                tempserver = rsresult[0].jl("coreservername");
                if (useRest)
                {
                    connection.SetConnectionProperty("_azureserver", tempserver);
                }
                properties.ME("azureserver", tempserver);
                properties.ME("usejson", "false");
                properties.ME("contenttype", (string)null);
                properties.ME("xpath", (string)null);
                properties.ME("postdata", (string)null);
            }
        }

        /// <summary>
        /// Adds the XMLA specific request headers.
        /// </summary>
        /// <param name="store">The connection.</param>
        /// <param name="settings">The request settings.</param>
        public static void AddXmlaHeaders(IDocumentStore store, SettingsProvider settings)
        {
            if (StringHelper.IsNullOrEmpty(store.jk("azureserver")) == false)
            {
                settings.S("x-ms-xmlaserver", store.jk("azureserver"));

                settings.S("x-ms-xmlacaps-negotiation-flags", "0,0,0,0,1");
                settings.S("x-ms-round-trip-id", "0");
                settings.S("x-ms-xmladedicatedconnection", "0");

                // *** Register the id for the driver, otherwise it will just be a new GUID ***

                if (StringHelper.IsNullOrEmpty(store.jk("")) == false)
                {
                    settings.S("x-ms-request-registration-id", "00000000-0000-0000-0000-000000000000");
                }
                else
                {
                    settings.S("x-ms-request-registration-id", StringHelper.u());
                }

                OAuthSettings oauthSettings = OAuthSettings.CreateFromConnectionSettings(store.NN());
                oauthSettings.SetVersion("2.0");

                // Due to the dependency on the request path, request signature needs to be computed here, after all headers are specified above.
                settings.MM(OAuthTokenHelper.x(oauthSettings, "GET", settings.rV()));

                if (StringHelper.IsNullOrEmpty(store.jk("_workspaceObjectID")) == false)
                {
                    settings.S("x-ms-xmlaworkspaceobjectid", store.jk("_workspaceObjectID"));
                    settings.S("x-ms-accepts-continuations", "1");
                }
            }
        }
    } // End class XmlaEndpointHelper
} // End namespace SqlNormalization
