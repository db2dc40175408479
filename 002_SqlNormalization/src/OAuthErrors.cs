/*
 * Maps English OAuth error messages to Japanese text and builds coded exceptions whose messages
 * are resolved through that map. The static constructor creates one shared instance, and
 * CreateErrorBuilder hands that instance to every error builder as its string resolver. The public
 * factory methods all start from CreateErrorBuilder. They differ only in which OAuth error code
 * they attach, if any, and in whether they wrap a cause exception.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
	internal class OAuthErrors : IStringResolver {
		/// <summary>
		/// English message text to Japanese text, passed in pairs by the constructor; Localize
		/// reads from it using the incoming message as the key.
		/// </summary>
		private KeyedMap<string, string> translations = null;

		/// <summary>
		/// CreateErrorBuilder passes this instance to every builder, so it has to exist before any
		/// factory method runs; the static constructor sets it on first use of the class.
		/// </summary>
		public static OAuthErrors Instance;

		static OAuthErrors() {
			Instance = new OAuthErrors();
		}

		/// <summary>
		/// Each instance builds its own map, so a new instance does not share entries with
		/// Instance.
		/// </summary>
		protected internal OAuthErrors() {
			this.translations = new KeyedMap<string, string>();
			// Keys keep their {0} placeholders and so do the Japanese values. A lookup therefore
			// matches only the unformatted template, and arguments can still be substituted into
			// the translated text.
			this.translations.v("Timeout. Please try again.", "タイムアウトしました。再度試してください。");
			this.translations.v("The verifier property must be set before calling this method.", "このメソッドを呼び出す前にVerifierプロパティを設定する必要があります。");
			this.translations.v("Unknown signature method.", "不明な署名方法。");
			this.translations.v("Cryptographic packages not available, unable to compute HMAC.", "暗号パッケージは利用不可能です。HMACを計算できません。。");
			this.translations.v("oauth signature must be specified.", "oauth_signatureを指定する必要があります。");
			this.translations.v("Unable to set the oauth signature.", "oauth_signatureを設定できません。");
			this.translations.v("No access token URL specified.", "アクセストークンURLは指定されていません。");
			this.translations.v("No client Id specified in ClientId property.", "ClientIdプロパティにクライアントIDは指定されていません。");
			this.translations.v("No client secret specified in ClientSecret property.", "ClientSecretプロパティにクライアントコードは指定されていません。");
			this.translations.v("Invalid authorization grant type.", "無効な承認許可タイプ。");
			this.translations.v("RefreshToken is required to refresh the access token.", "アクセストークンを更新するにはRefreshTokenが必要です。");
			this.translations.v("No request token URL specified.", "リクエストトークンURLは指定されていません。");
			this.translations.v("No authorization URL specified.", "承認URLは指定されていません。");
			this.translations.v("No token specified in Token property.", "Tokenプロパティにトークンは指定されていません。");
			this.translations.v("Invalid URL.", "無効なURL。");
			this.translations.v("Invalid CallbackURL '{0}'. Protocol scheme must be specified.", "無効なCallbackURL '{0}'。プロトコルスキームを指定する必要があります。");
			this.translations.v("Unknown JWT signature algorithm.", "不明なJWT署名アルゴリズム。");
			this.translations.v("The OAuthJWTIssuer property must be specified.", "OAuth JWT Issuer、OAuth JWT Scope、OAuth JWT Audienceプロパティを指定する必要があります。");
			this.translations.v("The OAuthJWTCert and OAuthJWTCertSubject properties must be specified when using a signing certificate.", "OAuth JWT Store Path、OAuth JWT Store Password、OAuth JWT Scopeプロパティを指定する必要があります。");
			this.translations.v("Invalid URL.", "無効なURL。");
			this.translations.v("The RSA-SHA1 oauth signature must be specified.", "RSA-SHA1 oauth_signatureを指定する必要があります。");
			this.translations.v("Unable to set the oauth signature.", "OAuth署名を設定できません。");
			this.translations.v("No AuthorizationCode specified.", "No AuthorizationCode specified.");
			this.translations.v("Unable to launch a browser to complete the OAuth process. Please see documentation for using Headless OAuth.", "The DISPLAY environment is need for OAuth process.");
			this.translations.v("Invalid URL. URL: {0}", "Invalid URL. URL: {0}");
		}

		/// <summary>
		/// Returns message unchanged unless language equals ErrorKeys.TranslationLanguage and the
		/// map yields a non-empty string for it. For example, a message with no entry comes back
		/// exactly as given.
		/// </summary>
		public string Localize(string language, string message) {
			String translated;
			String result = message;
			// Because && short-circuits, the lookup and the assignment to translated run only when
			// the language already matches.
			if (language.Equals(ErrorKeys.TranslationLanguage) && (translated = this.translations.v(message)) != null && !StringHelper.IsNullOrEmpty(translated)) {
				result = translated;
			}
			return result;
		}

		/// <summary>
		/// Attaches no explicit error code, so the record carries whatever BuildDefaults supplies.
		/// </summary>
		public static CodedException CreateError(string message, params object[] args) {
			return DriverErrors.CreateFromRecord(CreateErrorBuilder(message, args).BuildDefaults());
		}

		/// <summary>
		/// Same record as CreateError, but handed to DriverErrors.Refine together with the cause
		/// exception instead of being created fresh.
		/// </summary>
		public static CodedException CreateErrorWithCause(Exception cause, string message, params object[] args) {
			return DriverErrors.Refine(cause, CreateErrorBuilder(message, args).BuildDefaults());
		}

		/// <summary>
		/// Only the attached code differs between this method and the two below: missing client
		/// info here, then missing property, then invalid property.
		/// </summary>
		public static CodedException CreateAuthorizationError(string message, params object[] args) {
			return DriverErrors.CreateFromRecord(CreateErrorBuilder(message, args).WithCode(ErrorCodes.OAUTH_MISSING_CLIENT_INFO).BuildDefaults());
		}

		public static CodedException CreateValidationError(string message, params object[] args) {
			return DriverErrors.CreateFromRecord(CreateErrorBuilder(message, args).WithCode(ErrorCodes.OAUTH_MISSING_PROP).BuildDefaults());
		}

		public static CodedException CreateConfigError(string message, params object[] args) {
			return DriverErrors.CreateFromRecord(CreateErrorBuilder(message, args).WithCode(ErrorCodes.OAUTH_INVALID_PROP).BuildDefaults());
		}

		/// <summary>
		/// Shared starting point for the factories above, with the message resolved through
		/// Instance and the source set to OAUTH; callers can chain further settings before
		/// building.
		/// </summary>
		public static ErrorRecord.Builder CreateErrorBuilder(string message, params object[] args) {
			return new ErrorRecord.Builder().WithMessage(Instance, message, args).WithSource(ErrorSource.OAUTH);
		}
	}
}
