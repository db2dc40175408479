/*
 * Holds the settings for one OAuth exchange: endpoints, client credentials, tokens, signing
 * method, JWT options, logging, and proxy and firewall details. Two factories fill it, one from an
 * IDocumentStore and one from an IPropertyBag, reading largely the same keys in the same order.
 * Most string setters turn null into an empty string, so their getters never return null. The
 * proxy, firewall, logging and a few other setters store whatever they are given. Both factories
 * call SetParameters before ApplyCallbackSettings, because ApplyCallbackSettings passes a "state"
 * entry to whichever parameter bag is currently installed.
 */
using System;

namespace SqlNormalization {
	internal class OAuthSettings {
		/// <summary>
		/// String fields start as "", and the setters that check for null keep them non-null
		/// afterwards.
		/// </summary>
		private string accessTokenUrl = "";

		private string requestTokenUrl = "";

		private string authorizeUrl = "";

		private string verifier = "";

		private string verifierParameterName = "";

		/// <summary>
		/// Default "1.0" matters to GetVerifierParameterName. SetVersion also falls back to "1.0"
		/// rather than "" when given null.
		/// </summary>
		private string version = "1.0";

		private string user = "";

		private string password = "";

		private string scope = "";

		private string clientId = "";

		private string clientSecret = "";

		private string callbackUrl = "";

		private string token = "";

		private string tokenSecret = "";

		/// <summary>
		/// Starts null, unlike the other initialised string fields, so GetNonce returns null until
		/// something assigns it.
		/// </summary>
		private string nonce = null;

		private bool useJwt = false;

		private bool useJwtCertStore = false;

		private bool nativeFlow = true;

		private bool directApp = false;

		private string jwtIssuer = "";

		private string jwtSubject = "";

		private string jwtAudience = "";

		private string jwtScope = "";

		/// <summary>
		/// Set either directly as a number or by name through SetJwtCertStoreType; 0 is also the
		/// fallback used by the property-bag factory.
		/// </summary>
		private int jwtCertStoreTypeCode = 0;

		private string jwtCertStore = "";

		private string jwtCertStorePassword = "";

		private string jwtCertSubject = "";

		private string jwtSignatureKey = "";

		private string jwtSignatureAlgorithm = "";

		/// <summary>
		/// Default validity of 3600, the same number both factories pass to ParseInt for
		/// "jwt_validity_time".
		/// </summary>
		private int jwtValidityTime = 3600;

		private long timestamp = 0;

		/// <summary>
		/// Code 0 is also what SetSignatureMethod assigns for HMAC-SHA1. A settings object whose
		/// method is never set, or is set to an unknown name, therefore keeps code 0.
		/// </summary>
		private int signatureMethodCode = 0;

		private string requestBody = "";

		private int protocolVersion = 1;

		private bool legacySigning = false;

		private string grantType = "";

		private string postData = "";

		/// <summary>
		/// Replaced wholesale by SetParameters and ApplyCaseSensitiveParams, and also handed a
		/// "state" entry by ApplyCallbackSettings.
		/// </summary>
		private PropertyBag parameters = new PropertyBag();

		private PropertyBag defaultParameters = new PropertyBag();

		private PropertyBag postDataParameters = new PropertyBag();

		private PropertyBag extraClaimParams = new PropertyBag();

		private PropertyBag extraHeaderParams = new PropertyBag();

		private PropertyBag urlParameters = new PropertyBag();

		private string responseBody = "";

		/// <summary>
		/// Fixed texts returned by GetSuccessMessage and GetFailureMessage; nothing in this class
		/// changes them.
		/// </summary>
		private string successMessage = "OAuth Authorization Successful!";

		private string failureMessage = "OAuth Authorization Failed!";

		private string otherOptions = "";

		private string refreshToken = "";

		private string logFile = "";

		private string verbosity = "";

		private int retryCount = -1;

		private string launchBrowserCmd = "";

		private IDocumentStore connectionProperties;

		private bool hideRequestFromLog = false;

		private string logPrefix = "";

		private string pendingValue = "";

		private string rawValue = "";

		private byte[] payloadBytes;

		/// <summary>
		/// Default of 120, the same number both factories pass to ParseInt for "webservertimeout".
		/// </summary>
		private int webServerTimeout = 120;

		private bool followRedirects = true;

		private bool external = false;

		private string authorizationCode;

		private string sslCert = "";

		private string firewallServer = "";

		private string firewallType = "";

		private string firewallUser = "";

		private string firewallPassword = "";

