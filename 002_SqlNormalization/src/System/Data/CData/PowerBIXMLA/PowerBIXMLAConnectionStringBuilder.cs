using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.Common;
using System.Drawing.Design;
using System.Text.RegularExpressions;

namespace System.Data.CData.PowerBIXMLA {
	/// <summary>
	/// A helper class which provides an approach for building and substituting connection strings.
	/// </summary>
	[TypeConverterAttribute(typeof(System.Data.CData.PowerBIXMLA.PowerBIXMLAConnectionStringBuilderPropertySorter))]
	[DefaultProperty("AuthScheme")]
	public class PowerBIXMLAConnectionStringBuilder : DbConnectionStringBuilder {
		private SqlNormalization.SyncProvider _platPropertyManager;
		// dictionary for all the properties that a user specified, but not part of built-in connection properties
		private Dictionary<string, string> _undocumentedProperties;
		private SqlNormalization.PropertyBag _userInputProperties;
		private List<string> _providerUndocumentedPropertyList;
		/// <summary>Provides a means for creating and maintaining the connection string for .NET applications at design time and runtime for the PowerBIXMLA Data Provider.</summary>
		public PowerBIXMLAConnectionStringBuilder() : this("") {}
		private ReadOnlyCollection<string> _validKeyWords = null;
		private StringComparer _comparer = StringComparer.OrdinalIgnoreCase;

		/// <summary>Provides a means for creating and maintaining the connection string for .NET applications at design time and runtime for the PowerBIXMLA Data Provider.</summary>
		/// <param name="connString">A well formed connection string is expected. To prevent exceptions from being thrown it is recommended to use the Empty constructor and then set the ConnectionString Property.</param>
		public PowerBIXMLAConnectionStringBuilder(string  connString) {
			// Passing a malformed string here lets the parser's exception escape the constructor.
			// The empty string from the default constructor takes the path that leaves the manager
			// unset.
			ConnectionString = connString;
		}

		[System.ComponentModel.Browsable(false)]
		internal SqlNormalization.SyncProvider PropertyManagerInternal {
			// Created lazily with no platform, so the typed properties work even before any
			// connection string has been set.
			get {
				if (_platPropertyManager == null) {
					_platPropertyManager = SqlNormalization.SyncProvider.Create(null);
				}
				return _platPropertyManager;
			}
		}

		/// <summary>The key value pair result, shorn of any named aliases, and with driver-specific values specified by the platform appended at the end of the connection string.</summary>
		public string  ConnectionString {
			// The output comes in two passes: first every key the manager reports, then the
			// provider-specific extras in list order. Keys are lowercased on output.
			get {
				var sb = new SqlNormalization.ConnectionStringWriter();
				foreach (string keyword in Keys) {
					string lowercaseKeyword = keyword.ToLowerInvariant();
					object keyVal;
					// TryGetValue is called only as a presence test, and the indexer then fetches
					// the value again. The indexer throws for unknown keys, so that test must come
					// first.
					if (ShouldSerialize(lowercaseKeyword) && TryGetValue(lowercaseKeyword, out keyVal)) {
						// Non-string values are formatted with the invariant culture, so numbers
						// and booleans read the same whatever the machine's locale.
						sb.L(lowercaseKeyword,  (this[lowercaseKeyword] == null ? null : Convert.ToString(this[lowercaseKeyword], System.Globalization.CultureInfo.InvariantCulture)));
					}
				}
				// Only extras that appear on the fixed provider list are written. Other unknown
				// keys held in UndocumentedProperties, including "_persist_" ones, are left out of
				// this pass.
				foreach (string keyword in ProviderUndocumentedPropertyList) {
					string lowercaseKeyword = keyword.ToLowerInvariant();
					if (UndocumentedProperties.ContainsKey(lowercaseKeyword)) {
						sb.L(lowercaseKeyword, UndocumentedProperties[lowercaseKeyword]);
					}
				}
				return sb.H();
			}
			set {
				// A null or empty string skips the platform lookup and leaves the current property
				// manager in place.
				if (string.IsNullOrEmpty(value)) {
					base.ConnectionString = value;
				} else {
					// The property manager is rebuilt for the platform named in the new string
					// before anything else is parsed. Values that earlier setters stored on the
					// old manager do not carry over to the new one.
					_platPropertyManager = SqlNormalization.SyncProvider.Create(GetPlatform(value));
					var po = new SqlNormalization.ConnectionStringParser(value);
					var newConnectionStringBuilder = new SqlNormalization.ConnectionStringWriter();
					SqlNormalization.ConnectionStringEntry tmpPair;
					// Each entry is written back as it was read, so keys the provider does not
					// list survive the round trip into the base dictionary.
					while ((tmpPair = po.ReadNextEntry()) != null) { // for each key value pair
						newConnectionStringBuilder.L(tmpPair.p, tmpPair.C);
					}
					base.ConnectionString = newConnectionStringBuilder.H();
				}
			}
		}

