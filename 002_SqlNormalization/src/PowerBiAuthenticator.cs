/*
 * Specializes the Azure authenticator for Power BI. After the base settings are built, it chooses
 * a delegated scope or a .default scope, marks the sensitive fields, populates the OAuth settings,
 * and records the Azure and Power BI environments on the instance. GetApiBaseUrl reads those
 * recorded fields, so CreateAuthSettings must run first; otherwise the field defaults GLOBAL and
 * NONE apply.
 */
using System.Xml.XPath;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class PowerBiAuthenticator : AzureAuthenticator
    {
        public override IPropertyBag CreateAuthSettings(IDocumentStore context)
        {
            IPropertyBag settings = base.CreateAuthSettings(context);
            DataConnection connection = (DataConnection)context.jo("connection");
            string scope = "offline_access https://analysis.windows.net/powerbi/api/Workspace.Read.All  https://analysis.windows.net/powerbi/api/Dataset.Read.All";
            // Client-credential and certificate schemes use the .default scope; other schemes ask
            // for offline access plus read scopes for workspaces and datasets.
            if (AzureAuthenticator.UsesClientCredentials(connection) || StringHelper.IsKeyMatch(connection.GetConnectionProperty("authscheme"), "AzureServicePrincipalCert"))
            {
                scope = "https://analysis.windows.net/powerbi/api/.default";
            }
            settings.ME("encodingsensitivepostdata", "true");
            settings.ME("encodingsensitiveattributes", "true");
            settings.ME("sensitiveurlparams", "username,password,client_id");
            settings.ME("sensitiveresponseattributes", "access_token,refresh_token,id_token");
            ConnectionSetup.PopulateOAuthSettings(context, settings, connection, false);
            azureEnvironment = StringHelper.NullToEmpty(connection.GetConnectionProperty("AzureEnvironment"), "GLOBAL");
            powerBiEnvironment = StringHelper.NullToEmpty(connection.GetConnectionProperty("PowerBIEnvironment"), "NONE");
            // Settings receive USGOVT for USGOVTHIGH, while the field keeps USGOVTHIGH, so the
            // host lookup still picks the high endpoint.
            if (StringHelper.IsKeyMatch(azureEnvironment, "USGOVTHIGH"))
            {
                settings.ME("AzureEnvironment", "USGOVT");
            }
            settings.ME("useEvdeFenCallback", "true");
            // Scope and endpoint version are written after PopulateOAuthSettings, so they come
            // after anything that call wrote.
            settings.ME("scope", scope);
            settings.ME("oauthendpointversion", "2.0");
            return settings;
        }

        public override string GetApiBaseUrl()
        {
            return ResolvePowerBiHost(azureEnvironment, powerBiEnvironment);
        }

        /// <summary>
        /// A Power BI environment other than NONE takes precedence over the Azure one. For example,
        /// Azure GLOBAL with Power BI USGOVTDOD gives the mil host, and any value not listed gives
        /// the public API host.
        /// </summary>
        public static string ResolvePowerBiHost(string azureEnv, string powerBIEnv)
        {
            string environment = azureEnv;
            if (!StringHelper.IsKeyMatch(powerBIEnv, "NONE"))
            {
                environment = powerBIEnv;
            }
            string result;
            if (StringHelper.IsKeyMatch(environment, "USGOVT"))
            {
                result = "https://api.powerbigov.us";
            }
            else if (StringHelper.IsKeyMatch(environment, "USGOVTHIGH"))
            {
                result = "https://api.high.powerbigov.us";
            }
            else if (StringHelper.IsKeyMatch(environment, "USGOVTDOD"))
            {
                result = "https://api.mil.powerbigov.us";
            }
            else
            {
                result = "https://api.powerbi.com";
            }
            return result;
        }

        public override string GetTokenAudience()
        {
            return EmbeddedKeys.PrimaryKeyMaterial;
        }

        public override string GetRedirectUri()
        {
            return EmbeddedKeys.SecondaryKeyMaterial;
        }

        public override string GetClientId()
        {
            return "YOUR_CLIENT_ID";
        }

        private string azureEnvironment = "GLOBAL";

        private string powerBiEnvironment = "NONE";
    }
}