		private string firewallPort = "";

		private string proxyAuto = "";

		private string proxyExtra = "";

		private string proxySslType = "";

		private string proxyServer = "";

		private string proxyUser = "";

		private string proxyPassword = "";

		private string proxyPort = "";

		private string recordToFile = "";

		private string redirectUrl;

		private bool assertionRequired = false;

		/// <summary>
		/// Starts true, and both factories also pass true alongside "include_callback_url".
		/// </summary>
		private bool includeCallbackUrl = true;

		/// <summary>
		/// Default "assertion". Only the property-bag factory replaces it, and only when a
		/// non-empty "jwt_assertion_name" is present.
		/// </summary>
		private string jwtAssertionName = "assertion";

		private string oauthState;

		private string sessionId;

		private SettingsProvider settingsSource;

		private HttpTransport httpTransport;

		private string authorizationHeader = "";

		private string callbackPath = "";

		private string realm = "";

		public string GetLogPrefix() {
			return this.logPrefix;
		}

		public string GetAccessTokenUrl() {
			return this.accessTokenUrl;
		}

		public void SetAccessTokenUrl(string value) {
			if (value == null) {
				value = "";
			}
			this.accessTokenUrl = value;
		}

		public string GetRequestTokenUrl() {
			return this.requestTokenUrl;
		}

		public void SetRequestTokenUrl(string value) {
			if (value == null) {
				value = "";
			}
			this.requestTokenUrl = value;
		}

		public string GetAuthorizeUrl() {
			return this.authorizeUrl;
		}

		public void SetAuthorizeUrl(string value) {
			if (value == null) {
				value = "";
			}
			this.authorizeUrl = value;
		}

		public string GetVerifier() {
			return this.verifier;
		}

		public void SetVerifier(string value) {
			if (value == null) {
				value = "";
			}
			this.verifier = value;
		}

		/// <summary>
		/// An explicitly set name wins. Otherwise the result is "oauth_verifier" when version is
		/// exactly "1.0" and "code" for anything else. For example, version "2.0" gives "code",
		/// while "1.0a" also gives "code" because the comparison is exact.
		/// </summary>
		public string GetVerifierParameterName() {
			if (!this.verifierParameterName.Equals("")) {
				return this.verifierParameterName;
			}
			return this.version.Equals("1.0") ? "oauth_verifier" : "code";
		}

		public string GetVersion() {
			return this.version;
		}

		public void SetVersion(string value) {
			if (value == null) {
				value = "1.0";
			}
			this.version = value;
		}

		public void SetUser(string value) {
			if (value == null) {
				value = "";
			}
			this.user = value;
		}

		public string GetUser() {
			return this.user;
		}

		public void SetPassword(string value) {
			if (value == null) {
				value = "";
			}
			this.password = value;
		}

		public string GetPassword() {
			return this.password;
		}

		public void SetScope(string value) {
			if (value == null) {
				value = "";
			}
			this.scope = value;
		}

		public string GetScope() {
			return this.scope;
		}

		public string GetClientId() {
			return this.clientId;
		}

		public void SetClientId(string value) {
			if (value == null) {
				value = "";
			}
			this.clientId = value;
		}

		public string GetClientSecret() {
			return this.clientSecret;
		}

		public void SetClientSecret(string value) {
			if (value == null) {
				value = "";
			}
			this.clientSecret = value;
		}

		public string GetLaunchBrowserCmd() {
			return this.launchBrowserCmd;
		}

		public void SetLaunchBrowserCmd(string value) {
			if (value == null) {
				value = "";
			}
			this.launchBrowserCmd = value;
		}

		public string GetCallbackUrl() {
			return this.callbackUrl;
		}

		public void SetCallbackUrl(string value) {
			if (value == null) {
				value = "";
			}
			this.callbackUrl = value;
		}

