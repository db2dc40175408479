/*
 * Fills an OAuth property bag from the connection's properties and carries OAuth parameters
 * between that bag, the listener and an OAuthSettings session. ApplyOAuthSettings reads the
 * "_connection" bag through the listener's "language.service" and copies values only into empty
 * slots, so values already in the bag win. It also parses OAuthParams and derives GrantType. When
 * SupportCaseSensitiveOAuthParams is on, it stores a separate bag on the listener as
 * "caseSensitiveOAuthParams", which CreateOAuthSession reads, so ApplyOAuthSettings must run
 * first. BuildOAuthParams merges parameters into the session, and SetOAuthParam writes them out as
 * listener outputs.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization {
/// <summary>Implements common methods needed by the OAuth actions.</summary>
internal class OAuthHelper {
    /// <summary>
    /// OAuthTokenCommand reads this to decide whether token response parameters other than
    /// expires_in and refresh_token are written as outputs.
    /// </summary>
    public static bool ShouldPushExtraOAuthParams(IDocumentStore listener) {
      return StringHelper.ToBool(listener.GetAttribute("PushExtraOAuthParams"), true);
    }
    /// <summary>
    /// Chooses which naming form SetOAuthParam gives to output parameters.
    /// </summary>
    public static bool UseAlphanumericParamNames(IDocumentStore listener) {
      return StringHelper.ToBool(listener.GetAttribute("ExtraOAuthParamAlphanumericNames"), false);
    }
    /// <summary>
    /// When the "_connection" bag is null, the method returns without changing converted. Each
    /// guarded copy below follows one rule: take the connection value only when converted's own
    /// value is empty and the connection's is not.
    /// </summary>
    public static void ApplyOAuthSettings(IDocumentStore listener, IPropertyBag converted) {
      IStatementBuilder tr = (IStatementBuilder) listener.GetService("language.service");
      IPropertyBag connectionProps = tr.GetPropertyBag("_connection");
      if (null != connectionProps) {
        // Unlike the fields below, connectionobject is copied without any check and replaces
        // whatever converted held.
        converted.SetValue("connectionobject", connectionProps.GetValue("connectionobject"));

        // OAuthVersion is the only field here with a fixed fallback. If converted is empty and the
        // connection has "2.0", the result is "2.0"; if both are empty, it is "1.0".
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthVersion")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthVersion"))) {
          converted.SetValue("OAuthVersion", connectionProps.GetValue("OAuthVersion"));
        } else if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthVersion"))) {
          converted.SetValue("OAuthVersion", "1.0");
        }

        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthAccessToken")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthAccessToken"))) {
          converted.SetValue("OAuthAccessToken", connectionProps.GetValue("OAuthAccessToken"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthRefreshToken")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthRefreshToken"))) {
          converted.SetValue("OAuthRefreshToken", connectionProps.GetValue("OAuthRefreshToken"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthAccessTokenSecret")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthAccessTokenSecret"))) {
          converted.SetValue("OAuthAccessTokenSecret", connectionProps.GetValue("OAuthAccessTokenSecret"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthClientId")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthClientId"))) {
          converted.SetValue("OAuthClientId", connectionProps.GetValue("OAuthClientId"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthClientSecret")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthClientSecret"))) {
          converted.SetValue("OAuthClientSecret", connectionProps.GetValue("OAuthClientSecret"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("CallbackUrl")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("CallbackUrl"))) {
          converted.SetValue("CallbackUrl", connectionProps.GetValue("CallbackUrl"));
        }
        // The target and source keys differ here: converted's IncludeCallbackURL is filled from
        // the connection's OAuthIncludeCallbackURL.
        if (StringHelper.IsNullOrEmpty(converted.GetValue("IncludeCallbackURL")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthIncludeCallbackURL"))) {
          converted.SetValue("IncludeCallbackURL", connectionProps.GetValue("OAuthIncludeCallbackURL"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthAuthorizationUrl")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthAuthorizationUrl"))) {
          converted.SetValue("OAuthAuthorizationUrl", connectionProps.GetValue("OAuthAuthorizationUrl"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthAccessTokenUrl")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthAccessTokenUrl"))) {
          converted.SetValue("OAuthAccessTokenUrl", connectionProps.GetValue("OAuthAccessTokenUrl"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthRefreshTokenUrl")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthRefreshTokenUrl"))) {
          converted.SetValue("OAuthRefreshTokenUrl", connectionProps.GetValue("OAuthRefreshTokenUrl"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthRequestTokenUrl")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthRequestTokenUrl"))) {
          converted.SetValue("OAuthRequestTokenUrl", connectionProps.GetValue("OAuthRequestTokenUrl"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTAudience")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTAudience"))) {
          converted.SetValue("OAuthJWTAudience", connectionProps.GetValue("OAuthJWTAudience"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTIssuer")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTIssuer"))) {
          converted.SetValue("OAuthJWTIssuer", connectionProps.GetValue("OAuthJWTIssuer"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTSubject")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTSubject"))) {
          converted.SetValue("OAuthJWTSubject", connectionProps.GetValue("OAuthJWTSubject"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTValidityTime")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTValidityTime"))) {
          converted.SetValue("OAuthJWTValidityTime", connectionProps.GetValue("OAuthJWTValidityTime"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTCert")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTCert"))) {
          converted.SetValue("OAuthJWTCert", connectionProps.GetValue("OAuthJWTCert"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTCertType")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTCertType"))) {
          converted.SetValue("OAuthJWTCertType", connectionProps.GetValue("OAuthJWTCertType"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTCertPassword")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTCertPassword"))) {
          converted.SetValue("OAuthJWTCertPassword", connectionProps.GetValue("OAuthJWTCertPassword"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTCertSubject")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTCertSubject"))) {
          converted.SetValue("OAuthJWTCertSubject", connectionProps.GetValue("OAuthJWTCertSubject"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTEncryption")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTEncryption"))) {
          converted.SetValue("OAuthJWTEncryption", connectionProps.GetValue("OAuthJWTEncryption"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTHeaders")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTHeaders"))) {
          converted.SetValue("OAuthJWTHeaders", connectionProps.GetValue("OAuthJWTHeaders"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthJWTEncryptionKey")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthJWTEncryptionKey"))) {
          converted.SetValue("OAuthJWTEncryptionKey", connectionProps.GetValue("OAuthJWTEncryptionKey"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("Scope")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("Scope"))) {
          converted.SetValue("Scope", connectionProps.GetValue("Scope"));
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("PKCEVerifier")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("PKCEVerifier"))) {
          converted.SetValue("PKCEVerifier", connectionProps.GetValue("PKCEVerifier"));
        }
        // OAuthParams is a comma-separated list of name=value entries. An entry without '=', or
        // ending in '=', throws a CodedException at that point, after any earlier entries have
        // already been applied.
        if (!StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthParams"))) {
          // In case-sensitive mode, the collected parameters start from converted's existing
          // OAuthParam:* entries. A new bag is used when there are none.
          PropertyBag param = StringHelper.GetPrefixedParameters(converted, "OAuthParam:*");
          if (null == param) {
            param = new PropertyBag();
          }
          String[] paramsList = StringHelper.SplitList(connectionProps.GetValue("OAuthParams"), ",");
          for (var pi = 0; pi < paramsList.Length; pi++) { 
            if (!(paramsList[pi].IndexOf("=") != -1 && paramsList[pi].IndexOf("=") != paramsList[pi].Length - 1)) {
              throw new CodedException("OAuthConnection", "Invalid OAuth parameter. Use the syntax paramname=value.");
            }

            String paramStr = paramsList[pi];
            String paramName = StringSlicer.Slice(paramStr, 0, paramsList[pi].IndexOf("="));
            // The value is everything after the first '=', so "a=b=c" gives name "a" and value
            // "b=c".
            String paramValue = StringSlicer.Slice(paramStr, paramsList[pi].IndexOf("=") + 1, paramsList[pi].Length);
            // A parameter already set in converted as OAuthParam:<name> is left alone. Otherwise
            // it goes into the separate bag in case-sensitive mode, or into converted under the
            // prefixed key.
            if (StringHelper.IsNullOrEmpty(converted.GetValue("OAuthParam:" + paramName))) {
              if (StringHelper.ToBool(connectionProps.GetValue("SupportCaseSensitiveOAuthParams"), false)) {
                param.Put(paramName, paramValue);
              } else {
                converted.SetValue("OAuthParam:" + paramName, paramValue);
              }
            }
          }
          // Only case-sensitive mode publishes the bag, and CreateOAuthSession looks for it under
          // this key.
          if (StringHelper.ToBool(connectionProps.GetValue("SupportCaseSensitiveOAuthParams"), false)) {
            listener.SetObject("caseSensitiveOAuthParams", param);
          }
        }
        string grantType = converted.GetValue("GrantType");
        String authScheme = connectionProps.GetValue("AuthScheme");
        // OAuthTokenCommand reads UsePKCE to decide whether a PKCE verifier is attached to the
        // token request.
        if (StringHelper.ContainsIgnoreCase(new string[] { "AzureADPKCE", "OAuthPKCE" }, authScheme))
        {
          converted.SetValue("UsePKCE", "true");
        }
        // GrantType is derived only when none is set, and AuthScheme takes precedence: OAuthClient
        // gives CLIENT and OAuthPassword gives PASSWORD. Otherwise the connection's OAuthGrantType
        // is upper-cased, so "refresh" becomes "REFRESH".
        if (StringHelper.IsNullOrEmpty(grantType)) {
          if (StringHelper.IsKeyMatch(authScheme, "OAuthClient")) {
            converted.SetValue("GrantType", "CLIENT");
          }
          else if (StringHelper.IsKeyMatch(authScheme, "OAuthPassword")) {
            converted.SetValue("GrantType", "PASSWORD");
          }
          else if (!StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthGrantType"))) {
            grantType = connectionProps.GetValue("OAuthGrantType");
            converted.SetValue("GrantType", grantType.ToUpper());
          }
        }
        // Read again because the block above may have just set it. User and password are copied
        // only for the password grant, into lower-case keys.
        grantType = converted.GetValue("GrantType");
        if (!StringHelper.IsNullOrEmpty(grantType) && StringSlicer.EqualsIgnoreCase(grantType, "PASSWORD")) {
          if (StringHelper.IsNullOrEmpty(converted.GetValue("user")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("User"))) {
            converted.SetValue("user", connectionProps.GetValue("User"));
          }
          if (StringHelper.IsNullOrEmpty(converted.GetValue("password")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("Password"))) {
            converted.SetValue("password", connectionProps.GetValue("Password"));
          }
        }
        if (StringHelper.IsNullOrEmpty(converted.GetValue("otheroptions")) && !StringHelper.IsNullOrEmpty(connectionProps.GetValue("OAuthOptions"))) {
          converted.SetValue("otheroptions", connectionProps.GetValue("OAuthOptions"));
        }
        StringHelper.ApplyConnectionDefaults(converted, connectionProps);
      }
    }
    /// <summary>
    /// Combines the session's current parameters with converted's OAuthParam:* values, and
    /// converted wins on a shared key. For example, existing {scope=a, x=1} plus OAuthParam:x=2
    /// gives {x=2, scope=a}. A non-empty scope from converted is then added if the result has no
    /// "scope" key. With no existing parameters, no OAuthParam:* values and no scope, param stays
    /// null and null is passed to SetParameters.
    /// </summary>
    public static void BuildOAuthParams(OAuthSettings store, IPropertyBag converted) {
      PropertyBag existing = store.GetParameters();
      PropertyBag param = StringHelper.GetPrefixedParameters(converted, "OAuthParam:*");
      for (IValueHolder keys = existing.GetKeys(); (keys.HasNext()); ) {
        if (null == param) {
          param = new PropertyBag();
        }
        object key = keys.Next();
        if (!param.ContainsKey(key))
        {
          param.Put(key, existing.Get(key));
        }
      }

      String scope = converted.GetValue("scope");
      // Despite its name, this is true when param is null or lacks a "scope" key, which is exactly
      // the case where scope may be added.
      var paramContainsScope = param == null || !param.ContainsKey("scope");
      if (!StringHelper.IsNullOrEmpty(scope) && paramContainsScope)
      {
        if (null == param) {
          param = new PropertyBag();
        }
        param.Put("scope", scope);
      }
      store.SetParameters(param);
    }
    /// <summary>
    /// Output names either go through ToAlphanumericName or get the "OAuthParam:" prefix. With
    /// alphanumeric names off, "id_token" is written as "OAuthParam:id_token".
    /// </summary>
    public static void SetOAuthParam(IDocumentStore listener, string paramName, string paramValue) {
      if (UseAlphanumericParamNames(listener))
      {
        paramName = StringHelper.ToAlphanumericName(paramName);
      }
      else
      {
        paramName = "OAuthParam:" + paramName;
      }
      listener.SetOutput(paramName, paramValue);
    }

    /// <summary>
    /// The case-sensitive bag is used only when the connection enables
    /// SupportCaseSensitiveOAuthParams and ApplyOAuthSettings has stored the bag. Otherwise the
    /// session is built from converted alone.
    /// </summary>
    internal static OAuthSettings CreateOAuthSession(IDocumentStore listener, IPropertyBag converted) {
      OAuthSettings result;
      ConnectionSettings trProps = (ConnectionSettings)listener.GetObject("connection");
      PropertyBag caseSensitiveOAuthParams = (PropertyBag) listener.GetObject("caseSensitiveOAuthParams");

      if (trProps.GetBoolProperty("SupportCaseSensitiveOAuthParams", false) && caseSensitiveOAuthParams != null) {
        result = OAuthSettings.BuildFromConnectionSettings(converted, caseSensitiveOAuthParams);
      }
      else
      {
        result = OAuthSettings.CreateFromConnectionSettings(converted);
      }
      return result;
    }
}
}
