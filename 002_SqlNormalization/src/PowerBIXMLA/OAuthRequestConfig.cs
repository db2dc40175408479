using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA {
    /// <summary>
    /// OAuth request configuration for PowerBIXMLA.
    /// </summary>
    internal class OAuthRequestConfig{
    static private string[] ErrorDescriptionPaths = { "/json/error_description" };
    static private string[] ErrorCodePaths = {"/json/error_codes"};
    public virtual XZY xB(XoG context) {
        // Response Set
        XZY settings = context.PQ();
        // Include any OAuth configuration connection properties in the Response Set.
        mc.jZ(context.Pt(), settings, true);
        // Request
        return k(context, settings);
    }

    /// <summary>
    /// Constructs an OAuth request set from the connection properties
    /// </summary>
    /// <returns>the OAuth request set
    /// </returns>
    public virtual XZY k(XoG context, XZY settings) {
        // The DataConnection from which this OAuth feature was instantiated.
        EvdeFen.Sql.IDataConnection connection = (EvdeFen.Sql.IDataConnection)context.cM("connection");
        string azureEnvironment = mc.rU(connection.GetConnectionProperty("AzureEnvironment"), "GLOBAL");
        // Request set
        settings.sV("AzureEnvironment", azureEnvironment);
        Sv.a(settings, connection);
        mc.jD(settings, OAuthRequestConfig.ErrorDescriptionPaths, OAuthRequestConfig.ErrorCodePaths);
        C(context, settings);
        v(connection, settings);
        return settings;
    }

    public static bool q(EvdeFen.Sql.IDataConnection connection) {
        return mc.rI(connection.GetConnectionProperty("oauthgranttype"), "CLIENT") || mc.rI(connection.GetConnectionProperty("authscheme"), "AzureServicePrincipal") || mc.rI(connection.GetConnectionProperty("authscheme"), "AzureServicePrincipalCert");
    }

    public virtual string ly() {
        // Return the appropriate OAuth Access Token URL for OAuth calls.
        return null;
    }

    public virtual string le() {
        // Return the appropriate OAuth Authorization URL for OAuth calls.
        return null;
    }

    public virtual string lM() {
        // Return the default OAuth scope for OAuth calls.
        return null;
    }

    public virtual string lu() {
        // Return the default OAuth Client Id for OAuth calls.
        return null;
    }



    public void C(XoG context, XZY settings) {
        // The DataConnection from which this OAuth feature was instantiated.
        EvdeFen.Sql.IDataConnection connection = (EvdeFen.Sql.IDataConnection)context.cM("connection");
        if (mc.rI(connection.GetConnectionProperty("authscheme"), "AzurePassword")) {
            // Response Set
            XZY responseSet = context.PQ();
            // Request Set
            XZY requestSet = context.PQ();
            // General Request Setup
            Sv.a(requestSet, connection);
            requestSet.sV("user", connection.GetConnectionProperty("user"));
            if (UkU.g(requestSet, responseSet, connection)) {
                settings.sV("GrantType", "saml_1");
                mc.jZ(responseSet, settings, false);
            } else {
                settings.sV("GrantType", "password");
            }
        }
    }

    public void v(EvdeFen.Sql.IDataConnection connection, XZY settings) {
        // Determine the appropriate Azure OAuth Flow based on the AuthScheme and
        // the configuration options.
        string authScheme = mc.rU(settings.cc(""), connection.GetConnectionProperty("authscheme"));
        bool useOidc = mc.rN(settings.cc("UseOIDCProtocol"), false);
        // AzureAD
        if (mc.rI(authScheme, "AzureADOpenID") || (mc.rI(authScheme, "AzureAD") && useOidc)) {
            if(mc.PR(connection.GetConnectionProperty(UcX.R))) {
                throw DD.g(new EvdeFen.Sql.ErrorRecord.Builder()
                                        .WithMessage("When connecting using the AzureAD OpenID Authentication, the AzureTenant must be specified!")
                                        .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                                        .WithCode(ErrorCodes.OAUTH_MISSING_PROP)
                                        .BuildDefaults());
            }
            // OpenId Scope settings
            String scope;
            if (!mc.PR(settings.cc("scope"))) {
                scope = settings.cc("scope");
            }
            else if(!mc.PR(connection.GetConnectionProperty("scope"))) {
                scope = connection.GetConnectionProperty("scope");
            }
            else {
                scope = "openid offline_access";
            }
            settings.sV("scope", scope);
            settings.sV("oauthendpointversion",  "2.0");
        }
    }

    public static
    string R(EvdeFen.Sql.IDataConnection connection) {
        // Process a JWT statement.
        int certType = mc.aP(connection.GetConnectionProperty("OAuthJWTCertType"));
        string cert = connection.GetConnectionProperty("oauthjwtcert");
        string certPassword = connection.GetConnectionProperty("OAuthJWTCertPassword");
        string subject = mc.rU(connection.GetConnectionProperty("OAuthJWTSubject"), "*");
        if (mc.PR(cert)) {
            if (mc.rI(connection.GetConnectionProperty("authscheme"), "AzureServicePrincipalCert")) {
                throw DD.g(new EvdeFen.Sql.ErrorRecord.Builder()
                                        .WithMessage("The OAuthJWTCert connection property is required to connect with the AzureServicePrincipalCert auth scheme.")
                                        .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                                        .WithCode(ErrorCodes.OAUTH_MISSING_CLIENT_INFO)
                                        .BuildDefaults());
            } else {
                throw DD.g(new EvdeFen.Sql.ErrorRecord.Builder()
                                       .WithMessage("To connect with Azure AD Certificate Authentication, JWT connection properties are required.")
                                       .WithSource(EvdeFen.Sql.ErrorSource.OAUTH)
                                       .WithCode(ErrorCodes.OAUTH_MISSING_PROP)
                                       .BuildDefaults());
            }
        }
        string jwt = null;
        TYl jwtBuilder = new TYl(null, new Object());
        jwtBuilder.WiQ(2);
        jwtBuilder.yQ(certType, cert, certPassword, subject);
        jwt = jwtBuilder.En();
        return mc.PY(mc.Pc(mc.uc(jwt)));
    }
}
}