		/// <summary>
		/// Decides the callback URL and the "state" value from the bag. In the first branch the
		/// configured callback is kept as is. In the second branch it is moved into "state" and a
		/// fixed callback URL takes its place. Must run after SetParameters, since it writes into
		/// the current parameters bag.
		/// </summary>
		public void ApplyCallbackSettings(IPropertyBag bag) {
			String configuredCallback = StringHelper.NullToEmpty(bag.jl("callback_url"), "");
			String state = StringHelper.NullToEmpty(bag.jl("state"), "");
			// The first branch runs when the app key does not match the special value, or when the
			// configured callback already matches the fixed URL. In that case the configured
			// callback is used as given, even if empty.
			if (!StringHelper.IsKeyMatch(bag.jl("EvdeFenApp"), "CloudHub") || StringHelper.IsKeyMatch(configuredCallback, "https://oauth.example/oauth/")) {
				SetCallbackUrl(configuredCallback);
				// A non-empty "state" from the bag is passed on only in this branch. In the other
				// branch the bag's own "state" is ignored and the configured callback takes its
				// place.
				if (!StringHelper.IsNullOrEmpty(state)) {
					this.parameters.H("state", state);
				}
			} else {
				if (!StringHelper.IsNullOrEmpty(configuredCallback)) {
					this.parameters.H("state", configuredCallback);
				}
				// Assigns the field directly rather than through SetCallbackUrl; the outcome is
				// the same because the value is not null.
				this.callbackUrl = "https://oauth.example/oauth/";
			}
		}

		public string GetToken() {
			return this.token;
		}

		public void SetToken(string value) {
			if (value == null) {
				value = "";
			}
			this.token = value;
		}

		public string GetTokenSecret() {
			return this.tokenSecret;
		}

		public void SetTokenSecret(string value) {
			if (value == null) {
				value = "";
			}
			this.tokenSecret = value;
		}

		public String GetNonce() {
			return this.nonce;
		}

		public int GetSignatureMethodCode() {
			return this.signatureMethodCode;
		}

		/// <summary>
		/// Matching ignores case through ToUpper. "HMAC-SHA1" maps to 0, "RSA-SHA1" to 1,
		/// "PLAINTEXT" to 2 and "HMAC-SHA256" to 3. Null, empty or unrecognised input leaves the
		/// current code unchanged. For example, "rsa-sha1" gives 1, while "md5" leaves the previous
		/// value in place.
		/// </summary>
		public void SetSignatureMethod(string value) {
			if (value == null) {
				value = "";
			}
			if (!StringHelper.IsNullOrEmpty(value)) {
				String upperCase = value.ToUpper();
				if (upperCase.Equals("HMAC-SHA1")) {
					this.signatureMethodCode = 0;
				} else if (upperCase.Equals("HMAC-SHA256")) {
					this.signatureMethodCode = 3;
				} else if (upperCase.Equals("RSA-SHA1")) {
					this.signatureMethodCode = 1;
				} else if (upperCase.Equals("PLAINTEXT")) {
					this.signatureMethodCode = 2;
				}
			}
		}

		public bool IsLegacySigning() {
			return this.legacySigning;
		}

		public void SetLegacySigning(bool value) {
			this.legacySigning = value;
		}

		public String GetRequestBody() {
			return this.requestBody;
		}

		public void SetRequestBody(String value) {
			this.requestBody = value;
		}

		public int GetProtocolVersion() {
			return this.protocolVersion;
		}

		public String GetGrantType() {
			return this.grantType;
		}

		public void SetGrantType(String value) {
			if (value == null) {
				value = "";
			}
			this.grantType = value;
		}

		public String GetPostData() {
			return this.postData;
		}

		public void SetPostData(String value) {
			if (value == null) {
				value = "";
			}
			this.postData = value;
		}

		public void SetPendingValue(String value) {
			if (value == null) {
				value = "";
			}
			this.pendingValue = value;
		}

		public void SetRawValue(String value) {
			if (value == null) {
				value = "";
			}
			this.rawValue = value;
		}

		public PropertyBag GetParameters() {
			return this.parameters;
		}

		/// <summary>
		/// Null becomes a fresh empty bag, so GetParameters never returns null. The same rule holds
		/// for the post-data, URL, claim and header bag setters.
		/// </summary>
		public void SetParameters(PropertyBag value) {
			if (value == null) {
				value = new PropertyBag();
			}
			this.parameters = value;
		}

		public PropertyBag GetDefaultParameters() {
			return this.defaultParameters;
		}

		public PropertyBag GetPostDataParameters() {
			return this.postDataParameters;
		}

		public void SetPostDataParameters(PropertyBag value) {
			if (value == null) {
				value = new PropertyBag();
			}
			this.postDataParameters = value;
		}

		/// <summary>
		/// Stores the value as given, null included, unlike the URL and credential setters.
		/// </summary>
		public void SetJwtAssertionName(String value) {
			this.jwtAssertionName = value;
		}

		public String GetJwtAssertionName() {
			return this.jwtAssertionName;
		}

		public bool IsAssertionRequired() {
			return this.assertionRequired;
		}

