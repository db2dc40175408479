/*
 * Obtains an access token from a managed identity endpoint with a GET request. Execute uses the
 * App Service endpoint when both MSI_ENDPOINT and MSI_SECRET are set, and the instance metadata
 * endpoint otherwise. It builds the query string and the header that fit that choice, then reads
 * access_token and an expiry from the JSON reply. Both values are saved as persisted connection
 * properties and are also passed to the context.
 */
using System;
using System.Xml.XPath;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class ManagedIdentityTokenProvider : AuthRequest
    {
        public void Execute(IDocumentStore context)
        {
            IPropertyBag settings = context.NV();
            StringHelper.UW(context.NN(), settings, false);
            if (settings.jN("connectionpoolkey") <= 0)
            {
                settings.ME("connectionpoolkey", "OAuthOputils");
            }
            DataConnection connection = (DataConnection)context.jo("connection");
            if (settings.jN("verbosity") <= 0)
            {
                settings.ME("verbosity", Convert.ToString(connection.GetVerbosity()));
            }
            string clientId = connection.GetConnectionProperty("oauthclientid");
            SettingsProvider requestSettings = new SettingsProvider(settings, ConnectionHelpers.GetLoggerFromContext(context));
            string msiEndpoint = Environment.GetEnvironmentVariable("MSI_ENDPOINT");
            string msiSecret = Environment.GetEnvironmentVariable("MSI_SECRET");
            // Both variables must be non-empty for the App Service path; if only one is set, the
            // metadata endpoint is used.
            bool useAppService = !StringHelper.IsNullOrEmpty(msiEndpoint) && !StringHelper.IsNullOrEmpty(msiSecret);
            string endpoint = (useAppService ? msiEndpoint : "http://169.254.169.254/metadata/identity/oauth2/token"
                );
            ItemCollection<QueryPair> queryPairs = new ItemCollection<QueryPair>();
            // The api-version and the client id parameter name differ by endpoint: clientid for
            // App Service, client_id for the metadata endpoint. The client id is added only when
            // oauthclientid is set.
            queryPairs.Add(new QueryPair("api-version", useAppService ? "2017-09-01" : "2018-02-01"));
            if (!StringHelper.IsNullOrEmpty(clientId))
            {
                queryPairs.Add(new QueryPair((useAppService ? "clientid" : "client_id"), clientId));
            }
            // resource is added to the query only when settings holds a non-empty value for it.
            string resource = settings.jl("Resource");
            if (!StringHelper.IsNullOrEmpty(resource))
            {
                queryPairs.Add(new QueryPair("resource", resource));
            }
            requestSettings.IF(endpoint + ConnectionHelpers.BuildQueryString(queryPairs));
            requestSettings.Me("application/json");
            requestSettings.n("application/json");
            // App Service gets the secret in a Secret header; the metadata endpoint gets a
            // Metadata header with the value true.
            if (useAppService)
            {
                requestSettings.S("Secret", msiSecret);
            }
            else
            {
                requestSettings.S("Metadata", "true");
            }
            requestSettings.Ms(true);
            requestSettings.aT("access_token,refresh_token");
            requestSettings.aG(connection.GetLogger());
            HttpRequestHandler request = new HttpRequestHandler(requestSettings);
            HttpClient client = new HttpClient();
            string response = client.I(request, "GET");
            JsonQueryOptions json = new JsonQueryOptions();
            json.y(true);
            try
            {
                json.K(response);
                json.Pq("/json/access_token");
            }
            catch (Exception ex)
            {
                throw DriverErrors.Refine(ex, new ErrorRecord.Builder().WithMessage("Failed to get Managed Identities OAuth Access Token").WithSource(ErrorSource.OAUTH).WithCode(ErrorCodes.OAUTH_NO_ACCESS_TOKEN).BuildDefaults());
            }
            string accessToken = StringHelper.uD(json.t(), true);
            connection.SetConnectionProperty("_persist_oauthaccesstoken", accessToken);
            string value;
            // The App Service reply carries an absolute expires_on value, which is turned into
            // seconds from now; the metadata reply already carries expires_in.
            if (useAppService)
            {
                json.Pq("/json/expires_on");
                DateTime dateTime = DateValue.L(StringHelper.uD(json.t(), true), "MM/dd/yy HH:mm:ss zzzz").uj();
                // Ticks divided by 10000 give milliseconds, so an expiry 3,600,000 ms ahead
                // becomes 3600 after the division by 1000 below.
                long milliseconds = dateTime.Ticks / 10000L - DateTime.Now.Ticks / 10000L;
                value = Convert.ToString(milliseconds / 1000L);
            }
            else
            {
                json.Pq("/json/expires_in");
                value = StringHelper.uD(json.t(), true);
            }
            connection.SetConnectionProperty("_persist_oauthexpiresin", value);
            // Unlike the federated provider, this one also passes the token and the expiry to
            // context.XN under OAuthAccessToken and ExpiresIn, then calls Na.
            context.XN("OAuthAccessToken", accessToken);
            context.XN("ExpiresIn", value);
            context.Na();
        }

        public string GetKeySuffix()
        {
            return null;
        }
    }
}
