/*
 * Obtains an access token through workload identity federation. The token file named by an
 * environment variable is read and used as the client assertion, then posted as a
 * client-credentials form to the tenant's v2.0 token endpoint. Execute builds the request settings
 * from the context and the connection, sends the POST, reads access_token and expires_in from the
 * JSON reply, and stores both as persisted connection properties. BuildAssertionBody produces the
 * form body.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    internal class FederatedTokenProvider : AuthRequest
    {
        public void Execute(IDocumentStore context)
        {
            IPropertyBag settings = context.NV();
            StringHelper.UW(context.NN(), settings, false);
            // These defaults are applied only when jN returns zero or less for the key, leaving
            // other existing entries in place.
            if (settings.jN("connectionpoolkey") <= 0)
            {
                settings.ME("connectionpoolkey", "OAuthOputils");
            }
            DataConnection connection = (DataConnection)context.jo("connection");
            ConnectionHelpers.AddConnectionOptions(settings, connection);
            if (settings.jN("verbosity") <= 0)
            {
                settings.ME("verbosity", Convert.ToString(connection.GetVerbosity()));
            }
            // The environment values are used as read; any exception while reading the token file
            // is rethrown through DriverErrors.Refine with OAUTH_NO_ACCESS_TOKEN.
            string clientId = Environment.GetEnvironmentVariable("AZURE_CLIENT_ID");
            string tenantId = Environment.GetEnvironmentVariable("AZURE_TENANT_ID");
            string tokenFile = Environment.GetEnvironmentVariable("AZURE_FEDERATED_TOKEN_FILE");
            string authorityHost = Environment.GetEnvironmentVariable("AZURE_AUTHORITY_HOST");
            string assertion = null;
            try
            {
                assertion = StringHelper.ReadText(tokenFile, "utf-8");
            }
            catch (Exception ex)
            {
                throw DriverErrors.Refine(ex, new ErrorRecord.Builder().WithMessage("Failed to read the content of the AZURE_FEDERATED_TOKEN_FILE file!").WithSource(ErrorSource.OAUTH).WithCode(ErrorCodes.OAUTH_NO_ACCESS_TOKEN).BuildDefaults());
            }
            // The URL is plain concatenation, so AZURE_AUTHORITY_HOST must end with a slash; for
            // example, a host ending in / plus tenant t1 gives host + t1/oauth2/v2.0/token.
            string tokenUrl = authorityHost + tenantId + "/oauth2/v2.0/token";
            SettingsProvider requestSettings = new SettingsProvider(settings, ConnectionHelpers.GetLoggerFromContext(context));
            requestSettings.IF(tokenUrl);
            requestSettings.Me("application/x-www-form-urlencoded");
            requestSettings.Ms(true);
            requestSettings.aT("access_token,refresh_token");
            requestSettings.aG(connection.GetLogger());
            HttpRequestHandler request = new HttpRequestHandler(requestSettings);
            request.SetBodyText(BuildAssertionBody(clientId, assertion));
            HttpClient client = new HttpClient();
            string response = client.I(request, "POST");
            JsonQueryOptions json = new JsonQueryOptions();
            json.y(true);
            // The K and Pq calls share one try, so an exception from either one raises the same
            // OAUTH_NO_ACCESS_TOKEN error.
            try
            {
                json.K(response);
                json.Pq("/json/access_token");
            }
            catch (Exception ex)
            {
                throw DriverErrors.Refine(ex, new ErrorRecord.Builder().WithMessage("Failed to get Managed Identities OAuth Access Token!").WithSource(ErrorSource.OAUTH).WithCode(ErrorCodes.OAUTH_NO_ACCESS_TOKEN).BuildDefaults());
            }
            string accessToken = StringHelper.uD(json.t(), true);
            connection.SetConnectionProperty("_persist_oauthaccesstoken", accessToken);
            // expires_in is read outside the try, so a failure here propagates without that
            // wrapping.
            json.Pq("/json/expires_in");
            string expiresIn = StringHelper.uD(json.t(), true);
            connection.SetConnectionProperty("_persist_oauthexpiresin", expiresIn);
        }

        public string GetTenantSuffix()
        {
            return null;
        }

        /// <summary>
        /// Only the assertion type and the scope go through StringHelper.nY; the client id and the
        /// assertion are appended as given.
        /// </summary>
        private string BuildAssertionBody(string id, string clientAssertion)
        {
            SqlTextBuilder builder = new SqlTextBuilder();
            builder.Append("client_id=").Append(id);
            builder.Append("&client_assertion_type=").Append(StringHelper.nY("urn:ietf:params:oauth:client-assertion-type:jwt-bearer"));
            builder.Append("&client_assertion=").Append(clientAssertion);
            builder.Append("&scope=").Append(StringHelper.nY("https://database.windows.net//.default"));
            builder.Append("&grant_type=client_credentials");
            return builder.ToString();
        }
    }
}