		public void SetIncludeCallbackUrl(bool value) {
			this.includeCallbackUrl = value;
		}

		public bool IsIncludeCallbackUrl() {
			return this.includeCallbackUrl;
		}

		public PropertyBag GetUrlParameters() {
			return this.urlParameters;
		}

		public void SetUrlParameters(PropertyBag value) {
			if (value == null) {
				value = new PropertyBag();
			}
			this.urlParameters = value;
		}

		public string GetResponseBody() {
			return this.responseBody;
		}

		public bool IsUseJwt() {
			return this.useJwt;
		}

		public void SetUseJwt(bool value) {
			this.useJwt = value;
		}

		public string GetJwtIssuer() {
			return this.jwtIssuer;
		}

		public void SetJwtIssuer(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtIssuer = value;
		}

		public string GetJwtSubject() {
			return this.jwtSubject;
		}

		public void SetJwtSubject(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtSubject = value;
		}

		public PropertyBag GetExtraClaimParams() {
			return this.extraClaimParams;
		}

		public void SetExtraClaimParams(PropertyBag value) {
			if (value == null) {
				value = new PropertyBag();
			}
			this.extraClaimParams = value;
		}

		public PropertyBag GetExtraHeaderParams() {
			return this.extraHeaderParams;
		}

		public void SetExtraHeaderParams(PropertyBag value) {
			if (value == null) {
				value = new PropertyBag();
			}
			this.extraHeaderParams = value;
		}

		public bool IsUseJwtCertStore() {
			return this.useJwtCertStore;
		}

		public void SetUseJwtCertStore(bool value) {
			this.useJwtCertStore = value;
		}

		public string GetJwtAudience() {
			return this.jwtAudience;
		}

		public void SetJwtAudience(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtAudience = value;
		}

		public string GetJwtScope() {
			return this.jwtScope;
		}

		public void SetJwtScope(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtScope = value;
		}

		public string GetJwtSignatureAlgorithm() {
			return this.jwtSignatureAlgorithm;
		}

		/// <summary>
		/// The value is stored uppercased, and "RSA-SHA256" in any case becomes "RS256". For
		/// example, "hs256" is stored as "HS256", and null ends up as "".
		/// </summary>
		public void SetJwtSignatureAlgorithm(string value) {
			if (value == null) {
				value = "";
			}
			String upperCase = value.ToUpper();
			if (upperCase.Equals("RSA-SHA256")) {
				this.jwtSignatureAlgorithm = "RS256";
			} else {
				this.jwtSignatureAlgorithm = upperCase;
			}
		}

		public string GetJwtSignatureKey() {
			return this.jwtSignatureKey;
		}

		public void SetJwtSignatureKey(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtSignatureKey = value;
		}

		public int GetJwtValidityTime() {
			return this.jwtValidityTime;
		}

		public void SetJwtValidityTime(int value) {
			this.jwtValidityTime = value;
		}

		public long GetTimestamp() {
			return this.timestamp;
		}

		public string GetJwtCertStore() {
			return this.jwtCertStore;
		}

		public void SetJwtCertStore(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtCertStore = value;
		}

		public int GetJwtCertStoreTypeCode() {
			return this.jwtCertStoreTypeCode;
		}

		public void SetJwtCertStoreTypeCode(int value) {
			this.jwtCertStoreTypeCode = value;
		}

		/// <summary>
		/// A non-null value whose code comes back as -1 throws a configuration error that names the
		/// value. A null value leaves the current code unchanged.
		/// </summary>
		public void SetJwtCertStoreType(string value) {
			int code = StringHelper.xY(value);
			if (value != null) {
				if (code == -1) {
					throw OAuthErrors.CreateConfigError("The OAuthJWTCertType value '{0}' is invalid.", new Object[]{value});
				}
				SetJwtCertStoreTypeCode(code);
			}
		}

		public string GetJwtCertStorePassword() {
			return this.jwtCertStorePassword;
		}

		public void SetJwtCertStorePassword(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtCertStorePassword = value;
		}

		public string GetJwtCertSubject() {
			return this.jwtCertSubject;
		}

		public void SetJwtCertSubject(string value) {
			if (value == null) {
				value = "";
			}
			this.jwtCertSubject = value;
		}

		public String GetSuccessMessage() {
			return this.successMessage;
		}

		public String GetFailureMessage() {
			return this.failureMessage;
		}

		public string GetOtherOptions() {
			return this.otherOptions;
		}

