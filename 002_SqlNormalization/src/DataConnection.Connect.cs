/*
 * Implements the connection's lifecycle for a SQL data connection: opening it from a property bag,
 * storing and classifying connection properties, fetching cached metadata, and tearing everything
 * down again. InitializeConnection drives opening in a fixed order: settings, extensions,
 * location, runtime settings, dynamic defaults, certificates, dialect, logger, token store and
 * data access, then an optional connect that fills in the default catalog and schema. Nearly every
 * step reads or writes the shared connectionProperties map through SetProperty or
 * GetConnectionProperty, so later steps see values written by earlier ones. ReleaseResources
 * closes the collaborators and clears the same fields.
 */
using System;

namespace SqlNormalization
{
	public partial class DataConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, ILogSink
	{
		/// <summary>
		/// Resolves the catalog and schema names that mark the user-views schema and caches them in
		/// UserName and Password. Each is taken from the existing field, else from a connection
		/// property, else from a built-in default. After the first call the fields stay set, so
		/// later property changes have no effect until ReleaseResources nulls them.
		/// </summary>
		internal bool IsUserViewsSchema(string catalog, string schema)
		{
			bool result;
			bool hasValue = !StringHelper.IsNullOrEmpty(this.UserName);
			if (!hasValue)
			{
				this.UserName = this.GetConnectionProperty("CustomizedDefaultCatalogName");
				hasValue = !StringHelper.IsNullOrEmpty(this.UserName);
				if (!hasValue)
				{
					this.UserName = "EvdeFen";
				}
			}
			hasValue = !StringHelper.IsNullOrEmpty(this.Password);
			if (!hasValue)
			{
				this.Password = this.GetConnectionProperty("UserViewsSchemaName");
				hasValue = !StringHelper.IsNullOrEmpty(this.Password);
				if (!hasValue)
				{
					this.Password = "UserViews";
				}
			}
			// A null catalog matches any catalog, so only the schema must match. With the default
			// schema name, ("x", "UserViews") is true only if "x" also matches the resolved
			// catalog, while (null, "userviews") is true if IsKeyMatch ignores case.
			result = ((catalog == null || StringHelper.IsKeyMatch(catalog, this.UserName)) && StringHelper.IsKeyMatch(schema, this.Password));
			return result;
		}
		/// <summary>
		/// Returns the built-in comma-separated keyword list unless GetBoolSetting is true. In that
		/// case the configured SQLKeywords option is used, with the built-in list passed as its
		/// fallback.
		/// </summary>
		internal string GetSqlKeywords()
		{
			string keywords = "ALTER, AND, ANY, ASC, AUTO_INCREMENT, AUTOINCREMENT, BETWEEN, BY, CACHE, CALL, CASE, CHECKCACHE, CREATE, COLLATE, COMMIT, CONSTRAINT, CROSS, CURRENT, CURRENT_DATE, CURRENT_TIMESTAMP, CURRENT_TIME, DEFAULT, DELETE, DESC, DISTINCT, DROP, EACH, ELSE, END, EXCEPT, EXISTS, FIRST, FOLLOWING, FROM, FALSE, GETDELETED, GROUP, HAVING, IF, INNER, INSERT, INTERSECT, IS, IN, INNER, INTERSECT, INTERVAL, INTO, JOIN, KILL, LAST, LIMIT, LIKE, LOADMEMORYQUERY, MERGE, METAQUERY, MINUS, NOT, NATURAL, NULL, NULLS, ON, OFFSET, OR, ORDER, OUTER, OUTPUT, OVER, PARTITION, PRECEDING, PRIMARY, RANGE, REPLICATE, RESET, ROWS, SELECT, SOME, THEN, TRUE, UNBOUNDED, UNION, UNIQUE, UPSERT, VALUES, WHEN, WHERE, WITH";
			bool useDefault = !this.GetBoolSetting();
			string result;
			if (!useDefault)
			{
				keywords = DataProvider.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.SQLKeywords, keywords);
			}
			result = keywords;
			return result;
		}
		/// <summary>
		/// Builds the extra API-call columns once, from the sys_extensionColumns.rsd metadata
		/// resource, and caches them in MetaResultInstance. When ShowAPICallColumn is false,
		/// whatever is already cached is returned, which is null if nothing was ever built.
		/// </summary>
		public ColumnCollection GetApiCallColumns()
		{
			bool check = !this.GetBoolProperty("ShowAPICallColumn", false);
			ColumnCollection result;
			if (!check)
			{
				check = (this.MetaResultInstance == null);
				if (check)
				{
					CacheStore source = this.GetMetadataSource();
					ObjectDescriptor descriptor = source.FindResource("sys_extensionColumns.rsd");
					check = (descriptor != null);
					if (check)
					{
						ItemCollection<IPropertyBag> records = source.ReadRecords(descriptor);
						// If the resource is missing or has no records, the cache stays null, so
						// the next call tries the lookup again.
						check = (records.GetCount() > 0);
						if (check)
						{
							this.MetaResultInstance = ColumnFactory.CreateColumns(records, this);
						}
					}
				}
			}
			result = this.MetaResultInstance;
			return result;
		}
		/// <summary>
		/// Metadata reads here always bypass the cache (UseCache false). Any failure is rethrown
		/// through DriverErrors with the METADATA error source, so callers see one error shape.
		/// </summary>
		public ColumnCollection GetMetadata(string catalog, string schema, string table, bool validate, bool track)
		{
			ConnectionFlags flags = new ConnectionFlags();
			flags.UseCache = false;
			flags.ValidateInput = validate;
			flags.TrackChanges = track;
			ColumnCollection result;
			try
			{
				result = new ColumnCollection(this.GetColumns2(catalog, schema, table, flags));
			}
			catch (System.Exception ex)
			{
				throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.METADATA);
			}
			return result;
		}
		/// <summary>
		/// Null rows are excluded. The UseIndex flag follows the SortProcedures option, which
		/// defaults to true, and failures are wrapped with the METADATA error source as in
		/// GetMetadata.
		/// </summary>
		public ProcedureCollection GetProcedures2(string catalog, string schema, string procedure, bool includeCount)
		{
			JoinFlags flags = new JoinFlags();
			flags.IncludeNulls = false;
			flags.IncludeCount = includeCount;
			flags.UseIndex = DataProvider.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortProcedures, true);
			ProcedureCollection result;
			try
			{
				result = new ProcedureCollection(this.GetProcedures3(catalog, schema, procedure, flags));
			}
			catch (System.Exception ex)
			{
				throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.METADATA);
			}
			return result;
		}
		/// <summary>
		/// An empty property value is returned as null, so callers only need a null check.
		/// GetCacheSchema below behaves the same way.
		/// </summary>
		public string GetCacheCatalog()
		{
			string value = this.GetConnectionProperty("cachecatalog");
			return (StringHelper.IsNullOrEmpty(value) ? null : value);
		}
		public string GetCacheSchema()
		{
			string value = this.GetConnectionProperty("cacheschema");
			return (StringHelper.IsNullOrEmpty(value) ? null : value);
		}
		/// <summary>
		/// Tears the connection down. It reports an event when the builder is enabled, closes the
		/// cache session and command-builder connections, releases each optional collaborator only
		/// if present, then resets every field so the object holds no open resources or
		/// credentials.
		/// </summary>
		internal void ReleaseResources()
		{
			bool report = !this.CreateBuilder().IsDisabled();
			if (report)
			{
				ConnectionState2 state = SqlNormalization.ConnectionSettings2.GetDefaultSettings();
				report = (state != null);
				if (report)
				{
					state.ReportEvent(this, 3);
				}
			}
			// The session and command builder are used without null checks, so they must exist
			// when this runs. The optional instances after them are guarded individually.
			CacheSession session = this.GetCacheSession();
			session.Close();
			this.CommandBuilderInstance.CloseConnections();
			bool present = (this.TracerInstance != null);
			if (present)
			{
				this.TracerInstance.RunAndClear();
			}
			present = (this.CacheAccessInstance != null);
			if (present)
			{
				this.CacheAccessInstance.DisconnectAll();
			}
			present = (this.PoolCountersInstance != null);
			if (present)
			{
				this.PoolCountersInstance.Reset();
			}
			present = (this.OptionsInstance != null);
			if (present)
			{
				this.OptionsInstance.CloseAll();
			}
			present = (this.ProviderOptions is EvdeFen.Sql.ISupportClose);
			if (present)
			{
				((EvdeFen.Sql.ISupportClose)this.ProviderOptions).Close();
			}
			QueryIterator.ClearConnection(this);
			// A fresh empty map replaces the properties rather than clearing them in place.
			this.connectionProperties = new KeyedMap<string, object>();
			this.ContextInstance = null;
			this.CachingEnabled = false;
			this.dataAccess = null;
			this.OptionsInstance = null;
			this.CredentialStore = null;
			this.TokenStore = null;
			this.OAuthStore = null;
			this.CacheAccessInstance = null;
			// uint.MaxValue is the reset value for the pending wait id.
			this.PendingWaitId = uint.MaxValue;
			this.IsDisposed = false;
			this.ProviderHostInstance = null;
			this.CatalogOverride = null;
			this.SchemaOverride = null;
			this.ConnectionLabel = null;
			this.SupportedTokenStores = null;
			this.CacheSettingsInstance = null;
			this.UserName = null;
			this.Password = null;
			this.ProviderOptions = null;
		}
		public virtual IParameterResolver CreateDefaultOptions()
		{
			return new DefaultOptions();
		}
		/// <summary>
		/// Settles the Location property. An http location is left untouched. A local path that
		/// equals the expanded DefaultLocation setting marks the connection as using the default
		/// (and sets IsDisposed). If that default path does not exist and reading it throws, the
		/// location is blanked.
		/// </summary>
		internal void ResolveLocation()
		{
			string location = this.GetLocationPath();
			string scheme = StringHelper.GetScheme(location);
			bool isLocal = !StringHelper.IsKeyMatch("http", scheme);
			if (!isLocal)
			{
				return;
			}
			bool isDefault = false;
			string defaultLocation = SqlNormalization.ConnectionSettings2.GetSetting("DefaultLocation");
			defaultLocation = StringHelper.ExpandPath(defaultLocation);
			// This check is false only when the location is non-empty and exactly equal to the
			// expanded default, which is the only way isDefault becomes true.
			bool check = (StringHelper.IsNullOrEmpty(location) || !location.Equals(defaultLocation));
			if (!check)
			{
				this.IsDisposed = true;
				isDefault = true;
			}
			// The fallback read runs only for the default location when the path does not exist.
			// Any exception from the read turns the stored location into an empty string.
			check = (!isDefault || StringHelper.PathExists(location));
			if (!check)
			{
				try
				{
					StringHelper.ReadText(defaultLocation);
				}
				catch (System.Exception)
				{
					location = "";
				}
			}
			this.SetProperty("Location", location);
			string qualified = this.GetQualifiedLocation();
			// The qualified location replaces the plain one only when multiple schemas are allowed
			// and the two paths differ.
			bool useQualified = (this.GetDbOptionFlag(EvdeFen.Sql.DbOptions.AllowMultipleSchemas) && !StringHelper.PathEquals(qualified, location));
			check = StringHelper.IsNullOrEmpty(location);
			if (check)
			{
				return;
			}
			string directory = StringHelper.GetDirectory((useQualified ? qualified : location));
			check = StringHelper.PathExists(directory);
			if (check)
			{
				return;
			}
			// The directory read is attempted only for the default location whose directory is
			// missing, and any exception is ignored.
			if (!isDefault)
			{
				return;
			}
			try
			{
				StringHelper.ReadText(directory);
			}
			catch (System.Exception)
			{
			}
		}
		/// <summary>
		/// Throws a driver error with source 12 only when the user-defined-views path is set,
		/// exists on disk, and GetBoolSetting is true. Any one of those failing lets the call
		/// return quietly.
		/// </summary>
		internal void ValidateQueryPassthrough()
		{
			string path = this.GetUserDefinedViewsPath();
			bool allowed = (path == null || !StringHelper.PathExists(path) || !this.GetBoolSetting());
			if (allowed)
			{
				return;
			}
			int source = 12;
			string message = "QueryPassthrough cannot be set when the User Defined Views file exists: {0}";
			object[] args = new object[1];
			args[0] = path;
			throw DriverExceptionFactory.CreateDriverException((EvdeFen.Sql.ErrorSource)source, message, args);
		}
		/// <summary>
		/// Sets up the connection. With loadOnly it stops after settings sections, extensions,
		/// provider options and LoadExtensions. A full open continues through validation, location,
		/// properties, logging, token store, data access and an optional connect. Steps rely on
		/// earlier ones, so reorder with care.
		/// </summary>
		private void InitializeConnection(bool loadOnly)
		{
			this.LoadSettingSections();
			this.extensions = new DataConnection.ExtensionSet();
			this.InitializeProviderOptions();
			bool full = !loadOnly;
			if (!full)
			{
				this.LoadExtensions();
			}
			else
			{
				// Properties are validated before extensions load and before any later step reads
				// them.
				this.ValidateConnectionProperties();
				this.LoadExtensions();
				bool check = !this.GetBoolProperty("EnableFIPSMode", false);
				if (!check)
				{
					SqlNormalization.ConnectionSettings2.EnableFips();
				}
				this.ConnectionSettings.SetCurrentCulture(this.GetClientCulture());
				this.ConnectionSettings.SetCulture(this.GetCulture());
				// Location is resolved before the passthrough check, which inspects a views path
				// that may depend on it.
				this.ResolveLocation();
				this.ValidateQueryPassthrough();
				// Runtime settings are applied before dynamic properties. LoadDynamicProperties
				// only fills keys that are still absent, so explicitly set values win over
				// defaults.
				this.LoadRuntimeSettings();
				this.LoadDynamicProperties();
				this.LoadCertificates();
				this.OptionsInstance = new DataConnection.DataAccessCache(this);
				this.CommandBuilderInstance.ValidateSettings();
				this.ResultSetFactoryInstance.InitializeResolver();
				this.dialect = this.CreateDialect();
				this.ApplyProviderPermissions();
				this.LoadValueModes();
				// The logger must exist before LogConnectionProperties, which silently skips
				// logging when the logger is null.
				this.InitializeLogger();
				this.InitializeFileUtil();
				this.InitializeTokenStore();
				this.EnsureDataAccess();
				this.LogConnectionProperties();
				this.InitializeContext();
				// TransportConnectOnOpen defaults to true. When it is false, no connection is made
				// here and the default catalog and schema are not filled in.
				check = !this.GetBoolProperty("TransportConnectOnOpen", true);
				if (!check)
				{
					this.Connect();
					this.SetDefaultCatalogAndSchema();
				}
				this.ConfigureCustomFunctions();
				this.LoadProfile();
				// Caching is enabled only after every other step has succeeded. A throw anywhere
				// earlier leaves it false.
				this.CachingEnabled = true;
			}
		}
		/// <summary>
		/// Copies connection details into the default ConnectionState2 fields when the builder is
		/// enabled and the state exists. Field 5 receives the schema name only if the schema
		/// property has a default in the "ado" provider table. Field 4 receives the auth scheme if
		/// set, field 2 the profile name, and field 6 a client-id prefix.
		/// </summary>
		private void LogAuthSettings()
		{
			bool report = !this.CreateBuilder().IsDisabled();
			if (!report)
			{
				return;
			}
			ConnectionState2 state = SqlNormalization.ConnectionSettings2.GetDefaultSettings();
			bool check = (state != null);
			if (check)
			{
				check = this.GetDbOptionFlag(EvdeFen.Sql.DbOptions.AllowMultipleSchemas);
				if (check)
				{
					string schemaProperty = this.GetDbOptionText(EvdeFen.Sql.DbOptions.SchemaProperty);
					check = !StringHelper.IsNullOrEmpty(schemaProperty);
					if (!check)
					{
						schemaProperty = "Schema";
					}
					ProviderInfo provider = SqlNormalization.ConnectionSettings2.FindProvider("ado");
					bool hasDefault = false;
					// The provider rows are scanned until the first row whose field 0 matches the
					// schema property name. Field 4 of that row decides hasDefault.
					while (provider != null && provider.MoveNext())
					{
						check = StringHelper.IsKeyMatch(schemaProperty, provider.GetField(0));
						if (check)
						{
							hasDefault = !StringHelper.IsNullOrEmpty(provider.GetField(4));
							break;
						}
					}
					if (hasDefault)
					{
						state.SetField(5, this.GetSchemaName());
					}
				}
				check = StringHelper.IsNullOrEmpty(this.GetConnectionProperty("authscheme"));
				if (!check)
				{
					state.SetField(4, this.GetConnectionProperty("authscheme"));
				}
				check = (this.PoolCountersInstance != null);
				if (check)
				{
					state.SetField(2, "PROFILE=" + this.PoolCountersInstance.GetProfileName());
				}
				string clientId = this.GetConnectionProperty("_embedded_clientid");
				check = !StringHelper.IsNullOrEmpty(clientId);
				if (!check)
				{
					return;
				}
				// Keeps at most the first 10 characters. A 25-character id yields its first 10,
				// and a 6-character id is kept whole.
				string prefix = StringSlicer.Slice(clientId, 0, System.Math.Min(clientId.Length, 10));
				state.SetField(6, prefix);
			}
		}
		public void SetConnectionProperties(PropertyBag properties)
		{
			this.CacheSettingsInstance = properties;
		}
		/// <summary>
		/// Stores a property under a normalized, whitespace-free key. Names matching the configured
		/// catalog or schema property are also stored under "catalog" or "schema". The user and
		/// password aliases are stored under both the canonical and the given name, but an empty
		/// string is ignored for them. A null value stores nothing.
		/// </summary>
		public void SetProperty(string name, object value)
		{
			string key = StringHelper.NormalizeName(name);
			key = this.WhitespaceRegex.Replace(key, string.Empty);
			bool check = (value != null);
			if (check)
			{
				string catalogProperty = this.GetDbOptionText(EvdeFen.Sql.DbOptions.CatalogProperty);
				string schemaProperty = this.GetDbOptionText(EvdeFen.Sql.DbOptions.SchemaProperty);
				// An empty CatalogProperty option disables the alias. If the option were
				// "database", setting "Database" would write "catalog" and then also the
				// normalized key in the final branch.
				check = (StringHelper.IsNullOrEmpty(catalogProperty) || !StringHelper.IsKeyMatch(key, catalogProperty));
				if (!check)
				{
					this.connectionProperties.Put("catalog", value);
				}
				else
				{
					check = (StringHelper.IsNullOrEmpty(schemaProperty) || !StringHelper.IsKeyMatch(key, schemaProperty));
					if (!check)
					{
						this.connectionProperties.Put("schema", value);
					}
				}
				// These comparisons use the raw name, not the normalized key, so "UID" with
				// different case falls through to the generic branch.
				check = (!name.Equals("uid") && !name.Equals("user"));
				if (!check)
				{
					check = !"".Equals(value);
					if (check)
					{
						this.connectionProperties.Put("user", value);
						this.connectionProperties.Put(name, value);
					}
				}
				else
				{
					check = (!name.Equals("pwd") && !name.Equals("password"));
					if (!check)
					{
						check = !"".Equals(value);
						if (check)
						{
							this.connectionProperties.Put("password", value);
							this.connectionProperties.Put(name, value);
						}
					}
					else
					{
						this.connectionProperties.Put(key, value);
					}
				}
			}
			// Every non-underscore key triggers a reset of the change notifier, even when the
			// value was null and nothing was stored.
			check = !key.StartsWith("_");
			if (check)
			{
				this.ChangeNotifier.Reset();
			}
		}
		/// <summary>
		/// A name is reserved if it matches any of the secret keys. Otherwise the answer comes from
		/// the pool counters, or is false when they are absent.
		/// </summary>
		public virtual bool IsReservedOption(string name)
		{
			string[] keys = SqlNormalization.ConnectionSettings2.SecretKeys();
			for (int index = 0; index < keys.Length; index++)
			{
				bool match = StringHelper.IsKeyMatch(name, keys[index]);
				if (match)
				{
					return true;
				}
			}
			bool present = this.PoolCountersInstance != null;
			bool result;
			if (present)
			{
				result = this.PoolCountersInstance.IsReserved(name);
			}
			else
			{
				result = false;
			}
			return result;
		}
		public virtual bool IsExternalToken(string name, string value)
		{
			bool result;
			bool check = !StringHelper.IsNullOrEmpty(value);
			if (!check)
			{
				result = false;
			}
			else
			{
				result = false;
				check = (!StringHelper.IsKeyMatch("OAuthSettingsLocation", name) && !StringHelper.IsKeyMatch("CredentialsLocation", name));
				if (!check)
				{
					check = !StringHelper.StartsWithPrefix(value, "externalToken://", true);
					if (!check)
					{
						result = true;
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Linear match against the password key list. IsSensitiveProperty below does the same with
		/// the OAuth token keys.
		/// </summary>
		public virtual bool IsEncryptedProperty(string name)
		{
			string[] keys = SqlNormalization.ConnectionSettings2.PasswordKeys();
			bool result = false;
			for (int index = 0; index < keys.Length; index++)
			{
				bool match = StringHelper.IsKeyMatch(name, keys[index]);
				if (match)
				{
					result = true;
					break;
				}
			}
			return result;
		}
		public virtual bool IsSensitiveProperty(string name)
		{
			string[] keys = SqlNormalization.ConnectionSettings2.OAuthTokenKeys();
			bool result = false;
			for (int index = 0; index < keys.Length; index++)
			{
				bool match = StringHelper.IsKeyMatch(name, keys[index]);
				if (match)
				{
					result = true;
					break;
				}
			}
			return result;
		}
		/// <summary>
		/// The HideProperties name itself is always hidden. For other names the comma-separated
		/// list is split once and cached in SupportedTokenStores, and an empty property caches an
		/// empty array. Later changes to HideProperties are not seen until ReleaseResources clears
		/// the cache.
		/// </summary>
		public virtual bool IsHiddenProperty(string name)
		{
			bool check = !StringHelper.IsKeyMatch("HideProperties", name);
			bool result;
			if (!check)
			{
				result = true;
			}
			else
			{
				check = (this.SupportedTokenStores == null);
				if (check)
				{
					string hidden = this.GetConnectionProperty("HideProperties");
					check = !StringHelper.IsNullOrEmpty(hidden);
					if (check)
					{
						this.SupportedTokenStores = StringHelper.SplitList(hidden, ",");
					}
					else
					{
						this.SupportedTokenStores = new string[0];
					}
				}
				// Membership is decided by StringHelper.IndexOf on the cached list.
				result = (StringHelper.IndexOf(this.SupportedTokenStores, name) > -1);
			}
			return result;
		}
		public virtual bool IsLegacyProperty(string name)
		{
			string[] keys = SqlNormalization.ConnectionSettings2.ExcludedKeys();
			bool result = false;
			for (int index = 0; index < keys.Length; index++)
			{
				bool match = StringHelper.IsKeyMatch(name, keys[index]);
				if (match)
				{
					result = true;
					break;
				}
			}
			return result;
		}
		/// <summary>
		/// A fixed set of names always counts. Otherwise the CacheKeyProperties option list is
		/// searched, and a null list yields false.
		/// </summary>
		public virtual bool IsCacheKeyProperty(string name)
		{
			bool check = (StringHelper.IsKeyMatch("Logfile", name) || StringHelper.IsKeyMatch("LogPrefix", name) || StringHelper.IsKeyMatch("Verbosity", name) || StringHelper.IsKeyMatch("schemacacheduration", name) || StringHelper.IsKeyMatch("HideProperties", name) || StringHelper.IsKeyMatch("CustomizedLog", name) || StringHelper.IsKeyMatch("Other", name));
			bool result;
			if (check)
			{
				result = true;
			}
			else
			{
				result = false;
				string[] keys = this.GetDbOptionStrings(EvdeFen.Sql.DbOptions.CacheKeyProperties);
				for (int index = 0; keys != null && index < keys.Length; index++)
				{
					check = StringHelper.IsKeyMatch(name, keys[index]);
					if (check)
					{
						result = true;
						break;
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Only the names rtk and oemkey qualify, matched with IsKeyMatch.
		/// </summary>
		public virtual bool IsLicenseProperty(string name)
		{
			bool check = (StringHelper.IsKeyMatch("rtk", name) || StringHelper.IsKeyMatch("oemkey", name));
			bool result;
			if (check)
			{
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}
		/// <summary>
		/// Returns true only for a non-empty name whose first character is an underscore. Null,
		/// empty, or any other first character gives false.
		/// </summary>
		public bool IsPublicProperty(string name)
		{
			bool check = (name == null || name.Length < 1 || !(name[0] == '_'));
			bool result;
			if (!check)
			{
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}
		/// <summary>
		/// True only when OEMKey is non-empty and the app property matches one of four fixed
		/// application names.
		/// </summary>
		public bool HasOemKey()
		{
			string oemKey = this.GetConnectionProperty("OEMKey");
			bool result = false;
			bool check = StringHelper.IsNullOrEmpty(oemKey);
			if (!check)
			{
				string app = this.GetConnectionProperty("EvdeFenApp");
				check = (StringHelper.IsKeyMatch("CloudHub", app) || StringHelper.IsKeyMatch("DataSync", app) || StringHelper.IsKeyMatch("ArcESB", app) || StringHelper.IsKeyMatch("APIServer", app));
				if (check)
				{
					result = true;
				}
			}
			return result;
		}
		/// <summary>
		/// Returns 0 when the type matches one of the extension's table types and 1 otherwise. The
		/// extension and its list must be non-null.
		/// </summary>
		public int FindTableType(string type)
		{
			EvdeFen.Sql.ITableTypeExtension extension = this.GetTableTypeExtension();
			string[] types = extension.GetTableTypes();
			int result = 1;
			for (int index = 0; index < types.Length; index++)
			{
				bool match = StringHelper.IsKeyMatch(types[index], type);
				if (match)
				{
					result = 0;
					break;
				}
			}
			return result;
		}
		public AtomicCounter GetAuthSettings()
		{
			return this.StatementCacheInstance;
		}
		/// <summary>
		/// Logs each visible connection property with secrets masked. Nothing is logged when either
		/// the property bag or the logger is missing. Hidden properties are skipped entirely, and
		/// each logged pair is also checked for deprecation.
		/// </summary>
		private void LogConnectionProperties()
		{
			bool check = (this.CacheSettingsInstance == null || this.logger == null);
			if (!check)
			{
				IValueHolder keys = this.CacheSettingsInstance.KeyIterator();
				while (keys.HasNext())
				{
					string key = (string)keys.Next();
					check = this.IsHiddenProperty(key);
					if (check)
					{
						continue;
					}
					object value = this.CacheSettingsInstance.Get(key);
					string text = (value == null ? "" : StringHelper.ToText(value));
					// Only the "other" and "ssoproperties" values go through
					// BuildLogConnectionString before masking.
					check = (key == null || (!StringSlicer.EqualsIgnoreCase(key, "other") && !StringSlicer.EqualsIgnoreCase(key, "ssoproperties")));
					if (!check)
					{
						text = this.BuildLogConnectionString(text);
					}
					this.LoadProfile();
					// Profile settings are masked by the pool counters with "*****". Every other
					// key is masked by MaskValue against the full secret-key list.
					check = (StringHelper.IsKeyMatch(key, "profilesettings") && this.PoolCountersInstance != null);
					if (check)
					{
						text = this.PoolCountersInstance.MaskProfile(text, "*****");
					}
					else
					{
						text = StringHelper.MaskValue(key, text, SqlNormalization.ConnectionSettings2.AllSecretKeys());
					}
					this.LogMessage(2, LogModule.InfoConnect, "Connection Property: {0} = {1}", new object[]
					{
						key,
						text
					});
					this.CheckDeprecatedProperty(key, text);
				}
			}
		}
		/// <summary>
		/// Fills a missing catalog with the first catalog returned, but only when the option says
		/// multiple catalogs are not supported. The schema is handled the same way, using the
		/// resolved catalog name. The final catalog and schema are then snapshotted into the
		/// override fields.
		/// </summary>
		private void SetDefaultCatalogAndSchema()
		{
			bool check = (this.GetConnectionProperty("catalog") == null);
			if (check)
			{
				check = (this.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false));
				if (!check)
				{
					EvdeFen.Sql.CatalogInfo[] catalogs = this.GetCatalogs();
					check = (catalogs == null || catalogs.Length <= 0);
					if (!check)
					{
						this.SetProperty("catalog", catalogs[0].GetCatalogName());
					}
				}
			}
			check = (this.GetConnectionProperty("schema") == null);
			if (check)
			{
				check = (this.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false));
				if (!check)
				{
					EvdeFen.Sql.SchemaInfo[] schemas = this.GetSchemas(this.GetCatalogName());
					check = (schemas == null || schemas.Length <= 0);
					if (!check)
					{
						this.SetProperty("schema", schemas[0].GetSchemaName());
					}
				}
			}
			this.CatalogOverride = this.GetCatalogName3(true);
			this.SchemaOverride = this.GetSchemaName3(true);
		}
		/// <summary>
		/// Builds the per-connection logger. Any exception is swallowed, so the logger may be left
		/// null, and later logging steps check for that.
		/// </summary>
		private void InitializeLogger()
		{
			int verbosity = this.ResolveVerbosity(true);
			try
			{
				// A logger other than the shared default instance is dropped before a new one is
				// built.
				bool check = (this.logger != DefaultLogger.GetInstance());
				if (check)
				{
					this.logger = null;
				}
				string logFile = this.GetCustomSchema();
				string modules = this.GetOwnerName();
				string prefix = this.GetConnectionProperty("LogPrefix");
				object customLog = this.GetPropertyValue("CustomizedLog");
				check = (!StringHelper.IsNullOrEmpty(logFile) || this.MetadataCacheInstance == null);
				if (!check)
				{
					logFile = "SINKEVENT://" + this.GetEnvironmentName();
				}
				check = (customLog == null || customLog is string);
				if (!check)
				{
					check = StringHelper.StartsWithPrefix(logFile, "CUSTOM://", true);
					if (!check)
					{
						logFile = "CUSTOM://";
					}
					customLog = new CustomLogSink(customLog);
				}
				else
				{
					customLog = null;
				}
				check = StringHelper.IsNullOrEmpty(logFile);
				if (!check)
				{
					check = (this.MetadataCacheInstance != null);
					if (check)
					{
						this.SetProperty("logfile", logFile);
						// Verbosity is re-stored as text, defaulting to 3 when the property does
						// not parse.
						int level = StringHelper.ParseInt(this.GetConnectionProperty("Verbosity"), 3);
						this.SetProperty("verbosity", StringHelper.FormatInt(level));
					}
					// The logger is tagged with the connection id, or "NO_ID" when there is none.
					ConnectionBoundCollection connectionLogger = new ConnectionBoundCollection(LogFactory.Create(prefix, logFile, verbosity, this.GetMaxLogFileSize(), this.GetMaxLogFileCount()), (this.GetConnectionId() != null ? this.GetConnectionId() : "NO_ID"));
					connectionLogger.SetUser("PowerBIXMLA");
					connectionLogger.WriteRecord(this.MetadataCacheInstance);
					connectionLogger.WriteEntry((CustomLogSink)customLog);
					connectionLogger.SetModules(modules);
					connectionLogger.SetHost((StringHelper.IsNullOrEmpty(prefix) ? null : prefix));
					this.logger = connectionLogger;
				}
				// The resolved log file is written back only when it differs from the stored
				// Logfile property.
				check = (logFile == null || logFile.Equals(this.GetConnectionProperty("Logfile")));
				if (!check)
				{
					this.SetProperty("Logfile", logFile);
				}
			}
			catch (System.Exception)
			{
			}
		}
		/// <summary>
		/// Registers a file utility under "fileutil" in the result cache. Its key comes from
		/// OAuthEncryptKey, and encryption is on only when EncryptTempFiles is true.
		/// </summary>
		private void InitializeFileUtil()
		{
			bool encrypt = this.GetBoolProperty("EncryptTempFiles", false);
			string key = this.GetConnectionProperty("OAuthEncryptKey");
			this.GetResultCache().Register("fileutil", new FileUtilityProvider(key, encrypt));
		}
		/// <summary>
		/// Falls back to the process's current directory when no location is set.
		/// </summary>
		private string GetWorkingDirectory()
		{
			string location = this.GetLocationPath();
			string result;
			bool check = StringHelper.IsNullOrEmpty(location);
			if (!check)
			{
				result = location;
			}
			else
			{
				result = System.IO.Directory.GetCurrentDirectory();
			}
			return result;
		}
		/// <summary>
		/// An unset ClientCulture is parsed as "Current". GetCulture below instead falls back to
		/// the CultureName option.
		/// </summary>
		private System.Globalization.CultureInfo GetClientCulture()
		{
			string culture = this.GetConnectionProperty("ClientCulture");
			bool check = !StringHelper.IsNullOrEmpty(culture);
			if (!check)
			{
				culture = "Current";
			}
			return ValueConverter2.ParseClientCulture(culture);
		}
		private System.Globalization.CultureInfo GetCulture()
		{
			string culture = this.GetConnectionProperty("culture");
			bool check = !StringHelper.IsNullOrEmpty(culture);
			if (!check)
			{
				culture = this.GetDbOptionText(EvdeFen.Sql.DbOptions.CultureName);
			}
			return ValueConverter2.ParseCulture(culture);
		}
		private string GetMaxLogFileSize()
		{
			return this.GetConnectionProperty("maxlogfilesize");
		}
		/// <summary>
		/// -1 is returned when maxlogfilecount is unset.
		/// </summary>
		private int GetMaxLogFileCount()
		{
			return this.GetIntProperty("maxlogfilecount", -1);
		}
		/// <summary>
		/// Applies name=value pairs from the runtimesettings file through SetProperty. An unset
		/// path is a no-op, and a missing file raises a driver error with source 12.
		/// </summary>
		private void LoadRuntimeSettings()
		{
			string path = (string)this.connectionProperties.Get("runtimesettings");
			bool check = (path == null || path.Length <= 0);
			if (check)
			{
				return;
			}
			LogFile file = new LogFile(path);
			check = StringHelper.PathExists(path);
			if (!check)
			{
				int source = 12;
				string message = "Loading runtime settings failed. The file specified does not exist. File: {0}.";
				object[] args = new object[1];
				args[0] = path;
				throw DriverExceptionFactory.CreateDriverException((EvdeFen.Sql.ErrorSource)source, message, args);
			}
			string content = TextProcessor.ReadFile(ConnectionHelpers.GetFileUtilFromConnection(this), path, 2);
			// Leading and trailing whitespace is trimmed by hand before parsing.
			int start = 0;
			while (start < content.Length && char.IsWhiteSpace(content[start]))
			{
				start++;
			}
			int end = content.Length - 1;
			while (end > start && char.IsWhiteSpace(content[end]))
			{
				end--;
			}
			// Each line becomes a separate pair. The content "a=1\r\nb=2" becomes "a=1;b=2" and
			// yields two SetProperty calls.
			content = StringSlicer.Slice(content, start, end + 1).Replace("\r\n", "\n").Replace("\n", ";");
			using (ItemEnumerator<ConnectionStringEntry> entries = ConnectionHelpers.ParseNameValuePairs(content).GetItemEnumerator())
			{
				while (entries.MoveNext())
				{
					ConnectionStringEntry entry = entries.Current;
					this.SetProperty(entry.Name, entry.GetValue());
				}
			}
		}
		/// <summary>
		/// Runs only when the HasDynamicProperty option is true. For each connect property it adds
		/// the default value (or an empty string) under its lower-cased, whitespace-free name, but
		/// only if that key is not already present.
		/// </summary>
		private void LoadDynamicProperties()
		{
			bool check = (this.GetDbOptionBool(EvdeFen.Sql.DbOptions.HasDynamicProperty, false));
			if (!check)
			{
				return;
			}
			ItemCollection<IPropertyBag> properties = this.GetConnectProperties();
			using (ItemEnumerator<IPropertyBag> items = properties.GetItemEnumerator())
			{
				while (items.MoveNext())
				{
					IPropertyBag property = items.Current;
					string name = property.GetAttribute("info:name");
					check = (name == null);
					if (!check)
					{
						// The name "Auth Scheme" is stored as "authscheme".
						name = StringHelper.RegexReplace(name.ToLower(), "\\s+", "");
						check = this.connectionProperties.ContainsKey(name);
						if (!check)
						{
							string defaultValue = property.GetAttribute("info:default");
							this.connectionProperties.Put(name, (defaultValue == null ? "" : defaultValue));
						}
					}
				}
			}
			this.ChangeNotifier.Reset();
		}
		/// <summary>
		/// Loads connect-property records from sys_connect.rsd and drops those whose type is
		/// SUMMARY. A CodedException while loading yields an empty collection rather than an error.
		/// </summary>
		internal ItemCollection<IPropertyBag> GetConnectProperties()
		{
			ItemCollection<IPropertyBag> records;
			try
			{
				records = new ScriptedDataAccess(this, null).LoadMetadataRecords("sys_connect.rsd", true);
			}
			catch (CodedException)
			{
				records = null;
			}
			ItemCollection<IPropertyBag> result = new ItemCollection<IPropertyBag>();
			bool check = (records == null);
			if (!check)
			{
				using (ItemEnumerator<IPropertyBag> items = records.GetItemEnumerator())
				{
					while (items.MoveNext())
					{
						IPropertyBag record = items.Current;
						string type = record.GetAttribute("info:type");
						bool isSummary = StringHelper.IsKeyMatch("SUMMARY", type);
						if (!isSummary)
						{
							result.Add(record);
						}
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Creates the data access on demand and connects, logging the elapsed milliseconds on
		/// success. On failure it logs the error and rethrows CodedException unchanged, and wraps
		/// any other exception with the CORE error source.
		/// </summary>
		private void Connect()
		{
			long start = Clock.CurrentMillis();
			try
			{
				bool missing = (this.dataAccess == null);
				if (missing)
				{
					this.dataAccess = this.CreateDataAccess();
				}
				this.dataAccess.Connect();
			}
			catch (System.Exception ex)
			{
				this.LogMessage(1, LogModule.InfoConnect, "Executed connect: Error: {0}", new object[]
				{
					StringHelper.GetMessage(ex)
				});
				this.logger.Log(2, LogModule.InfoGeneral, ex);
				bool coded = (ex is CodedException);
				if (coded)
				{
					throw;
				}
				throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.CORE);
			}
			long end = Clock.CurrentMillis();
			this.LogMessage(4, LogModule.InfoConnect, "Success: ({0} ms)", new object[]
			{
				end - start
			});
		}
		/// <summary>
		/// Disconnect failures are logged and swallowed, so teardown does not throw here.
		/// </summary>
		private void Disconnect()
		{
			long start = Clock.CurrentMillis();
			EvdeFen.Sql.IDataAccess access;
			try
			{
				access = this.GetDataAccess2();
				access.Disconnect();
			}
			catch (System.Exception ex)
			{
				this.LogMessage(1, LogModule.InfoConnect, "Executed sys_disconnect: Error: {0}", new object[]
				{
					StringHelper.GetMessage(ex)
				});
				this.logger.Log(2, LogModule.InfoGeneral, ex);
				return;
			}
			long end = Clock.CurrentMillis();
			this.LogMessage(4, LogModule.InfoConnect, "Executed sys_disconnect: Success: ({0} ms)", new object[]
			{
				end - start
			});
		}
		private void ConfigureCustomFunctions()
		{
			this.ResultSetFactoryInstance.SetUseCustomFunctions(this.GetBoolProperty("allowcustomfunctions", false));
		}
		/// <summary>
		/// Creation failures are only logged, which leaves dataAccess null. Connect later retries
		/// creation.
		/// </summary>
		private void EnsureDataAccess()
		{
			bool missing = (this.dataAccess == null);
			if (missing)
			{
				try
				{
					this.dataAccess = this.CreateDataAccess();
				}
				catch (System.Exception ex)
				{
					this.LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
				}
			}
		}
		/// <summary>
		/// Uses the static TokenStoreFactory when one is set, with TokenStoreContext or a resolved
		/// external token as its context. Otherwise it builds an internal token store. IsLoaded is
		/// true only when an external refresher factory exists and OAuthRefreshContext is set.
		/// Mismatched configuration is logged as a warning.
		/// </summary>
		private void InitializeTokenStore()
		{
			string context;
			bool check = (DataConnection.TokenStoreFactory != null);
			if (check)
			{
				context = this.GetStringProperty("TokenStoreContext");
				check = StringHelper.IsNullOrEmpty(context);
				if (check)
				{
					context = this.ResolveExternalToken();
				}
				this.ProviderOptions = DataConnection.TokenStoreFactory.Create(context);
			}
			else
			{
				this.ProviderOptions = this.BuildTokenStore();
			}
			check = (DataConnection.DefaultFactory != null);
			if (check)
			{
				context = this.GetStringProperty("OAuthRefreshContext");
				check = StringHelper.IsNullOrEmpty(context);
				if (check)
				{
					this.IsLoaded = false;
					this.LogMessage(1, LogModule.InfoConnect, "Warning: OAuthRefreshContext was not set, ignoring external refresher.", new object[0]);
				}
				else
				{
					this.IsLoaded = true;
				}
			}
			else
			{
				this.IsLoaded = false;
				context = this.GetStringProperty("OAuthRefreshContext");
				check = StringHelper.IsNullOrEmpty(context);
				if (!check)
				{
					this.LogMessage(1, LogModule.InfoConnect, "Warning: OAuthRefreshContext was set but no external refresher is bound. Using internal refresher.", new object[0]);
				}
			}
		}
		/// <summary>
		/// Turns file-based certificates into inline values. The JWT and client certificates are
		/// converted only when their type maps to a blob type, and are stored hex-encoded with the
		/// type rewritten. The server certificate is always converted to Base64 when it is a file.
		/// </summary>
		private void LoadCertificates()
		{
			string jwtCert = this.GetConnectionProperty("oauthjwtcert");
			bool isFile = this.GetCertificateHandler().IsFile(jwtCert);
			bool check;
			if (isFile)
			{
				string certType = this.GetConnectionProperty("OAuthJWTCertType");
				string blobType = DataConnection.GetCertificateType(certType);
				check = StringHelper.IsNullOrEmpty(blobType);
				if (!check)
				{
					this.SetConnectionProperty("OAuthJWTCertType", blobType);
					byte[] data = this.GetCertificateHandler().ReadBytes(jwtCert);
					this.SetConnectionProperty("oauthjwtcert", StringHelper.ToHexString(data));
				}
			}
			string clientCert = this.GetConnectionProperty("SSLClientCert");
			isFile = this.GetCertificateHandler().IsFile(clientCert);
			if (isFile)
			{
				string clientCertType = this.GetConnectionProperty("SSLClientCertType");
				string clientBlobType = DataConnection.GetCertificateType(clientCertType);
				check = StringHelper.IsNullOrEmpty(clientBlobType);
				if (!check)
				{
					this.SetConnectionProperty("SSLClientCertType", clientBlobType);
					byte[] clientData = this.GetCertificateHandler().ReadBytes(clientCert);
					this.SetConnectionProperty("SSLClientCert", StringHelper.ToHexString(clientData));
				}
			}
			string serverCert = this.GetConnectionProperty("SSLServerCert");
			isFile = this.GetCertificateHandler().IsFile(serverCert);
			if (isFile)
			{
				byte[] serverData = this.GetCertificateHandler().ReadBytes(serverCert);
				this.SetConnectionProperty("SSLServerCert", StringHelper.ToBase64(serverData));
			}
		}
		/// <summary>
		/// Creates the certificate handler lazily, stores it in PoolInstance, and reuses it
		/// afterwards.
		/// </summary>
		private DataConnection.CertificateHandler GetCertificateHandler()
		{
			bool missing = (this.PoolInstance == null);
			if (missing)
			{
				this.PoolInstance = new DataConnection.CertificateHandler(this);
			}
			return this.PoolInstance;
		}
		/// <summary>
		/// Maps each file or blob certificate type name, case-insensitively, to its blob form, so
		/// "pfxfile" and "PFXBLOB" both give "PFXBLOB". Unrecognized or null types give null, which
		/// makes LoadCertificates leave that certificate unchanged.
		/// </summary>
		private static string GetCertificateType(string type)
		{
			bool check = (!StringSlicer.EqualsIgnoreCase(type, "PFXFILE") && !StringSlicer.EqualsIgnoreCase(type, "PFXBLOB"));
			string result;
			if (!check)
			{
				result = "PFXBLOB";
			}
			else
			{
				check = (!StringSlicer.EqualsIgnoreCase(type, "JKSFILE") && !StringSlicer.EqualsIgnoreCase(type, "JKSBLOB"));
				if (!check)
				{
					result = "JKSBLOB";
				}
				else
				{
					check = (!StringSlicer.EqualsIgnoreCase(type, "PEMKEY_FILE") && !StringSlicer.EqualsIgnoreCase(type, "PEMKEY_BLOB"));
					if (!check)
					{
						result = "PEMKEY_BLOB";
					}
					else
					{
						check = (!StringSlicer.EqualsIgnoreCase(type, "PUBLIC_KEY_FILE") && !StringSlicer.EqualsIgnoreCase(type, "PUBLIC_KEY_BLOB"));
						if (!check)
						{
							result = "PUBLIC_KEY_BLOB";
						}
						else
						{
							check = (!StringSlicer.EqualsIgnoreCase(type, "SSHPUBLIC_KEY_FILE") && !StringSlicer.EqualsIgnoreCase(type, "SSHPUBLIC_KEY_BLOB"));
							if (!check)
							{
								result = "SSHPUBLIC_KEY_BLOB";
							}
							else
							{
								check = (!StringSlicer.EqualsIgnoreCase(type, "P7BFILE") && !StringSlicer.EqualsIgnoreCase(type, "P7BBLOB"));
								if (!check)
								{
									result = "P7BBLOB";
								}
								else
								{
									check = (!StringSlicer.EqualsIgnoreCase(type, "PPKFILE") && !StringSlicer.EqualsIgnoreCase(type, "PPKBLOB"));
									if (!check)
									{
										result = "PPKBLOB";
									}
									else
									{
										check = (!StringSlicer.EqualsIgnoreCase(type, "XMLFILE") && !StringSlicer.EqualsIgnoreCase(type, "XMLBLOB"));
										if (!check)
										{
											result = "XMLBLOB";
										}
										else
										{
											check = (!StringSlicer.EqualsIgnoreCase(type, "BCFKSFILE") && !StringSlicer.EqualsIgnoreCase(type, "BCFKSBLOB"));
											if (!check)
											{
												result = "BCFKSBLOB";
											}
											else
											{
												result = null;
											}
										}
									}
								}
							}
						}
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Picks the SQL dialect in three steps. First it instantiates the type from the settings,
		/// logging any failure. Next it uses the Dialect option, either as a Dialect object or the
		/// string "MySQL". Finally it falls back to the parser's default processor, so the result
		/// is never null from this method.
		/// </summary>
		private EvdeFen.Sql.Dialect CreateDialect()
		{
			EvdeFen.Sql.Dialect result = null;
			bool check;
			try
			{
				System.Type dialectType = this.GetSettings().GetDialectType();
				check = (dialectType != null);
				if (check)
				{
					result = (EvdeFen.Sql.Dialect)System.Activator.CreateInstance(dialectType);
				}
			}
			catch (System.Exception ex)
			{
				this.LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
			}
			check = (result == null);
			if (check)
			{
				object option = this.GetDbOptionValue(EvdeFen.Sql.DbOptions.Dialect);
				check = (option is EvdeFen.Sql.Dialect);
				if (check)
				{
					result = (EvdeFen.Sql.Dialect)option;
				}
				else
				{
					check = (option is string);
					if (check)
					{
						check = StringHelper.IsKeyMatch("MySQL", (string)option);
						if (check)
						{
							result = new EvdeFen.Sql.MySQLDialect();
						}
					}
				}
			}
			check = (result == null);
			if (check)
			{
				result = EvdeFen.Sql.SqlParser.GetDialectProcessor();
			}
			return result;
		}
		/// <summary>
		/// Instantiates the provider-options extension type from the option when it is set,
		/// attaches this connection, then initializes it. The resulting extension, possibly null,
		/// is stored on the extension set.
		/// </summary>
		private void InitializeProviderOptions()
		{
			try
			{
				System.Type extensionType = (System.Type)this.GetDbOptionValue(EvdeFen.Sql.DbOptions.ProviderOptionsExtensionClass);
				EvdeFen.Sql.IProviderOptionsExtension extension = (extensionType == null) ? null : (EvdeFen.Sql.IProviderOptionsExtension)System.Activator.CreateInstance(extensionType);
				bool check = (extension != null);
				if (check)
				{
					this.AttachConnection(extension);
					extension.Initialize();
				}
				// Because this runs inside the try, an exception from creation or Initialize skips
				// the assignment, and the error is only logged.
				this.extensions.OptionsExtension = extension;
			}
			catch (System.Exception ex)
			{
				this.LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
			}
		}
	}
}
