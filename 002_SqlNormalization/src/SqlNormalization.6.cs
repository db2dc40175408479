/*
 * Prepares request settings for an XMLA-style data source and lists its catalogs across
 * workspaces. PopulateOAuthSettings copies connection values into a property bag, discovers
 * capacity-backed workspaces into a WorkspaceCatalog cached on the connection's result cache, and
 * resolves each matching workspace's endpoint. WorkspaceCatalogLister then walks those workspace
 * keys, points the shared Properties bag at each endpoint in turn and runs a catalog query, naming
 * each result workspace_dataset. The grant, token and prompt AuthRequest families all build an
 * AzureAdOAuthAuthenticator from an AzureAuthenticator and differ in checks and final call.
 * SchemaOperationBase holds per-operation state and keeps SessionId in step with the connection's
 * "_sessionid" property.
 */
namespace SqlNormalization {
    using System;
    using System.Net;

    /// <summary>
    /// Static helpers that fill a property bag from a DataConnection before a request is sent; the
    /// only state they touch is the WorkspaceCatalog cached on that connection.
    /// </summary>
    internal class ConnectionSetup
    {
        /// <summary>
        /// Copies user, password, extra properties, auth scheme and catalog into pF, each only when
        /// non-empty on the connection, so a blank connection value never clears something already
        /// in pF. ExtraProperties is stored under the key "properties"; the session id is copied
        /// last.
        /// </summary>
        public static void WriteConnectionProperties(IDocumentStore a, IPropertyBag pF, DataConnection connection)
        {
            ConnectionHelpers.AddConnectionOptions(pF, (EvdeFen.Sql.IDataConnection)connection);
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("user")))
            {
                pF.Set("user", connection.GetConnectionProperty("user"));
            }
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("password")))
            {
                pF.Set("password", connection.GetConnectionProperty("password"));
            }
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("ExtraProperties")))
            {
                pF.Set("properties", connection.GetConnectionProperty("ExtraProperties"));
            }
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("authscheme")))
            {
                pF.Set("authscheme", connection.GetConnectionProperty("authscheme"));
            }
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("catalog")))
            {
                pF.Set("catalog", connection.GetConnectionProperty("catalog"));
            }
            // Carries any existing server session id forward so the next request can reuse that
            // session.
            SchemaOperationBase.CopySessionId(pF, connection);
        }
      
        /// <summary>
        /// Builds the full request settings in order: base connection properties, workspace
        /// endpoints when an access token exists, catalog check, callback flag, OAuth parameters
        /// and the normalized environment. With requireToken false a missing token only skips the
        /// workspace step; with true it is an error.
        /// </summary>
        public static void PopulateOAuthSettings(IDocumentStore a, IPropertyBag pF, DataConnection connection, bool requireToken)
        {
            WriteConnectionProperties(a, pF, connection);
            ConnectionHelpers.AddConnectionOptions(pF, (EvdeFen.Sql.IDataConnection)connection);
            // Workspace discovery and endpoint lookups send the bearer token, so they run only
            // when the token is already on the connection.
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthaccesstoken")))
            {
                // Fills the cached catalog from the service only while it is still empty; later
                // calls on the same connection find the entries and send no request.
                ResolvePremiumWorkspaces(a, pF, connection);
                WorkspaceCatalog workspaceUtils = WorkspaceCatalog.FromConnection(connection);
                string[] wb = workspaceUtils.GetWorkspaceKeys();
                foreach (string id in wb)
                {
                    
                    // A workspace is resolved when no catalog is set or the catalog begins with
                    // its key, ignoring case; e.g. catalog "Sales_Orders" matches key "Sales" but
                    // not "Finance". With a blank catalog every workspace is resolved, and pF ends
                    // with the endpoint of the last one handled.
                    if (StringHelper.IsNullOrEmpty(pF.Get("catalog")) || StringHelper.StartsWithPrefix(pF.Get("catalog"), id, true))
                    {
                        WorkspaceCatalog.WorkspaceEntry workspace = workspaceUtils.GetWorkspace(id);
                        // HasCapacity is true once both the raw FQDN and the Azure server are
                        // stored on the entry, so a cached endpoint is reused instead of asking
                        // for it again.
                        if (workspace.HasCapacity())
                        {
                            ApplyWorkspaceEndpoint(workspace, pF);
                        }
                        else
                        {
                            // Looks up the cluster endpoint from the stored capacity URL and
                            // object id; the "_rawFQDN" and "azureserver" values then read from pF
                            // are saved on the entry, so the next pass takes the cached branch
                            // above.
                            XmlaEndpointHelper.ResolveClusterEndpoint(a, pF, workspace.GetCapacityUrl(), workspace.GetCapacityObjectId(), true);
                            workspace.SetRawFqdn(pF.Get("_rawFQDN"));
                            workspace.SetAzureServer(pF.Get("azureserver"));
                        }
                    }
                }
            } else if (requireToken)
            {
                // Reached only when the token is missing and the caller required it, as
                // WorkspaceCatalogLister does.
                throw DriverErrors.CreateFromRecord(
                    new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.DATA_SOURCE, EvdeFen.Sql.ErrorCodes.OAUTH_MISSING_PROP, "Cannot perform this operation without valid OAuth credentials."));
            }

            // The catalog must hold a workspace and dataset joined by an underscore, matching how
            // WorkspaceCatalogLister names results; "Sales_Orders" passes, "Orders" throws.
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("catalog")))
            {
                string chatClientForTesting = connection.GetConnectionProperty("catalog");
                if (!chatClientForTesting.Contains("_"))
                {
                    throw DriverErrors.CreateFromRecord(
                        new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.DATA_SOURCE, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "Invalid Catalog provided. A combined workspace and dataset name is required: MyWorkspace_MyDataset"));
                }

                // Written from the connection after the check, replacing whatever catalog value
                // the earlier steps left in pF.
                pF.Set("catalog", connection.GetConnectionProperty("catalog"));
            }

            // set UseCDataCallback if IsCDataApp is true
            if (StringHelper.ToBoolean(pF.Get("IsCDataApp"), false))
            {
                pF.Set("UseCDataCallback", "true");
            }

            // add the OAuth parameters of the connection
            OAuthParameterBuilder.AddConnectionOAuthParams((EvdeFen.Sql.IDataConnection)connection, pF, EmbeddedKeys.PrimaryKeyMaterial, EmbeddedKeys.SecondaryKeyMaterial);

            // add the Azure Environment to the properties
            string azEnv = AzureEnvironmentHelper.NormalizeEnvironment(connection.GetConnectionProperty("AzureEnvironment"));
            // Set every time, even when the connection has no AzureEnvironment, so the stored
            // value is whatever NormalizeEnvironment returns for that input.
            pF.Set("AzureEnvironment", azEnv);
        }

        /// <summary>
        /// Runs only while the cached catalog has no workspaces. It lists workspaces with a
        /// bearer-token JSON GET, keeps rows with a name that pass the connection's workspace
        /// filter and have a capacity URI, and stores each with its normalized capacity URL and
        /// capacity object id. It throws when the service returns no rows or when every row is
        /// dropped.
        /// </summary>
        private static void ResolvePremiumWorkspaces(IDocumentStore a, IPropertyBag pF, DataConnection connection)
        {
            WorkspaceCatalog powerBIWorkspaceUtils = WorkspaceCatalog.FromConnection(connection);
            if (powerBIWorkspaceUtils.HasNoWorkspaces())
            {
                // get a connection to the XMLA endpoint
                IPropertyBag tempContext = a.CreateProperties();
                // The listing uses a separate bag filled from pF, so the JSON, method, URL and
                // authorization overrides below stay out of the caller's settings.
                StringHelper.CopyProperties(pF, tempContext, false);
                tempContext.Set("usejson", "true");
                tempContext.Set("contenttype", "application/json");
                tempContext.Set("xpath", "/json");
                tempContext.Set("method", "GET");
                // authorize with the OAuth access token
                tempContext.Set("authentication", "Bearer " + connection.GetConnectionProperty("oauthaccesstoken"));
                // Cleared so the listing goes to the root host built below rather than to a
                // workspace server carried over from pF.
                tempContext.Set("azureserver", null);
                // The root host depends on both the Azure environment and the service environment
                // settings on the connection.
                string rootUrl = PowerBiAuthenticator.ResolvePowerBiHost(connection.GetConnectionProperty("AzureEnvironment"), connection.GetConnectionProperty("PowerBIEnvironment"));
                tempContext.Set("url", rootUrl + $"/powerbi/databases/v201606/workspaces");

                // retrieve the list of workspaces
                IPropertyBag[] discovered = a.ExecuteCollect(new XmlaRequestCommand(), tempContext);
                // No rows at all means the token can see no workspaces, which is reported before
                // any filtering.
                if (discovered.Length == 0)
                {
                    throw ErrorFactory.CreateException("", "No Premium workspaces found.");
                }

                foreach (IPropertyBag workspaceMD in discovered)
                {
                    string capacityUri = workspaceMD.Get("capacityuri");
                    string name = workspaceMD.Get("name");
                    // Rows without a name cannot be matched against the filter or used as a key,
                    // so they are dropped.
                    if (StringHelper.IsNullOrEmpty(name))
                    {
                        continue;
                    }

                    // allow any workspace with this name
                    if (!powerBIWorkspaceUtils.IsWorkspaceAllowed(name))
                    {
                        // Workspaces outside an explicit Workspace list are ignored; with no list
                        // every name passes.
                        continue;
                    }

                    // A blank capacity URI marks a workspace without dedicated capacity. It is an
                    // error only when workspaces were named explicitly; under the wildcard mode
                    // such workspaces are skipped quietly.
                    if (StringHelper.IsNullOrEmpty(capacityUri))
                    {
                        // if there is an exact workspace name, then this workspace must be premium
                        if (powerBIWorkspaceUtils.IsWorkspaceMapLoaded())
                        {
                            throw ErrorFactory.CreateException("", "The workspace {0} is not Premium and cannot be used.", workspaceMD.Get("name"));
                        }
                        continue;
                    }
                    // or wild cards - set to grab the correct URL
                    WorkspaceCatalog.WorkspaceEntry workspaceEO = powerBIWorkspaceUtils.AddWorkspace(name, workspaceMD.Get("id"));
                    // The capacity URL and object id stored here are what PopulateOAuthSettings
                    // later passes to ResolveClusterEndpoint for entries without a cached
                    // endpoint.
                    workspaceEO.SetCapacityUrl(XmlaEndpointHelper.NormalizeServerUrl(capacityUri, true));
                    workspaceEO.SetCapacityObjectId(workspaceMD.Get("capacityObjectId"));
                }

                // Reached when rows came back but none were kept, e.g. every workspace lacked
                // capacity under the wildcard mode, or none matched the Workspace list.
                if (powerBIWorkspaceUtils.HasNoWorkspaces())
                {
                    throw ErrorFactory.CreateException("", "No Premium workspaces found.");
                }
            }
        }

        /// <summary>
        /// Copies a workspace's cached endpoint into pF: the XMLA URL built from the raw FQDN and
        /// the Azure server name, each only when present, so a missing value leaves pF's current
        /// setting alone.
        /// </summary>
        private static void ApplyWorkspaceEndpoint(WorkspaceCatalog.WorkspaceEntry work, IPropertyBag pF)
        {
            string rawFQDN = work.GetRawFqdn();
            if (!StringHelper.IsNullOrEmpty(rawFQDN))
            {
                pF.Set("url", XmlaEndpointHelper.BuildXmlaUrl(rawFQDN));
            }

            string azureserver = work.GetAzureServer();
            if (!StringHelper.IsNullOrEmpty(azureserver))
            {
                pF.Set("azureserver", azureserver);
            }
        }

        /// <summary>
        /// Returns quietly for a blank catalog, or when a workspace whose key prefixes the catalog
        /// has its object id in the catalog cache. Otherwise it asks the connection to list
        /// catalogs, and any failure from that call is rethrown through DriverErrors.ToOmException.
        /// </summary>
        public static void ValidateCatalogWorkspace(IDocumentStore a, IPropertyBag pF, string catalog)
        {
            if (StringHelper.IsNullOrEmpty(catalog))
            {
                return;
            }

            DataConnection t = (DataConnection)a.GetObject("connection");

            WorkspaceCatalog powerBIWorkspaceUtils = WorkspaceCatalog.FromConnection(t);

            CatalogCache client = CatalogCache.GetOrLoad(a, pF, false);

            foreach (string wkey in powerBIWorkspaceUtils.GetWorkspaceKeys())
            {
                // Prefix matching ignores case, the same rule PopulateOAuthSettings uses to pick
                // workspaces.
                if (!StringHelper.StartsWithPrefix(catalog, wkey, true))
                {
                    continue;
                }

                if (client.HasCatalog(powerBIWorkspaceUtils.GetWorkspace(wkey).GetObjectId()))
                {
                    return;
                }
            }
            
            try
            {
                // Only whether this call throws matters here; the listed catalogs are not read.
                t.GetCatalogs();
            }
            catch (Exception e)
            {
                throw DriverErrors.ToOmException(e);
            }
        }

        public ConnectionSetup()
        {
        }
    }
    /// <summary>
    /// Holds the two key values that PopulateOAuthSettings passes to AddConnectionOAuthParams; both
    /// are static fields shared by every caller.
    /// </summary>
    internal class EmbeddedKeys
    {
        public EmbeddedKeys()
        {
            
        }
        internal protected static string PrimaryKeyMaterial = "EMBEDDED_CLIENT_ID_PLACEHOLDER";

        internal protected static string SecondaryKeyMaterial = "EMBEDDED_CLIENT_SECRET_PLACEHOLDER";

    }
    /// <summary>
    /// Grant flow base: ConfigureGrant builds auth settings from the authenticator, sets embedded
    /// client keys unless the grant type is CLIENT, and then lets the OAuth authenticator add its
    /// parameters. Run and GetDescription here do nothing useful; OAuthGrantDefault declares its
    /// own versions.
    /// </summary>
    internal class OAuthGrantBase
        : AuthRequest
    {
        public void ConfigureGrant(IDocumentStore a, AzureAuthenticator clientManager)
        {
            IPropertyBag pF = clientManager.CreateAuthSettings(a);

            AzureAdOAuthAuthenticator b = new AzureAdOAuthAuthenticator(clientManager.GetApiBaseUrl(), pF);

            EvdeFen.Sql.IDataConnection connection = (EvdeFen.Sql.IDataConnection)a.GetObject("connection");

            // With no grant type or any type other than CLIENT, the embedded client keys come from
            // the authenticator's token audience and redirect URI; a CLIENT grant leaves them
            // unset.
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthGrantType")) || !StringHelper.IsKeyMatch(connection.GetConnectionProperty("OAuthGrantType"), "CLIENT"))
            {
                b.EmbeddedClientIdKey = clientManager.GetTokenAudience();
                ((OAuthAuthenticator)b).EmbeddedClientSecretKey = clientManager.GetRedirectUri();
            }

            // AddOAuthParams works with the settings as they stand, so the key assignments above
            // must happen first.
            b.AddOAuthParams(a, pF);

        }

        public virtual void Run(IDocumentStore a)
        {
        }

        public string GetDescription()
        {
            return "";
        }

        public OAuthGrantBase()
        {
    
        }
    }
    /// <summary>
    /// Grant flow bound to PowerBiAuthenticator; its Run and GetDescription are declared with new,
    /// so they replace the base members only when called through this type.
    /// </summary>
    internal class OAuthGrantDefault
        : OAuthGrantBase, AuthRequest
    {
        public new string GetDescription()
        {
            return null;
        }

        /// <summary>
        /// Runs the whole grant setup with a fresh PowerBiAuthenticator each time.
        /// </summary>
        public new void Run(IDocumentStore a)
        {
            ConfigureGrant(a, new PowerBiAuthenticator());
        }
        
        public OAuthGrantDefault()
        {
            
        }
    }
    /// <summary>
    /// Token flow base used by AzureOAuth: AuthenticateWithContext picks the redirect URL and hands
    /// off to ResolveAccessToken, which applies the auth-scheme rules and either runs the flow or
    /// returns the access token.
    /// </summary>
    internal class AzureOAuthBase
        : AuthRequest
    {
        /// <summary>
        /// Always calls ResolveAccessToken with exec true, so the return value, null in that mode,
        /// is dropped.
        /// </summary>
        public void AuthenticateWithContext(IDocumentStore a, AzureAuthenticator clientManager)
        {
            IPropertyBag pF = clientManager.CreateAuthSettings(a);

            EvdeFen.Sql.IDataConnection connection = (EvdeFen.Sql.IDataConnection)a.GetObject("connection");
           
            // Use AzureAD specific Redirect URI
            string rd = GetRedirectUrl(connection, clientManager);
            ResolveAccessToken(a, clientManager, pF, new EvdeFen.Sql.DataConnectionProperties(connection), rd, true);
        }

        /// <summary>
        /// Layers settings onto pF in a fixed order: managed identity short-circuits, tenant
        /// checks, prompt, client id choice, SAML assertion, JWT times and certificate assertion,
        /// then the token call. With exec true the flow runs in the store and null is returned;
        /// with false the first row's OAuthAccessToken is returned and an empty result throws.
        /// </summary>
        public string ResolveAccessToken(IDocumentStore a, AzureAuthenticator clientManager, IPropertyBag pF,
            EvdeFen.Sql.IConnectionProperties connection, string defaultRedirectUri, bool exec)
        {
            // determine the auth scheme
            string authscheme = connection.GetConnectionProperty("authscheme");

            string token = null;

            // Managed identity needs no client id, prompt or tenant; the redirect URI is sent as
            // the Resource and nothing after this block runs for that scheme.
            if (StringHelper.IsKeyMatch(authscheme, "AzureMSI"))
            {
                // non interactive authN
                pF.Set("Resource", defaultRedirectUri);
                if (exec)
                {
                    // With exec the provider runs for its effect on the store and no token is read
                    // back.
                    a.RunCommand(new ManagedIdentityTokenProvider(), pF);
                    token = null;
                }
                else
                {
                    IPropertyBag[] rt = a.ExecuteCollect(new ManagedIdentityTokenProvider(), pF);
                    // Only the first row is read; an empty result becomes an OAuth error instead
                    // of a null token.
                    if (rt.Length > 0)
                    {
                        token = rt[0].Get("OAuthAccessToken");
                    }
                    else
                    {
                        throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder()
                            .WithMessage("Unable to retrieve access token.")
                            .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                            .WithCode(EvdeFen.Sql.ErrorCodes.OAUTH_NO_ACCESS_TOKEN)
                            .BuildDefaults());
                    }
                }
                return token;
            }

            // Both service-principal schemes, secret or certificate, need a tenant before any
            // other setting is built.
            if ((StringHelper.IsKeyMatch("AzureServicePrincipal", authscheme) || StringHelper.IsKeyMatch("AzureServicePrincipalCert", authscheme)) && 
                StringHelper.IsNullOrEmpty(connection.GetConnectionProperty(AzureAdOAuthAuthenticator.AzureTenantKey)))
            {
                throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder()
                    .WithMessage("When connecting with {0} Authentication, the {1} must be specified!", authscheme, AzureAdOAuthAuthenticator.AzureTenantKey)
                    .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                    .WithCode(EvdeFen.Sql.ErrorCodes.OAUTH_MISSING_PROP)
                    .BuildDefaults());
            }

            // this should be set by getOAuthParameters, but defined in case the url is provided in UDL
            string grant = pF.Get("GrantType");
            // The grant type may already be in pF from the OAuth parameter step; the connection
            // value is only a fallback.
            if (StringHelper.IsNullOrEmpty(grant))
            {
                grant = connection.GetConnectionProperty("OAuthGrantType");
            }

            // Every grant except REFRESH gets a prompt parameter, defaulting to select_account and
            // lower-cased; e.g. a prompt of "Consent" is sent as "consent".
            if (!StringHelper.IsKeyMatch(grant, "REFRESH"))
            {
                string prompt = pF.Get("prompt");
                if (StringHelper.IsNullOrEmpty(prompt))
                {
                    prompt = "select_account";
                }

                // set the value here and handle append with existing param values from a user defined input 
                pF.Set("param:prompt", prompt.ToLower());
            }


            // A CLIENT grant needs a tenant just as the service-principal schemes do.
            if (StringHelper.IsKeyMatch(grant, "CLIENT") && 
                StringHelper.IsNullOrEmpty(connection.GetConnectionProperty(AzureAdOAuthAuthenticator.AzureTenantKey)))
            {
                throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder()
                    .WithMessage("When using CLIENT OAuthGrantType, the {0} must be specified!", AzureAdOAuthAuthenticator.AzureTenantKey)
                    .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                    .WithCode(EvdeFen.Sql.ErrorCodes.OAUTH_MISSING_PROP)
                    .BuildDefaults());
            }
            
            // handle azure 
            AzureAdOAuthAuthenticator parameters = new AzureAdOAuthAuthenticator(defaultRedirectUri, pF);
            // Three cases: no grant, or one other than CLIENT, SAML_1 and password, gets the
            // embedded keys; SAML_1 or password with no client id in pF or on the connection gets
            // the authenticator's public client id; CLIENT, or those two with a client id
            // supplied, changes nothing here.
            if (StringHelper.IsNullOrEmpty(grant) || !(StringHelper.IsKeyMatch(grant, "CLIENT") ||
                StringHelper.IsKeyMatch(grant, "SAML_1") || StringHelper.IsKeyMatch(grant, "password")))
            {
                parameters.EmbeddedClientIdKey = clientManager.GetTokenAudience();
                ((OAuthAuthenticator)parameters).EmbeddedClientSecretKey = clientManager.GetRedirectUri();
            }
            else if ((StringHelper.IsKeyMatch(grant, "SAML_1") || StringHelper.IsKeyMatch(grant, "password")) &&
                     StringHelper.IsNullOrEmpty(pF.Get("oauthclientid")) &&
                     StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthclientid")))
            {
                // use public client id
                pF.Set("oauthclientid", clientManager.GetClientId());
            }
            // The app flag decides when set; otherwise the callback flag written by
            // PopulateOAuthSettings decides, and with neither the hosted callback is off.
            parameters.UseHostedCallback = StringHelper.ToBoolean(pF.Get("iscdataapp"), StringHelper.ToBoolean(pF.Get("UseCDataCallback"), false));


            // SAML_1 trades a WS-Trust assertion for the token: user and password come from the
            // connection only when pF lacks them, the assertion is fetched, and its Base64 form is
            // stored as "verifier"; an empty assertion throws.
            if (StringHelper.IsKeyMatch(grant, "SAML_1"))
            {
                // apply username and password if not set as custom properties, defaults to UDL username and password
                if (StringHelper.IsNullOrEmpty(pF.Get("user")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("user")))
                {
                    pF.Set("user", connection.GetConnectionProperty("user"));
                }

                if (StringHelper.IsNullOrEmpty(pF.Get("password")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("password")))
                {
                    pF.Set("password", connection.GetConnectionProperty("password"));
                }

                // WS-Trust
                string samlResponse = SamlAuthenticator.GetSamlAssertion(pF, pF, connection.Connection());
                if (StringHelper.IsNullOrEmpty(samlResponse))
                {
                    throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder()
                        .WithMessage("Failed to get ws-trust assertion.")
                        .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                        .WithCode(EvdeFen.Sql.ErrorCodes.OAUTH_NO_ACCESS_TOKEN)
                        .BuildDefaults());
                }

                // base64 encode the saml response
                pF.Set("verifier", StringHelper.Base64Encode(samlResponse));
            }

            // handle JWT signature
            // add data from the client fro the time
            pF.Set("OAuthJWTNotBeforeTime", connection.GetConnectionProperty("OAuthJWTNotBeforeTime"));
            // The three JWT time values are copied every time, even when blank, so the offline
            // path of SetOAuthJWTAssertionProperties can read the not-before time from pF.
            pF.Set("OAuthJWTIssuedAt", connection.GetConnectionProperty("OAuthJWTIssuedAt"));
            pF.Set("OAuthJWTExpiration", connection.GetConnectionProperty("OAuthJWTExpiration"));

            // override settings for the auth schemes that are natively supported with JWT signatures
            if (StringHelper.IsKeyMatch(authscheme, "OAUTHJWT") || StringHelper.IsKeyMatch(authscheme, "AzureServicePrincipalCert") ||
                (StringHelper.IsOneOf(new string[]
                {
                    "AzureServicePrincipal", "AzureAd", "oauth", "auto", "AzureADOpenID"
                }, authscheme)
                && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("oauthjwtcert"))))
            {
                // A certificate assertion is always built for OAUTHJWT and
                // AzureServicePrincipalCert, and for AzureServicePrincipal, AzureAd, oauth, auto
                // and AzureADOpenID only when a JWT certificate is configured.
                SetOAuthJWTAssertionProperties(connection.Connection(), pF);
            }

            // With exec the authenticator runs the flow itself and null is returned; otherwise the
            // token rows are collected below.
            if (exec)
            {
                ((OAuthAuthenticator)parameters).AddOAuthParams(a, pF);
                token = null;
            }
            else
            {
                // Connection properties are attached before GetAuthParams so the collecting call
                // sees them.
                parameters.SetConnectionProperties(connection);

                IPropertyBag[] rt = parameters.GetAuthParams(a, pF);
                if (rt.Length > 0)
                {
                    token = rt[0].Get("OAuthAccessToken");
                }
                else
                {
                    throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder()
                        .WithMessage("Unable to retrieve access token.")
                        .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                        .WithCode(EvdeFen.Sql.ErrorCodes.OAUTH_NO_ACCESS_TOKEN)
                        .BuildDefaults());
                }
            }

            return token;
        }

        /// <summary>
        /// Fills pF with what is needed to sign a client assertion: RS256 with an x5t header, three
        /// extra claims at fixed indexes (0 nbf, 1 jti, 2 sub), issuer, subject filter, client_id,
        /// assertion type, grant type and audience. It throws for a CODE grant or the AzureAD
        /// scheme, and when no tenant is set.
        /// </summary>
        private static void SetOAuthJWTAssertionProperties(EvdeFen.Sql.IDataConnection connection, IPropertyBag pF)
        {
            // get the issuer and default to the client id
            string issuer = StringHelper.NullToEmpty(connection.GetConnectionProperty("OAuthJWTIssuer"),
                connection.GetConnectionProperty("oauthclientid"));
            string authscheme = connection.GetConnectionProperty("authscheme");
            // offline test mode
            bool exec = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("HTTPTestFile")) ||
                           !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("GenerateHTTPTestFile"));
            // Build up JWT Signature
            pF.Set("jwt_signature_algorithm", "RS256");
            pF.Set("jwt_extraHeaderParams", "x5t");
            pF.Set("jwt_extraHeaderParamsValue", AzureAuthenticator.BuildJwtAssertion(connection));
            // In test-file mode (HTTPTestFile or GenerateHTTPTestFile set) nbf comes from
            // OAuthJWTNotBeforeTime and jti is a fixed text, so recorded requests repeat exactly;
            // otherwise nbf is the current Unix time and jti a new GUID.
            string nbf = exec
                ? pF.Get("OAuthJWTNotBeforeTime") : DateValue.Now().ToUnixTime().ToString();
            // Claim names and values are parallel lists: the name and value at the same index form
            // one claim.
            pF.SetAt("jwt_extraClaimParams", "nbf", 0);
            pF.SetAt("jwt_extraClaimParamsValue", nbf, 0);
            string guid = exec ? "offline-test-guid" : StringHelper.NewGuid();
            pF.SetAt("jwt_extraClaimParams", "jti", 1);
            pF.SetAt("jwt_extraClaimParamsValue", guid, 1);
            // default to the client_id if no issuer was provided
            pF.SetAt("jwt_extraClaimParams", "sub", 2);
            pF.SetAt("jwt_extraClaimParamsValue", issuer, 2);

            // add additional required values explained here (not done automtically in the UDL since this is specific to azure
            // https://docs.microsoft.com/en-us/azure/active-directory/develop/active-directory-certificate-credentials#assertion-format
            pF.Set("jwt_assertion_name", "client_assertion");
            // When generating the offline tests, make sure that we don't need to get a particular cert
            pF.Set("jwt_cert_subject", StringHelper.NullToEmpty(connection.GetConnectionProperty("OAuthJWTSubject"), "*"));
            // The issuer falls back to the client id when OAuthJWTIssuer is empty, and the same
            // value is used as sub, jwt_issuer and client_id.
            pF.Set("jwt_issuer", issuer);
            pF.Set("param:client_id", issuer);


            // check the authscheme and override the default grant_type since JWT does not have an authscheme, 
            // client_assertion_type is required for MSFT but not others
            pF.Set("param:client_assertion_type",
                "urn:ietf:params:oauth:client-assertion-type:jwt-bearer");

            // AD requires client_assertion instead of client_secret
            string grant = StringHelper.NullToEmpty(pF.Get("GrantType"), connection.GetConnectionProperty("oauthgranttype"));
            // A CLIENT grant or a service-principal or JWT scheme sends client_credentials; a CODE
            // grant or the AzureAD scheme throws; any other grant leaves grant_type as already
            // set.
            if (StringHelper.IsKeyMatch(grant, "CLIENT") ||
                StringHelper.IsOneOf(new string[]
                {"AzureServicePrincipal", "AzureServicePrincipalCert", "OAuthJWT"}, authscheme))
            {
                pF.Set("param:grant_type", "client_credentials");
            }
            else if (StringHelper.IsKeyMatch(grant, "CODE") || StringHelper.IsKeyMatch(authscheme, "AzureAD"))
            {
                // The "AzureAD" flow does not support "code grant type.
                throw DriverErrors.CreateFromRecord(
                    new EvdeFen.Sql.ErrorRecord.Builder().WithMessage("Azure AD certificate authentication is not supported for Authorization Code grant type. Set AuthScheme to AzureServicePrincipalCert to use certificate authentication with the Client Credentials grant type.")
                        .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                        .WithCode(EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG).BuildDefaults());
            }

            // Checked after the grant type, so a CODE grant reports its own error even when the
            // tenant is also missing.
            string tenant = connection.GetConnectionProperty(AzureAdOAuthAuthenticator.AzureTenantKey);
            if (StringHelper.IsNullOrEmpty(tenant))
            {
                throw DriverErrors.CreateFromRecord(
                    new EvdeFen.Sql.ErrorRecord.Builder().WithMessage("When connecting with Azure AD Certificate Authentication, the AzureTenant must be specified!")
                        .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                        .WithCode(EvdeFen.Sql.ErrorCodes.OAUTH_MISSING_PROP).BuildDefaults());
            }
            // Construct the JWT Audience Domain.
            string endPointSuffix = StringHelper.NullToEmpty(connection.GetConnectionProperty("AzureEnvironment"), "GLOBAL");
            // use the 2.0 endpoint only if it was selected; otherwise use the 1.0 version
            int authenticationEndpointMode = StringHelper.IsKeyMatch(pF.Get("OAuthEndpointVersion"), "2.0") ? 2 : 1;
            // The audience comes from the environment (GLOBAL when unset), the tenant and the
            // endpoint version; an OAuthEndpointVersion of "2.0" selects mode 2, any other value
            // or none selects mode 1.
            string audience = AzureEnvironmentHelper.GetJwtAudience(endPointSuffix, tenant, authenticationEndpointMode);
            pF.Set("jwt_audience", audience);
        }

        /// <summary>
        /// Defaults to the authenticator's API base URL, which ResolveAccessToken also uses as the
        /// managed-identity Resource; subclasses can override it.
        /// </summary>
        virtual public string GetRedirectUrl(EvdeFen.Sql.IDataConnection connection, AzureAuthenticator clientManager)
        {
            return clientManager.GetApiBaseUrl();
        }

        public virtual void Run(IDocumentStore context)
        {
        }

        public string GetDescription()
        {
            return "";
        }

        public AzureOAuthBase()
        {
        }
        
    }
    /// <summary>
    /// Token flow bound to PowerBiAuthenticator; its Run is declared with new and starts
    /// AuthenticateWithContext with a fresh authenticator.
    /// </summary>
    internal class AzureOAuth
        : AzureOAuthBase, AuthRequest
    {
        public new void Run(IDocumentStore a)
        {
            AuthenticateWithContext(a, new PowerBiAuthenticator());
        }
        
        public AzureOAuth()
        {

        }
    }
    /// <summary>
    /// Interactive flow base: unlike ResolveAccessToken it checks no scheme or tenant and always
    /// sets a prompt, ending in AddTokenParams.
    /// </summary>
    internal class OAuthPromptBase
        : AuthRequest
    {
        public void AuthenticateWithPrompt(IDocumentStore a, AzureAuthenticator cx)
        {
            IPropertyBag context = cx.CreateAuthSettings(a);
            EvdeFen.Sql.IDataConnection connection = (EvdeFen.Sql.IDataConnection)a.GetObject("connection");
            AzureAdOAuthAuthenticator parameters = new AzureAdOAuthAuthenticator(this.GetRedirectTarget(connection, cx), context);
            // Same rule as the grant flow: embedded keys are set unless the grant type is CLIENT.
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthGrantType")) || !StringHelper.IsKeyMatch(connection.GetConnectionProperty("OAuthGrantType"), "CLIENT"))
            {
                parameters.EmbeddedClientIdKey = cx.GetTokenAudience();
                ((OAuthAuthenticator)parameters).EmbeddedClientSecretKey = cx.GetRedirectUri();
            }
            parameters.UseHostedCallback = StringHelper.ToBoolean(context.Get("iscdataapp"), StringHelper.ToBoolean(context.Get("UseCDataCallback"), false));
            // A prompt is always sent here, whatever the grant; e.g. no prompt set gives
            // "select_account".
            string prompt = context.Get("prompt");
            if (StringHelper.IsNullOrEmpty(prompt))
            {
                prompt = "select_account";
            }

            // set the value here and handle append outside of the exec
            context.Set("param:prompt", prompt.ToLower());
            // Called last so the embedded keys, callback flag and prompt are all in place.
            parameters.AddTokenParams(a, context);
        }

        /// <summary>
        /// Defaults to the authenticator's API base URL; subclasses can override it to change the
        /// redirect target.
        /// </summary>
        public virtual string GetRedirectTarget(EvdeFen.Sql.IDataConnection connection, AzureAuthenticator clientManager)
        {
            return clientManager.GetApiBaseUrl();
        }

        public virtual void Run(IDocumentStore context)
        {

        }

        public string GetDescription()
        {
            return "";
        }

        public OAuthPromptBase()
        {
        }
        
    }
    /// <summary>
    /// Prompt flow bound to PowerBiAuthenticator; its Run is declared with new and starts
    /// AuthenticateWithPrompt with a fresh authenticator.
    /// </summary>
    internal class OAuthPrompt
        : OAuthPromptBase, AuthRequest
    {
        public new void Run(IDocumentStore a)
        {
            AuthenticateWithPrompt(a, new PowerBiAuthenticator());
        }
        
        public OAuthPrompt()
        {
        }
    }


    /// <summary>
    /// Per-connection workspace cache: the optional name filter from the Workspace property, the
    /// discovered entries keyed by name, and a cached key array. It is stored in the connection's
    /// result cache under "xmla_workspaces", so every caller on one connection shares a single
    /// instance.
    /// </summary>
    internal class WorkspaceCatalog
        : IReleasable
    {
        /// <summary>
        /// Returns the shared instance, creating it on first use. A list such as "Sales,Finance"
        /// becomes the filter map with each name mapped to itself; an empty property leaves the map
        /// null, which allows every workspace.
        /// </summary>
        public static WorkspaceCatalog FromConnection(DataConnection con)
        {
            IHandlerRegistry storage = con.GetResultCache();
            WorkspaceCatalog utils = (WorkspaceCatalog)(object)storage.Get("xmla_workspaces");
            if (utils == null)
            {
                utils = new WorkspaceCatalog();
                string connection_workspace = con.GetConnectionProperty("workspace");

                if (!StringHelper.IsNullOrEmpty(connection_workspace))
                {
                    utils.WorkspaceMap = new KeyedMap<string, string>();

                    foreach (string element in StringHelper.SplitList(connection_workspace, ","))
                    {
                        utils.WorkspaceMap.Put(element, element);
                    }
                }

                storage.Put("xmla_workspaces", utils);
            }

            return utils;
        }

        /// <summary>
        /// Keys the entry by workspaceURL, or by objectId when the name is empty, and clears the
        /// cached key array so GetWorkspaceKeys rebuilds it.
        /// </summary>
        public WorkspaceCatalog.WorkspaceEntry AddWorkspace(string workspaceURL, string objectId)
        {
            if (workspaceURL.Equals(""))
            {
                workspaceURL = objectId;
            }
            WorkspaceCatalog.WorkspaceEntry workspace = new WorkspaceCatalog.WorkspaceEntry(workspaceURL, objectId);
            this.Workspaces.Put(workspaceURL, workspace);

            // wipe out any existing array info about workspaces
            CachedWorkspaceKeys = null;
            return workspace;
        }

        /// <summary>
        /// True only when the Workspace property named workspaces; ResolvePremiumWorkspaces uses it
        /// to treat a workspace without capacity as an error rather than skip it.
        /// </summary>
        public bool IsWorkspaceMapLoaded()
        {
            // the connection filter on workspace only includes specific workspace names
            return !(this.WorkspaceMap == null);
        }

        public bool IsWorkspaceAllowed(string name)
        {
            // the connection filter on workspace is not set at all (wildcard) or allows this workspace with an exact name
            return this.WorkspaceMap == null || this.WorkspaceMap.ContainsKey(name);
        }

        /// <summary>
        /// Builds the key array on first call and reuses it until AddWorkspace clears it; callers
        /// receive the cached array itself.
        /// </summary>
        public string[] GetWorkspaceKeys()
        {
            if (CachedWorkspaceKeys == null)
            {
                CachedWorkspaceKeys = StringHelper.GetKeys<string, WorkspaceCatalog.WorkspaceEntry>(Workspaces);
            }

            return CachedWorkspaceKeys;
        }

        public WorkspaceCatalog.WorkspaceEntry GetWorkspace(string w)
        {
            return Workspaces.Get(w);
        }

        /// <summary>
        /// Returns the part after the workspace prefix when id starts with dataset plus an
        /// underscore, else null; e.g. ("Sales", "Sales_Orders") gives "Orders" and ("Sales",
        /// "Finance_Orders") gives null. This check is case-sensitive, unlike the prefix checks
        /// elsewhere.
        /// </summary>
        public string ExtractCatalogName(string dataset, string id)
        {
            if (StringHelper.IsNullOrEmpty(dataset) || StringHelper.IsNullOrEmpty(id))
            {
                return null;
            }

            string splitter = dataset + "_";
            if (!id.StartsWith(splitter))
            {
                return null;
            }
            return id.Substring(dataset.Length + 1);
        }

        /// <summary>
        /// Writes a workspace's object id, name, XMLA URL, Azure server and raw FQDN into
        /// properties so the next catalog query targets that workspace;
        /// WorkspaceCatalogLister.ExecuteCatalogQuery reads these same keys back.
        /// </summary>
        public void WriteWorkspaceProperties(string name, IPropertyBag properties)
        {
            string id = null;
            WorkspaceCatalog.WorkspaceEntry workspace = Workspaces.Get(name);
            // The object id is set only for a non-blank name that is present in the map; otherwise
            // null is written.
            if (!StringHelper.IsNullOrEmpty(name) && Workspaces.ContainsKey(name))
            {
                id = workspace.GetObjectId();
            }
            properties.Set("_workspaceObjectID", id);
            properties.Set("_workspaceName", name);
            properties.Set("url", XmlaEndpointHelper.BuildXmlaUrl(workspace.GetRawFqdn()));
            properties.Set("azureserver", workspace.GetAzureServer());
            properties.Set("rawFQDN", workspace.GetRawFqdn());
        }

        public bool HasNoWorkspaces()
        {
            return Workspaces.Size() == 0;
        }

        public void Reset()
        {
            
        }


        /// <summary>
        /// Discovered entries, keyed by workspace name or by object id when the name was empty.
        /// </summary>
        public KeyedMap<string, WorkspaceCatalog.WorkspaceEntry> Workspaces = new KeyedMap<string, WorkspaceCatalog.WorkspaceEntry>();


        public WorkspaceCatalog()
        {
        }
        /// <summary>
        /// One workspace's ids and endpoint: capacity URL and capacity object id come from
        /// discovery, while raw FQDN and Azure server are filled after the cluster endpoint is
        /// resolved.
        /// </summary>
        public sealed class WorkspaceEntry
        {
            private string name;
            private string objectId;
            private string capacityObjectId;
            private string capacityUrl;
            private string rawFqdn;
            private string azureServer;

            public WorkspaceEntry(string name, string objectId)
            {
                this.name = name;
                this.objectId = objectId;
            }

            /// <summary>
            /// Both endpoint parts must be set; one alone does not count as cached.
            /// </summary>
            public bool HasCapacity()
            {
                return !StringHelper.IsNullOrEmpty(this.rawFqdn) && !StringHelper.IsNullOrEmpty(this.azureServer);
            }

            public string GetObjectId()
            {
                return this.objectId;
            }

            public string GetCapacityUrl()
            {
                return this.capacityUrl;
            }

            public string GetCapacityObjectId()
            {
                return this.capacityObjectId;
            }

            public string GetAzureServer()
            {
                return this.azureServer;
            }

            public string GetRawFqdn()
            {
                return this.rawFqdn;
            }

            public void SetCapacityObjectId(string a)
            {
                this.capacityObjectId = a;
            }

            public void SetCapacityUrl(string a)
            {
                this.capacityUrl = a;
            }

            public void SetRawFqdn(string a)
            {
                this.rawFqdn = a;
            }

            public void SetAzureServer(string a)
            {
                this.azureServer = a;
                return;
            }
        }

        /// <summary>
        /// Name filter from the Workspace property, or null to allow all workspaces; each key maps
        /// to the same name.
        /// </summary>
        public KeyedMap<string, string> WorkspaceMap;

        /// <summary>
        /// Cached result of GetWorkspaceKeys; null means it must be rebuilt.
        /// </summary>
        public string[] CachedWorkspaceKeys;
    }

    /// <summary>
    /// State shared by schema operations. Initialize must run first: it binds the store, a new
    /// property bag and the connection, and reads page size, timeout, session id, catalog and
    /// schema. The session helpers keep SessionId and the connection's "_sessionid" property in
    /// step, and the static helpers build escaped filter text.
    /// </summary>
    internal class SchemaOperationBase
    {

        internal protected void Initialize(IDocumentStore a)
        {
            Context = a;
            Properties = a.CreateProperties();
            StringHelper.SetErrorPaths(Properties, FaultPaths.FaultStringPaths, FaultPaths.FaultStringPaths);
            Connection = (DataConnection)a.GetObject("connection");
            // PageSize keeps its default of 1000 unless the connection gives a positive value;
            // Timeout takes whatever GetIntProperty returns with 60 as default.
            PageSize = GetPositiveIntProperty(Connection, "PageSize", PageSize);
            Timeout = Connection.GetIntProperty("Timeout", Timeout);
            SessionId = Connection.GetConnectionProperty("_sessionid");
            Catalog = Connection.GetConnectionProperty("catalog");
            Schema = Connection.GetConnectionProperty("schema");
        }

        /// <summary>
        /// Zero or negative values fall back to the given default; e.g. PageSize 0 gives 1000,
        /// while 500 gives 500.
        /// </summary>
        private static int GetPositiveIntProperty(DataConnection connection, string name, int loginTimeout)
        {
            int num = connection.GetIntProperty(name, loginTimeout);
            int num2;

            if (num > 0)
            {
                num2 = num;
            }
            else
            {
                num2 = loginTimeout;
            }

            return num2;
        }

        /// <summary>
        /// Forgets the session locally and blanks it on the connection, so the next request starts
        /// a new one; CatalogQuery calls this after a retryable failure.
        /// </summary>
        internal protected void ClearSession()
        {
            SessionId = null;

            if (Connection != null)
            {
                Connection.SetConnectionProperty("_sessionid", "");
            }
        }

        /// <summary>
        /// Ignores blank ids and repeats of the current one, so a response without a session id
        /// leaves the existing session in place.
        /// </summary>
        internal protected void SetSessionId(string sessionId)
        {
            if (Connection != null && !StringHelper.IsNullOrEmpty(sessionId) && !sessionId.Equals(SessionId))
            {
                SessionId = sessionId;
                Connection.SetConnectionProperty("_sessionid", SessionId);
            }
        }

        /// <summary>
        /// Takes the session id from the first row only: SessionPending is cleared before reading,
        /// so later rows do nothing even when the first had no id.
        /// </summary>
        internal protected void RestoreSession(IPropertyBag row)
        {
            if (SessionPending)
            {
                SessionPending = false;

                string text = row.Get("sessionid");
                if (Connection != null && !StringHelper.IsNullOrEmpty(text) && !text.Equals(SessionId))
                {
                    SessionId = text;
                    Connection.SetConnectionProperty("_sessionid", SessionId);
                }
            }
        }

        /// <summary>
        /// The catalogname input wins over the connection catalog; when both are empty the result
        /// is null, never an empty string.
        /// </summary>
        internal protected string GetCatalogName4(IDocumentStore query)
        {
            string text = StringHelper.NullToEmpty(query.GetInput("catalogname"), Catalog);
            string result;

            if (StringHelper.IsNullOrEmpty(text))
            {
                result = null;
            }
            else
            {
                result = text;
            }

            return result;
        }

        /// <summary>
        /// Adds one bracketed, escaped condition, opening with "where " on an empty builder and "
        /// and " otherwise; a blank value adds nothing. E.g. column "Name", op "=", value "O'Neil"
        /// on an empty builder gives where [Name] = 'O''Neil'.
        /// </summary>
        internal protected static void AppendFilter(SqlTextBuilder dest, string column, string op, string l)
        {
            if (!StringHelper.IsNullOrEmpty(l))
            {
                if (dest.Length() == 0)
                {
                    dest.Append("where ");
                }
                else
                {
                    dest.Append(" and ");
                }

                dest.Append("[").Append(EscapeIdentifier(column)).Append("] ").Append(op).Append(" '").Append(EscapeLiteral(l)).Append("'");
            }
        }

        public static void CopySessionId(IPropertyBag pF, DataConnection connection)
        {
            if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_sessionid")))
            {
                pF.Set("_sessionid", connection.GetConnectionProperty("_sessionid"));
            }
        }

        /// <summary>
        /// Doubles closing brackets so the name stays inside [ ]; e.g. a]b becomes a]]b.
        /// </summary>
        internal protected static string EscapeIdentifier(string val)
        {
            return val.Replace("]", "]]");
        }

        /// <summary>
        /// Doubles single quotes so the value stays inside a quoted literal; blank input is
        /// returned unchanged.
        /// </summary>
        internal protected static string EscapeLiteral(string val)
        {
            string v;

            if (!StringHelper.IsNullOrEmpty(val))
            {
                v = val.Replace("'", "''");
            }
            else
            {
                v = val;
            }

            return v;
        }


        /// <summary>
        /// Chooses which grouping names the measures table for the current input row and writes it
        /// as TableName. SplitMeasuresOn (default MeasureGroup, spaces removed) must mention
        /// MeasureGroup or DisplayFolder, and whichever starts the setting wins when the row has
        /// both. Returns false only when the row has neither a table name nor a display folder.
        /// </summary>
        internal protected static bool SplitMeasures(IDocumentStore context)
        {
            DataConnection connection = (DataConnection)context.GetObject("connection");
            string splitOn = StringHelper.NullToEmpty(connection.GetConnectionProperty("SplitMeasuresOn"), "MeasureGroup");
            splitOn = StringHelper.ReplaceAll(splitOn, " ", "");
            IPropertyBag tempcontext = context.GetInputProperties();

            // Order in the setting matters: "MeasureGroup,DisplayFolder" prefers the group,
            // "DisplayFolder,MeasureGroup" the folder.
            bool measureGroupFirst = StringHelper.StartsWithPrefix(splitOn, "MeasureGroup", true);
            bool splitOnMeasureGroup = StringHelper.ContainsIgnoreCase(splitOn, "MeasureGroup", true);
            bool splitOnDisplayFolder = StringHelper.ContainsIgnoreCase(splitOn, "DisplayFolder", true);

            if (!splitOnDisplayFolder && !splitOnMeasureGroup)
            {
                throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.DATA_SOURCE, EvdeFen.Sql.ErrorCodes.CORE_CONNECTION_CONFIG, "SplitMeasuresOn should include at least one of the following: 'MeasureGroup', 'DisplayFolder'"));
            }

            string tableName = tempcontext.Get("tablename");
            string displayFolder = tempcontext.Get("other:display_folder");
            if (StringHelper.IsNullOrEmpty(tableName) && StringHelper.IsNullOrEmpty(displayFolder))
            {
                // neither a table name nor a display folder is available, so don't calculate things
                return false;
            }

            if (!splitOnMeasureGroup)
            {
                tableName = null;
            }

            if (!splitOnDisplayFolder)
            {
                displayFolder = null;
            }

            // E.g. with "MeasureGroup,DisplayFolder", table "Sales" and folder "KPIs", Sales is
            // kept; with only folder "KPIs", the empty table lets the folder through.
            if (measureGroupFirst && !StringHelper.IsNullOrEmpty(tableName))
            {
                displayFolder = null;
            }
            else
            {
                if (!measureGroupFirst && !StringHelper.IsNullOrEmpty(displayFolder))
                {
                    tableName = null;
                }
            }

            // A surviving table name is used as is; a surviving folder is used and flagged as a
            // display folder.
            if (!StringHelper.IsNullOrEmpty(tableName))
            {
                tempcontext.Set("TableName", tableName);
            }
            else
            {
                if (!StringHelper.IsNullOrEmpty(displayFolder))
                {
                    tempcontext.Set("TableName", displayFolder);
                    tempcontext.Set("other:isdisplayfolder", "true");
                }
                else
                {
                    // Neither survived, e.g. SplitMeasuresOn is "DisplayFolder" and the row has
                    // only a table name: the row goes under Measures, flagged as a display folder
                    // because group splitting is off.
                    tempcontext.Set("TableName", "Measures");
                    if (!splitOnMeasureGroup)
                    {
                        tempcontext.Set("other:isdisplayfolder", "true");
                    }
                }
            }

            return true;
        }

        internal protected IDocumentStore Context = null;

        internal protected IPropertyBag Properties = null;

        internal protected DataConnection Connection = null;

        internal protected string SessionId = null;

        internal protected string Catalog = null;

        internal protected string Schema = null;

        internal protected int PageSize = 1000;

        internal protected int Timeout = 60;

        /// <summary>
        /// True until RestoreSession has handled its first row.
        /// </summary>
        internal protected bool SessionPending = true;

        public SchemaOperationBase()
        {
        }
    }
    /// <summary>
    /// Lists catalogs by sending a DBSCHEMA_CATALOGS statement through ExecuteWithHandler with this
    /// object as row handler; each row is registered in the shared CatalogCache and emitted. The
    /// response's session id is stored on the calling operation.
    /// </summary>
    internal class CatalogQuery
        : SchemaOperationBase, AuthRequest, BatchBase
    {
        public void QueryCatalogs(IDocumentStore a)
        {
            ExecuteCatalogQuery(a, Properties, this, Catalog);
        }

        private CatalogCache catalogCache;

        /// <summary>
        /// Initialize must come first because ApplyConnectionProperties and the query both use the
        /// Connection and Properties it sets.
        /// </summary>
        public void Run(IDocumentStore context)
        {
            Initialize(context);
            XmlaConnectionConfigurator.ApplyConnectionProperties(context, Properties, Connection);
            QueryCatalogs(context);
        }

        /// <summary>
        /// Query errors are recast as SQL_QUERY_NOT_SUPPORTED metadata errors marked as not fatal
        /// for metadata, keeping the original message.
        /// </summary>
        public void QueryCatalogWithFilter(IDocumentStore context, string c)
        {
            try
            {
                ExecuteCatalogQuery(context, Properties, this, c);
            }
            catch (CodedException mse)
            {
                throw DriverErrors.Refine(mse, new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.METADATA, EvdeFen.Sql.ErrorCodes.SQL_QUERY_NOT_SUPPORTED, StringHelper.GetMessage(mse))).SetFatalForMetadata(false);
            }
        }

        /// <summary>
        /// Initializes only when Run was not called, loads the cache, and narrows the statement to
        /// one catalog when c is given, also setting it as pF's catalog; e.g. c = "Sales" adds
        /// WHERE [CATALOG_NAME] = 'Sales'. The rename map turns CATALOG_NAME into BaseCatalogName,
        /// the name OnCatalogRow reads.
        /// </summary>
        public virtual void ExecuteCatalogQuery(IDocumentStore context, IPropertyBag pF, SchemaOperationBase client, string c)
        {
            try
            {
                if (Context == null)
                {
                    Initialize(context);
                }

                catalogCache = CatalogCache.GetOrLoad(context, pF, false);
                string text = "select [CATALOG_NAME] from $system.DBSCHEMA_CATALOGS";

                // single one I want
                if (!StringHelper.IsNullOrEmpty(c))
                {
                    text = text + " WHERE [CATALOG_NAME] = '" + EscapeLiteral(c) + "'";
                    pF.Set("catalog", c);
                }

                pF.Set("command_statement", text);
                PropertyBag tempMapping = new PropertyBag();
                tempMapping.Add("CATALOG_NAME", "BaseCatalogName");
                context.SetObject("renamemap", tempMapping);

                ExecuteCommand qb1 = new ExecuteCommand();
                context.ExecuteWithHandler(qb1, pF, this);
                // The response text is treated as the session id; SetSessionId ignores it when
                // blank or unchanged.
                client.SetSessionId(qb1.GetResponseText());
            }
            catch (CodedException m)
            {
                // Retryable errors drop the session so a retry starts a new one; the error is
                // rethrown in every case.
                if (DriverErrors.HasRetryBehavior(m))
                {
                    ClearSession();
                }

                throw;
            }
        }
        
        /// <summary>
        /// Registers a catalog in the cache, using its name as the second value when u is blank.
        /// </summary>
        protected internal void AddRestriction(string name, string u, string description)
        {
            if (StringHelper.IsNullOrEmpty(u))
            {
                u = name;
            }
            catalogCache.RegisterCatalog(name, u, description, null, null);
        }

        protected internal void AddDetailedRestriction(string name, string u, string description, string rawFqdn, string azureServer)
        {
            if (StringHelper.IsNullOrEmpty(u))
            {
                u = name;
            }
            catalogCache.RegisterCatalog(name, u, description, rawFqdn, azureServer);
        }

        /// <summary>
        /// Registers the row's catalog with no description or endpoint, then emits the row
        /// unchanged.
        /// </summary>
        virtual public void OnCatalogRow(IPropertyBag row)
        {
            AddRestriction(row.Get("BaseCatalogName"), null, null);
            Context.EmitRow();
        }

        public string GetDescription()
        {
            return "";
        }

        public CatalogQuery()
        {
            
        }
    }
    /// <summary>
    /// Lists catalogs across all workspaces: it requires a token, then for each workspace key
    /// points Properties at that workspace and runs the filtered catalog query, renaming each
    /// result to workspace_dataset.
    /// </summary>
    internal class WorkspaceCatalogLister
        : CatalogQuery, BatchBase, AuthRequest
    {
        public void Run(IDocumentStore context)
        {
            Initialize(context);
            // requireToken is true because workspace discovery and endpoint lookups send the
            // access token.
            ConnectionSetup.PopulateOAuthSettings(context, this.Properties, this.Connection, true);
            // iterate the list of workspaces in the connection
            WorkspaceCatalog powerBIWorkspaceUtils = WorkspaceCatalog.FromConnection(Connection);
            string catalog = Connection.GetConnectionProperty("catalog");

            // iterate over each workspace and execute the getCatalog function to retrieve list of datasets
            foreach (string wkey in powerBIWorkspaceUtils.GetWorkspaceKeys())
            {
                try
                {
                    string dsname = null;

                    // if the connection mode forces a catalog
                    if (!StringHelper.IsNullOrEmpty(catalog))
                    {
                        // but no catalog set in the map
                        dsname = powerBIWorkspaceUtils.ExtractCatalogName(wkey, catalog);
                        // With catalog "Sales_Orders", workspace "Sales" queries only dataset
                        // "Orders" and every other workspace is skipped.
                        if (dsname == null)
                        {
                            // then don't use it in the getCatalogs call
                            continue;
                        }
                    }
                    // update the client map to use it in the call to getCatalogs
                    powerBIWorkspaceUtils.WriteWorkspaceProperties(wkey, this.Properties);
                    this.QueryCatalogWithFilter(context, dsname);
                }
                catch (CodedException mse)
                {
                    // Retryable errors, and those HandleMetadataException reports should
                    // propagate, stop the listing; any other error is logged at level 1 and the
                    // next workspace is tried.
                    if (DriverErrors.HasRetryBehavior(mse))
                    {
                        throw;
                    }
                    if (DataConnection.HandleMetadataException(this.Connection, mse))
                    {
                        throw;
                    }

                    this.Connection.LogMessage(1, LogModule.MetaSchema, "Failed to list catalogs from workspace with key '" + wkey + "': " + StringHelper.GetMessage(mse), new object[0]);
                }
            }
        }
        // capture the workspace properties before querying the catalogs
        public override void ExecuteCatalogQuery(IDocumentStore context, IPropertyBag pF, SchemaOperationBase client, string c)
        {
            // OnCatalogRow needs these values for every row, and Properties is overwritten for the
            // next workspace; a null workspace name still gives the prefix "_".
            this.workspaceObjectId = pF.Get("_workspaceObjectID");
            this.workspacePrefix = pF.Get("_workspaceName") + "_";
            this.rawFqdn = pF.Get("rawFQDN");
            this.azureServer = pF.Get("azureserver");

            base.ExecuteCatalogQuery(context, pF, client, c);
        }

        override public void OnCatalogRow(IPropertyBag row)
        {
            // E.g. workspace "Sales" and dataset "Orders" give output "Sales_Orders", registered
            // with "Orders" as the plain name, the workspace object id in the description slot,
            // and this workspace's FQDN and server.
            string dbname = row.Get("BaseCatalogName");

            // prepend the workspace to the dataset name to avoid collisions
            Context.SetOutput("BaseCatalogName", workspacePrefix + dbname);

            AddDetailedRestriction(workspacePrefix + dbname, dbname, workspaceObjectId, rawFqdn, azureServer);

            Context.EmitRow();
        }

        /// <summary>
        /// Object id of the workspace being queried, set in ExecuteCatalogQuery.
        /// </summary>
        private string workspaceObjectId;

        /// <summary>
        /// Workspace name plus underscore, prepended to each dataset name.
        /// </summary>
        private string workspacePrefix;

        /// <summary>
        /// Raw FQDN of the current workspace, stored with each registered catalog.
        /// </summary>
        private string rawFqdn;

        /// <summary>
        /// Azure server of the current workspace, stored with each registered catalog.
        /// </summary>
        private string azureServer;

        public WorkspaceCatalogLister()
        {
        }
    }

}