		/// <summary>
		/// This setter and the ones that follow, up to SetRecordToFile, store the value as given,
		/// including null, so their getters can return null.
		/// </summary>
		public void SetOtherOptions(string value) {
			this.otherOptions = value;
		}

		public string GetRefreshToken() {
			return this.refreshToken;
		}

		public void SetRefreshToken(string value) {
			this.refreshToken = value;
		}

		public void SetRetryCount(int value) {
			this.retryCount = value;
		}

		public string GetLogFile() {
			return this.logFile;
		}

		public void SetLogFile(string value) {
			this.logFile = value;
		}

		public string GetVerbosity() {
			return this.verbosity;
		}

		public void SetVerbosity(string value) {
			this.verbosity = value;
		}

		public bool IsHideRequestFromLog() {
			return this.hideRequestFromLog;
		}

		public void SetHideRequestFromLog(bool value) {
			this.hideRequestFromLog = value;
		}

		public int GetWebServerTimeout() {
			return this.webServerTimeout;
		}

		public void SetWebServerTimeout(int value) {
			this.webServerTimeout = value;
		}

		public String GetSslCert() {
			return this.sslCert;
		}

		public void SetSslCert(String value) {
			this.sslCert = value;
		}

		public String GetFirewallServer() {
			return this.firewallServer;
		}

		public void SetFirewallServer(String value) {
			this.firewallServer = value;
		}

		public String GetFirewallType() {
			return this.firewallType;
		}

		public void SetFirewallType(String value) {
			this.firewallType = value;
		}

		public String GetFirewallUser() {
			return this.firewallUser;
		}

		public void SetFirewallUser(String value) {
			this.firewallUser = value;
		}

		public String GetFirewallPassword() {
			return this.firewallPassword;
		}

		public void SetFirewallPassword(String value) {
			this.firewallPassword = value;
		}

		public String GetFirewallPort() {
			return this.firewallPort;
		}

		public void SetFirewallPort(String value) {
			this.firewallPort = value;
		}

		public String GetProxyAuto() {
			return this.proxyAuto;
		}

		public void SetProxyAuto(String value) {
			this.proxyAuto = value;
		}

		public String GetProxyExtra() {
			return this.proxyExtra;
		}

		public void SetProxyExtra(String value) {
			this.proxyExtra = value;
		}

		public String GetProxySslType() {
			return this.proxySslType;
		}

		public void SetProxySslType(String value) {
			this.proxySslType = value;
		}

		public String GetProxyServer() {
			return this.proxyServer;
		}

		public void SetProxyServer(String value) {
			this.proxyServer = value;
		}

		public String GetProxyUser() {
			return this.proxyUser;
		}

		public void SetProxyUser(String value) {
			this.proxyUser = value;
		}

		public String GetProxyPassword() {
			return this.proxyPassword;
		}

		public void SetProxyPassword(String value) {
			this.proxyPassword = value;
		}

		public String GetProxyPort() {
			return this.proxyPort;
		}

		public void SetProxyPort(String value) {
			this.proxyPort = value;
		}

		public String GetRecordToFile() {
			return this.recordToFile;
		}

		public void SetRecordToFile(String value) {
			this.recordToFile = value;
		}

		public SettingsProvider GetSettingsSource() {
			return this.settingsSource;
		}

		public bool IsFollowRedirects() {
			return this.followRedirects;
		}

		/// <summary>
		/// Builds the parameter bag by calling StringHelper.pm on the store's NN() result with
		/// "param:*", then delegates the rest.
		/// </summary>
		public static OAuthSettings CreateFromConnectionProperties(IDocumentStore store) {
			return BuildFromConnectionProperties(store, StringHelper.pm(store.NN(), "param:*"));
		}

