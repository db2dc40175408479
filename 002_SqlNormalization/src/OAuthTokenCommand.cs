/*
 * Obtains an OAuth access token and returns it, with related values, as listener outputs. Execute
 * copies the listener's properties into a new bag, fills it from the connection through
 * OAuthHelper.ApplyOAuthSettings, then validates and defaults its settings. It builds an
 * OAuthSettings session with OAuthHelper.CreateOAuthSession, which relies on the bag
 * ApplyOAuthSettings may have stored on the listener. The session is seeded from attributes,
 * adjusted for grant type and PKCE, and passed to OAuthTokenHelper for the request. Afterwards the
 * token, secret and response parameters are written and pushed, and IsHttpContextAvailable guards
 * app mode against a live web request context.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization {
internal class OAuthTokenCommand : AuthRequest {
    public override  string GetDefaultText() {
      return "";
    }

    public override  void Execute(IDocumentStore listener) {
      IPropertyBag converted = listener.CreatePropertyBag();
      // Later defaults and validation act on this copy, not on the listener's own properties.
      StringHelper.CopyProperties( listener.GetProperties(), converted, false);

      OAuthHelper.ApplyOAuthSettings(listener, converted);

    // If ApplyOAuthSettings found a connection bag, OAuthVersion is never empty here, because it
    // falls back to "1.0".
    if (!(StringHelper.IsNullOrEmpty(converted.GetValue("OAuthVersion")) || StringHelper.IsKeyMatch(converted.GetValue("OAuthVersion"), "1.0") || StringHelper.IsKeyMatch(converted.GetValue("OAuthVersion"), "2.0"))) {
        throw new ConnectionTestException("OAuthVersion should be set to one of these values: 1.0,2.0");
    }

    // An empty SignMethod defaults to HMAC-SHA1. A set value must be HMAC-SHA1, HMAC-SHA256,
    // RSA-SHA1 or PLAINTEXT.
    if (StringHelper.IsNullOrEmpty(converted.GetValue("SignMethod"))) {
        converted.SetValue( "SignMethod", "HMAC-SHA1");
    } else if (!(StringHelper.IsNullOrEmpty(converted.GetValue("SignMethod")) || StringHelper.IsKeyMatch(converted.GetValue("SignMethod"), "HMAC-SHA1") || StringHelper.IsKeyMatch(converted.GetValue("SignMethod"), "HMAC-SHA256") || StringHelper.IsKeyMatch(converted.GetValue("SignMethod"), "RSA-SHA1") || StringHelper.IsKeyMatch(converted.GetValue("SignMethod"), "PLAINTEXT"))) {
        throw new ConnectionTestException("SignMethod should be set to one of these values: HMAC-SHA1,PLAINTEXT");
    }

    if (!(StringHelper.IsNullOrEmpty(converted.GetValue("GrantType")) || StringHelper.IsKeyMatch(converted.GetValue("GrantType"), "CODE") || StringHelper.IsKeyMatch(converted.GetValue("GrantType"), "PASSWORD") || StringHelper.IsKeyMatch(converted.GetValue("GrantType"), "CLIENT") || StringHelper.IsKeyMatch(converted.GetValue("GrantType"), "REFRESH") || StringHelper.IsKeyMatch(converted.GetValue("GrantType"), "SAML_1"))) {
        throw new ConnectionTestException("GrantType should be set to one of these values: CODE,PASSWORD,CLIENT,REFRESH, SAML_1");
    }

    if (StringHelper.IsNullOrEmpty(converted.GetValue("timeout"))) {
        converted.SetValue("timeout", "60");
    }

    // The proxy and firewall settings follow one pattern: an empty value gets a default, and any
    // other value must be one of the listed ones or a ConnectionTestException is thrown.
    if (StringHelper.IsNullOrEmpty(converted.GetValue("proxy_auto"))) {
        converted.SetValue("proxy_auto", "FALSE");
    } else if (!(StringHelper.IsNullOrEmpty(converted.GetValue("proxy_auto")) || StringHelper.IsKeyMatch(converted.GetValue("proxy_auto"), "TRUE") || StringHelper.IsKeyMatch(converted.GetValue("proxy_auto"), "FALSE"))) {
        throw new ConnectionTestException("proxy_auto should be set to one of these values: TRUE,FALSE");
    }

    if (StringHelper.IsNullOrEmpty(converted.GetValue( "proxy_authscheme"))) {
        converted.SetValue("proxy_authscheme", "BASIC");
    } else if (!(StringHelper.IsNullOrEmpty(converted.GetValue("proxy_authscheme")) || StringHelper.IsKeyMatch(converted.GetValue("proxy_authscheme"), "BASIC") || StringHelper.IsKeyMatch(converted.GetValue("proxy_authscheme"), "DIGEST") || StringHelper.IsKeyMatch(converted.GetValue("proxy_authscheme"), "NONE") || StringHelper.IsKeyMatch(converted.GetValue("proxy_authscheme"), "NTLM") || StringHelper.IsKeyMatch(converted.GetValue("proxy_authscheme"), "NEGOTIATE"))) {
        throw new ConnectionTestException("proxy_authscheme should be set to one of these values: BASIC,DIGEST,NONE,NTLM,NEGOTIATE");
    }

    if (StringHelper.IsNullOrEmpty(converted.GetValue("proxy_ssltype"))) {
        converted.SetValue("proxy_ssltype", "AUTO");
    } else if (!(StringHelper.IsNullOrEmpty(converted.GetValue("proxy_ssltype")) || StringHelper.IsKeyMatch(converted.GetValue("proxy_ssltype"), "AUTO") || StringHelper.IsKeyMatch(converted.GetValue("proxy_ssltype"), "ALWAYS") || StringHelper.IsKeyMatch(converted.GetValue("proxy_ssltype"), "NEVER") || StringHelper.IsKeyMatch(converted.GetValue("proxy_ssltype"), "TUNNEL"))) {
        throw new ConnectionTestException("proxy_ssltype should be set to one of these values: AUTO, ALWAYS, NEVER, TUNNEL");
    }

    if (StringHelper.IsNullOrEmpty(converted.GetValue("firewall_type"))) {
        converted.SetValue("firewall_type", "NONE");
    } else if (!(StringHelper.IsNullOrEmpty(converted.GetValue("firewall_type")) || StringHelper.IsKeyMatch(converted.GetValue("firewall_type"), "NONE") || StringHelper.IsKeyMatch(converted.GetValue("firewall_type"), "TUNNEL") || StringHelper.IsKeyMatch(converted.GetValue("firewall_type"), "SOCKS4") || StringHelper.IsKeyMatch(converted.GetValue("firewall_type"), "SOCKS5"))) {
        throw new ConnectionTestException("firewall_type should be set to one of these values: NONE,TUNNEL,SOCKS4,SOCKS5");
    }

    if (StringHelper.IsNullOrEmpty(converted.GetValue("granttype"))) {
        converted.SetValue("granttype", "CODE");
    }

    // The language-connection check runs after normalization, and its result picks the request
    // path further down.
    OAuthTokenHelper.NormalizeSettings(converted);
    var langOAuthConnection = OAuthTokenHelper.IsLanguageConnection(converted);

    if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthAccessTokenUrl"))) {
        throw new ConnectionTestException("The attribute OAuthAccessTokenUrl is required by GetAccessToken.");
    }

    OAuthSettings store = OAuthHelper.CreateOAuthSession(listener, converted);

    // Each of these three blocks takes the attribute only when the session has no value of its own
    // and the attribute is non-empty. A token already in the session is kept over authtoken.
    if (!StringHelper.IsNullOrEmpty(store.GetToken()) || StringHelper.IsNullOrEmpty(listener.GetAttribute("authtoken"))) {
     } else {
        store.SetToken( listener.GetAttribute("authtoken"));
    }
    if (!StringHelper.IsNullOrEmpty(store.GetTokenSecret()) || StringHelper.IsNullOrEmpty(listener.GetAttribute("authkey"))) {
     } else {
        store.SetTokenSecret( listener.GetAttribute("authkey"));
    }
    if (!StringHelper.IsNullOrEmpty(store.GetVerifier()) || StringHelper.IsNullOrEmpty(listener.GetAttribute("oauthverifier"))) {
     } else {
        store.SetVerifier( listener.GetAttribute("oauthverifier"));
    }
    store.SetConnectionProperties( listener);
    // Merges converted's OAuthParam:* values and scope into the session's parameters before the
    // token request is made.
    OAuthHelper.BuildOAuthParams(store, converted);


    String grantType = store.GetGrantType();
    // A client grant with neither a user nor other options gets the useBasicAuthToGetToken option.
    // The match ignores case, so "CLIENT" counts.
    if (StringSlicer.EqualsIgnoreCase(grantType, "client") && (StringHelper.IsNullOrEmpty(store.GetUser()) && StringHelper.IsNullOrEmpty(store.GetOtherOptions()))) {
        store.SetOtherOptions("useBasicAuthToGetToken");
    }
    // For refresh grants, the access token URL is reset from converted's OAuthRefreshTokenURL,
    // with the current access token URL passed as the other argument.
    if (StringHelper.IsKeyMatch(grantType, "refresh"))
    {
        var contextUrl = StringHelper.NullToEmpty(converted.GetValue("OAuthRefreshTokenURL"), store.GetAccessTokenUrl());
        store.SetAccessTokenUrl(contextUrl);
    }

    // Upper-cased so the "APP" and "WEB" comparisons below ignore the attribute's case.
    var authMode = StringHelper.NullToEmpty(listener.GetAttribute("AuthMode"), "APP").ToUpper();
    // PKCE never applies to refresh grants. In WEB mode the verifier is required; in other modes
    // it is sent only when present.
    var usePKCE = StringHelper.ToBool(converted.GetValue("UsePKCE"), false) && !StringHelper.IsKeyMatch(grantType, "refresh");
    if (usePKCE)
    {
        store.SetLegacySigning(true);
        var pkceVerifier = converted.GetValue("PKCEVerifier");

        if (authMode.Equals("WEB"))
        {
            if (StringHelper.IsNullOrEmpty(pkceVerifier))
            {
                throw new ConnectionTestException("PKCEVerifier is required when getting access tokens with UsePKCE=true");
            }
            store.SetRequestBody(pkceVerifier);
        }
        else
        {
            if (!StringHelper.IsNullOrEmpty(pkceVerifier))
            {
                store.SetRequestBody(pkceVerifier);
            }
        }
    }

    if (langOAuthConnection) {
        OAuthTokenHelper.RequestLanguageToken(store, listener, true);
     } else {
        // App mode with a grant other than client or password is refused when a web request
        // context is found.
        if ((authMode.Equals("APP") && !StringSlicer.EqualsIgnoreCase(grantType, "client")) && !StringSlicer.EqualsIgnoreCase(grantType, "password") && this.IsHttpContextAvailable()) {
            throw new CodedException("OAuth", "HTTP context should be null when App mode is set.");
        }
        // The last argument to RequestToken is 1 only in APP mode with a non-client grant. APP
        // with PASSWORD gives 1, while APP with CLIENT or WEB with CODE gives 0.
        if ((authMode.Equals("APP") && !StringSlicer.EqualsIgnoreCase(grantType, "client"))) {
            OAuthTokenHelper.RequestToken(store, listener, true, 1);
         } else {
            OAuthTokenHelper.RequestToken(store, listener, true, 0);
        }
    }

    if (!StringHelper.IsNullOrEmpty(store.GetToken())) {
        listener.SetOutput("OAuthAccessToken", store.GetToken());
    }

    if (!StringHelper.IsNullOrEmpty(store.GetTokenSecret())) {
        listener.SetOutput("OAuthAccessTokenSecret", store.GetTokenSecret());
    }
    // Key matching ignores case: expires_in becomes ExpiresIn and refresh_token becomes
    // OAuthRefreshToken. Any other parameter is output through SetOAuthParam only when
    // PushExtraOAuthParams allows it.
    for (IValueHolder keys = store.GetParameters().GetKeys(); (keys.HasNext()); ) {
            var key = (string)keys.Next();

            if (StringSlicer.EqualsIgnoreCase(key, "expires_in")) {
                listener.SetOutput("ExpiresIn", (string)store.GetParameters().Get(key));
            }
             else if (StringSlicer.EqualsIgnoreCase(key, "refresh_token")) {
                listener.SetOutput("OAuthRefreshToken", (string)store.GetParameters().Get(key));
            }
             else if (OAuthHelper.ShouldPushExtraOAuthParams(listener)) {
                OAuthHelper.SetOAuthParam(listener, key, (string)store.GetParameters().Get(key));
            }
        }

    listener.PushOutput();
    }

    /// <summary>
    /// Reads System.Web's HttpContext.Current by reflection. The type's assembly-qualified name is
    /// built from the running runtime's major and minor version and the loaded System.Web public
    /// key token, written as lowercase hex; runtime 4.0 gives Version=4.0.0.0. Any failure, such as
    /// System.Web not loading or the type not resolving, lands in the catch and yields false, as
    /// does a null current context.
    /// </summary>
    private bool IsHttpContextAvailable() {
      bool result;
      try {
        System.Reflection.Assembly coreLib = System.Reflection.Assembly.LoadWithPartialName("System.Web");
        byte[] pk = coreLib.GetName().GetPublicKeyToken();
        System.Text.StringBuilder pkStr = new System.Text.StringBuilder();
        for (int i = 0; i < pk.Length; i++) {
          pkStr.Append(pk[i].ToString("x2"));
        }
        string aqn = "System.Web.HttpContext, System.Web, Version=" + System.Environment.Version.Major + "." + System.Environment.Version.Minor + ".0.0, Culture=neutral, PublicKeyToken=" + pkStr.ToString();
        System.Type type = System.Type.GetType(aqn);
        System.Reflection.PropertyInfo prop = type.GetProperty("Current");
        object ctx = prop.GetValue(null, null);
        result = null != ctx;
      } catch (System.Exception) {
        result = false;
      }
      return result;
    }
}
}
