/*
 * Specializes the generic OAuth flow for Azure AD and ADFS. It keeps endpoint URL templates, picks
 * one by endpoint version or by the presence of an ADFS server, and fills in the tenant or ADFS
 * server to get the authorization, token and refresh URLs. The constructor builds templates for
 * the chosen environment and stores either scope or resource. During the base flow,
 * LoadConnectionSettings resolves tenant and ADFS server and recomputes the URLs, and
 * BuildRequestParams adds resource or scope and settles the grant type from the auth scheme.
 * isAdminConsent, set only by AddOAuthParams, switches the authorization URL to the admin consent
 * template.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    internal class AzureAdOAuthAuthenticator : OAuthAuthenticator
    {
        /// <summary>
        /// Index 0 serves endpoint version 1.0, index 1 version 2.0 and index 2 an ADFS server, as
        /// UpdateEndpointUrls chooses them, and {0} takes the tenant or ADFS server. The only
        /// constructor replaces all four arrays, so these initial values never outlast
        /// construction.
        /// </summary>
        public string[] AuthorizationUrls = new string[3] {
            "https://login.microsoftonline.com/{0}/oauth2/authorize",
            "https://login.microsoftonline.com/{0}/oauth2/v2.0/authorize",
            "{0}/adfs/oauth2/authorize"
        };

        public string[] TokenUrls = new string[3] {
            "https://login.microsoftonline.com/{0}/oauth2/token",
            "https://login.microsoftonline.com/{0}/oauth2/v2.0/token",
            "{0}/adfs/oauth2/token"
        };

        public string[] RefreshTokenUrls = new string[3] {
            "https://login.microsoftonline.com/{0}/oauth2/token",
            "https://login.microsoftonline.com/{0}/oauth2/v2.0/token",
            "{0}/adfs/oauth2/token"
        };

        /// <summary>
        /// Only two entries are needed because UpdateEndpointUrls reads admin consent templates
        /// only on its non-ADFS branch, where the index is 0 or 1.
        /// </summary>
        public string[] AdminConsentUrls = new string[2] {
            "https://login.microsoftonline.com/{0}/adminconsent",
            "https://login.microsoftonline.com/{0}/v2.0/adminconsent"
        };

        public static string AdfsServerKey;

        public static string ApiVersionKey;

        public static string IncludeNavigationPropertiesKey;

        public static string AzureTenantKey;

        public static string TenantKey;

        public static string UseDeprecatedTenantKey;

        public static string DefaultRedirectUrl;

        /// <summary>
        /// Only a match with 2.0 changes behavior: scope instead of resource, index 1 templates and
        /// client scope rewriting. Any other value, null included, behaves as version 1.0.
        /// </summary>
        private string EndpointVersion;

        /// <summary>
        /// Null until LoadConnectionSettings reads the connection's authscheme. BuildRequestParams
        /// and ValidateCredentials branch on it, so they depend on that call having run first.
        /// </summary>
        private string AuthScheme;

        public string AdfsServer = null;

        public string AzureAdResource = null;

        /// <summary>
        /// Stays common unless LoadConnectionSettings finds a tenant value, and client-credential
        /// requests reject common.
        /// </summary>
        public string Tenant = "common";

        public string Scope = null;

        private bool isAdminConsent = false;

        static AzureAdOAuthAuthenticator()
        {
            AdfsServerKey = "ADFSServer";
            ApiVersionKey = "ApiVersion";
            IncludeNavigationPropertiesKey = "IncludeNavigationProperties";
            AzureTenantKey = "AzureTenant";
            TenantKey = "Tenant";
            UseDeprecatedTenantKey = "UseDeprecatedTenant";
            DefaultRedirectUrl = "http://localhost:33333";
        }

        public AzureAdOAuthAuthenticator(string resource, IPropertyBag parameters)
        {
            EndpointVersion = parameters.jl("oauthendpointversion");
            OAuthVersion = "2.0";
            // The environment comes from the AzureEnvironment parameter, with GLOBAL passed as the
            // second argument.
            string environment = StringHelper.NullToEmpty(parameters.jl("AzureEnvironment"), "GLOBAL");
            string[] urls = new string[3];
            // Slots 0 and 1 come from AzureEnvironmentHelper calls that pass 1 and 2. They line up
            // with the index UpdateEndpointUrls uses for endpoint versions 1.0 and 2.0, and slot 2
            // keeps the ADFS template.
            urls[0] = AzureEnvironmentHelper.P(environment, "{0}", 1);
            urls[1] = AzureEnvironmentHelper.P(environment, "{0}", 2);
            urls[2] = "{0}/adfs/oauth2/authorize";
            AuthorizationUrls = urls;
            urls = new string[3];
            urls[0] = AzureEnvironmentHelper.y(environment, "{0}", 1);
            urls[1] = AzureEnvironmentHelper.y(environment, "{0}", 2);
            urls[2] = "{0}/adfs/oauth2/token";
            TokenUrls = urls;
            urls = new string[3];
            urls[0] = AzureEnvironmentHelper.y(environment, "{0}", 1);
            urls[1] = AzureEnvironmentHelper.y(environment, "{0}", 2);
            urls[2] = "{0}/adfs/oauth2/token";
            RefreshTokenUrls = urls;
            urls = new string[2];
            urls[0] = AzureEnvironmentHelper.m(environment, "{0}", 1);
            urls[1] = AzureEnvironmentHelper.m(environment, "{0}", 2);
            AdminConsentUrls = urls;
            // At this point AdfsServer is unset and Tenant is still common, so with version 2.0
            // the URLs are index 1 filled with common. LoadConnectionSettings recomputes them once
            // the real tenant is known.
            UpdateEndpointUrls();
            SetErrorPathDefaults(parameters);
            // Only one of Scope and AzureAdResource is set here. BuildRequestParams sends the
            // resource in preference to the scope, although LoadConnectionSettings can still set
            // the resource later from the connection.
            if (StringHelper.IsKeyMatch(EndpointVersion, "2.0"))
            {
                Scope = parameters.jl("scope");
            }
            else
            {
                AzureAdResource = resource;
            }
        }

        /// <summary>
        /// Hides the non-virtual base AddOAuthParams, so it runs only through a reference typed as
        /// this class. Setting the flag first makes UpdateEndpointUrls pick the admin consent
        /// template and makes BuildRequestParams end with the CODE grant. Nothing clears the flag,
        /// so later calls on the instance keep the admin consent URL.
        /// </summary>
        public void AddOAuthParams(IDocumentStore store, IPropertyBag parameters)
        {
            isAdminConsent = true;
            GrantType = "CODE";
            ApplyOAuthParams(store, parameters, new wEM());
        }

        /// <summary>
        /// Static, so callers can apply the error-path settings to a parameter bag without an
        /// instance. The paths point at the error description and error codes fields of a JSON
        /// response.
        /// </summary>
        public static void SetErrorPathDefaults(IPropertyBag parameters)
        {
            parameters.Mr("errormessagepath", "/json/error_description");
            parameters.Mr("errorcodepath", "/json/error_codes");
        }

        protected internal override void LoadConnectionSettings(IDocumentStore store, IPropertyBag parameters)
        {
            IDataConnection dataConnection = (IDataConnection)store.jo("connection");
            // Properties injected through SetConnectionProperties take precedence over wrapping
            // the store's connection.
            IConnectionProperties connectionProperties = ((ConnectionProperties != null) ? ConnectionProperties : ((IConnectionProperties)new DataConnectionProperties(dataConnection)));
            AuthScheme = connectionProperties.GetConnectionProperty("authscheme");
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("AzureADResource")))
            {
                AzureAdResource = connectionProperties.GetConnectionProperty("AzureADResource");
            }
            // Tenant precedence is the Tenant property, then the Tenant parameter (both only while
            // useDeprecatedTenant holds), then the AzureTenant property, then the AzureTenant
            // parameter. For example, Tenant "a" with AzureTenant "b" and the flag false gives
            // "b". If nothing matches, Tenant keeps its current value.
            bool useDeprecatedTenant = StringHelper.Qc(parameters.jl(UseDeprecatedTenantKey), true);
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty(TenantKey)) && useDeprecatedTenant)
            {
                Tenant = connectionProperties.GetConnectionProperty(TenantKey);
            }
            else if (!StringHelper.IsNullOrEmpty(parameters.jl(TenantKey)) && useDeprecatedTenant)
            {
                Tenant = parameters.jl(TenantKey);
            }
            else if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty(AzureTenantKey)))
            {
                Tenant = connectionProperties.GetConnectionProperty(AzureTenantKey);
            }
            else if (!StringHelper.IsNullOrEmpty(parameters.jl(AzureTenantKey)))
            {
                Tenant = parameters.jl(AzureTenantKey);
            }
            // A non-empty ADFS server makes UpdateEndpointUrls use index 2 and ignore the tenant.
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty(AdfsServerKey)))
            {
                AdfsServer = StringHelper.ua(connectionProperties.GetConnectionProperty(AdfsServerKey), true);
            }
            // Recomputes the URLs with the resolved tenant and ADFS server before the base runs.
            if (!StringHelper.IsNullOrEmpty(Tenant))
            {
                UpdateEndpointUrls();
            }
            // The base runs last, so explicit OAuthAuthorizationUrl, OAuthAccessTokenUrl and
            // OAuthRefreshTokenURL properties override the derived URLs. The base may also replace
            // GrantType based on the auth scheme.
            base.LoadConnectionSettings(store, parameters);
        }

        protected internal override void BuildRequestParams(IDocumentStore store, IPropertyBag parameters)
        {
            // The granttype parameter is taken only when no grant type is set yet. The base call
            // below may still replace it with the store's granttype.
            if (GrantType == null && !StringHelper.IsNullOrEmpty(parameters.jl("granttype")))
            {
                GrantType = parameters.jl("granttype");
            }
            // The resource wins over the scope, and the scope is skipped for the PASSWORD grant.
            if (!StringHelper.IsNullOrEmpty(AzureAdResource))
            {
                parameters.ME("oauthparam:resource", AzureAdResource);
                parameters.ME("param:resource", AzureAdResource);
            }
            else if (!StringHelper.IsNullOrEmpty(Scope) && !StringHelper.IsKeyMatch(GrantType, "PASSWORD"))
            {
                parameters.ME("oauthparam:scope", Scope);
                parameters.ME("param:scope", Scope);
            }
            // The scheme is captured before the base call, which rewrites parameters.
            string scheme = StringHelper.NullToEmpty(parameters.jl(""), AuthScheme);
            base.BuildRequestParams(store, parameters);
            // Runs after the base call because AddJwtParams in the builder may have set
            // oauth_use_jwt from the connection.
            if (StringHelper.IsKeyMatch(scheme, "AzureADOpenID"))
            {
                parameters.ME("oauth_use_jwt", "false");
            }
            // Replaces the authscheme the builder copied from the connection.
            parameters.ME("authscheme", "NONE");
            if (GrantType != null && StringHelper.IsKeyMatch(GrantType, "CLIENT"))
            {
                if (StringHelper.IsKeyMatch(EndpointVersion, "2.0"))
                {
                    if (!StringHelper.IsNullOrEmpty(Scope) && !Scope.Contains("/.default") && Scope.IndexOf("https://") > -1)
                    {
                        string[] scopes = StringHelper.IsKeyMatch(Scope, true, ' ');
                        for (int i = 0; i < scopes.Length; i++)
                        {
                            if (scopes[i].IndexOf("https://") == 0)
                            {
                                string value = "https://" + StringHelper.fY(scopes[i]) + "/.default";
                                parameters.ME("oauthparam:scope", value);
                                parameters.ME("param:scope", value);
                                break;
                            }
                        }
                    }
                    parameters.ME("other_options", " ");
                }
                // Client credentials need a concrete tenant, so the default common tenant is
                // refused with a coded 500 error.
                if (Tenant.Equals("common"))
                {
                    throw new CodedException("500", "When the client credential grant type, the Tenant must be specified!");
                }
            }
            // The auth scheme overrides any grant type chosen earlier. Service principal schemes
            // force CLIENT, AzurePassword gives PASSWORD unless the GrantType parameter is SAML_1,
            // and otherwise a missing grant type or admin consent gives CODE.
            if (StringHelper.IsKeyMatch(AuthScheme, "AzureServicePrincipal") || StringHelper.IsKeyMatch(AuthScheme, "AzureServicePrincipalCert"))
            {
                GrantType = "CLIENT";
                parameters.ME("other_options", " ");
                parameters.ME("grant_type", "client");
            }
            else if (StringHelper.IsKeyMatch(AuthScheme, "AzurePassword"))
            {
                string grantType = "PASSWORD";
                string requestedGrantType = parameters.jl("GrantType");
                if (StringHelper.IsKeyMatch(requestedGrantType, "SAML_1"))
                {
                    grantType = requestedGrantType;
                }
                GrantType = grantType;
            }
            else if (GrantType == null || isAdminConsent)
            {
                GrantType = "CODE";
            }
        }

        private void UpdateEndpointUrls()
        {
            int index = (StringHelper.IsKeyMatch(EndpointVersion, "2.0") ? 1 : 0);
            if (!StringHelper.IsNullOrEmpty(AdfsServer))
            {
                index = 2;
                if (!AdfsServer.ToLower().StartsWith("http:") && !AdfsServer.ToLower().StartsWith("https:"))
                {
                    AdfsServer = "https://" + AdfsServer;
                }
                AuthorizationUrl = StringHelper.FormatString(AuthorizationUrls[index], AdfsServer);
                AccessTokenUrl = StringHelper.FormatString(TokenUrls[index], AdfsServer);
                RefreshTokenUrl = StringHelper.FormatString(RefreshTokenUrls[index], AdfsServer);
            }
            else
            {
                AuthorizationUrl = ((!isAdminConsent) ? StringHelper.FormatString(AuthorizationUrls[index], Tenant) : StringHelper.FormatString(AdminConsentUrls[index], Tenant));
                AccessTokenUrl = StringHelper.FormatString(TokenUrls[index], Tenant);
                RefreshTokenUrl = StringHelper.FormatString(RefreshTokenUrls[index], Tenant);
            }
        }

        protected internal override void ValidateCredentials()
        {
            // JWT certificate, PASSWORD and SAML_1 flows need no client credentials, so no checks
            // are run for them.
            if (!StringHelper.IsNullOrEmpty(JwtCertificate) || StringHelper.IsKeyMatch(GrantType, "PASSWORD") || StringHelper.IsKeyMatch(GrantType, "SAML_1"))
            {
                return;
            }
            // The AzureADPKCE scheme needs only a client id, while every other scheme needs both
            // the id and the secret. ClientId and ClientSecret are filled by BuildRequestParams,
            // so this must run after it.
            bool isPkce = StringHelper.IsKeyMatch("AzureADPKCE", AuthScheme);
            if (isPkce && StringHelper.IsNullOrEmpty(ClientId))
            {
                throw OAuthErrors.CreateAuthorizationError("The OAuthClientId value must be specified.");
            }
            if (!isPkce && (StringHelper.IsNullOrEmpty(ClientId) || StringHelper.IsNullOrEmpty(ClientSecret)))
            {
                throw OAuthErrors.CreateAuthorizationError("The OAuthClientId and OAuthClientSecret values must be specified.");
            }
        }
    }
}