		/// <summary>
		/// Reads each setting from the store by key. Because it goes through SetJwtCertStoreType,
		/// an unrecognised non-null "jwt_cert_store_type" makes the whole build throw. Unlike the
		/// property-bag factory, it never overrides the JWT assertion name, and it keeps the store
		/// for later use.
		/// </summary>
		public static OAuthSettings BuildFromConnectionProperties(IDocumentStore store, PropertyBag parameters) {
			OAuthSettings result = new OAuthSettings();
			result.SetAccessTokenUrl(store.jk("access_token_url"));
			result.SetVerifier(store.jk("verifier"));
			result.SetVersion(store.jk("version"));
			result.SetUser(store.jk("user"));
			result.SetPassword(store.jk("password"));
			result.SetScope(store.jk("scope"));
			result.SetClientId(store.jk("client_id"));
			result.SetClientSecret(store.jk("client_secret"));
			result.SetLaunchBrowserCmd(store.jk("launch_browser_cmd"));
			result.SetIncludeCallbackUrl(StringHelper.Qc(store.jk("include_callback_url"), true));
			result.SetToken(store.jk("token"));
			result.SetTokenSecret(store.jk("token_secret"));
			// When "sign_method" is null or empty the code keeps its default of 0.
			result.SetSignatureMethod(store.jk("sign_method"));
			result.SetGrantType(store.jk("grant_type"));
			result.SetPostData(store.jk("post_data"));
			result.SetParameters(parameters);
			result.SetPostDataParameters(StringHelper.pm(store.NN(), "postdataparam:*"));
			result.SetUrlParameters(StringHelper.pm(store.NN(), "urlparam:*"));
			// Placed after SetParameters so that any "state" entry goes to the bag just installed
			// rather than to the initial empty one.
			result.ApplyCallbackSettings(store.NN());
			// The authorize and request token URLs are set after the callback handling, which does
			// not read them.
			result.SetAuthorizeUrl(store.jk("authorize_url"));
			result.SetRequestTokenUrl(store.jk("request_token_url"));
			result.SetOtherOptions(store.jk("other_options"));
			result.SetRefreshToken(store.jk("refresh_token"));
			result.SetLogFile(store.jk("logfile"));
			result.SetVerbosity(store.jk("verbosity"));
			result.SetHideRequestFromLog(StringHelper.Qc(store.jk("hiderequestfromlogfile"), false));
			result.SetUseJwt(StringHelper.Qc(store.jk("oauth_use_jwt"), false));
			result.SetJwtIssuer(store.jk("jwt_issuer"));
			result.SetJwtSubject(store.jk("jwt_subject"));
			result.SetJwtAudience(store.jk("jwt_audience"));
			result.SetJwtScope(store.jk("jwt_scope"));
			result.SetJwtSignatureAlgorithm(store.jk("jwt_signature_algorithm"));
			result.SetJwtSignatureKey(store.jk("jwt_signature_key"));
			result.SetJwtCertStoreType(store.jk("jwt_cert_store_type"));
			result.SetJwtCertStore(store.jk("jwt_cert_store"));
			result.SetUseJwtCertStore(StringHelper.Qc(store.jk("oauth_use_jwt_cert_store"), false));
			result.SetJwtCertStorePassword(store.jk("jwt_cert_store_password"));
			result.SetJwtCertSubject(store.jk("jwt_cert_subject"));
			// ParseInt is given 3600 and 120, matching the field defaults.
			result.SetJwtValidityTime(StringHelper.ParseInt(store.jk("jwt_validity_time"), 3600));
			result.SetWebServerTimeout(StringHelper.ParseInt(store.jk("webservertimeout"), 120));
			PropertyBag headerParams = new PropertyBag();
			// Names and values come from two parallel keys read at the same index, and the count
			// comes from the names key. The i-th header name is therefore paired with the i-th
			// entry under "jwt_extraHeaderParamsValue".
			for (int i = 0; i < store.aZ("jwt_extraHeaderParams"); i++) {
				headerParams.H(store.Xl("jwt_extraHeaderParams", i), store.Xl("jwt_extraHeaderParamsValue", i));
			}
			result.SetExtraHeaderParams(headerParams);
			PropertyBag claimParams = new PropertyBag();
			// Same pairing by index for extra claims, using "jwt_extraClaimParams" and its "Value"
			// companion.
			for (int i2 = 0; i2 < store.aZ("jwt_extraClaimParams"); i2++) {
				claimParams.H(store.Xl("jwt_extraClaimParams", i2), store.Xl("jwt_extraClaimParamsValue", i2));
			}
			result.SetExtraClaimParams(claimParams);
			result.SetExternal(StringHelper.Qc(store.jk("is_external"), false));
			result.SetSslCert(store.jk("SSLCert"));
			result.SetFirewallServer(store.jk("firewall_server"));
			result.SetFirewallType(store.jk("firewall_type"));
			result.SetFirewallUser(store.jk("firewall_user"));
			result.SetFirewallPassword(store.jk("firewall_password"));
			result.SetFirewallPort(store.jk("firewall_port"));
			result.SetProxyAuto(store.jk("proxy_auto"));
			result.SetProxyExtra(store.jk("proxy_autodetect"));
			result.SetProxySslType(store.jk("proxy_ssltype"));
			result.SetProxyServer(store.jk("proxy_server"));
			result.SetProxyUser(store.jk("proxy_user"));
			result.SetProxyPassword(store.jk("proxy_password"));
			result.SetProxyPort(store.jk("proxy_port"));
			result.SetRecordToFile(store.jk("recordtofile"));
			result.SetDirectApp(StringHelper.Qc(store.jk("iscdataapp"), false));
			// Kept so that GetConnectionProperties can return the store later. Only this factory
			// does this.
			result.SetConnectionProperties(store);
			return result;
		}

