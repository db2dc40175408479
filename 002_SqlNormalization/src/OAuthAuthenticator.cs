/*
 * Drives a generic OAuth request. Each public entry point writes PushExtraOAuthParams as false and
 * then runs two steps. LoadConnectionSettings copies URLs, version, grant type and JWT certificate
 * from connection properties into fields. BuildRequestParams writes those fields into the
 * parameter bag, has OAuthParameterBuilder add tokens and client details, and reads client id,
 * secret and callback back. The shared steps then check the required URLs, copy values from the
 * store and call ValidateCredentials before passing the request to the store. The two settings
 * methods and ValidateCredentials are virtual, so subclasses change the steps while the order
 * stays fixed.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    internal class OAuthAuthenticator
    {
        public string CallbackUrl = null;

        public string ClientId = null;

        public string ClientSecret = null;

        public string GrantType = null;

        public string OAuthVersion = null;

        public string AuthorizationUrl = null;

        public string AccessTokenUrl = null;

        public string RequestTokenUrl = null;

        public string RefreshTokenUrl = null;

        public string EmbeddedClientSecretKey = null;

        public string EmbeddedClientIdKey = null;

        /// <summary>
        /// Copied from the builder's static default when the object is created, and passed back to
        /// the builder as the last fallback for callback_url.
        /// </summary>
        public string DefaultCallbackUrl = OAuthParameterBuilder.DefaultCallbackUrl;

        public string JwtCertificate = null;

        public bool UseHostedCallback = false;

        /// <summary>
        /// When null, each settings method wraps the store's connection in a new
        /// DataConnectionProperties.
        /// </summary>
        protected internal IConnectionProperties ConnectionProperties = null;

        /// <summary>
        /// Uses ApplyOAuthParams with an OAuthTokenCommand. GetAuthParams returns the array from
        /// store.Xa instead, and AddTokenParams takes the ExecuteOAuthFlow path, which skips the
        /// authmode, verifier and state copying.
        /// </summary>
        public void AddOAuthParams(IDocumentStore store, IPropertyBag parameters)
        {
            parameters.ME("PushExtraOAuthParams", "false");
            ApplyOAuthParams(store, parameters, new OAuthTokenCommand());
        }

        public IPropertyBag[] GetAuthParams(IDocumentStore store, IPropertyBag parameters)
        {
            parameters.ME("PushExtraOAuthParams", "false");
            return GetAuthorizationParams(store, parameters, new OAuthTokenCommand());
        }

        public void AddTokenParams(IDocumentStore store, IPropertyBag parameters)
        {
            parameters.ME("PushExtraOAuthParams", "false");
            ExecuteOAuthFlow(store, parameters, new wEM());
        }

        /// <summary>
        /// Empty properties leave fields unchanged, so values set by a subclass constructor or a
        /// previous call survive.
        /// </summary>
        protected internal virtual void LoadConnectionSettings(IDocumentStore store, IPropertyBag parameters)
        {
            IDataConnection dataConnection = (IDataConnection)store.jo("connection");
            IConnectionProperties connectionProperties = ((ConnectionProperties != null) ? ConnectionProperties : ((IConnectionProperties)new DataConnectionProperties(dataConnection)));
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("OAuthVersion")))
            {
                OAuthVersion = connectionProperties.GetConnectionProperty("OAuthVersion");
            }
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("OAuthAuthorizationUrl")))
            {
                AuthorizationUrl = connectionProperties.GetConnectionProperty("OAuthAuthorizationUrl");
            }
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("OAuthAccessTokenUrl")))
            {
                AccessTokenUrl = connectionProperties.GetConnectionProperty("OAuthAccessTokenUrl");
            }
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("OAuthRequestTokenUrl")))
            {
                RequestTokenUrl = connectionProperties.GetConnectionProperty("OAuthRequestTokenUrl");
            }
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("OAuthRefreshTokenURL")))
            {
                RefreshTokenUrl = connectionProperties.GetConnectionProperty("OAuthRefreshTokenURL");
            }
            // An auth scheme mapping wins over OAuthGrantType. For example, authscheme OAuthClient
            // with OAuthGrantType REFRESH gives Client. With no match and no OAuthGrantType,
            // GrantType keeps its previous value.
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("authscheme")) && (StringHelper.IsKeyMatch("AzurePassword", connectionProperties.GetConnectionProperty("authscheme")) || StringHelper.IsKeyMatch("OAuthPassword", connectionProperties.GetConnectionProperty("authscheme"))))
            {
                GrantType = "Password";
            }
            else if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("authscheme")) && StringHelper.IsKeyMatch("OAuthClient", connectionProperties.GetConnectionProperty("authscheme")))
            {
                GrantType = "Client";
            }
            else if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("authscheme")) && StringHelper.IsKeyMatch("OAuthImplicit", connectionProperties.GetConnectionProperty("authscheme")))
            {
                GrantType = "Implicit";
            }
            else if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("authscheme")) && StringHelper.IsKeyMatch("OAuthSAML1", connectionProperties.GetConnectionProperty("authscheme")))
            {
                GrantType = "SAML_1";
            }
            else if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("authscheme")) && StringHelper.IsKeyMatch("OAuthSAML2", connectionProperties.GetConnectionProperty("authscheme")))
            {
                GrantType = "SAML_2";
            }
            else if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("OAuthGrantType")))
            {
                GrantType = connectionProperties.GetConnectionProperty("OAuthGrantType");
            }
            if (!StringHelper.IsNullOrEmpty(connectionProperties.GetConnectionProperty("oauthjwtcert")))
            {
                JwtCertificate = connectionProperties.GetConnectionProperty("oauthjwtcert");
            }
        }

        protected internal virtual void BuildRequestParams(IDocumentStore store, IPropertyBag parameters)
        {
            // The builder called below writes version again as 2.0, while oauthversion keeps
            // OAuthVersion.
            parameters.ME("version", OAuthVersion);
            parameters.ME("OAuthAuthorizationUrl", AuthorizationUrl);
            parameters.ME("OAuthAccessTokenUrl", AccessTokenUrl);
            parameters.ME("oauthversion", OAuthVersion);
            // string.Concat on a bool yields "True" or "False".
            parameters.ME("useEvdeFenCallback", string.Concat((object)UseHostedCallback));
            IDataConnection dataConnection = (IDataConnection)store.jo("connection");
            IConnectionProperties props = ((ConnectionProperties != null) ? ConnectionProperties : ((IConnectionProperties)new DataConnectionProperties(dataConnection)));
            // Must run before the three reads below, because the builder writes client_id,
            // client_secret and callback_url, possibly from embedded credentials.
            OAuthParameterBuilder.AddOAuthTokenParams(props, parameters, EmbeddedClientIdKey, EmbeddedClientSecretKey, DefaultCallbackUrl);
            ClientId = parameters.jl("client_id");
            ClientSecret = parameters.jl("client_secret");
            CallbackUrl = parameters.jl("callback_url");
            parameters.ME("callbackurl", CallbackUrl);
            // A grant type in the store wins over the granttype parameter, and both override what
            // LoadConnectionSettings chose.
            if (!StringHelper.IsNullOrEmpty(store.jk("granttype")))
            {
                GrantType = store.jk("granttype");
            }
            else if (!StringHelper.IsNullOrEmpty(parameters.jl("granttype")))
            {
                GrantType = parameters.jl("granttype");
            }
        }

        protected internal void ExecuteOAuthFlow(IDocumentStore store, IPropertyBag parameters, AuthRequest request)
        {
            // Loading settings comes first because BuildRequestParams writes the URL and version
            // fields that LoadConnectionSettings fills.
            LoadConnectionSettings(store, parameters);
            BuildRequestParams(store, parameters);
            // Written after BuildRequestParams so the bag carries the final grant type, including
            // subclass overrides.
            parameters.ME("granttype", GrantType);
            // The version check uses exact Equals, so only the literal 1.0 requires a request
            // token URL.
            if (!StringHelper.IsNullOrEmpty(OAuthVersion) && OAuthVersion.Equals("1.0") && StringHelper.IsNullOrEmpty(RequestTokenUrl))
            {
                throw OAuthErrors.CreateValidationError("The OAuthRequestTokenURL must be specified when using OAuth version 1.0.");
            }
            if (StringHelper.IsNullOrEmpty(AccessTokenUrl))
            {
                throw OAuthErrors.CreateValidationError("The OAuthAccessTokenURL must be specified.");
            }
            // For a refresh grant with a refresh URL, the access token URL parameter is replaced
            // by the refresh URL, while the AccessTokenUrl field is unchanged.
            if (StringHelper.IsKeyMatch("REFRESH", GrantType) && !StringHelper.IsNullOrEmpty(RefreshTokenUrl))
            {
                parameters.ME("OAuthAccessTokenUrl", RefreshTokenUrl);
            }
            if (!StringHelper.IsNullOrEmpty(store.jk("AuthToken")))
            {
                parameters.ME("AuthToken", store.jk("AuthToken"));
            }
            if (!StringHelper.IsNullOrEmpty(store.jk("AuthSecret")))
            {
                parameters.ME("AuthSecret", store.jk("AuthSecret"));
            }
            if (!StringHelper.IsNullOrEmpty(store.jk("OAuthVersion")))
            {
                parameters.ME("OAuthVersion", store.jk("OAuthVersion"));
            }
            // Runs after BuildRequestParams has read the client id and secret, and throws before
            // the store sees the request.
            ValidateCredentials();
            store.XC(request, parameters);
        }

        protected internal void ApplyOAuthParams(IDocumentStore store, IPropertyBag parameters, AuthRequest request)
        {
            BuildAuthorizationParams(store, parameters);
            store.XC(request, parameters);
        }

        /// <summary>
        /// Follows the same steps as ExecuteOAuthFlow and additionally copies authmode, verifier
        /// and state from the store.
        /// </summary>
        protected internal void BuildAuthorizationParams(IDocumentStore store, IPropertyBag parameters)
        {
            LoadConnectionSettings(store, parameters);
            BuildRequestParams(store, parameters);
            parameters.ME("granttype", GrantType);
            if (!StringHelper.IsNullOrEmpty(OAuthVersion) && OAuthVersion.Equals("1.0") && StringHelper.IsNullOrEmpty(RequestTokenUrl))
            {
                throw OAuthErrors.CreateValidationError("The OAuthRequestTokenURL must be specified when using OAuth version 1.0.");
            }
            if (StringHelper.IsNullOrEmpty(AccessTokenUrl))
            {
                throw OAuthErrors.CreateValidationError("The OAuthAccessTokenURL must be specified.");
            }
            // Unlike ExecuteOAuthFlow, this uses string.Equals, so only an upper-case REFRESH
            // grant swaps in the refresh URL.
            if ("REFRESH".Equals(GrantType) && !StringHelper.IsNullOrEmpty(RefreshTokenUrl))
            {
                parameters.ME("OAuthAccessTokenUrl", RefreshTokenUrl);
            }
            // Case-insensitive web becomes Web, and any other non-empty value becomes App. For
            // example, WEB gives Web and desktop gives App.
            if (!StringHelper.IsNullOrEmpty(store.jk("authmode")))
            {
                if (store.jk("authmode").ToLower().Equals("web"))
                {
                    parameters.ME("authmode", "Web");
                }
                else
                {
                    parameters.ME("authmode", "App");
                }
            }
            // The store's Verifier is passed under the lower-case key verifier.
            if (!StringHelper.IsNullOrEmpty(store.jk("Verifier")))
            {
                parameters.ME("verifier", store.jk("Verifier"));
            }
            if (!StringHelper.IsNullOrEmpty(store.jk("AuthToken")))
            {
                parameters.ME("AuthToken", store.jk("AuthToken"));
            }
            if (!StringHelper.IsNullOrEmpty(store.jk("AuthSecret")))
            {
                parameters.ME("AuthSecret", store.jk("AuthSecret"));
            }
            if (!StringHelper.IsNullOrEmpty(store.jk("State")))
            {
                parameters.ME("State", store.jk("State"));
            }
            if (!StringHelper.IsNullOrEmpty(store.jk("OAuthVersion")))
            {
                parameters.ME("OAuthVersion", store.jk("OAuthVersion"));
            }
            ValidateCredentials();
        }

        public IPropertyBag[] GetAuthorizationParams(IDocumentStore store, IPropertyBag parameters, AuthRequest request)
        {
            BuildAuthorizationParams(store, parameters);
            return store.Xa(request, parameters);
        }

        /// <summary>
        /// Rejects a missing client id or secret unless a JWT certificate is set or the grant type
        /// is PASSWORD or SAML_1.
        /// </summary>
        protected internal virtual void ValidateCredentials()
        {
            if (StringHelper.IsNullOrEmpty(JwtCertificate) && !StringHelper.IsKeyMatch(GrantType, "PASSWORD") && !StringHelper.IsKeyMatch(GrantType, "SAML_1") && (StringHelper.IsNullOrEmpty(ClientId) || StringHelper.IsNullOrEmpty(ClientSecret)))
            {
                throw OAuthErrors.CreateAuthorizationError("The OAuthClientId and OAuthClientSecret values must be specified.");
            }
        }

        /// <summary>
        /// Has effect only when called before a flow starts, because every settings method checks
        /// ConnectionProperties each time it runs.
        /// </summary>
        public void SetConnectionProperties(IConnectionProperties properties)
        {
            ConnectionProperties = properties;
        }
    }
}
