using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA {
    /// <summary>
    /// Power BI OAuth supporting methods
    /// </summary>
    internal class PowerBIOAuthRequestConfig : OAuthRequestConfig {
        private string azureEnvironment ="GLOBAL";
        public override XZY xB(XoG context) {
            // Override the default OAuth values
            XZY requestSet = base.xB(context);
            GI connection = (GI)context.cM("connection");
            string scope = connection.GetConnectionProperty("Scope");
            if (mc.PR(scope)) {
                scope = "offline_access https://analysis.windows.net/powerbi/api/Workspace.Read.All  https://analysis.windows.net/powerbi/api/Dataset.Read.All";
                if (OAuthRequestConfig.q(connection) || mc.rI(connection.GetConnectionProperty("authscheme"), "AzureServicePrincipalCert")) {
                    scope = "https://analysis.windows.net/powerbi/api/.default";
                }
            }
            // Force Form Encoding
            requestSet.sV("encodingsensitivepostdata", "true");
            requestSet.sV("encodingsensitiveattributes", "true");
            requestSet.sV("sensitiveurlparams", "username,password,client_id");
            requestSet.sV("sensitiveresponseattributes", "access_token,refresh_token,id_token");
            UcD.E(context, requestSet, connection, false);
            azureEnvironment = mc.rU(connection.GetConnectionProperty("AzureEnvironment"), "GLOBAL");
            if (mc.rI(azureEnvironment, "USGOVTHIGH")) {
                requestSet.sV("AzureEnvironment", "USGOVT");
            }
            requestSet.sV("useEvdeFenCallback", "true");
            requestSet.sV("scope", scope);
            requestSet.sV("oauthendpointversion",  "2.0");
            return requestSet;
        }

        public override string ly() {
            // Return the appropriate OAuth Access Token URL for OAuth calls.
            string url;
            if (mc.rI(azureEnvironment, "USGOVT")) {
                url = "https://api.powerbigov.us";
            } else if (mc.rI(azureEnvironment, "USGOVTHIGH")) {
                url = "https://api.high.powerbigov.us";
            } else if (mc.rI(azureEnvironment, "USGOVTDOD")) {
                url = "https://api.mil.powerbigov.us";
            } else {
                url = "https://api.powerbi.com";
            }
            return url;
        }

        public override string le() {
            // Return the appropriate OAuth Authorization URL for OAuth calls.
            return UcY.B;
        }

        public override string lM() {
            // Return the default OAuth scope for OAuth calls.
            return UcY.F;
        }

        public override string lu() {
            // Return the default OAuth Client Id for OAuth calls.
            return "YOUR_OAUTH_CLIENT_ID";
        }
    }
}