		public static OAuthSettings CreateFromConnectionSettings(IPropertyBag bag) {
			return BuildFromConnectionSettings(bag, StringHelper.pm(bag, "param:*"));
		}

		/// <summary>
		/// Reads the same keys as BuildFromConnectionProperties from an IPropertyBag. It adds two
		/// things: an optional assertion name, and a cert store type that may be either a number or
		/// a name.
		/// </summary>
		public static OAuthSettings BuildFromConnectionSettings(IPropertyBag bag, PropertyBag parameters) {
			OAuthSettings result = new OAuthSettings();
			result.SetAccessTokenUrl(bag.jl("access_token_url"));
			result.SetVerifier(bag.jl("verifier"));
			result.SetVersion(bag.jl("version"));
			result.SetUser(bag.jl("user"));
			result.SetPassword(bag.jl("password"));
			result.SetScope(bag.jl("scope"));
			result.SetClientId(bag.jl("client_id"));
			result.SetClientSecret(bag.jl("client_secret"));
			result.SetLaunchBrowserCmd(bag.jl("launch_browser_cmd"));
			result.SetIncludeCallbackUrl(StringHelper.Qc(bag.jl("include_callback_url"), true));
			result.SetToken(bag.jl("token"));
			result.SetTokenSecret(bag.jl("token_secret"));
			result.SetSignatureMethod(bag.jl("sign_method"));
			result.SetGrantType(bag.jl("grant_type"));
			result.SetPostData(bag.jl("post_data"));
			result.SetParameters(parameters);
			result.SetPostDataParameters(StringHelper.pm(bag, "postdataparam:*"));
			result.SetUrlParameters(StringHelper.pm(bag, "urlparam:*"));
			result.ApplyCallbackSettings(bag);
			result.SetAuthorizeUrl(bag.jl("authorize_url"));
			result.SetRequestTokenUrl(bag.jl("request_token_url"));
			result.SetOtherOptions(bag.jl("other_options"));
			result.SetRefreshToken(bag.jl("refresh_token"));
			result.SetLogFile(bag.jl("logfile"));
			result.SetVerbosity(bag.jl("verbosity"));
			result.SetHideRequestFromLog(StringHelper.Qc(bag.jl("hiderequestfromlogfile"), false));
			result.SetUseJwt(StringHelper.Qc(bag.jl("oauth_use_jwt"), false));
			result.SetJwtIssuer(bag.jl("jwt_issuer"));
			result.SetJwtSubject(bag.jl("jwt_subject"));
			result.SetJwtAudience(bag.jl("jwt_audience"));
			result.SetJwtScope(bag.jl("jwt_scope"));
			result.SetJwtSignatureAlgorithm(bag.jl("jwt_signature_algorithm"));
			result.SetJwtSignatureKey(bag.jl("jwt_signature_key"));
			// Only a non-empty value replaces the "assertion" default, so an empty key does not
			// blank it out.
			if (!StringHelper.IsNullOrEmpty(bag.jl("jwt_assertion_name"))) {
				result.SetJwtAssertionName(bag.jl("jwt_assertion_name"));
			}
			PropertyBag headerParams = new PropertyBag();
			for (int i = 0; i < bag.jN("jwt_extraHeaderParams"); i++) {
				headerParams.H(bag.Mi("jwt_extraHeaderParams", i), bag.Mi("jwt_extraHeaderParamsValue", i));
			}
			result.SetExtraHeaderParams(headerParams);
			PropertyBag claimParams = new PropertyBag();
			for (int i2 = 0; i2 < bag.jN("jwt_extraClaimParams"); i2++) {
				claimParams.H(bag.Mi("jwt_extraClaimParams", i2), bag.Mi("jwt_extraClaimParamsValue", i2));
			}
			result.SetExtraClaimParams(claimParams);
			// A missing cert store type is treated as "0". If StringHelper.fV accepts the text, it
			// is parsed as a numeric code with 0 as fallback. Otherwise it goes through
			// SetJwtCertStoreType, which throws when the name is not recognised.
			String certStoreType = StringHelper.NullToEmpty(bag.jl("jwt_cert_store_type"), "0");
			if (StringHelper.fV(certStoreType)) {
				result.SetJwtCertStoreTypeCode(StringHelper.ParseInt(certStoreType, 0));
			} else {
				result.SetJwtCertStoreType(certStoreType);
			}
			result.SetJwtCertStore(bag.jl("jwt_cert_store"));
			result.SetUseJwtCertStore(StringHelper.Qc(bag.jl("oauth_use_jwt_cert_store"), false));
			result.SetJwtCertStorePassword(bag.jl("jwt_cert_store_password"));
			result.SetJwtCertSubject(bag.jl("jwt_cert_subject"));
			result.SetJwtValidityTime(StringHelper.ParseInt(bag.jl("jwt_validity_time"), 3600));
			result.SetWebServerTimeout(StringHelper.ParseInt(bag.jl("webservertimeout"), 120));
			result.SetExternal(StringHelper.Qc(bag.jl("is_external"), false));
			result.SetSslCert(bag.jl("SSLCert"));
			result.SetFirewallServer(bag.jl("firewall_server"));
			result.SetFirewallType(bag.jl("firewall_type"));
			result.SetFirewallUser(bag.jl("firewall_user"));
			result.SetFirewallPassword(bag.jl("firewall_password"));
			result.SetFirewallPort(bag.jl("firewall_port"));
			result.SetProxyAuto(bag.jl("proxy_auto"));
			result.SetProxyExtra(bag.jl("proxy_autodetect"));
			result.SetProxySslType(bag.jl("proxy_ssltype"));
			result.SetProxyServer(bag.jl("proxy_server"));
			result.SetProxyUser(bag.jl("proxy_user"));
			result.SetProxyPassword(bag.jl("proxy_password"));
			result.SetProxyPort(bag.jl("proxy_port"));
			result.SetRecordToFile(bag.jl("recordtofile"));
			// No connection store is recorded here, so GetConnectionProperties returns null for
			// settings built by this factory.
			result.SetDirectApp(StringHelper.Qc(bag.jl("iscdataapp"), false));
			return result;
		}