		// henceforth the list of properties for connection string
		/// <summary>The type of authentication to use when connecting to Microsoft Power BI XMLA.</summary>
		[Description("The type of authentication to use when connecting to Microsoft Power BI XMLA.")]
		[CandidateValue("AzureAD,AzureServicePrincipal,AzureServicePrincipalCert")]
		[DefaultValue("AzureAD")]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Authentication")]
		[DisplayName("Auth Scheme")]
		public string AuthScheme {
			get {
				// Each typed property keeps its value on the manager and also mirrors it into the
				// base dictionary under its display name. The two copies stay in step only when
				// they are written through these setters.
				return PropertyManagerInternal.HubName;
			}
			set {
				PropertyManagerInternal.HubName = value;
				SetValue("Auth Scheme",  value);
			}
		}
		/// <summary>Specifies whether the content of tables targeted by SELECT queries is automatically cached to the specified cache database.</summary>
		[DisplayName("Auto Cache")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Caching")]
		[DefaultValue(false)]
		[Description("Specifies whether the content of tables targeted by SELECT queries is automatically cached to the specified cache database.")]
		public bool  AutoCache {
			get {
				return PropertyManagerInternal.IsEnabled;
			}
			set {
				PropertyManagerInternal.IsEnabled = value;
				SetValue("Auto Cache",  value);
			}
		}
		/// <summary>The Azure Environment to use when establishing a connection.</summary>
		[DefaultValue("GLOBAL")]
		[Category("Azure Authentication")]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[CandidateValue("GLOBAL,CHINA,USGOVT,USGOVTDOD,USGOVTHIGH")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Azure Environment")]
		[Description("The Azure Environment to use when establishing a connection.")]
		public string AzureEnvironment {
			get {
				return PropertyManagerInternal.UserName;
			}
			set {
				PropertyManagerInternal.UserName = value;
				SetValue("Azure Environment",  value);
			}
		}
		/// <summary>Identifies the Microsoft Power BI XMLA tenant being used to access data. Accepts either the tenant's domain name (for example, contoso.onmicrosoft.com ) or its directory (tenant) ID.</summary>
		[Category("Azure Authentication")]
		[DisplayName("Azure Tenant")]
		[MyBrowsable]
		[DefaultValue("")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Identifies the Microsoft Power BI XMLA tenant being used to access data. Accepts either the tenant's domain name (for example, contoso.onmicrosoft.com ) or its directory (tenant) ID.")]
		public string AzureTenant {
			get {
				return PropertyManagerInternal.NodeName;
			}
			set {
				PropertyManagerInternal.NodeName = value;
				SetValue("Azure Tenant",  value);
			}
		}
		/// <summary>Specifies the maximum number of rows included in each batch submitted during batch operations. To submit the entire batch as a single request, set BatchSize to 0 .</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(0)]
		[DisplayName("Batch Size")]
		[Description("Specifies the maximum number of rows included in each batch submitted during batch operations. To submit the entire batch as a single request, set BatchSize to 0 .")]
		[Category("")]
		public int BatchSize {
			get {
				return PropertyManagerInternal.RetryCount;
			}
			set {
				PropertyManagerInternal.RetryCount = value;
				SetValue("Batch Size",  value);
			}
		}
		/// <summary>Optional setting that restricts the schemas reported to a subset of all available schemas. For example, BrowsableSchemas=SchemaA,SchemaB,SchemaC .</summary>
		[DefaultValue("")]
		[Category("Schema")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Browsable Schemas")]
		[Description("Optional setting that restricts the schemas reported to a subset of all available schemas. For example, BrowsableSchemas=SchemaA,SchemaB,SchemaC .")]
		public string BrowsableSchemas {
			get {
				return PropertyManagerInternal.WorkspacePath;
			}
			set {
				PropertyManagerInternal.WorkspacePath = value;
				SetValue("Browsable Schemas",  value);
			}
		}
		/// <summary>Specifies the connection string for the specified cache database.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Cache Connection")]
		[Category("Caching")]
		[DefaultValue("")]
		[Description("Specifies the connection string for the specified cache database.")]
		public string CacheConnection {
			get {
				return PropertyManagerInternal.GroupName;
			}
			set {
				PropertyManagerInternal.GroupName = value;
				SetValue("Cache Connection",  value);
			}
		}
		/// <summary>Specifies the path to the cache when caching to a file.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[Editor(typeof(FolderSelector), typeof(System.Drawing.Design.UITypeEditor))]
		[DisplayName("Cache Location")]
		[Description("Specifies the path to the cache when caching to a file.")]
		[Category("Caching")]
		[DefaultValue("%APPDATA%\\CData\\PowerBIXMLA Data Provider")]
		public string CacheLocation {
			get {
				return PropertyManagerInternal.AccountId;
			}
			set {
				PropertyManagerInternal.AccountId = value;
				SetValue("Cache Location",  value);
			}
		}
		/// <summary>Determines whether the provider caches table metadata to a file-based cache database.</summary>
		[Category("Caching")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(false)]
		[DisplayName("Cache Metadata")]
		[Description("Determines whether the provider caches table metadata to a file-based cache database.")]
		public bool  CacheMetadata {
			get {
				return PropertyManagerInternal.LogRequests;
			}
			set {
				PropertyManagerInternal.LogRequests = value;
				SetValue("Cache Metadata",  value);
			}
		}
		/// <summary>The namespace of an ADO.NET provider. The specified provider is used as the target database for all caching operations.</summary>
		[DisplayName("Cache Provider")]
		[DefaultValue("")]
		[Category("Caching")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("The namespace of an ADO.NET provider. The specified provider is used as the target database for all caching operations.")]
		public string CacheProvider {
			get {
				return PropertyManagerInternal.OwnerName;
			}
			set {
				PropertyManagerInternal.OwnerName = value;
				SetValue("Cache Provider",  value);
			}
		}
		/// <summary>Notes the tolerance, in seconds, for stale data in the specified cache database. Requires AutoCache to be set to True.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(600)]
		[DisplayName("Cache Tolerance")]
		[Description("Notes the tolerance, in seconds, for stale data in the specified cache database. Requires AutoCache to be set to True.")]
		[Category("Caching")]
		public int CacheTolerance {
			get {
				return PropertyManagerInternal.BatchSize;
			}
			set {
				PropertyManagerInternal.BatchSize = value;
				SetValue("Cache Tolerance",  value);
			}
		}
		/// <summary>Identifies the URL users return to after authenticating to Microsoft Power BI XMLA via OAuth (Custom OAuth applications only).</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[DisplayName("Callback URL")]
		[Category("OAuth")]
		[Description("Identifies the URL users return to after authenticating to Microsoft Power BI XMLA via OAuth (Custom OAuth applications only).")]
		public string CallbackURL {
			get {
				return PropertyManagerInternal.EndpointUrl;
			}
			set {
				PropertyManagerInternal.EndpointUrl = value;
				SetValue("Callback URL",  value);
			}
		}
		/// <summary>Specifies the Power BI workspace and dataset to use, combined into a single catalog name. For example, MyWorkspace_MyDataset. Leave this blank to search across all available workspaces and datasets.</summary>
		[DisplayName("Catalog")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Category("Schema")]
		[Description("Specifies the Power BI workspace and dataset to use, combined into a single catalog name. For example, MyWorkspace_MyDataset. Leave this blank to search across all available workspaces and datasets.")]
		public string Catalog {
			get {
				return PropertyManagerInternal.DataPath;
			}
			set {
				PropertyManagerInternal.DataPath = value;
				SetValue("Catalog",  value);
			}
		}
		/// <summary>Specifies the maximum lifetime of a connection in seconds. When the specified time elapses, the provider closes the connection.</summary>
		[DisplayName("Connection Life Time")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[Description("Specifies the maximum lifetime of a connection in seconds. When the specified time elapses, the provider closes the connection.")]
		[DefaultValue(0)]
		public int ConnectionLifeTime {
			get {
				return PropertyManagerInternal.Timeout;
			}
			set {
				PropertyManagerInternal.Timeout = value;
				SetValue("Connection Life Time",  value);
			}
		}
		/// <summary>Specifies additional HTTP headers to append to the request headers created from other properties, such as ContentType and From. Use this property to customize requests for specialized or nonstandard APIs.</summary>
		[Category("")]
		[DisplayName("Custom Headers")]
		[Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Description("Specifies additional HTTP headers to append to the request headers created from other properties, such as ContentType and From. Use this property to customize requests for specialized or nonstandard APIs.")]
		public string CustomHeaders {
			get {
				return PropertyManagerInternal.ChannelName;
			}
			set {
				PropertyManagerInternal.ChannelName = value;
				SetValue("Custom Headers",  value);
			}
		}
		/// <summary>Enable this property to convert each level into a measure, which is a numeric value that supports calculations like summing, averaging, and other aggregations.  By default, levels remain as String types, so they do not support direct calculations.</summary>
		[Category("")]
		[DisplayName("Expose Member Keys")]
		[DefaultValue(false)]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Enable this property to convert each level into a measure, which is a numeric value that supports calculations like summing, averaging, and other aggregations.  By default, levels remain as String types, so they do not support direct calculations.")]
		public bool  ExposeMemberKeys {
			get {
				return PropertyManagerInternal.UseCompression;
			}
			set {
				PropertyManagerInternal.UseCompression = value;
				SetValue("Expose Member Keys",  value);
			}
		}
		/// <summary>Enable this property to append measure expressions in the descriptions of measure columns. By default, the provider includes only remarks in measure column descriptions.</summary>
		[DisplayName("Expression In Description")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Enable this property to append measure expressions in the descriptions of measure columns. By default, the provider includes only remarks in measure column descriptions.")]
		[DefaultValue(false)]
		[Category("")]
		public bool  ExpressionInDescription {
			get {
				return PropertyManagerInternal.IsReadOnly;
			}
			set {
				PropertyManagerInternal.IsReadOnly = value;
				SetValue("Expression In Description",  value);
			}
		}
		/// <summary>Specifies additional properties to include in each MDX request sent to Microsoft Power BI XMLA. Use this property to customize the PropertiesList of the XMLA request when UseMDX is enabled.</summary>
		[DisplayName("Extra Properties")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Description("Specifies additional properties to include in each MDX request sent to Microsoft Power BI XMLA. Use this property to customize the PropertiesList of the XMLA request when UseMDX is enabled.")]
		[Category("")]
		public string ExtraProperties {
			get {
				return PropertyManagerInternal.Description;
			}
			set {
				PropertyManagerInternal.Description = value;
				SetValue("Extra Properties",  value);
			}
		}
		/// <summary>Specifies the password of the user account authenticating to a proxy-based firewall.</summary>
		[Description("Specifies the password of the user account authenticating to a proxy-based firewall.")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[DisplayName("Firewall Password")]
		[Category("Firewall")]
		[PasswordPropertyText(true)]
		public string FirewallPassword {
			get {
				return PropertyManagerInternal.FilterExpression;
			}
			set {
				PropertyManagerInternal.FilterExpression = value;
				SetValue("Firewall Password",  value);
			}
		}
		/// <summary>Specifies the TCP port to be used for a proxy-based firewall.</summary>
		[Category("Firewall")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(0)]
		[DisplayName("Firewall Port")]
		[Description("Specifies the TCP port to be used for a proxy-based firewall.")]
		public int FirewallPort {
			get {
				return PropertyManagerInternal.MaxAttempts;
			}
			set {
				PropertyManagerInternal.MaxAttempts = value;
				SetValue("Firewall Port",  value);
			}
		}
		/// <summary>Identifies the IP address, DNS name, or host name of a proxy used to traverse a firewall and relay user queries to network resources.</summary>
		[Description("Identifies the IP address, DNS name, or host name of a proxy used to traverse a firewall and relay user queries to network resources.")]
		[Category("Firewall")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Firewall Server")]
		[DefaultValue("")]
		public string FirewallServer {
			get {
				return PropertyManagerInternal.ErrorMessage;
			}
			set {
				PropertyManagerInternal.ErrorMessage = value;
				SetValue("Firewall Server",  value);
			}
		}
		/// <summary>Specifies the protocol the provider uses to tunnel traffic through a proxy-based firewall.</summary>
		[Description("Specifies the protocol the provider uses to tunnel traffic through a proxy-based firewall.")]
		[RefreshProperties(RefreshProperties.All)]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[DefaultValue("NONE")]
		[DisplayName("Firewall Type")]
		[Category("Firewall")]
		[CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
		public string FirewallType {
			get {
				return PropertyManagerInternal.Label;
			}
			set {
				PropertyManagerInternal.Label = value;
				SetValue("Firewall Type",  value);
			}
		}
		/// <summary>Identifies the user ID of the account authenticating to a proxy-based firewall.</summary>
		[DefaultValue("")]
		[DisplayName("Firewall User")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Firewall")]
		[Description("Identifies the user ID of the account authenticating to a proxy-based firewall.")]
		public string FirewallUser {
			get {
				return PropertyManagerInternal.KeyPrefix;
			}
			set {
				PropertyManagerInternal.KeyPrefix = value;
				SetValue("Firewall User",  value);
			}
		}
		/// <summary>Enable this property to add extra join columns to each table. These columns reference foreign keys for use in ON conditions when performing joins.</summary>
		[Category("Schema")]
		[DisplayName("Include Join Columns")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Enable this property to add extra join columns to each table. These columns reference foreign keys for use in ON conditions when performing joins.")]
		[DefaultValue(false)]
		public bool  IncludeJoinColumns {
			get {
				return PropertyManagerInternal.IsActive;
			}
			set {
				PropertyManagerInternal.IsActive = value;
				SetValue("Include Join Columns",  value);
			}
		}
		/// <summary>Specifies the process for obtaining or refreshing the OAuth access token, which maintains user access while an authenticated, authorized user is working.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Initiate OAuth")]
		[CandidateValue("OFF,REFRESH,GETANDREFRESH")]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[Description("Specifies the process for obtaining or refreshing the OAuth access token, which maintains user access while an authenticated, authorized user is working.")]
		[Category("OAuth")]
		[DefaultValue("OFF")]
		public string InitiateOAuth {
			get {
				return PropertyManagerInternal.ContactEmail;
			}
			set {
				PropertyManagerInternal.ContactEmail = value;
				SetValue("Initiate OAuth",  value);
			}
		}
		/// <summary>Specifies the location of a directory containing schema files that define tables, views, and stored procedures. Depending on your service's requirements, this may be expressed as either an absolute path or a relative path.</summary>
		[DisplayName("Location")]
		[RefreshProperties(RefreshProperties.All)]
		[Editor(typeof(FolderSelector), typeof(System.Drawing.Design.UITypeEditor))]
		[DefaultValue("%APPDATA%\\CData\\PowerBIXMLA Data Provider\\Schema")]
		[Category("Schema")]
		[Description("Specifies the location of a directory containing schema files that define tables, views, and stored procedures. Depending on your service's requirements, this may be expressed as either an absolute path or a relative path.")]
		public string Location {
			get {
				return PropertyManagerInternal.Region;
			}
			set {
				PropertyManagerInternal.Region = value;
				SetValue("Location",  value);
			}
		}
		/// <summary>Specifes the file path to the log file where the provider records its activities, such as authentication, query execution, and connection details.</summary>
		[Category("Logging")]
		[DisplayName("Logfile")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Description("Specifes the file path to the log file where the provider records its activities, such as authentication, query execution, and connection details.")]
		[Editor(typeof(FileSelector), typeof(System.Drawing.Design.UITypeEditor))]
		public string Logfile {
			get {
				return PropertyManagerInternal.Token;
			}
			set {
				PropertyManagerInternal.Token = value;
				SetValue("Logfile",  value);
			}
		}
		/// <summary>Specifies the core modules to include in the log file. Use a semicolon-separated list of module names. By default, all modules are logged.</summary>
		[Description("Specifies the core modules to include in the log file. Use a semicolon-separated list of module names. By default, all modules are logged.")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[DisplayName("Log Modules")]
		[Category("Logging")]
		public string LogModules {
			get {
				return PropertyManagerInternal.Culture;
			}
			set {
				PropertyManagerInternal.Culture = value;
				SetValue("Log Modules",  value);
			}
		}
		/// <summary>Specifies the maximum number of log files the provider retains. When the limit is reached, the oldest log file is deleted to make space for a new one.</summary>
		[DisplayName("Max Log File Count")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(-1)]
		[Category("Logging")]
		[Description("Specifies the maximum number of log files the provider retains. When the limit is reached, the oldest log file is deleted to make space for a new one.")]
		public int MaxLogFileCount {
			get {
				return PropertyManagerInternal.PageSize;
			}
			set {
				PropertyManagerInternal.PageSize = value;
				SetValue("Max Log File Count",  value);
			}
		}
		/// <summary>Specifies the maximum size of a single log file in bytes. For example, '10 MB'. When the file reaches the limit, the provider creates a new log file with the date and time appended to the name.</summary>
		[DisplayName("Max Log File Size")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Logging")]
		[Description("Specifies the maximum size of a single log file in bytes. For example, '10 MB'. When the file reaches the limit, the provider creates a new log file with the date and time appended to the name.")]
		[DefaultValue("100MB")]
		public string MaxLogFileSize {
			get {
				return PropertyManagerInternal.ProfileName;
			}
			set {
				PropertyManagerInternal.ProfileName = value;
				SetValue("Max Log File Size",  value);
			}
		}
		/// <summary>Specifies the maximum number of rows returned for queries that do not include either aggregation or GROUP BY.</summary>
		[Category("")]
		[DisplayName("Max Rows")]
		[Description("Specifies the maximum number of rows returned for queries that do not include either aggregation or GROUP BY.")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(-1)]
		public int MaxRows {
			get {
				return PropertyManagerInternal.SyncInterval;
			}
			set {
				PropertyManagerInternal.SyncInterval = value;
				SetValue("Max Rows",  value);
			}
		}
		/// <summary>Specifies the OAuth access token used to authenticate requests to the data source. This token is issued by the authorization server after a successful OAuth exchange.</summary>
		[DisplayName("OAuth Access Token")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("OAuth")]
		[DefaultValue("")]
		[Description("Specifies the OAuth access token used to authenticate requests to the data source. This token is issued by the authorization server after a successful OAuth exchange.")]
		public string OAuthAccessToken {
			get {
				return PropertyManagerInternal.QueueName;
			}
			set {
				PropertyManagerInternal.QueueName = value;
				SetValue("OAuth Access Token",  value);
			}
		}
		/// <summary>Specifies the client ID (also known as the consumer key) assigned to your custom OAuth application. This ID is required to identify the application to the OAuth authorization server during authentication.</summary>
		[DisplayName("OAuth Client Id")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Specifies the client ID (also known as the consumer key) assigned to your custom OAuth application. This ID is required to identify the application to the OAuth authorization server during authentication.")]
		[Category("OAuth")]
		[DefaultValue("")]
		public string OAuthClientId {
			get {
				return PropertyManagerInternal.RootFolder;
			}
			set {
				PropertyManagerInternal.RootFolder = value;
				SetValue("OAuth Client Id",  value);
			}
		}
		/// <summary>Specifies the client secret assigned to your custom OAuth application. This confidential value is used to authenticate the application to the OAuth authorization server. (Custom OAuth applications only.).</summary>
		[DisplayName("OAuth Client Secret")]
		[Description("Specifies the client secret assigned to your custom OAuth application. This confidential value is used to authenticate the application to the OAuth authorization server. (Custom OAuth applications only.).")]
		[DefaultValue("")]
		[Category("OAuth")]
		[RefreshProperties(RefreshProperties.All)]
		public string OAuthClientSecret {
			get {
				return PropertyManagerInternal.HostName;
			}
			set {
				PropertyManagerInternal.HostName = value;
				SetValue("OAuth Client Secret",  value);
			}
		}
		/// <summary>Specifies the duration in seconds, of an OAuth Access Token's lifetime. The token can be reissued to keep access alive as long as the user keeps working.</summary>
		[Category("OAuth")]
		[DisplayName("OAuth Expires In")]
		[DefaultValue("")]
		[Description("Specifies the duration in seconds, of an OAuth Access Token's lifetime. The token can be reissued to keep access alive as long as the user keeps working.")]
		[RefreshProperties(RefreshProperties.All)]
		public string OAuthExpiresIn {
			get {
				return PropertyManagerInternal.CacheDirectory;
			}
			set {
				PropertyManagerInternal.CacheDirectory = value;
				SetValue("OAuth Expires In",  value);
			}
		}
		/// <summary>Supplies the name of the client certificate's JWT Certificate store.</summary>
		[DisplayName("OAuth JWT Cert")]
		[RefreshProperties(RefreshProperties.All)]
		[Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[Description("Supplies the name of the client certificate's JWT Certificate store.")]
		[Category("JWT OAuth")]
		[DefaultValue("")]
		public string OAuthJWTCert {
			get {
				return PropertyManagerInternal.TempDirectory;
			}
			set {
				PropertyManagerInternal.TempDirectory = value;
				SetValue("OAuth JWT Cert",  value);
			}
		}
		/// <summary>Provides the password for the OAuth JWT certificate used to access a password-protected certificate store. If the certificate store does not require a password, leave this property blank.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[PasswordPropertyText(true)]
		[DefaultValue("")]
		[DisplayName("OAuth JWT Cert Password")]
		[Description("Provides the password for the OAuth JWT certificate used to access a password-protected certificate store. If the certificate store does not require a password, leave this property blank.")]
		[Category("JWT OAuth")]
		public string OAuthJWTCertPassword {
			get {
				return PropertyManagerInternal.Title;
			}
			set {
				PropertyManagerInternal.Title = value;
				SetValue("OAuth JWT Cert Password",  value);
			}
		}
		/// <summary>Identifies the subject of the OAuth JWT certificate used to locate a matching certificate in the store. Supports partial matches and the wildcard '*' to select the first certificate.</summary>
		[Category("JWT OAuth")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Identifies the subject of the OAuth JWT certificate used to locate a matching certificate in the store. Supports partial matches and the wildcard '*' to select the first certificate.")]
		[DisplayName("OAuth JWT Cert Subject")]
		[DefaultValue("*")]
		public string OAuthJWTCertSubject {
			get {
				return PropertyManagerInternal.Version;
			}
			set {
				PropertyManagerInternal.Version = value;
				SetValue("OAuth JWT Cert Subject",  value);
			}
		}
		/// <summary>Identifies the type of key store containing the JWT Certificate.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("OAuth JWT Cert Type")]
		[CandidateValue("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB,BCFKSFILE,BCFKSBLOB")]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[Description("Identifies the type of key store containing the JWT Certificate.")]
		[DefaultValue("USER")]
		[Category("JWT OAuth")]
		public string OAuthJWTCertType {
			get {
				return PropertyManagerInternal.SecondaryUser;
			}
			set {
				PropertyManagerInternal.SecondaryUser = value;
				SetValue("OAuth JWT Cert Type",  value);
			}
		}
		/// <summary>Specifies the OAuth refresh token used to request a new access token after the original has expired.</summary>
		[Category("OAuth")]
		[DisplayName("OAuth Refresh Token")]
		[DefaultValue("")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Specifies the OAuth refresh token used to request a new access token after the original has expired.")]
		public string OAuthRefreshToken {
			get {
				return PropertyManagerInternal.NetworkName;
			}
			set {
				PropertyManagerInternal.NetworkName = value;
				SetValue("OAuth Refresh Token",  value);
			}
		}
		/// <summary>Specifies the location of the settings file where OAuth values are saved.</summary>
		[Description("Specifies the location of the settings file where OAuth values are saved.")]
		[Editor(typeof(FileSelector), typeof(System.Drawing.Design.UITypeEditor))]
		[DefaultValue("%APPDATA%\\CData\\PowerBIXMLA Data Provider\\OAuthSettings.txt")]
		[DisplayName("OAuth Settings Location")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("OAuth")]
		public string OAuthSettingsLocation {
			get {
				return PropertyManagerInternal.Workgroup;
			}
			set {
				PropertyManagerInternal.Workgroup = value;
				SetValue("OAuth Settings Location",  value);
			}
		}
		/// <summary>Displays a Unix epoch timestamp in milliseconds that shows how long ago the current access token was created.</summary>
		[DisplayName("OAuth Token Timestamp")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Description("Displays a Unix epoch timestamp in milliseconds that shows how long ago the current access token was created.")]
		[Category("OAuth")]
		public string OAuthTokenTimestamp {
			get {
				return PropertyManagerInternal.SignatureText;
			}
			set {
				PropertyManagerInternal.SignatureText = value;
				SetValue("OAuth Token Timestamp",  value);
			}
		}
		/// <summary>Specifies a verifier code returned from the OAuthAuthorizationURL . Used when authenticating to OAuth on a headless server, where a browser can't be launched. Requires both OAuthSettingsLocation and OAuthVerifier to be set.</summary>
		[Category("OAuth")]
		[DisplayName("OAuth Verifier")]
		[DefaultValue("")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Specifies a verifier code returned from the OAuthAuthorizationURL . Used when authenticating to OAuth on a headless server, where a browser can't be launched. Requires both OAuthSettingsLocation and OAuthVerifier to be set.")]
		public string OAuthVerifier {
			get {
				return PropertyManagerInternal.AliasName;
			}
			set {
				PropertyManagerInternal.AliasName = value;
				SetValue("OAuth Verifier",  value);
			}
		}
		/// <summary>Gets the data from the specified cache database instead of live Microsoft Power BI XMLA data.</summary>
		[DisplayName("Offline")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(false)]
		[Description("Gets the data from the specified cache database instead of live Microsoft Power BI XMLA data.")]
		[Category("Caching")]
		public bool  Offline {
			get {
				return PropertyManagerInternal.SkipErrors;
			}
			set {
				PropertyManagerInternal.SkipErrors = value;
				SetValue("Offline",  value);
			}
		}
		/// <summary>Specifies advanced connection properties for specialized scenarios. Use this property only under the guidance of our Support team to address specific issues.</summary>
		[DisplayName("Other")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[Category("")]
		[Description("Specifies advanced connection properties for specialized scenarios. Use this property only under the guidance of our Support team to address specific issues.")]
		public string Other {
			get {
				return PropertyManagerInternal.OutputFormat;
			}
			set {
				PropertyManagerInternal.OutputFormat = value;
				SetValue("Other",  value);
			}
		}
		/// <summary>Specifies the maximum idle time, in seconds, that a connection can remain in the pool before being closed.  Requires UseConnectionPooling=True.</summary>
		[DefaultValue(60)]
		[DisplayName("Pool Idle Timeout")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[Description("Specifies the maximum idle time, in seconds, that a connection can remain in the pool before being closed.  Requires UseConnectionPooling=True.")]
		public int PoolIdleTimeout {
			get {
				return PropertyManagerInternal.ThreadCount;
			}
			set {
				PropertyManagerInternal.ThreadCount = value;
				SetValue("Pool Idle Timeout",  value);
			}
		}
		/// <summary>Specifies the maximum number of connections allowed in the connection pool.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[DefaultValue(100)]
		[DisplayName("Pool Max Size")]
		[Description("Specifies the maximum number of connections allowed in the connection pool.")]
		public int PoolMaxSize {
			get {
				return PropertyManagerInternal.ConnectTimeout;
			}
			set {
				PropertyManagerInternal.ConnectTimeout = value;
				SetValue("Pool Max Size",  value);
			}
		}
		/// <summary>Specifies the minimum number of connections to be maintained in the connection pool at all times.</summary>
		[DisplayName("Pool Min Size")]
		[Description("Specifies the minimum number of connections to be maintained in the connection pool at all times.")]
		[Category("")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(1)]
		public int PoolMinSize {
			get {
				return PropertyManagerInternal.ReadBufferSize;
			}
			set {
				PropertyManagerInternal.ReadBufferSize = value;
				SetValue("Pool Min Size",  value);
			}
		}
		/// <summary>Specifies the maximum number of seconds a connection request waits for an available connection in the pool. If the wait exceeds this time, an error is returned.</summary>
		[DisplayName("Pool Wait Time")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue(60)]
		[Category("")]
		[Description("Specifies the maximum number of seconds a connection request waits for an available connection in the pool. If the wait exceeds this time, an error is returned.")]
		public int PoolWaitTime {
			get {
				return PropertyManagerInternal.WriteBufferSize;
			}
			set {
				PropertyManagerInternal.WriteBufferSize = value;
				SetValue("Pool Wait Time",  value);
			}
		}
		/// <summary>Specifies the PowerBI environment to use for API requests.</summary>
		[Category("Azure Authentication")]
		[DefaultValue("NONE")]
		[Description("Specifies the PowerBI environment to use for API requests.")]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[CandidateValue("NONE,GLOBAL,USGOVT,USGOVTDOD,USGOVTHIGH")]
		[DisplayName("Power BI Environment")]
		[RefreshProperties(RefreshProperties.All)]
		public string PowerBIEnvironment {
			get {
				return PropertyManagerInternal.ProxyAddress;
			}
			set {
				PropertyManagerInternal.ProxyAddress = value;
				SetValue("Power BI Environment",  value);
			}
		}
		/// <summary>Specifies the authentication method the provider uses when authenticating to the proxy server specified in the ProxyServer connection property.</summary>
		[CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM")]
		[DefaultValue("BASIC")]
		[Description("Specifies the authentication method the provider uses when authenticating to the proxy server specified in the ProxyServer connection property.")]
		[DisplayName("Proxy Auth Scheme")]
		[Category("Proxy")]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[RefreshProperties(RefreshProperties.All)]
		public string ProxyAuthScheme {
			get {
				return PropertyManagerInternal.EncryptionKey;
			}
			set {
				PropertyManagerInternal.EncryptionKey = value;
				SetValue("Proxy Auth Scheme",  value);
			}
		}
		/// <summary>Specifies whether the provider checks your system proxy settings for existing proxy server configurations, rather than using a manually specified proxy server.</summary>
		[DefaultValue(true)]
		[Description("Specifies whether the provider checks your system proxy settings for existing proxy server configurations, rather than using a manually specified proxy server.")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Proxy")]
		[DisplayName("Proxy Auto Detect")]
		public bool  ProxyAutoDetect {
			get {
				return PropertyManagerInternal.IsVerbose;
			}
			set {
				PropertyManagerInternal.IsVerbose = value;
				SetValue("Proxy Auto Detect",  value);
			}
		}
		/// <summary>Specifies a semicolon-separated list of destination hostnames or IPs that are exempt from connecting through the proxy server set in the ProxyServer connection property.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Proxy Exceptions")]
		[Category("Proxy")]
		[Description("Specifies a semicolon-separated list of destination hostnames or IPs that are exempt from connecting through the proxy server set in the ProxyServer connection property.")]
		[DefaultValue("")]
		public string ProxyExceptions {
			get {
				return PropertyManagerInternal.CertificatePath;
			}
			set {
				PropertyManagerInternal.CertificatePath = value;
				SetValue("Proxy Exceptions",  value);
			}
		}
		/// <summary>Specifies the password of the user specified in the ProxyUser connection property.</summary>
		[DisplayName("Proxy Password")]
		[Description("Specifies the password of the user specified in the ProxyUser connection property.")]
		[DefaultValue("")]
		[Category("Proxy")]
		[RefreshProperties(RefreshProperties.All)]
		[PasswordPropertyText(true)]
		public string ProxyPassword {
			get {
				return PropertyManagerInternal.ClientId;
			}
			set {
				PropertyManagerInternal.ClientId = value;
				SetValue("Proxy Password",  value);
			}
		}
		/// <summary>Identifies the TCP port on your specified proxy server that has been reserved for routing HTTP traffic to and from the client.</summary>
		[DisplayName("Proxy Port")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Proxy")]
		[Description("Identifies the TCP port on your specified proxy server that has been reserved for routing HTTP traffic to and from the client.")]
		[DefaultValue(80)]
		public int ProxyPort {
			get {
				return PropertyManagerInternal.ConflictLimit;
			}
			set {
				PropertyManagerInternal.ConflictLimit = value;
				SetValue("Proxy Port",  value);
			}
		}
		/// <summary>Identifies the hostname or IP address of the proxy server through which you want to route HTTP traffic.</summary>
		[Category("Proxy")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		[DisplayName("Proxy Server")]
		[Description("Identifies the hostname or IP address of the proxy server through which you want to route HTTP traffic.")]
		public string ProxyServer {
			get {
				return PropertyManagerInternal.ServiceUrl;
			}
			set {
				PropertyManagerInternal.ServiceUrl = value;
				SetValue("Proxy Server",  value);
			}
		}
		/// <summary>Specifies the SSL type to use when connecting to the proxy server specified in the ProxyServer connection property.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Proxy SSL Type")]
		[CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[Description("Specifies the SSL type to use when connecting to the proxy server specified in the ProxyServer connection property.")]
		[DefaultValue("AUTO")]
		[Category("Proxy")]
		public string ProxySSLType {
			get {
				return PropertyManagerInternal.SchemaVersion;
			}
			set {
				PropertyManagerInternal.SchemaVersion = value;
				SetValue("Proxy SSL Type",  value);
			}
		}
		/// <summary>Provides the username of a user account registered with the proxy server specified in the ProxyServer connection property.</summary>
		[DefaultValue("")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Proxy")]
		[Description("Provides the username of a user account registered with the proxy server specified in the ProxyServer connection property.")]
		[DisplayName("Proxy User")]
		public string ProxyUser {
			get {
				return PropertyManagerInternal.TimeZoneName;
			}
			set {
				PropertyManagerInternal.TimeZoneName = value;
				SetValue("Proxy User",  value);
			}
		}
		/// <summary>Specifies the maximum number of response rows allowed before triggering an error. Use 0 to remove the limit entirely. This property helps prevent performance issues caused by large queries.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[Description("Specifies the maximum number of response rows allowed before triggering an error. Use 0 to remove the limit entirely. This property helps prevent performance issues caused by large queries.")]
		[DisplayName("Response Row Limit")]
		[DefaultValue(100000)]
		[Category("")]
		public int ResponseRowLimit {
			get {
				return PropertyManagerInternal.HistoryLength;
			}
			set {
				PropertyManagerInternal.HistoryLength = value;
				SetValue("Response Row Limit",  value);
			}
		}
		/// <summary>Specifies the runtime key for licensing the provider. If unset or invalid, the provider defaults to the standard licensing method. This property is only required in environments where the standard licensing method is unsupported or requires a runtime key.</summary>
		[Category("")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Specifies the runtime key for licensing the provider. If unset or invalid, the provider defaults to the standard licensing method. This property is only required in environments where the standard licensing method is unsupported or requires a runtime key.")]
		[DisplayName("RTK")]
		[DefaultValue("")]
		public string RTK {
			get {
				string value = PropertyManagerInternal.ExportFolder;
				return value;
			}
			set {
				PropertyManagerInternal.ExportFolder = value;
				SetValue("RTK",  value);
			}
		}
		/// <summary>Enable this property to include hidden dimensions, measures, and levels in query results. By default, the provider excludes entities marked as hidden.</summary>
		[Description("Enable this property to include hidden dimensions, measures, and levels in query results. By default, the provider excludes entities marked as hidden.")]
		[Category("")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Show Hidden Entities")]
		[DefaultValue(false)]
		public bool  ShowHiddenEntities {
			get {
				return PropertyManagerInternal.AutoStart;
			}
			set {
				PropertyManagerInternal.AutoStart = value;
				SetValue("Show Hidden Entities",  value);
			}
		}
		/// <summary>Enable this property to split the Measures table into individual tables and distribute measures into their respective dimension tables.</summary>
		[Category("")]
		[Description("Enable this property to split the Measures table into individual tables and distribute measures into their respective dimension tables.")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Split Measures")]
		[DefaultValue(false)]
		public bool  SplitMeasures {
			get {
				return PropertyManagerInternal.IsVerified;
			}
			set {
				PropertyManagerInternal.IsVerified = value;
				SetValue("Split Measures",  value);
			}
		}
		/// <summary>Specifies the priority for organizing measures into tables when SplitMeasures is enabled. Provide a comma-delimited list of attributes to determine the sorting order.</summary>
		[DefaultValue("MeasureGroup")]
		[Description("Specifies the priority for organizing measures into tables when SplitMeasures is enabled. Provide a comma-delimited list of attributes to determine the sorting order.")]
		[DisplayName("Split Measures On")]
		[Category("")]
		[RefreshProperties(RefreshProperties.All)]
		public string SplitMeasuresOn {
			get {
				return PropertyManagerInternal.ReplicaName;
			}
			set {
				PropertyManagerInternal.ReplicaName = value;
				SetValue("Split Measures On",  value);
			}
		}
		/// <summary>Specifies the TLS/SSL client certificate store for SSL Client Authentication (2-way SSL). This property works in conjunction with other SSL-related properties to establish a secure connection.</summary>
		[Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("SSL Client Cert")]
		[DefaultValue("")]
		[Description("Specifies the TLS/SSL client certificate store for SSL Client Authentication (2-way SSL). This property works in conjunction with other SSL-related properties to establish a secure connection.")]
		[Category("SSL")]
		public string SSLClientCert {
			get {
				return PropertyManagerInternal.ScheduleCron;
			}
			set {
				PropertyManagerInternal.ScheduleCron = value;
				SetValue("SSL Client Cert",  value);
			}
		}
		/// <summary>Specifes the password required to access the TLS/SSL client certificate store. Use this property if the selected certificate store type requires a password for access.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[Description("Specifes the password required to access the TLS/SSL client certificate store. Use this property if the selected certificate store type requires a password for access.")]
		[DefaultValue("")]
		[DisplayName("SSL Client Cert Password")]
		[PasswordPropertyText(true)]
		[Category("SSL")]
		public string SSLClientCertPassword {
			get {
				return PropertyManagerInternal.TemplateName;
			}
			set {
				PropertyManagerInternal.TemplateName = value;
				SetValue("SSL Client Cert Password",  value);
			}
		}
		/// <summary>Specifes the subject of the TLS/SSL client certificate to locate it in the certificate store.  Use a comma-separated list of distinguished name fields, such as CN=www.server.com, C=US. The wildcard * selects the first certificate in the store.</summary>
		[Description("Specifes the subject of the TLS/SSL client certificate to locate it in the certificate store.  Use a comma-separated list of distinguished name fields, such as CN=www.server.com, C=US. The wildcard * selects the first certificate in the store.")]
		[DefaultValue("*")]
		[Category("SSL")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("SSL Client Cert Subject")]
		public string SSLClientCertSubject {
			get {
				return PropertyManagerInternal.IconPath;
			}
			set {
				PropertyManagerInternal.IconPath = value;
				SetValue("SSL Client Cert Subject",  value);
			}
		}
		/// <summary>Specifies the type of key store containing the TLS/SSL client certificate for SSL Client Authentication. Choose from a variety of key store formats depending on your platform and certificate source.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[TypeConverterAttribute(typeof(PowerBIXMLAConnectionStringBuilderConverter))]
		[DefaultValue("USER")]
		[DisplayName("SSL Client Cert Type")]
		[Description("Specifies the type of key store containing the TLS/SSL client certificate for SSL Client Authentication. Choose from a variety of key store formats depending on your platform and certificate source.")]
		[CandidateValue("USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_FILE,SSHPUBLIC_KEY_BLOB,P7BFILE,PPKFILE,XMLFILE,XMLBLOB,BCFKSFILE,BCFKSBLOB")]
		[Category("SSL")]
		public string SSLClientCertType {
			get {
				return PropertyManagerInternal.PolicyName;
			}
			set {
				PropertyManagerInternal.PolicyName = value;
				SetValue("SSL Client Cert Type",  value);
			}
		}
		/// <summary>Specifies the certificate to be accepted from the server when connecting using TLS/SSL.</summary>
		[DisplayName("SSL Server Cert")]
		[RefreshProperties(RefreshProperties.All)]
		[Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[Description("Specifies the certificate to be accepted from the server when connecting using TLS/SSL.")]
		[DefaultValue("")]
		[Category("SSL")]
		public string SSLServerCert {
			get {
				return PropertyManagerInternal.ClientSecret;
			}
			set {
				PropertyManagerInternal.ClientSecret = value;
				SetValue("SSL Server Cert",  value);
			}
		}
		/// <summary>Optional setting that restricts the tables reported to a subset of all available tables. For example, Tables=TableA,TableB,TableC .</summary>
		[DisplayName("Tables")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("Schema")]
		[Description("Optional setting that restricts the tables reported to a subset of all available tables. For example, Tables=TableA,TableB,TableC .")]
		[DefaultValue("")]
		public string Tables {
			get {
				return PropertyManagerInternal.RedirectUri;
			}
			set {
				PropertyManagerInternal.RedirectUri = value;
				SetValue("Tables",  value);
			}
		}
		/// <summary>Specifies the maximum time, in seconds, that the provider waits for a server response before throwing a timeout error.</summary>
		[DefaultValue(60)]
		[Description("Specifies the maximum time, in seconds, that the provider waits for a server response before throwing a timeout error.")]
		[Category("")]
		[RefreshProperties(RefreshProperties.All)]
		[DisplayName("Timeout")]
		public int Timeout {
			get {
				return PropertyManagerInternal.QuotaMb;
			}
			set {
				PropertyManagerInternal.QuotaMb = value;
				SetValue("Timeout",  value);
			}
		}
		/// <summary>Enables the connection pooling feature, which allows the provider to reuse existing connections instead of creating new ones for each request.</summary>
		[DisplayName("Use Connection Pooling")]
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[Description("Enables the connection pooling feature, which allows the provider to reuse existing connections instead of creating new ones for each request.")]
		[DefaultValue(false)]
		public bool  UseConnectionPooling {
			get {
				return PropertyManagerInternal.IsPaused;
			}
			set {
				PropertyManagerInternal.IsPaused = value;
				SetValue("Use Connection Pooling",  value);
			}
		}
		/// <summary>Enable this property to pass MDX queries directly to Microsoft Power BI XMLA. When disabled, the provider translates SQL-92 queries into operations on the modeled views.</summary>
		[RefreshProperties(RefreshProperties.All)]
		[Category("")]
		[DisplayName("Use MDX")]
		[DefaultValue(false)]
		[Description("Enable this property to pass MDX queries directly to Microsoft Power BI XMLA. When disabled, the provider translates SQL-92 queries into operations on the modeled views.")]
		public bool  UseMDX {
			get {
				return PropertyManagerInternal.NotifyOnError;
			}
			set {
				PropertyManagerInternal.NotifyOnError = value;
				SetValue("Use MDX",  value);
			}
		}
		/// <summary>Specifies a filepath to a JSON configuration file that defines custom views. The provider automatically detects and uses the views specified in this file.</summary>
		[Description("Specifies a filepath to a JSON configuration file that defines custom views. The provider automatically detects and uses the views specified in this file.")]
		[Category("")]
		[DisplayName("User Defined Views")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("")]
		public string UserDefinedViews {
			get {
				return PropertyManagerInternal.BackupPath;
			}
			set {
				PropertyManagerInternal.BackupPath = value;
				SetValue("User Defined Views",  value);
			}
		}
		/// <summary>Specifies the verbosity level of the log file, which controls the amount of detail logged. Supported values range from 1 to 5.</summary>
		[Category("Logging")]
		[Description("Specifies the verbosity level of the log file, which controls the amount of detail logged. Supported values range from 1 to 5.")]
		[DisplayName("Verbosity")]
		[RefreshProperties(RefreshProperties.All)]
		[DefaultValue("1")]
		public string Verbosity {
			get {
				return PropertyManagerInternal.StatusText;
			}
			set {
				PropertyManagerInternal.StatusText = value;
				SetValue("Verbosity",  value);
			}
		}
		/// <summary>Optional setting that restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC .</summary>
		[Category("Schema")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Optional setting that restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC .")]
		[DefaultValue("")]
		[DisplayName("Views")]
		public string Views {
			get {
				return PropertyManagerInternal.LastSyncStamp;
			}
			set {
				PropertyManagerInternal.LastSyncStamp = value;
				SetValue("Views",  value);
			}
		}
		/// <summary>Specifies the Premium Power BI workspace(s) to connect to, using a comma-separated list of workspace names.</summary>
		[DefaultValue("")]
		[Category("")]
		[RefreshProperties(RefreshProperties.All)]
		[Description("Specifies the Premium Power BI workspace(s) to connect to, using a comma-separated list of workspace names.")]
		[DisplayName("Workspace")]
		public string Workspace {
			get {
				return PropertyManagerInternal.SourceTag;
			}
			set {
				PropertyManagerInternal.SourceTag = value;
				SetValue("Workspace",  value);
			}
		}
		/// <summary>
		/// Unknown keys throw ArgumentException both when read and when written, rather than
		/// returning null or being silently accepted.
		/// </summary>
		public override object this[string key] {
			get {
				object value = null;
				if (TryGetValue(key, out value)) {
					return value;
				} else {
					throw InvalidKeyword(key);
				}
			}
			set {
				if (!TrySetValue(key, value)) {
					throw InvalidKeyword(key);
				}
			}
		}
		/// <summary>Resets the contents of the PowerBIXMLAConnectionStringBuilder</summary>
		public override void Clear() {
			// Clear empties the base dictionary, resets the manager's values and drops the
			// tracked extras and user inputs.
			base.Clear();
			PropertyManagerInternal.Synchronize();
			// clear resets all the value to the default values.
			// so the connection string builder should not keep track of any non-documented properties.
			_undocumentedProperties = null;
			// These fields are rebuilt empty on their next use.
			_userInputProperties = null;
		}
		/// <summary>Gets a collection of keywords used by the PowerBIXMLAConnectionStringBuilder</summary>
		public override System.Collections.ICollection Keys {
			get {
				// The keyword list is built once from the manager that is current at that moment.
				// It is not rebuilt when the ConnectionString setter creates a new manager for
				// another platform.
				if (_validKeyWords == null) {
					List<string> keyWordList = PropertyManagerInternal.GetAvailableKeys();
					_validKeyWords = new ReadOnlyCollection<string>(keyWordList.ToArray());
				}
				return _validKeyWords;
			}
		}
		/// <summary>Removes the entry with the specified key from the PowerBIXMLAConnectionStringBuilder instance.</summary>
		public override bool Remove(string key) {
			// The manager's Supports check runs only when the base removal succeeded. Removal
			// therefore returns true only for a key that was present and that the manager
			// supports, and the manager's own value stays unchanged in both cases.
			if (base.Remove(key) && PropertyManagerInternal.Supports(key)) { // shouldn't throw anything even if returns false
				return true;
			} else {
				return false;
			}
		}
		// base.ContainsKey(keyword) checks the KeysCollection, which is false for properties not documented but contained in the dictionary
		// but custom property checking for PowerBIXMLAConnectionStringBuilder doesn't check whether the property exists, just sets and gets the property throwing exceptions
		/// <summary>Determines whether the PowerBIXMLAConnectionStringBuilder contains a specific keyword.</summary>
		public override bool ContainsKey(string keyword) {
			// The manager is asked first because base.ContainsKey checks only the KeysCollection.
			if (PropertyManagerInternal.Contains(keyword)) {
				return true;
			} else {
				return base.ContainsKey(keyword);
			}
		}

		/// <summary>
		/// Reads the platform name from a "CDataApp" entry without a full parse, because it must
		/// run before the parser and the property manager exist. The key only counts when it is
		/// directly followed by a space or '='. For example "CDataApp=excel;User=x" yields "excel".
		/// When the key is absent, when it ends the string, or when nothing follows '=', the result
		/// is "ado".
		/// </summary>
		private static string GetPlatform(string connString) {
			string defaultNamespace = "ado";
			int platformIndex = connString.IndexOf("CDataApp");
			int keyLength = "CDataApp".Length;
			// The bounds check comes before the character test so a string ending exactly in
			// "CDataApp" cannot index past its end. The match is case-sensitive, so
			// "cdataapp=excel" still yields "ado".
			if (platformIndex > -1 && platformIndex + keyLength < connString.Length && (connString[platformIndex + keyLength] == ' ' || connString[platformIndex + keyLength] == '=')) {
				// The search starts at the key, so the first ';' after it ends the value. A value
				// that itself contains ';' is cut there.
				int endPlatformIndex = connString.IndexOf(";", platformIndex);
				string keyvalString = string.Empty;
				if (endPlatformIndex > -1) {
					keyvalString = connString.Substring(platformIndex, endPlatformIndex - platformIndex);
				} else {
					keyvalString = connString.Substring(platformIndex);
				}
				// Everything after the first '=' is taken as it stands, so "CDataApp = excel"
				// yields " excel" with its leading space.
				int equalIndex = keyvalString.IndexOf("=");
				if (equalIndex > -1 && equalIndex + 1 < keyvalString.Length) {
					defaultNamespace = keyvalString.Substring(equalIndex + 1);
				}
			}

			return defaultNamespace;
		}

		private Exception InvalidKeyword(string keyword) {
			return new ArgumentException(SqlNormalization.ExceptionMessageBuilder.d("Keyword not supported: '{0}'", keyword));
		}

		/// <summary>
		/// Writes straight to the base dictionary with no keyword check, so the typed property
		/// setters can use their display names as keys. Outside callers go through the checked
		/// paths instead.
		/// </summary>
		private void SetValue(string key, object value) {
			// set value does not check for validity of the key provided
			// this allows other Set methods to use this
			// when accessed externally checks are in place because of the keyword restriction

			base[key] = (value == null ? null : Convert.ToString(value));
			// for the given key, we will always keep track of the properties specified by the user
			string keyword = regex.Replace(key, string.Empty).ToLowerInvariant();
			// UserInputProperties records the key with whitespace removed and lowercased, and
			// keeps the raw value rather than its string form.
			UserInputProperties.H(keyword, value);
		}
		/// <summary>
		/// Keys are matched after all whitespace is removed and the text is lowercased, so "Auth
		/// Scheme", "authscheme" and "AUTH  SCHEME" all resolve alike.
		/// </summary>
		public override bool TryGetValue(string key, out object value) {
			// case insensitive whitespace removal
			key = regex.Replace(key, string.Empty).ToLowerInvariant();
			value = null;
			// Keys the property manager knows take priority. The provider list below is consulted
			// only when the manager does not recognise the key.
			if (PropertyManagerInternal.TryGet(key, out value)) {
				return true;
			}
			#region Try get other properties
			// A key on the provider list always counts as found, with a null value until it is
			// set. Callers therefore see true together with null for an extra that was never set.
			if (ProviderUndocumentedPropertyList.Contains(key)) {
				// if this key is one of the documented properties for the provider, then try get that value
				if (UndocumentedProperties.ContainsKey(key)) {
					value = UndocumentedProperties[key];
				} else {
					value = null;
				}
				// finally return with true when the key is the provider's documented property, with null or the value
				return true;
			} else if (key.StartsWith("_persist_")) {
				// store the _persist_ property in the _undocumentedProperties
				UndocumentedProperties[key] = Convert.ToString(value);
				return true;
			}
			return false;
			#endregion
		}
		// UndocumentedProperties tracks all properties passed in connection string that is not
		// recognized by the connection string builder
		internal Dictionary<string, string> UndocumentedProperties {
			get {
				if (_undocumentedProperties == null) {
					_undocumentedProperties = new Dictionary<string, string>();
				}
				return _undocumentedProperties;
			}
		}
		// User input properties is the list of *all* properties that a user has specified to the connectionstringbuilder
		// this is used to retrieve all the properties that were specified by a user (not all the properties that can be specified)
		internal SqlNormalization.PropertyBag UserInputProperties {
			get {
				if (_userInputProperties == null) {
					_userInputProperties = new SqlNormalization.PropertyBag();
				}
				return _userInputProperties;
			}
		}
		/// <summary>
		/// Built once per instance. The list entries are already lowercase with no spaces, which
		/// matches the normalised keys used in lookups.
		/// </summary>
		private List<string> ProviderUndocumentedPropertyList {
			get {
				if (_providerUndocumentedPropertyList == null) {
					// create list based on the required properties
					_providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
				}
				return _providerUndocumentedPropertyList;
			}
		}
		/// <summary>
		/// Returns a fresh list on every call, so an instance that changes its own list does not
		/// affect other instances.
		/// </summary>
		private static List<string> GetDefaultUndocumentedPropertyList() {
			return new List<string>(new string[] {
				"allownormalizebitasbool",
				"allowreadonlycolumnsinupdate",
				"appendzerosuffixtodecimal",
				"booleanasbit",
				"booleancolumnsize",
				"cachecommandtimeout",
				"cachedbhaspoolingenabled",
				"cacheoptions",
				"cacheschema",
				"cachestatusconnection",
				"cachestatusprovider",
				"cachetransactionsize",
				"charset",
				"checkpromptmode",
				"class",
				"clientculture",
				"connecttimeout",
				"contentbidiformatstr",
				"convertdatetimetogmt",
				"culture",
				"customizeddefaultcatalogname",
				"customizeddefaultschemaname",
				"customizedlog",
				"database",
				"datestringformat",
				"datetimestringformat",
				"dbtable",
				"decimalroundingmode",
				"defaultbinarysize",
				"defaultcolumnsize",
				"defaultdecimalprecision",
				"defaultdecimalscale",
				"defaultlongvarcharcolumnsize",
				"defaulttimestampscale",
				"disabletelemetry",
				"driver",
				"driverconfigonly",
				"emptydatevalue",
				"enabledscripttypes",
				"enableexecspschemaonlyquery",
				"enableloosecriteriaevaluation",
				"enablemultipesyncs",
				"enablepowerbicriteriamodifier",
				"encalgo",
				"enciv",
				"enckey",
				"enckeylen",
				"excludeembeddedschemas",
				"executestoredprocforschema",
				"fetchsize",
				"hideconnectionstringinlog",
				"hidecustomerdatainexceptions",
				"hideproperties",
				"identifierquotestring",
				"ignoretypeerrors",
				"ignoretypes",
				"includespresultcolumns",
				"includesynonyms",
				"invariantdecimalstring",
				"jar",
				"javatruststorepassword",
				"javatruststorepath",
				"javatruststoreprovider",
				"javatruststoretype",
				"jdbcdriverclassname",
				"jdbcurl",
				"logprefix",
				"maxbinarysize",
				"maxkeycolumnsize",
				"maxprecision",
				"maxthreads",
				"metadatabidiformatstr",
				"metadatasources",
				"minimumdatetime",
				"oauthencryptkey",
				"oauthgranttype",
				"oauthrefreshcontext",
				"odadriverclass",
				"odajndiname",
				"odapassword",
				"odapropertyconfigid",
				"odaurl",
				"odauser",
				"oemkey",
				"password",
				"pli",
				"preferreddateformats",
				"preferredtimeformats",
				"preloaddatalocation",
				"prompt",
				"providerpermissions",
				"pwd",
				"query",
				"querycache",
				"queryenginemode",
				"readonly",
				"refreshmetadataonschemadiscovery",
				"remarksreporting",
				"replaceinvaliddateswithnull",
				"replaceinvalidtypeswithnull",
				"replaceinvalidvalueswithnull",
				"replicateignoredeletederrors",
				"replicateinterval",
				"replicatestartdate",
				"reportmetadataexceptions",
				"returncatalog",
				"returnschema",
				"returnviewsastables",
				"schemacacheduration",
				"scope",
				"selectmethod",
				"serialization.format",
				"setbigstringtryclob",
				"sqldbmsname",
				"sslcert",
				"supportaccesslinkedmode",
				"supportenhancedsql",
				"supportnativedatatype",
				"supportscatalogsintabledefinitions",
				"supportsschemasintabledefinitions",
				"testpooledconnection",
				"throwskeynotfound",
				"timestringformat",
				"tokenstorecontext",
				"transactionasbatch",
				"uid",
				"url",
				"usecacheinaccesslinkedmode",
				"usecolumnlabelascolumnname",
				"useinternalsecurityapi",
				"useplatformsslvalidator",
				"user",
				"useragent",
				"username",
				"userviewsschemaname",
				"validatestoredprocedureparameters",
				"webservertimeout",
			});
		}

		/// <summary>
		/// Whitespace and case are normalised the same way as in TryGetValue, so a key written in
		/// one form can be read back in another.
		/// </summary>
		private bool TrySetValue(string key, object value) {
			// case insensitive, whitespace removal
			key = regex.Replace(key, string.Empty).ToLowerInvariant();
			// check if this key is a web service property
			if (PropertyManagerInternal.TrySet(key, value)) {
				// After a successful set, the manager's ReadValue result for the normalised key
				// becomes the key that SetValue stores in the base dictionary. If that result is
				// null or empty, the call returns false and the indexer throws, even though the
				// manager already holds the value.
				string toStore = PropertyManagerInternal.ReadValue(key);
				if (SqlNormalization.StringHelper.IsNullOrEmpty(toStore)) {
					return false;
				} else {
					SetValue(toStore, value);
					return true;
				}
			}
			#region Try set other properties
			// Extras are stored as strings only, with no type check. A null value is stored as
			// Convert.ToString(null).
			if (ProviderUndocumentedPropertyList.Contains(key)) {
				// if this key is one of the documented properties for the provider, then set the value
				// make sure that this is an official property before adding it to these list, that is one of the properties that is documented as available through this connection string builder
				if (UndocumentedProperties.ContainsKey(key)) {
					UndocumentedProperties[key] = Convert.ToString(value);
				} else {
					UndocumentedProperties.Add(key, Convert.ToString(value));
				}
				return true;
			}
			return false;
			#endregion
		}
		/// <summary>
		/// Shared across instances and used only for replacements. It matches runs of any
		/// whitespace, not just spaces.
		/// </summary>
		private static Regex regex = new Regex(@"\s+");
	}
}
