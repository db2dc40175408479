using System;
using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA {
    /// <summary>
    /// SqlProcessor implementation for Managed Identities OAuth Flow
    /// </summary>
    internal class ManagedIdentityOAuthProcessor : oJ {
        public void ss(XoG context) {
            XZY settings = context.PQ();
            mc.jZ(context.Pt(), settings, false);
            GI connection = (GI)context.cM("connection");
            if(!(settings.ch("connectionpoolkey") > 0)) {
                settings.sV("connectionpoolkey", "OAuthOputils");
            }
            if(!(settings.ch("verbosity") > 0)) {
                settings.sV("verbosity", "" + connection.IC());
            }
            string clientId = connection.GetConnectionProperty("oauthclientid");
            Uo request = new Uo(settings, Sv.yd(context));
            string endpoint = System.Environment.GetEnvironmentVariable("MSI_ENDPOINT");
            string secret = System.Environment.GetEnvironmentVariable("MSI_SECRET");
            bool isAppService = !mc.PR(endpoint) && !mc.PR(secret);


            if(!isAppService) {
                endpoint = "http://169.254.169.254/metadata/identity/oauth2/token";
            }

            lDT<mv> queryParams = new lDT<mv>();
            queryParams.Add(new mv("api-version", isAppService ? "2017-09-01" : "2018-02-01"));

            if(!mc.PR(clientId)) {
               queryParams.Add(new mv(isAppService ? "clientid" : "client_id", clientId));
            }
            string resource = settings.cc("Resource");
            if (!mc.PR(resource)) {
                queryParams.Add(new mv("resource", resource));
            }
            request.nW(endpoint + Sv.sQ(queryParams));
            request.kj("application/json");
            request.p("application/json");
            if (isAppService) {
                request.C("Secret", secret);
            } else{
                request.C("Metadata", "true");
            }
            request.kb(true);
            request.WR("access_token,refresh_token");

            request.up(connection.GetLogger());

            UY sender = new UY(request);
            Ur client = new Ur();
            string response = client.q(sender, "GET");

            Xv xmlParser = new Xv();
            xmlParser.v(true);

            try {
                xmlParser.D(response);
                xmlParser.O("/json/access_token");
            } catch (System.Exception e) {
                throw DD.k(e,new EvdeFen.Sql.ErrorRecord.Builder()
                                          .WithMessage("Failed to get Managed Identities OAuth Access Token")
                                          .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                                          .WithCode(ErrorCodes.OAUTH_NO_ACCESS_TOKEN)
                                          .BuildDefaults());
            }

            string accessToken = mc.Xd(xmlParser.p(), true);
            connection.SetConnectionProperty("_persist_oauthaccesstoken", accessToken);

            string expiresIn;
            if (isAppService) {
                xmlParser.O("/json/expires_on");
                DateTime expireDate = wE.v(mc.Xd(xmlParser.p(), true), "MM/dd/yy HH:mm:ss zzzz").Ik();
                long time_to_expiry = ((expireDate.Ticks/ 10000) - (System.DateTime.Now.Ticks/ 10000)) / 1000;
                expiresIn = "" + time_to_expiry;
            }
            else
            {
                xmlParser.O("/json/expires_in");
                expiresIn = mc.Xd(xmlParser.p(), true);
            }
            connection.SetConnectionProperty("_persist_oauthexpiresin", expiresIn);

            context.ii("OAuthAccessToken", accessToken);
            context.ii("ExpiresIn", expiresIn);
            context.Pc();
        }

        public string dx() {
            return null;
        }
    }
}