		public byte[] GetPayloadBytes() {
			return this.payloadBytes;
		}

		public String GetAuthorizationCode() {
			return this.authorizationCode;
		}

		public String GetRedirectUrl() {
			return this.redirectUrl;
		}

		public String GetOAuthState() {
			return this.oauthState;
		}

		public String GetSessionId() {
			return this.sessionId;
		}

		public IDocumentStore GetConnectionProperties() {
			return this.connectionProperties;
		}

		public void SetConnectionProperties(IDocumentStore store) {
			this.connectionProperties = store;
		}

		public bool IsNativeFlow() {
			return this.nativeFlow;
		}

		public HttpTransport GetHttpTransport() {
			return this.httpTransport;
		}

		public bool IsDirectApp() {
			return this.directApp;
		}

		public void SetDirectApp(bool value) {
			this.directApp = value;
		}

		public void SetAuthorizationHeader(string value) {
			if (value == null) {
				value = "";
			}
			this.authorizationHeader = value;
		}

		public string GetAuthorizationHeader() {
			return this.authorizationHeader;
		}

		public void SetCallbackPath(string value) {
			if (value == null) {
				value = "";
			}
			this.callbackPath = value;
		}

		public string GetCallbackPath() {
			return this.callbackPath;
		}

		public void SetRealm(string value) {
			if (value == null) {
				value = "";
			}
			this.realm = value;
		}

		public string GetRealm() {
			return this.realm;
		}

		/// <summary>
		/// Uses the object under "caseSensitiveOAuthParams" when present, and the cast throws if
		/// that object is not a PropertyBag. Otherwise it rebuilds from "param:*" in the same way
		/// as CreateFromConnectionProperties. Either way the parameters bag is replaced, so a
		/// "state" entry given earlier by ApplyCallbackSettings survives only if the new bag holds
		/// it too.
		/// </summary>
		public void ApplyCaseSensitiveParams(IDocumentStore store) {
			PropertyBag caseSensitive = (PropertyBag) store.jo("caseSensitiveOAuthParams");
			if (caseSensitive != null) {
				SetParameters(caseSensitive);
			} else {
				SetParameters(StringHelper.pm(store.NN(), "param:*"));
			}
		}

		public void SetExternal(bool value) {
			this.external = value;
		}

		public bool IsExternal() {
			return this.external;
		}
	}
}
