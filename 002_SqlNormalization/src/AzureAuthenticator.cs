/*
 * Builds the property bag of OAuth settings for Azure sign-in from a connection's properties.
 * CreateAuthSettings starts a settings bag and passes it to ApplyConnectionSettings, which wraps
 * the connection in DataConnectionProperties and calls ApplyConnectionProperties. That method
 * writes the Azure environment, the connection options and the error-path tables, then applies the
 * password or SAML grant and finally the OpenID scope, in that order. The four Get* methods return
 * null here, and PowerBiAuthenticator overrides all of them. BuildJwtAssertion is a separate
 * static path that turns certificate properties into an encoded assertion.
 */
using System.Xml.XPath;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class AzureAuthenticator
    {
        public virtual IPropertyBag CreateAuthSettings(IDocumentStore context)
        {
            IPropertyBag settings = context.NV();
            StringHelper.UW(context.NN(), settings, true);
            return ApplyConnectionSettings(context, settings);
        }

        public virtual IPropertyBag ApplyConnectionSettings(IDocumentStore context, IPropertyBag settings)
        {
            IDataConnection connection = (IDataConnection)context.jo("connection");
            return ApplyConnectionProperties(context, settings, new DataConnectionProperties(connection));
        }

        public virtual IPropertyBag ApplyConnectionProperties(IDocumentStore context, IPropertyBag settings, IConnectionProperties properties)
        {
            // GLOBAL is the fallback passed to NullToEmpty when the connection has no
            // AzureEnvironment.
            string environment = StringHelper.NullToEmpty(properties.GetConnectionProperty("AzureEnvironment"), "GLOBAL");
            settings.ME("AzureEnvironment", environment);
            ConnectionHelpers.AddConnectionOptions(settings, properties.Connection());
            // The error-description and error-code JSON paths are static arrays filled by the
            // static constructor, so they are set before any instance method can reach this call.
            StringHelper.Qj(settings, errorDescriptionPaths, errorCodePaths);
            // ApplySamlGrant runs first, and ApplyOidcScope then reads scope from settings, so
            // anything written to settings before that call can decide the scope.
            ApplySamlGrant(context, settings);
            ApplyOidcScope(properties.Connection(), settings);
            return settings;
        }

        /// <summary>
        /// One match is enough: a CLIENT grant type, or either of the two service-principal auth
        /// schemes.
        /// </summary>
        public static bool UsesClientCredentials(IDataConnection dataConnection)
        {
            return StringHelper.IsKeyMatch(dataConnection.GetConnectionProperty("oauthgranttype"), "CLIENT") || StringHelper.IsKeyMatch(dataConnection.GetConnectionProperty("authscheme"), "AzureServicePrincipal") || StringHelper.IsKeyMatch(dataConnection.GetConnectionProperty("authscheme"), "AzureServicePrincipalCert");
        }

        public virtual string GetApiBaseUrl()
        {
            return null;
        }

        public virtual string GetTokenAudience()
        {
            return null;
        }

        public virtual string GetRedirectUri()
        {
            return null;
        }

        public virtual string GetClientId()
        {
            return null;
        }

        /// <summary>
        /// Only the AzurePassword scheme is handled; for any other scheme settings is left as it
        /// was.
        /// </summary>
        public void ApplySamlGrant(IDocumentStore context, IPropertyBag settings)
        {
            IDataConnection dataConnection = (IDataConnection)context.jo("connection");
            if (StringHelper.IsKeyMatch(dataConnection.GetConnectionProperty("authscheme"), "AzurePassword"))
            {
                IPropertyBag samlSettings = context.NV();
                IPropertyBag userSettings = context.NV();
                ConnectionHelpers.AddConnectionOptions(userSettings, dataConnection);
                userSettings.ME("user", dataConnection.GetConnectionProperty("user"));
                // The grant depends on the boolean from SamlAuthenticator.qp: true gives saml_1
                // and merges the SAML values into settings, false falls back to the password
                // grant.
                if (SamlAuthenticator.qp(userSettings, samlSettings, dataConnection))
                {
                    settings.ME("GrantType", "saml_1");
                    StringHelper.UW(samlSettings, settings, false);
                }
                else
                {
                    settings.ME("GrantType", "password");
                }
            }
        }

        public void ApplyOidcScope(IDataConnection dataConnection, IPropertyBag settings)
        {
            // The connection's authscheme is the fallback passed to NullToEmpty.
            string authScheme = StringHelper.NullToEmpty(settings.jl(""), dataConnection.GetConnectionProperty("authscheme"));
            bool useOidc = StringHelper.QD(settings.jl("UseOIDCProtocol"), false);
            // AzureADOpenID always takes this path, while AzureAD takes it only when
            // UseOIDCProtocol is true; false is the default passed for that flag.
            if (StringHelper.IsKeyMatch(authScheme, "AzureADOpenID") || (StringHelper.IsKeyMatch(authScheme, "AzureAD") && useOidc))
            {
                // On this path a tenant is required, so a missing or empty AzureTenant throws
                // OAUTH_MISSING_PROP before any setting is written.
                if (StringHelper.IsNullOrEmpty(dataConnection.GetConnectionProperty(AzureAdOAuthAuthenticator.AzureTenantKey)))
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithMessage("When connecting using the AzureAD OpenID Authentication, the AzureTenant must be specified!").WithSource(ErrorSource.OAUTH).WithCode(ErrorCodes.OAUTH_MISSING_PROP).BuildDefaults());
                }
                string scope;
                // Scope precedence: a scope already in settings, then the connection's scope
                // property, then openid offline_access.
                if (!StringHelper.IsNullOrEmpty(settings.jl("scope")))
                {
                    scope = settings.jl("scope");
                }
                else if (!StringHelper.IsNullOrEmpty(dataConnection.GetConnectionProperty("scope")))
                {
                    scope = dataConnection.GetConnectionProperty("scope");
                }
                else
                {
                    scope = "openid offline_access";
                }
                settings.ME("scope", scope);
                // The OIDC path also forces endpoint version 2.0.
                settings.ME("oauthendpointversion", "2.0");
            }
        }

        /// <summary>
        /// Reads the JWT certificate properties, with the subject falling back to *, runs them
        /// through a Dispatcher to get a token, and passes the token through three StringHelper
        /// conversions before returning it.
        /// </summary>
        public static string BuildJwtAssertion(IDataConnection dataConnection)
        {
            int certType = StringHelper.xY(dataConnection.GetConnectionProperty("OAuthJWTCertType"));
            string cert = dataConnection.GetConnectionProperty("oauthjwtcert");
            string pass = dataConnection.GetConnectionProperty("OAuthJWTCertPassword");
            string subject = StringHelper.NullToEmpty(dataConnection.GetConnectionProperty("OAuthJWTSubject"), "*");
            // Without a certificate the method always throws: the AzureServicePrincipalCert scheme
            // gets OAUTH_MISSING_CLIENT_INFO, and any other scheme gets OAUTH_MISSING_PROP.
            if (StringHelper.IsNullOrEmpty(cert))
            {
                if (StringHelper.IsKeyMatch(dataConnection.GetConnectionProperty("authscheme"), "AzureServicePrincipalCert"))
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithMessage("The OAuthJWTCert connection property is required to connect with the AzureServicePrincipalCert auth scheme.").WithSource(ErrorSource.OAUTH).WithCode(ErrorCodes.OAUTH_MISSING_CLIENT_INFO).BuildDefaults());
                }
                throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithMessage("To connect with Azure AD Certificate Authentication, JWT connection properties are required.").WithSource(ErrorSource.OAUTH).WithCode(ErrorCodes.OAUTH_MISSING_PROP).BuildDefaults());
            }
            string token = null;
            // The Dispatcher calls run in this order: DMX, then Eo with the certificate type,
            // certificate, password and subject, then CJ for the token.
            Dispatcher dispatcher = new Dispatcher((TokenIssuerConfig)null, new object());
            dispatcher.DMX(2);
            dispatcher.Eo(certType, cert, pass, subject);
            token = dispatcher.CJ();
            string encoded = StringHelper.pQ(StringHelper.ne(StringHelper.pe(token)));
            return encoded;
        }

        static AzureAuthenticator()
        {
            errorDescriptionPaths = new string[]
            {
                "/json/error_description"
            };
            errorCodePaths = new string[]
            {
                "/json/error_codes"
            };
        }

        private static string[] errorDescriptionPaths;

        private static string[] errorCodePaths;
    }
}
