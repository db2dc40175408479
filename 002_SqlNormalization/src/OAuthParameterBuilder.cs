/*
 * Gathers OAuth token, client, callback and JWT values into a parameter bag from the caller's
 * parameters and a connection's properties. AddOAuthTokenParams adds access and refresh tokens,
 * then calls AddCommonOAuthParams. That method resolves scope, callback and client credentials,
 * falls back to embedded application credentials when neither client id nor secret is configured,
 * and ends with AddJwtParams. For tokens, scope and callback URL, a value already in the
 * parameters wins over the connection property. Embedded credentials are computed once and cached
 * in connection properties.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    internal class OAuthParameterBuilder
    {
        /// <summary>
        /// Public, static and writable. OAuthAuthenticator copies it into each new instance's
        /// DefaultCallbackUrl.
        /// </summary>
        public static string DefaultCallbackUrl = "http://localhost:33333";

        /// <summary>
        /// Wraps the connection in new properties and uses the static default callback.
        /// </summary>
        public static void AddConnectionOAuthParams(IDataConnection connection, IPropertyBag parameters, string embeddedClientId, string embeddedClientSecret)
        {
            AddOAuthTokenParams(new DataConnectionProperties(connection), parameters, embeddedClientId, embeddedClientSecret, DefaultCallbackUrl);
        }

        public static void AddOAuthTokenParams(IConnectionProperties properties, IPropertyBag parameters, string embeddedClientId, string embeddedClientSecret, string defaultCallbackUrl)
        {
            // Precedence example: an OAuthAccessToken parameter of "p" with the same property set
            // to "c" sends token "p". If neither is set, no token is added.
            if (!StringHelper.IsNullOrEmpty(parameters.jl("OAuthAccessToken")))
            {
                parameters.ME("token", parameters.jl("OAuthAccessToken"));
            }
            else if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthAccessToken")))
            {
                parameters.ME("token", properties.GetConnectionProperty("OAuthAccessToken"));
            }
            if (!StringHelper.IsNullOrEmpty(parameters.jl("OAuthRefreshToken")))
            {
                parameters.ME("refresh_token", parameters.jl("OAuthRefreshToken"));
            }
            else if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthRefreshToken")))
            {
                parameters.ME("refresh_token", properties.GetConnectionProperty("OAuthRefreshToken"));
            }
            // Always 2.0 here, whatever OAuth version the caller uses.
            parameters.ME("version", "2.0");
            AddCommonOAuthParams(properties, parameters, embeddedClientId, embeddedClientSecret, defaultCallbackUrl);
        }

        /// <summary>
        /// Allowed when the connection has no OEMKey or carries one of the two unit-test keys.
        /// Otherwise the AllowOEMEmbeddedApp option decides (true passed as its second argument),
        /// and failing that HasOemKey does. The casts throw InvalidCastException when the
        /// connection is not a DataConnection.
        /// </summary>
        public static bool IsEmbeddedAppAllowed(IDataConnection connection)
        {
            string oemKey = connection.GetConnectionProperty("OEMKey");
            if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OEMKey")) || StringHelper.IsKeyMatch(oemKey, "EvdeFen_JDBC_Unit_Test_v1.0") || StringHelper.IsKeyMatch(oemKey, "EvdeFen_ADO_Unit_Test_v1.0"))
            {
                return true;
            }
            if (((DataConnection)connection).GetDbOptionBool(DbOptions.AllowOEMEmbeddedApp, true))
            {
                return true;
            }
            return ((DataConnection)connection).HasOemKey();
        }

        private static string DecryptEmbeddedValue(IConnectionProperties properties, string propertyName, string encryptedValue, byte[] key)
        {
            // Returns null when there is no encrypted input, so the caller adds no credentials.
            if (StringHelper.IsNullOrEmpty(encryptedValue))
            {
                return null;
            }
            // A value already stored under propertyName is reused. Otherwise one is computed
            // through PasswordCrypto.A and StringHelper.pc and stored under that name, so later
            // calls on the same connection skip the computation.
            string value = properties.GetConnectionProperty(propertyName);
            if (StringHelper.IsNullOrEmpty(value))
            {
                value = StringHelper.pc(PasswordCrypto.A(StringHelper.pc(key), encryptedValue));
                properties.SetConnectionProperty(propertyName, value);
            }
            return value;
        }

        /// <summary>
        /// Reached only when the connection has neither oauthclientid nor oauthclientsecret.
        /// </summary>
        private static void AddEmbeddedAppCredentials(IConnectionProperties properties, IPropertyBag parameters, string embeddedClientId, string embeddedClientSecret)
        {
            byte[] key = new byte[7] { 0, 0, 0, 0, 0, 0, 0 };
            // Throws a configuration error when the connection may not use embedded credentials,
            // so the caller must then provide OAuth details.
            if (!IsEmbeddedAppAllowed(properties.Connection()))
            {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.OAUTH, ErrorCodes.CORE_CONNECTION_CONFIG, "OAuth Application details must be provided manually."));
            }
            string clientId;
            string clientSecret;
            // Any exception from computing the values is converted through
            // DriverErrors.ToOmException.
            try
            {
                clientId = DecryptEmbeddedValue(properties, "_embedded_clientid", embeddedClientId, key);
                clientSecret = DecryptEmbeddedValue(properties, "_embedded_clientsecret", embeddedClientSecret, key);
            }
            catch (Exception ex)
            {
                throw DriverErrors.ToOmException(ex);
            }
            // An empty client id adds no credentials, but the embedded-OAuth marker below is still
            // written.
            if (!StringHelper.IsNullOrEmpty(clientId))
            {
                // For the CloudHub application value, embedded credentials are refused unless the
                // hosted-callback parameter is true.
                if (StringHelper.IsKeyMatch(properties.GetConnectionProperty("EvdeFenApp"), "CloudHub") && !StringHelper.Qc(parameters.jl("UseEvdeFenCallback"), false))
                {
                    throw new DriverException(ErrorSource.OAUTH, ErrorCodes.OAUTH_MISSING_CLIENT_INFO, "Custom OAuth credentials must be specified.");
                }
                parameters.ME("client_id", clientId);
                parameters.ME("client_secret", clientSecret);
            }
            parameters.ME("IsEvdeFenOAuth", "true");
            // With the hosted callback, the caller's callback URL moves into state and
            // callback_url is replaced by the hosted address.
            if (StringHelper.Qc(parameters.jl("UseEvdeFenCallback"), false))
            {
                parameters.ME("state", parameters.jl("callback_url"));
                parameters.ME("callback_url", "https://oauth.hosted.example/oauth/");
            }
        }

        public static void AddCommonOAuthParams(IConnectionProperties properties, IPropertyBag parameters, string embeddedClientId, string embeddedClientSecret, string defaultCallbackUrl)
        {
            if (StringHelper.IsNullOrEmpty(parameters.jl("scope")) && !StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("scope")))
            {
                parameters.ME("scope", properties.GetConnectionProperty("scope"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthLaunchBrowserCmd")))
            {
                parameters.ME("launch_browser_cmd", properties.GetConnectionProperty("OAuthLaunchBrowserCmd"));
            }
            // Precedence is the CallbackUrl parameter, then the property, then defaultCallbackUrl.
            // callback_url is always written here, before the embedded or hosted branches below
            // may move it into state.
            if (!StringHelper.IsNullOrEmpty(parameters.jl("CallbackUrl")))
            {
                parameters.ME("callback_url", parameters.jl("CallbackUrl"));
            }
            else if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("CallbackUrl")))
            {
                parameters.ME("callback_url", properties.GetConnectionProperty("CallbackUrl"));
            }
            else
            {
                parameters.ME("callback_url", defaultCallbackUrl);
            }
            // Client id and secret are each copied only when present.
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("oauthclientid")))
            {
                parameters.ME("client_id", properties.GetConnectionProperty("oauthclientid"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("oauthclientsecret")))
            {
                parameters.ME("client_secret", properties.GetConnectionProperty("oauthclientsecret"));
            }
            // Embedded credentials are used only when both are missing. With only an id set,
            // nothing is added, and base ValidateCredentials later rejects non-exempt grants.
            if (StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("oauthclientid")) && StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("oauthclientsecret")))
            {
                AddEmbeddedAppCredentials(properties, parameters, embeddedClientId, embeddedClientSecret);
            }
            else if (StringHelper.IsKeyMatch(properties.GetConnectionProperty("EvdeFenApp"), "CloudHub"))
            {
                parameters.ME("IsEvdeFenOAuth", "true");
                parameters.ME("state", parameters.jl("callback_url"));
                parameters.ME("callback_url", "https://oauth.hosted.example/oauth/");
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("authscheme")))
            {
                parameters.ME("authscheme", properties.GetConnectionProperty("authscheme"));
            }
            AddJwtParams(properties, parameters);
        }

        /// <summary>
        /// Copies each JWT-related connection property under its parameter name only when it is
        /// non-empty.
        /// </summary>
        public static void AddJwtParams(IConnectionProperties properties, IPropertyBag parameters)
        {
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("oauthusejwt")))
            {
                parameters.ME("oauth_use_jwt", properties.GetConnectionProperty("oauthusejwt"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTIssuer")))
            {
                parameters.ME("jwt_issuer", properties.GetConnectionProperty("OAuthJWTIssuer"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTAudience")))
            {
                parameters.ME("jwt_audience", properties.GetConnectionProperty("OAuthJWTAudience"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTSubject")))
            {
                parameters.ME("jwt_subject", properties.GetConnectionProperty("OAuthJWTSubject"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTValidityTime")))
            {
                parameters.ME("jwt_validity_time", properties.GetConnectionProperty("OAuthJWTValidityTime"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTCertType")))
            {
                parameters.ME("jwt_cert_store_type", properties.GetConnectionProperty("OAuthJWTCertType"));
            }
            string jwtCert = properties.GetConnectionProperty("OAuthJWTCert");
            if (!StringHelper.IsNullOrEmpty(jwtCert))
            {
                parameters.ME("jwt_cert_store", jwtCert);
            }
            string authScheme = properties.GetConnectionProperty("authscheme");
            // OAuthJWT, or auto with a JWT certificate, turns on both JWT and the certificate
            // store.
            if (StringHelper.IsKeyMatch(authScheme, "OAuthJWT") || (StringHelper.IsKeyMatch(authScheme, "auto") && !StringHelper.IsNullOrEmpty(jwtCert)))
            {
                parameters.ME("oauth_use_jwt", "true");
                parameters.ME("oauth_use_jwt_cert_store", "true");
            }
            else if (StringHelper.IsKeyMatch(authScheme, "AzureServicePrincipalCert") || (StringHelper.IsKeyMatch(authScheme, "AzureServicePrincipal") && !StringHelper.IsNullOrEmpty(jwtCert)))
            {
                parameters.ME("oauth_use_jwt_cert_store", "true");
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTCertPassword")))
            {
                parameters.ME("jwt_cert_store_password", properties.GetConnectionProperty("OAuthJWTCertPassword"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTCertSubject")))
            {
                parameters.ME("jwt_cert_subject", properties.GetConnectionProperty("OAuthJWTCertSubject"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTEncryption")))
            {
                parameters.ME("jwt_signature_algorithm", properties.GetConnectionProperty("OAuthJWTEncryption"));
            }
            if (!StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTEncryptionKey")))
            {
                parameters.ME("jwt_signature_key", properties.GetConnectionProperty("OAuthJWTEncryptionKey"));
            }
            // Stops here when no extra headers are configured.
            if (StringHelper.IsNullOrEmpty(properties.GetConnectionProperty("OAuthJWTHeaders")))
            {
                return;
            }
            // For example, "a=1,b=2" passes name a and value 1 at index 0, and name b and value 2
            // at index 1, to parameters.qX.
            string[] headers = StringHelper.SplitList(properties.GetConnectionProperty("OAuthJWTHeaders"), ",");
            for (int i = 0; i < headers.Length; i++)
            {
                string[] pair = StringHelper.SplitList(headers[i], "=");
                parameters.qX("jwt_extraHeaderParams", pair[0], i);
                parameters.qX("jwt_extraHeaderParamsValue", pair[1], i);
            }
        }
    }
}
