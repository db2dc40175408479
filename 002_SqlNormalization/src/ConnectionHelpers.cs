using System;
using System.Collections.Generic;
using EvdeFen.Sql;
using System.Text;
namespace SqlNormalization
{
	/// <summary>
	/// Contains utility methods used in the Sql Package
	/// </summary>
	internal partial class ConnectionHelpers
	{
		/// <summary>
		/// Mapping of schema data type names to .NET types.
		/// </summary>
		private static System.Collections.Generic.Dictionary<string, Type> typeMap = new System.Collections.Generic.Dictionary<string, Type>();
		private static string[] tokenPropertyNames = new string[] { "oauthaccesstoken" };
		private static string[] dynamicDefaultProperties = new string[] { "oauthclientid", "oauthclientsecret", "oauthjwtcert" };
		static ConnectionHelpers()
		{
			// scheme types
			ConnectionHelpers.typeMap["string"] = typeof(string);
			ConnectionHelpers.typeMap["int"] = typeof(int);
			ConnectionHelpers.typeMap["int16"] = typeof(int);
			ConnectionHelpers.typeMap["xs:int"] = typeof(int);
			ConnectionHelpers.typeMap["integer"] = typeof(int);
			ConnectionHelpers.typeMap["xs:integer"] = typeof(int);
			ConnectionHelpers.typeMap["int32"] = typeof(int);
			ConnectionHelpers.typeMap["long"] = typeof(long);
			ConnectionHelpers.typeMap["xs:long"] = typeof(long);
			ConnectionHelpers.typeMap["int64"] = typeof(long);
			ConnectionHelpers.typeMap["bool"] = typeof(bool);
			ConnectionHelpers.typeMap["xs:bool"] = typeof(bool);
			ConnectionHelpers.typeMap["boolean"] = typeof(bool);
			ConnectionHelpers.typeMap["xs:boolean"] = typeof(bool);
			ConnectionHelpers.typeMap["datetime"] = typeof(System.DateTime);
			ConnectionHelpers.typeMap["xs:datetime"] = typeof(System.DateTime);
			ConnectionHelpers.typeMap["date"] = typeof(System.DateTime);
			ConnectionHelpers.typeMap["xs:date"] = typeof(System.DateTime);
			ConnectionHelpers.typeMap["decimal"] = typeof(System.Decimal);
			ConnectionHelpers.typeMap["xs:decimal"] = typeof(System.Decimal);
			ConnectionHelpers.typeMap["numeric"] = typeof(System.Decimal);
			ConnectionHelpers.typeMap["xs:numeric"] = typeof(System.Decimal);
			ConnectionHelpers.typeMap["time"] = typeof(System.TimeSpan);
			ConnectionHelpers.typeMap["xs:time"] = typeof(System.TimeSpan);
			ConnectionHelpers.typeMap["double"] = typeof(double);
			ConnectionHelpers.typeMap["xs:double"] = typeof(double);
			ConnectionHelpers.typeMap["object"] = typeof(object);
			ConnectionHelpers.typeMap["type"] = typeof(Type);

		}

		/// <summary>
		/// Converts native C# Types to Sql DbType
		/// </summary>
		/// <param name="type">The C# type to be converted.</param>
		/// <returns>The equivalent Sql DbType of the C# type provided.</returns>
		public static System.Data.DbType GetDbType(System.Type type)
		{
			// TimeSpan and Guid both report TypeCode.Object. They must be tested before the
			// switch, or they would fall into the Object case and map to DbType.Object.
			if (type == typeof(System.TimeSpan))
				return System.Data.DbType.Time;
			if (type == typeof(System.Guid))
				return System.Data.DbType.Guid;
			switch (Type.GetTypeCode(type))
			{
				case System.TypeCode.SByte:
					return System.Data.DbType.SByte;
				case System.TypeCode.UInt16:
					return System.Data.DbType.UInt16;
				case System.TypeCode.UInt32:
					return System.Data.DbType.UInt32;
				case System.TypeCode.UInt64:
					return System.Data.DbType.UInt64;
				case System.TypeCode.Object:
					return System.Data.DbType.Object;
				case System.TypeCode.DBNull:
					return System.Data.DbType.Object;
				case System.TypeCode.Boolean:
					return System.Data.DbType.Boolean;
				case System.TypeCode.Byte:
					return System.Data.DbType.Byte;
				case System.TypeCode.Int16:
					return System.Data.DbType.Int16;
				case System.TypeCode.Int32:
					return System.Data.DbType.Int32;
				case System.TypeCode.Int64:
					return System.Data.DbType.Int64;
				case System.TypeCode.Single:
					return System.Data.DbType.Single;
				case System.TypeCode.Double:
					return System.Data.DbType.Double;
				case System.TypeCode.Decimal:
					return System.Data.DbType.Decimal;
				case System.TypeCode.DateTime:
					return System.Data.DbType.DateTime;
				case System.TypeCode.String:
					return System.Data.DbType.String;
				// Type codes with no case, such as Char, share the throw with Empty. A null type
				// also reaches this throw, because GetTypeCode(null) returns Empty.
				default:
				case System.TypeCode.Empty:
					throw new SystemException(ExceptionMessageBuilder.Format("Invalid data type"));
			}
		}

		/// <summary>
		/// Converts a given DbType to its corresponding string value based on switch cases.
		/// </summary>
		/// <param name="dbType">The database type to be converted.</param>
		/// <returns>The string representation of the corresponding database type.</returns>
		public static string ToTypeName(System.Data.DbType dbType)
		{
			switch (dbType)
			{
				// SByte widens to "int", and Byte, UInt16 and UInt32 all map to "uint". The
				// mapping is not reversible, so a round trip through these names loses the
				// original width.
				case System.Data.DbType.SByte:
					return "int";
				case System.Data.DbType.UInt16:
					return "uint";
				case System.Data.DbType.UInt32:
					return "uint";
				case System.Data.DbType.UInt64:
					return "ulong";
				case System.Data.DbType.Boolean:
					return "boolean";
				case System.Data.DbType.Byte:
					return "uint";
				case System.Data.DbType.Int16:
					return "int";
				case System.Data.DbType.Int32:
					return "int";
				case System.Data.DbType.Int64:
					return "long";
				case System.Data.DbType.Single:
					return "float";
				case System.Data.DbType.Double:
					return "double";
				case System.Data.DbType.Decimal:
					return "decimal";
				case System.Data.DbType.DateTime:
					return "datetime";
				case System.Data.DbType.Time:
					return "time";
				// Any DbType without a case, including Guid, Date, Binary and Object, is reported
				// as "string".
				default:
					return "string";
			}
		}

		/// <summary>
		/// Given a string representation of a CommandBehavior returns its
		/// integer value.
		/// </summary>
		/// <param name="commandBehavior">The string representation of the command behavior
		/// to be converted to int</param>
		/// <returns>the command behavior's integer value.</returns>
		public static int GetCommandBehaviorValue(System.Data.CommandBehavior commandBehavior)
		{
			return (int)commandBehavior;
		}

		/// <summary>
		/// Parses the given OAuth scope string returning its component pieces.
		/// </summary>
		/// <param name="scope">Scope to parse.</param>
		/// <returns>The list of parsed scope components.</returns>
		public static ItemCollection<ConnectionStringEntry> ParseNameValuePairs(string scope)
		{
			return ParseNameValuePairsFiltered(scope, false);
		}

		/// <summary>
		/// Parses the given OAuth scope string returning its component pieces.
		/// </summary>
		/// <param name="scope">Scope to parse.</param>
		/// <param name="flatten">Set true to flatten out nested sub-scope bundling.</param>
		/// <returns>The list of parsed scope components.</returns>
		public static ItemCollection<ConnectionStringEntry> ParseNameValuePairsFiltered(string scope, bool flatten)
		{
			ItemCollection<ConnectionStringEntry> components = new ItemCollection<ConnectionStringEntry>();
			ConnectionStringParser st = new ConnectionStringParser(scope);
			ConnectionStringEntry component;
			while ((component = st.ReadNextEntry()) != null)
			{
				// Entries with neither name nor value are skipped, so stray separators produce
				// nothing.
				if (component.Name == null && component.Value == null)
					continue;
				// Only one level of nesting is flattened, because the inner parse is called with
				// flatten false, so an "other" entry inside "other" is kept as is.
				if (flatten && StringHelper.EqualsIgnoreCase("other", component.Name) && StringHelper.IsNullOrEmpty(component.Value) == false)
				{
					ItemCollection<ConnectionStringEntry> otherParams = ParseNameValuePairsFiltered(component.Value, false);
					StringHelper.AppendAll<ConnectionStringEntry>(components, otherParams);
				}
				else
					components.Add(component);
			}
			return components;
		}

		/// <summary>
		/// Parses the given OAuth scope string returning its component parts as an
		/// unordered name-value mapping.
		/// </summary>
		/// <param name="scope">Scope to parse.</param>
		/// <returns>The unordered collection of parsed messages.</returns>
		public static PropertyBag ParseSettingsMap(string scope)
		{
			return ParseSettingsMapFiltered(scope, false);
		}

		/// <summary>
		/// Parses the given OAuth scope string returning its component parts as an
		/// unordered name-value mapping.
		/// </summary>
		/// <param name="scope">Scope to parse.</param>
		/// <param name="flatten">Set true to flatten out nested sub-scope bundling.</param>
		/// <returns>The unordered collection of parsed messages.</returns>
		public static PropertyBag ParseSettingsMapFiltered(string scope, bool flatten)
		{
			PropertyBag components = new PropertyBag();
			ConnectionStringParser st = new ConnectionStringParser(scope);
			ConnectionStringEntry component;
			while ((component = st.ReadNextEntry()) != null)
			{
				// Nested "other" values are written with SetValue and can replace keys read
				// earlier, while top-level duplicates keep their first value.
				if (flatten && StringHelper.IsKeyMatch("other", component.Name) && StringHelper.IsNullOrEmpty(component.Value) == false)
				{
					PropertyBag otherParams = ParseSettingsMap(component.Value);
					IValueHolder en = otherParams.GetKeys();
					while (en.MoveNext())
					{
						String param = (string)en.GetCurrent();
						components.SetValue(param, otherParams.GetValue(param));
					}
				}
				else if (component.Name != null && !components.ContainsKey(component.Name))
					components.SetValue(component.Name, component.Value == null ? "" : component.Value);
			}
			return components;
		}

		/// <summary>
		/// Adds generic connection information (authentication, SSL, cookies, logging,
		/// proxy, etc.) to the given query data.
		/// </summary>
		/// <param name="data">The data to add connection information to.</param>
		/// <param name="conn">The connection to use to source the information to add.</param>
		public static void AddConnectionOptions(IPropertyBag data, EvdeFen.Sql.IDataConnection conn)
		{
			// Keep-alive defaults to "true" here and is overwritten below only when
			// UseHTTPKeepAlive is set, so this assignment must stay before that one.
			data.SetValue("usehttpkeepalive", "true");
			data.SetValue("connectionid", conn.GetConnectionProperty("_userconnection"));
			// The pool key and query id are sent only for the ConnectionBase type. Other
			// connections send just the connection id.
			if (conn is ConnectionBase)
			{
				data.SetValue("connectionpoolkey", ((ConnectionBase)conn).GetConnection().BuildConnectionString());
				data.SetValue("userqueryid", ((ConnectionBase)conn).GetQueryId());
			}

			if (conn.GetDbOption(EvdeFen.Sql.DbOptions.HttpInBufferSize) != null)
			{
				data.SetValue("HttpInBufferSize", "" + (int)conn.GetDbOption(EvdeFen.Sql.DbOptions.HttpInBufferSize));
			}

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("UsePlatformSSLValidator")))
				data.SetValue("UsePlatformSSLValidator", conn.GetConnectionProperty("UsePlatformSSLValidator"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("JavaTrustStorePath")))
				data.SetValue("JavaTrustStorePath", conn.GetConnectionProperty("JavaTrustStorePath"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("JavaTrustStoreType")))
				data.SetValue("JavaTrustStoreType", conn.GetConnectionProperty("JavaTrustStoreType"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("JavaTrustStoreProvider")))
				data.SetValue("JavaTrustStoreProvider", conn.GetConnectionProperty("JavaTrustStoreProvider"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("JavaTrustStorePassword")))
				data.SetValue("JavaTrustStorePassword", conn.GetConnectionProperty("JavaTrustStorePassword"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SSLEnabledProtocols")))
				data.SetValue("SSLEnabledProtocols", conn.GetConnectionProperty("SSLEnabledProtocols"));

			// PageSize from the connection is only a fallback. A page size already placed in data
			// by the caller is kept.
			if (StringHelper.IsNullOrEmpty(data.GetValue("PageSize")) && !StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("PageSize")))
				data.SetValue("PageSize", conn.GetConnectionProperty("PageSize"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SSLCert")))
				data.SetValue("SSLCert", conn.GetConnectionProperty("SSLCert"));

			// SSLServerCert is written after SSLCert under the same key, so it wins when both are
			// set.
			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SSLServerCert")))
				data.SetValue("SSLCert", conn.GetConnectionProperty("SSLServerCert"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("Logfile")))
				data.SetValue("Logfile", conn.GetConnectionProperty("Logfile"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("Verbosity")))
				data.SetValue("Verbosity", conn.GetConnectionProperty("Verbosity"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("charset")))
				data.SetValue("charset", conn.GetConnectionProperty("charset"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("FirewallServer")))
				data.SetValue("firewall_server", conn.GetConnectionProperty("FirewallServer"));

			string firewallType = conn.GetConnectionProperty("FirewallType");
			// "NONE" in any case means no firewall and sends nothing. Other types are sent
			// upper-cased.
			if (!(StringHelper.IsNullOrEmpty(firewallType) || StringHelper.IsKeyMatch(firewallType, "NONE")))
				data.SetValue("firewall_type", firewallType.ToUpper());

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("FirewallUser")))
				data.SetValue("firewall_user", conn.GetConnectionProperty("FirewallUser"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("FirewallPassword")))
				data.SetValue("firewall_password", conn.GetConnectionProperty("FirewallPassword"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("FirewallPort")))
				data.SetValue("firewall_port", conn.GetConnectionProperty("FirewallPort"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxyAutoDetect")))
				data.SetValue("proxy_auto", conn.GetConnectionProperty("ProxyAutoDetect").ToUpper());

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxyAuthScheme")))
				data.SetValue("proxy_authscheme", conn.GetConnectionProperty("ProxyAuthScheme").ToUpper());

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxySSLType")))
				data.SetValue("proxy_ssltype", conn.GetConnectionProperty("ProxySSLType"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxyServer")))
				data.SetValue("proxy_server", conn.GetConnectionProperty("ProxyServer"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxyUser")))
				data.SetValue("proxy_user", conn.GetConnectionProperty("ProxyUser"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxyPassword")))
				data.SetValue("proxy_password", conn.GetConnectionProperty("ProxyPassword"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxyPort")))
				data.SetValue("proxy_port", conn.GetConnectionProperty("ProxyPort"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ProxyExceptions")))
				data.SetValue("proxy_exceptions", conn.GetConnectionProperty("ProxyExceptions"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("Timeout")))
				data.SetValue("timeout", conn.GetConnectionProperty("Timeout"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("HTTPTestFile")))
				data.SetValue("__httptestfile", conn.GetConnectionProperty("HTTPTestFile"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("GenerateHTTPTestFile")))
			{
				data.SetValue("__genhttptestfile", conn.GetConnectionProperty("GenerateHTTPTestFile"));
				String streamDir = ConnectionHelpers.GetStreamDirectory(conn);
				if (!StringHelper.IsNullOrEmpty(streamDir))
				{
					data.SetValue("__genhttptestfilestreamdir", streamDir);
				}
			}

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("GenerateHTTPTestFileParams")))
				data.SetValue("__genhttptestfileparams", conn.GetConnectionProperty("GenerateHTTPTestFileParams"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("hidingrequest")))
				data.SetValue("hidingrequest", conn.GetConnectionProperty("hidingrequest"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("hidingresponse")))
				data.SetValue("hidingresponse", conn.GetConnectionProperty("hidingresponse"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("UseHTTPLight")))
				data.SetValue("UsePlatformHTTP", conn.GetConnectionProperty("UseHTTPLight"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("UseManagedSecurityAPI")))
				data.SetValue("usemanagedsecurityapi", conn.GetConnectionProperty("UseManagedSecurityAPI"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("UseInternalSecurityAPI")))
				data.SetValue("useinternalsecurityapi", conn.GetConnectionProperty("UseInternalSecurityAPI"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("UseNTLMv1")))
				data.SetValue("usentlmv1", conn.GetConnectionProperty("UseNTLMv1"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("UseHTTPKeepAlive")))
				data.SetValue("usehttpkeepalive", conn.GetConnectionProperty("UseHTTPKeepAlive"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("RecordToFile")))
				data.SetValue("recordtofile", conn.GetConnectionProperty("RecordToFile"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("kerberosspn")))
				data.SetValue("kerberosspn", conn.GetConnectionProperty("kerberosspn"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("kerberostoken")))
				data.SetValue("kerberostoken", conn.GetConnectionProperty("kerberostoken"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("kerberoskeytabfile")))
				data.SetValue("kerberoskeytabfile", conn.GetConnectionProperty("kerberoskeytabfile"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosTicketCache")))
			{
				data.SetValue("KerberosTicketCache", conn.GetConnectionProperty("KerberosTicketCache"));
			}
			else
			{
				// Without an explicit ticket cache, KRB5CCNAME is used, but only if the path it
				// names exists.
				string krb5ccnameEnvVarVal = GetEnvironmentVariableOrDefault("KRB5CCNAME", null, conn.GetLogger());
				if (!StringHelper.IsNullOrEmpty(krb5ccnameEnvVarVal) && StringHelper.PathExists(krb5ccnameEnvVarVal))
				{
					data.SetValue("KerberosTicketCache", krb5ccnameEnvVarVal);
				}
			}

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosKDC")))
				data.SetValue("KerberosKDC", conn.GetConnectionProperty("KerberosKDC"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosKDCPort")))
				data.SetValue("KerberosKDCPort", conn.GetConnectionProperty("KerberosKDCPort"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosRealm")))
				data.SetValue("KerberosRealm", conn.GetConnectionProperty("KerberosRealm"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosServiceKDC")))
				data.SetValue("KerberosServiceKDC", conn.GetConnectionProperty("KerberosServiceKDC"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosServiceKDCPort")))
				data.SetValue("KerberosServiceKDCPort", conn.GetConnectionProperty("KerberosServiceKDCPort"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosServiceRealm")))
				data.SetValue("KerberosServiceRealm", conn.GetConnectionProperty("KerberosServiceRealm"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosEncryptionTypes")))
				data.SetValue("KerberosEncryptionTypes", conn.GetConnectionProperty("KerberosEncryptionTypes"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosIntermediateRealms")))
				data.SetValue("KerberosIntermediateRealms", conn.GetConnectionProperty("KerberosIntermediateRealms"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosIntermediateKDCHosts")))
				data.SetValue("KerberosIntermediateKDCHosts", conn.GetConnectionProperty("KerberosIntermediateKDCHosts"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosIntermediateKDCPorts")))
				data.SetValue("KerberosIntermediateKDCPorts", conn.GetConnectionProperty("KerberosIntermediateKDCPorts"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KerberosUseTCP")))
				data.SetValue("KerberosUseTCP", conn.GetConnectionProperty("KerberosUseTCP"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("OAuthTokenLeaseTime")))
				data.SetValue("OAuthTokenLeaseTime", conn.GetConnectionProperty("OAuthTokenLeaseTime"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("webservertimeout")))
				data.SetValue("webservertimeout", conn.GetConnectionProperty("webservertimeout"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SSLClientCertType")))
				data.SetValue("SSLClientCertType", conn.GetConnectionProperty("SSLClientCertType"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SSLClientCert")))
				data.SetValue("SSLClientCert", conn.GetConnectionProperty("SSLClientCert"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SSLClientCertPassword")))
				data.SetValue("SSLClientCertPassword", conn.GetConnectionProperty("SSLClientCertPassword"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SSLClientCertSubject")))
				data.SetValue("SSLClientCertSubject", conn.GetConnectionProperty("SSLClientCertSubject"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("SupportEnhancedSQL")))
				data.SetValue("SupportEnhancedSQL", conn.GetConnectionProperty("SupportEnhancedSQL"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ReturnCatalog")))
				data.SetValue("ReturnCatalog", conn.GetConnectionProperty("ReturnCatalog"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("ReturnSchema")))
				data.SetValue("ReturnSchema", conn.GetConnectionProperty("ReturnSchema"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("cookies")))
				ConnectionHelpers.AddCookies(conn.GetConnectionProperty("cookies"), data);

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("oauthpasswordgrantmode")))
			{
				string oauthPasswordGrantMode = conn.GetConnectionProperty("oauthpasswordgrantmode");
				// "Basic", in any case, selects basic auth for the token request. Any other
				// non-empty value selects sending credentials in the POST body.
				if (StringHelper.IsKeyMatch(oauthPasswordGrantMode, "Basic"))
					data.SetValue("other_options", "useBasicAuthToGetToken");
				else
					data.SetValue("other_options", "sendAuthViaPostData");
			}

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("OEMOAuthSuccess")))
				data.SetValue("OEMOAuthSuccess", conn.GetConnectionProperty("OEMOAuthSuccess"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("OEMOAuthFailure")))
				data.SetValue("OEMOAuthFailure", conn.GetConnectionProperty("OEMOAuthFailure"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("UserAgent")))
				data.SetValue("UserAgent", conn.GetConnectionProperty("UserAgent"));

			ItemCollection<string> propNames = conn.ListConnectionPropertyNames();
			using (ItemEnumerator<string> e = propNames.GetItemEnumerator())
			{
				while (e.MoveNext())
				{
					String propName = e.Current;
					// The prefix test uses lowercase "intconfig", while the slice uses the length
					// of "IntConfig". Both are nine characters, so "intconfigFoo" yields
					// "Foo=value".
					if (propName != null && propName.StartsWith("intconfig"))
					{
						String intConfigPropName = StringSlicer.Slice(propName, "IntConfig".Length);
						String intConfigPropValue = conn.GetConnectionProperty(propName);
						if (!StringHelper.IsNullOrEmpty(intConfigPropName) && !StringHelper.IsNullOrEmpty(intConfigPropValue))
						{
							data.SetValue("internalconfig#", intConfigPropName + "=" + intConfigPropValue);
						}
						else
						{
							// An intconfig property with an empty suffix or value aborts the whole
							// copy with an error.
							throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Internal config name and value cannot be empty.");
						}
					}

				}
			}

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("RetryStatusCodes")))
				data.SetValue("RetryStatusCodes", conn.GetConnectionProperty("RetryStatusCodes"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("KeyNotFoundStatusCodes")))
				data.SetValue("KeyNotFoundStatusCodes", conn.GetConnectionProperty("KeyNotFoundStatusCodes"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("PlatformErrors")))
				data.SetValue("PlatformErrors", conn.GetConnectionProperty("PlatformErrors"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("XPathHashingAlgorithm")))
				data.SetValue("XPathHashingAlgorithm", conn.GetConnectionProperty("XPathHashingAlgorithm"));

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("customheaders")))
			{
				// The literal escape sequence "\r\n", written as text with backslashes, is treated
				// as a line break, and stray CR characters are removed, so headers may be given on
				// one line.
				string[] headers = StringHelper.SplitByChar(StringHelper.ReplaceAll(conn.GetConnectionProperty("customheaders"), "\\r\\n", "\n"), '\n');
				for (int i = 0; i < headers.Length; i++)
				{
					headers[i] = headers[i].Replace("\r", "");
					int colon = headers[i].IndexOf(':');
					// A line is used only when its colon is neither the first character nor the
					// last. One space after the colon is dropped, so "X-A: v" gives name "X-A" and
					// value "v".
					if (colon > 0 && headers[i].Length > colon + 1)
					{
						data.SetValue("header:name#", headers[i].Substring(0, colon));
						if (headers[i][colon + 1] == ' ')
						{
							colon++;
						}
						data.SetValue("header:value#", headers[i].Substring(colon + 1));
					}
				}
			}

			if (!StringHelper.IsNullOrEmpty(conn.GetConnectionProperty("customurlparams")))
				data.SetValue("customurlparams", conn.GetConnectionProperty("customurlparams"));

			SqlTextBuilder sensitivePropApi = new SqlTextBuilder();
			foreach (string sensitiveProp in ConnectionSettings2.SecretKeys())
			{
				if (sensitivePropApi.Length() > 0)
					sensitivePropApi.Append(",");
				sensitivePropApi.Append(sensitiveProp);
			}
			foreach (string sensitiveProp in ConnectionSettings2.PasswordKeys())
			{
				if (sensitivePropApi.Length() > 0)
					sensitivePropApi.Append(",");
				sensitivePropApi.Append(sensitiveProp);
			}
			if (conn is DataConnection && ((DataConnection)conn).GetSchemaCache() != null)
			{
				try
				{
					// The profile's sensitive property list is added when the schema cache
					// provides it. Any failure reading it is ignored, and the list then holds only
					// the built-in keys.
					var sensitiveProfileProps = ((DataConnection)conn).GetSchemaCacheMap().GetString("SensitiveProfileProps");
					if (sensitivePropApi.Length() > 0)
						sensitivePropApi.Append(",");
					sensitivePropApi.Append(sensitiveProfileProps);
				}
				catch (Exception) { }
			}
			data.SetValue("sensitiveurlparams", sensitivePropApi.ToString());

			// The call-limit metrics flag is sent only when that option is configured.
			var callLimit = (ApiLimitOption)conn.GetDbOption(EvdeFen.Sql.DbOptions.APICallLimit);
			if (callLimit != null)
			{
				data.SetValue("EnableHttpRequestMetrics", callLimit.IsEnabled(conn) + "");
			}

			var appName = conn.GetConnectionProperty("EvdeFenApp");
			// Only these four app names, matched without regard to case, mark the request as
			// coming from an app. Other values send nothing.
			if (StringHelper.IsKeyMatch(appName, "CloudHub") || StringHelper.IsKeyMatch(appName, "DataSync") || StringHelper.IsKeyMatch(appName, "ArcESB") || StringHelper.IsKeyMatch(appName, "APIServer"))
			{
				data.SetValue("IsEvdeFenApp", "true");
				// sends the name of the app to the driver 
				data.SetValue("EvdeFenApp", appName);
			}
		}

		/// <summary>
		/// Returns the stream directory based on the connection properties.
		/// (Returns null if not specified.)
		/// </summary>
		private static string GetStreamDirectory(IDataConnection connection)
		{
			string genFile = connection.GetConnectionProperty("GenerateHTTPTestFile");

			if (StringHelper.IsNullOrEmpty(genFile))
			{
				return null;
			}

			string streamDir = connection.GetConnectionProperty("GenerateHTTPTestFileStreamDir");
			// "ignore" turns off the stream directory completely, even when a directory could be
			// derived from the generated file path below.
			if (StringHelper.IsKeyMatch(streamDir, "ignore"))
			{
				return null;
			}
			if (!StringHelper.IsNullOrEmpty(streamDir))
			{
				return streamDir;
			}

			// With no explicit directory, the directory is derived from the generated file's
			// location under the test-files root. For example, with root "C:\dev\tests\v25\" and
			// file "C:\dev\tests\v25\foo\a.txt", the relative path is "foo\a.txt" and the result
			// is "C:\dev\tests\v25\foo\file-stream".
			string pathBase = ConnectionHelpers.BuildTestFilePath("");

			try
			{
				String relativePath = StringHelper.GetRelativePath(genFile, pathBase);
				// A relative path with no backslash means the file sits directly in the root, so
				// no subfolder is derived and null is returned.
				int relativeDirSep = relativePath.IndexOf("\\");
				if (relativeDirSep != -1)
				{
					String relPathBase = StringSlicer.Slice(relativePath, 0, relativeDirSep);
					// A first segment of ".." means the file lies outside the test-files root, so
					// no directory is derived for it.
					if (!relPathBase.Equals(".."))
					{
						return StringHelper.CombinePath(StringHelper.CombinePath(pathBase, relPathBase), "file-stream");
					}
				}
			}
			catch (CodedException) { }

			return null;
		}

		/// <summary>
		/// Whether or not the HTTPTestFile or GenerateHTTPTestFile options are set.
		/// </summary>
		public static bool HasHttpTestFile(EvdeFen.Sql.IDataConnection connection)
		{
			return !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("HTTPTestFile")) || !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("GenerateHTTPTestFile"));
		}

		/// <summary>
		/// Converts the connection property "ReportMetadataExceptions" to the corresponding ExceptionPolicy value.
		/// </summary>
		/// <param name="connection">The connection to convert the property of.</param>
		/// <returns>The ExceptionPolicy value of the connection property.</returns>
		public static ExceptionPolicy GetReportMetadataLevel(EvdeFen.Sql.IDataConnection connection)
		{
			string value = connection.GetConnectionProperty("ReportMetadataExceptions");
			if (StringHelper.IsNullOrEmpty(value))
				return ExceptionPolicy.None;

			try
			{
				// Boolean text is tried first, where true means Fatal and false means None. Only
				// text that is not boolean is matched against "Fatal" and "All", and anything else
				// means None.
				bool bValue = StringHelper.ParseBool(value, false);
				return bValue ? ExceptionPolicy.Fatal : ExceptionPolicy.None;
			}
			catch (CodedException)
			{
				// continue
			}

			if (StringHelper.EqualsIgnoreCase(value, "Fatal")) return ExceptionPolicy.Fatal;
			if (StringHelper.EqualsIgnoreCase(value, "All")) return ExceptionPolicy.All;

			return ExceptionPolicy.None;
		}

		// used to set all known cookies as well as add them to the request data
		/// <summary>
		/// A utility method used to extract cookies from their string representation into their name-value pairs.
		/// </summary>
		/// <param name="cookieStr">A parseable string of semi-colon delimited cookies.</param>
		/// <param name="data">The cookies to be pulled are used in the response to execute the request.</param>
		public static void AddCookies(string cookieStr, IPropertyBag data)
		{
			string[] cookies = StringHelper.SplitByChar(cookieStr, ';');
			for (int i = 0; i < cookies.Length; i++)
			{
				// Entries are trimmed, and an entry without "=" is skipped. "a=1; b=" stores a
				// with "1" at slot 0 and b with "" at slot 1.
				string cookie = cookies[i].Trim();
				if (cookie.IndexOf('=') > -1) // The equal char is in a valid place in the cookie string.
				{
					string key = StringSlicer.Slice(cookie, 0, cookie.IndexOf('='));
					string value = "";
					if (cookie.IndexOf('=') < cookie.Length - 1) // There is data after the equal char.
						value = StringSlicer.Slice(cookie, cookie.IndexOf('=') + 1);

					// The slot is the entry's position in the split, so a skipped entry leaves a
					// gap in the indexed values.
					AddCookie(data, key, value, i);
				}
			}
		}

		/// <summary>
		/// Adds cookies to data
		/// </summary>
		/// <param name="data">The data object to set cookies on.</param>
		/// <param name="cookieName">The cookie name.</param>
		/// <param name="cookieValue">The cookie value.</param>
		/// <param name="count">The cookie number.</param>
		static void AddCookie(IPropertyBag data, string cookieName, string cookieValue, int count)
		{
			// A negative count switches to appending with the "#" keys instead of writing to fixed
			// slots.
			if (count > -1)
			{
				// we don't expect the set-cookie header so this should always be > -1
				data.SetValueAt("cookiename", cookieName, count);
				data.SetValueAt("cookievalue", cookieValue, count);
			}
			else
			{
				data.SetValue("cookiename#", cookieName);
				data.SetValue("cookievalue#", cookieValue);
			}
		}

		/// <summary>
		/// Searches given SqlExpression for a column with the matching name,
		/// and extracts all compared constant values. Extracted values are
		/// returned in an expression array.
		/// </summary>
		/// <param name="exp">The SqlConditionNode to be searched.</param>
		/// <param name="columnName">Name of the column whose constant criteria
		/// values are being extracted.</param>
		/// <returns>An expression array containing all compared constant values.</returns>
		internal static EvdeFen.Sql.SqlExpression[] CollectInListValues(EvdeFen.Sql.SqlConditionNode exp, string columnName)
		{
			if (exp == null)
				return null;

			// The list is used as a first-in, first-out queue. The head is examined, its children
			// are appended, and only then is the head removed, so the tree is walked breadth
			// first.
			System.Collections.Generic.List<EvdeFen.Sql.SqlExpression> queue = new System.Collections.Generic.List<EvdeFen.Sql.SqlExpression>();
			queue.Add(exp);

			ItemCollection<SqlExpression> values = new ItemCollection<EvdeFen.Sql.SqlExpression>();

			while (queue.Count > 0)
			{
				EvdeFen.Sql.SqlExpression node = queue[0];

				if (node is EvdeFen.Sql.SqlCriteria)
				{
					EvdeFen.Sql.SqlCriteria check = (EvdeFen.Sql.SqlCriteria)node;
					if (check.GetLeft() is EvdeFen.Sql.SqlGeneralColumn &&
					((EvdeFen.Sql.SqlColumn)check.GetLeft()).Equals(columnName))
					{
						// An IN criterion adds each member of its list separately. Every other
						// operator adds its single right-hand operand, so "c = 1 OR c IN (2,3)"
						// yields 1, 2 and 3.
						if (check.GetOperator() == EvdeFen.Sql.ComparisonType.IN)
						{
							EvdeFen.Sql.SqlExpression[] exprList = ((EvdeFen.Sql.SqlExpressionList)check.GetRight()).GetExprList();
							for (int i = 0; i < exprList.Length; i++)
								values.Add(exprList[i]);
						}
						else
						{
							values.Add(check.GetRight());
						}
					}
				}
				else if (node is EvdeFen.Sql.SqlCondition)
				{
					EvdeFen.Sql.SqlCondition cond = (EvdeFen.Sql.SqlCondition)node;
					queue.Add(cond.GetLeft());
					queue.Add(cond.GetRight());
				}

				queue.RemoveAt(0);
			}

			// A tree with no matching criterion gives an empty array. Null is returned only for a
			// null expression.
			return values.ToArray();
		}

		/// <summary>
		/// Searches given SqlExpression for a column with the matching name,
		/// extracts the single compared constant value.If found, this
		/// value is instead compared to any ComparisonType in LookFor.
		/// </summary>
		/// <param name="exp">The SqlConditionNode to be searched.</param>
		/// <param name="columnName">Name of the column whose constant criteria
		/// value is being extracted.</param>
		/// <param name="lookFor">Which comparison signs to search for.</param>
		/// <returns>The compared value or null if not found.</returns>
		public static EvdeFen.Sql.SqlExpression FindComparisonOperand(EvdeFen.Sql.SqlConditionNode exp, string columnName, EvdeFen.Sql.ComparisonType[] lookFor)
		{
			if (exp == null)
				return null;

			System.Collections.Generic.List<EvdeFen.Sql.SqlExpression> queue = new System.Collections.Generic.List<EvdeFen.Sql.SqlExpression>();
			queue.Add(exp);

			while (queue.Count > 0)
			{
				EvdeFen.Sql.SqlExpression node = queue[0];

				if (node is EvdeFen.Sql.SqlCriteria)
				{
					EvdeFen.Sql.SqlCriteria check = (EvdeFen.Sql.SqlCriteria)node;
					if (check.GetLeft() is EvdeFen.Sql.SqlGeneralColumn &&
					((EvdeFen.Sql.SqlColumn)check.GetLeft()).Equals(columnName))
					{
						// The first matching criterion in breadth-first order wins. A null lookFor
						// accepts any operator, while an empty array accepts none.
						if (lookFor != null)
						{
							foreach (EvdeFen.Sql.ComparisonType lf in lookFor)
							{
								if (check.GetOperator() == lf)
								{
									return check.GetRight();
								}
							}
						}
						else
						{
							return check.GetRight();
						}
					}
				}
				else if (node is EvdeFen.Sql.SqlCondition)
				{
					EvdeFen.Sql.SqlCondition cond = (EvdeFen.Sql.SqlCondition)node;
					queue.Add(cond.GetLeft());
					queue.Add(cond.GetRight());
				}

				queue.RemoveAt(0);
			}

			return null;
		}

		/// <summary>
		/// Finds the parameter in the provided collection that
		/// provides the given SqlValueExpression.
		/// </summary>
		/// <param name="parameters">The collection of parameters.</param>
		/// <param name="val">The SqlNumberValue holding reference to
		/// a given parameter.</param>
		/// <returns>The matching parameter or null if not found.</returns>
		public static EvdeFen.Sql.QueryParameter FindMatchingParameter(EvdeFen.Sql.QueryParameterCollection parameters, EvdeFen.Sql.SqlValueExpression val)
		{
			// A null collection is treated as empty and gives null.
			int size = (parameters == null) ? 0 : parameters.Size();

			for (int i = 0; i < size; i++)
			{
				EvdeFen.Sql.QueryParameter param = parameters.Get(i);
				String name = val.GetParameterName();

				// Only the expression's name has its '@' stripped here, and only when more than
				// the '@' is present. The parameter's own name is compared from its first
				// character.
				if (name.Length > 1 && '@' == name[0]) // '@' == name[0]
				{
					if (StringHelper.MatchesFrom(name, 1, param.GetName(), 0))
					{
						return param;
					}
				}
				else
				{
					if (StringHelper.MatchesFrom(name, 0, param.GetName(), 0))
					{
						return param;
					}
				}
			}

			return null;
		}

		/// <summary>
		/// Sets the value of any remaining parameters as SqlValues that have
		/// not yet been initialized in the parse tree. It is possible that the
		/// parse tree contains protons referencing parameters in the
		/// QueryParameterCollection that have not been set at the time the
		/// commands are bound to the tree, e.g. this can occur when prepared
		/// statements are used.
		/// </summary>
		/// <param name="parser">The parser holding a possible parse tree.</param>
		/// <param name="parameters">The collection of possible parameters.</param>
		/// <param name="sdtf">The SourceDataTimeFormats instance giving
		/// DateTime format info.</param>
		/// <returns>True if parameters were updated in the parse tree.</returns>
		public static bool BindStatementParameters(EvdeFen.Sql.SqlParser parser, EvdeFen.Sql.QueryParameterCollection parameters, EvdeFen.Sql.SourceDataTimeFormats sdtf)
		{
			if (parser == null || parser.GetStatement() == null)
				return false;

			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlValueExpression> parameterList = parser.GetStatement().GetParameterList();

			if (parameterList == null)
				return false;

			bool anythingModified = false;

			foreach (EvdeFen.Sql.SqlValueExpression val in parameterList)
			{
				if (!val.IsParameter())
					continue;

				EvdeFen.Sql.QueryParameter match = FindParameterByName(parameters, val.GetParameterName());

				// Every parameter placeholder in the statement must have a value. One missing name
				// aborts the whole binding with an error instead of leaving that placeholder
				// unbound.
				if (match == null)
					throw DriverExceptionFactory.CreateDriverException((EvdeFen.Sql.ErrorSource)4, "Unable to bind the parameter: {0}.", val.GetParameterName());

				// The bound value is built from the parameter's original value and type, using the
				// given time formats for date parsing.
				val.UpdateValue(new EvdeFen.Sql.SqlValue(match.GetDataType(), match.GetOriginalValue(), sdtf));
				anythingModified = true;
			}

			return anythingModified;
		}

		/// <summary>
		/// Logs a successful page retrieved from a SELECT query that will
		/// return multiple pages if the current page doesn't equal the last
		/// and there is a nextPage value to retrieve.
		/// </summary>
		/// <param name="logger">The logger.</param>
		/// <param name="nextPage">The next page to be retrieved or null.</param>
		/// <param name="results">The number of results retrieved in this page.</param>
		/// <param name="startTime">The time retrieval of the page started.</param>
		public static void LogPageResult(DataConnection logger, string nextPage, long results, long startTime)
		{
			SqlTextBuilder buf = new SqlTextBuilder();
			buf.Append(MessageFormatter.Format("Page successful: {0} results ({1} ms)", results, Clock.CurrentTimeMillis() - startTime));
			if (nextPage != null)
			{
				PageState e = new PageState();
				// The next-page token is decoded before logging, so the log shows its readable
				// form.
				String nextPageDecoded = e.DecodeValue(nextPage, "key_value", PageState.DefaultKey);
				buf.Append(" ").Append(MessageFormatter.Format("NextPage: [{0}]", nextPageDecoded));
			}
			logger.LogMessage(2, LogModule.ExecPage, buf.ToString());
		}

		/// <summary>
		/// Logs a query about to be executed. This logs after any plugins
		/// plugins have been applied in case a module plugin modifies the
		/// string.
		/// </summary>
		/// <param name="logger">The logger.</param>
		/// <param name="query">The final query string to be executed.</param>
		/// <param name="queryMode">The query mode.</param>
		public static void LogQueryStart(ConnectionBase logger, string query, int queryMode)
		{
			if (logger.GetLogger() == null)
				return;

			SqlTextBuilder buf = new SqlTextBuilder();
			buf.Append(MessageFormatter.Format("Executing query: [{0}]", query));
			// The mode flags are checked in this order, and only the first one set is logged.
			// Schema Only therefore wins over Key Info and Single Row.
			if (OptionFlags.HasOptionTwo(queryMode))
				buf.Append(" ").Append(MessageFormatter.Format("Mode: [Schema Only]"));
			else if (OptionFlags.HasOptionFour(queryMode))
				buf.Append(" ").Append(MessageFormatter.Format("Mode: [Key Info]"));
			else if (OptionFlags.HasOptionEight(queryMode))
				buf.Append(" ").Append(MessageFormatter.Format("Mode: [Single Row]"));
			logger.LogMessage(2, LogModule.ExecParsed, buf.ToString());
		}

		/// <summary>
		/// Logs a query about to be executed. This logs after any plugins
		/// plugins have been applied in case a module plugin modifies the
		/// string.
		/// </summary>
		/// <param name="logger">The logger.</param>
		/// <param name="input">The input query parser holding the original string.</param>
		/// <param name="queryMode">The query mode.</param>
		/// <param name="numRows">The number of result rows.</param>
		/// <param name="startTime">The time the query started executing.</param>
		/// <param name="options">The formatter applied to the logged query, or null.</param>
		public static void LogQueryExecuted(ConnectionBase logger, EvdeFen.Sql.SqlParser input, int queryMode, long numRows, long startTime, PageState options)
		{
			if (logger.GetLogger() == null)
				return;

			SqlTextBuilder buf = new SqlTextBuilder();
			// The logged SQL is run through the page state's formatter when one is given. The
			// original text is used when it is present, and otherwise the parsed statement.
			String sql = options == null ? GetStatementSql(input) : options.FormatValue(GetStatementSql(input), "parameter");
			buf.Append(MessageFormatter.Format("Executed query: [{0}]", sql));
			if (OptionFlags.HasOptionTwo(queryMode))
				buf.Append(" ").Append(MessageFormatter.Format("Mode: [Schema Only]"));
			else if (OptionFlags.HasOptionFour(queryMode))
				buf.Append(" ").Append(MessageFormatter.Format("Mode: [Key Info]"));
			else if (OptionFlags.HasOptionEight(queryMode))
				buf.Append(" ").Append(MessageFormatter.Format("Mode: [Single Row]"));

			bool isSelect = (input.GetSelect() != null);
			// A row count is logged only for SELECT statements with a non-negative count.
			// Everything else logs only the elapsed time.
			if (isSelect && numRows >= 0)
			{
				buf.Append(" ").Append(MessageFormatter.Format("Success: {0} results ({1} ms)", numRows,
				Clock.CurrentTimeMillis() - startTime));
			}
			else
			{
				buf.Append(" ").Append(MessageFormatter.Format("Success: ({0} ms)",
				Clock.CurrentTimeMillis() - startTime));
			}
			logger.LogMessage(2, LogModule.ExecMessage, buf.ToString());
		}

		/// <summary>
		/// Returns a bope statement based on the contents of the parser.
		/// </summary>
		/// <param name="parser">The SqlParser to be examined.</param>
		/// <returns>A bope style or raw input style of the parser statement.</returns>
		public static string GetStatementSql(EvdeFen.Sql.SqlParser parser)
		{
			String sql = parser.GetOriginal();
			if (StringHelper.IsNullOrEmpty(sql) && parser.GetStatement() != null)
				sql = parser.GetStatement().ToString();
			return sql;
		}

		/// <summary>
		/// Returns the parameter with the matching name found in parameters,
		/// or null if not found.
		/// </summary>
		/// <param name="parameters">The collection of parameters.</param>
		/// <param name="name">The name of the parameter to be returned.</param>
		/// <returns>The parameter from the collection or null if not found.</returns>
		public static EvdeFen.Sql.QueryParameter FindParameterByName(EvdeFen.Sql.QueryParameterCollection parameters, string name)
		{
			for (int i = 0; i < parameters.Size(); i++)
			{
				EvdeFen.Sql.QueryParameter param = parameters.Get(i);
				if (param == null)
					continue;

				// A leading '@' is ignored on both sides, so "@id" and "id" match each other. A
				// null entry in the collection is skipped, but a null collection or a null name
				// throws.
				int t1Index = name.StartsWith("@") ? 1 : 0;
				String compVal = param.GetName();
				int t2Index = compVal.StartsWith("@") ? 1 : 0;
				if (StringHelper.MatchesFrom(name, t1Index, compVal, t2Index))
				{
					return param;
				}
			}

			return null;
		}

		/// <summary>
		/// Returns true if the given value is some flavor of number.
		/// </summary>
		/// <param name="val">The value to be tested.</param>
		/// <returns>True if the value is some flavor of number.</returns>
		public static bool IsNumericValue(object val)
		{
			return val is sbyte || val is byte ||
				val is short || val is ushort ||
				val is int || val is uint ||
				val is long || val is ulong ||
				val is float || val is double ||
				val is decimal;
		}

		/// <summary>
		/// Returns the int that already exists in text, or throws an
		/// exception if that is not the case. Any integer value accepted
		/// by Int32.Parse is allowed through this check.
		/// </summary>
		/// <param name="text">The int string to check.</param>
		/// <returns>The parsed int value.</returns>
		public static int ParseIntOrThrow(string text)
		{
			try
			{
				// Int32.Parse follows the current culture and rejects null, empty and out-of-range
				// text. All of these are rethrown with the offending text in the message.
				return Int32.Parse(text);
			}
			catch (System.Exception e)
			{
				throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.CORE, e, "The value {0} is not a valid integer.", text);
			}
		}

		/// <summary>
		/// Retruns the SqlValue type that is represented by the given
		/// JDBC datatype.
		/// </summary>
		/// <param name="type">The JDBC datatype to be translated.</param>
		/// <returns>The Sql Value Type that represents the given JDBC
		/// datatype.</returns>
		public static EvdeFen.Sql.SqlValueType MapSqlValueType(int type)
		{
			switch (type)
			{
				case 3:
					return EvdeFen.Sql.SqlValueType.BOOLEAN;
				case 12:
				case 7:
				case 8:
				case 10:
				case 11:
				case 14:
				case 15:
					return EvdeFen.Sql.SqlValueType.NUMBER;
				case 5:
				case 6:
				case 17:
					return EvdeFen.Sql.SqlValueType.DATETIME;
				case 1:
				case 16:
				case 13:
					return EvdeFen.Sql.SqlValueType.STRING;
			}
			// Codes without a case fall back to STRING, the same as the explicit string cases.
			return EvdeFen.Sql.SqlValueType.STRING;
		}

		/// <summary>
		/// Removes the requested columns that are found in the source data
		/// schema from the select clause of the query.
		/// </summary>
		/// <param name="query">The SQLQuery containing the statement that will be
		/// checked for requested columns.</param>
		/// <param name="columnInfo">The source data column info to compare the
		/// requested columns against.</param>
		public static EvdeFen.Sql.SQLQuery StripMatchedColumns(EvdeFen.Sql.SQLQuery query, ColumnCollection columnInfo)
		{
			if (columnInfo != null)
			{
				EvdeFen.Sql.SqlParser parser = query.GetQuery();

				// Star selects and statements without a SELECT are returned unchanged, because
				// there is no explicit column list to trim.
				if (parser.GetSelect() != null && !parser.GetSelect().IsAsteriskQuery()
				&& parser.GetSelect().GetColumns() != null)
				{
					EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = parser.GetSelect().GetColumns();
					EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> updatedColumns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();

					// compare each column against retrieved column names, if
					// column exists in the source schema then remove it
					// from the select
					foreach (EvdeFen.Sql.SqlColumn column in columns)
					{
						bool found = false;
						for (int i = 0; i < columnInfo.GetCount(); i++)
						{
							if (StringHelper.IsKeyMatch(columnInfo.ColumnAt(i).GetColumnName(), column.GetColumnName()))
							{
								found = true;
								break;
							}
						}

						if (!found)
							updatedColumns.Add(column);
					}

					// only update the select clause if it made changes
					if (columns.Size() != updatedColumns.Size())
					{
						// The parser is cloned so the caller's query keeps its full column list.
						// The new query copies the command type, ids and settings from the
						// original.
						EvdeFen.Sql.SqlParser parser2 = (EvdeFen.Sql.SqlParser)parser.Clone();
						parser2.GetSelect().SetColumns(updatedColumns);

						EvdeFen.Sql.SQLQuery query2 = new EvdeFen.Sql.SQLQuery(parser2, query.GetCommandType(), query.GetQueryId(), query.GetBatchId());
						query2.SetSettings(query.GetSettings());

						return query2;
					}
				}
			}
			return query;
		}

		/// <summary>
		/// Retruns the DbType(likewise in the Ber) that is represented by the
		/// given JDBC datatype.
		/// </summary>
		/// <param name="jdbcType">The JDBC datatype to be translated.</param>
		/// <returns>The DbType that represents the given JDBC datatype.</returns>
		public static System.Data.DbType MapDbType(int jdbcType)
		{
			switch (jdbcType)
			{
				case 3:
					return System.Data.DbType.Boolean;
				case 7:
					return System.Data.DbType.Decimal;
				case 8:
				case 15:
					return System.Data.DbType.Double;
				case 10:
				case 14:
					return System.Data.DbType.Int16;
				case 11:
					return System.Data.DbType.Int32;
				case 12:
					return System.Data.DbType.Int64;
				case 5:
					return System.Data.DbType.Date;
				case 6:
					return System.Data.DbType.DateTime;
				case 17:
					return System.Data.DbType.Time;
				case 1:
					return System.Data.DbType.Binary;
				case 13:
					return System.Data.DbType.Object;
				case 16:
					return System.Data.DbType.String;
			}
			// Codes without a case fall back to String.
			return System.Data.DbType.String;
		}

		/// <summary>
		/// Converts named parameters in the given statement to their
		/// positional parameter equivalents. The parameters will also have
		/// their names changed when applicable.
		/// </summary>
		/// <param name="statement">The statement to change the named
		/// parameters of.</param>
		/// <param name="parameters">The available parameters in proper order.</param>
		/// <returns>The newly modified statement.</returns>
		public static string NameParameters(string statement, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			EvdeFen.Sql.SqlTokenizer t = new EvdeFen.Sql.SqlTokenizer(statement);
			SqlTextBuilder sb = new SqlTextBuilder();
			int pCount = 1;

			// With no parameters the statement is returned untouched, and "?" tokens are left as
			// they are.
			if (parameters != null && parameters.Size() > 0)
			{
				while (!t.EOF())
				{
					try
					{
						EvdeFen.Sql.SqlToken s = t.NextToken();
						if (!s.IsParameter())
							continue;

						// assigned based on name or '?'
						string paramName = s.Value;

						// get matching parameter
						EvdeFen.Sql.QueryParameter match = FindParameter(pCount, paramName, parameters);
						// remove parameter name; match parameters positionally
						int nameLength = s.Value.Length;
						// find what came before the parameter name, i.e.
						// whitespace, operators; and copy that into the
						// prepared statement
						String stmt = t.GetStatementText();
						// A single space is inserted before each appended chunk except the first.
						// The text in front of the parameter token is copied as the tokenizer saw
						// it.
						sb.Append(sb.Length() == 0 ? "" : " ");
						// Only the trailing nameLength characters are cut off, which removes the
						// raw parameter token while keeping the operators and whitespace that come
						// before it.
						sb.Append(StringSlicer.Slice(stmt, 0, stmt.Length - nameLength));
						// adjust parameter name based on current position
						if (StringHelper.IsKeyMatch("?", paramName))
						{
							// copy generated name to the predicate
							paramName = ("p" + (pCount++));
							// The matched parameter object is renamed in place. The caller's
							// collection therefore changes, and it must be the same collection
							// that is bound later.
							match.SetName(paramName);
						}
						// add in '@' if not found
						if (!paramName.StartsWith("@"))
							sb.Append("@");
						// always add name since param may be positional
						sb.Append(paramName);
						// set current start position so we don't find '?' params
						// dependant on this one
						t.MarkStart();
					}
					catch (System.Exception e)
					{
						throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
					}
				}
				// end: remaining part of the statement
				sb.Append(t.GetStatementText());
				statement = sb.ToString();
			}

			return statement;
		}

		/// <summary>
		/// Returns the parameter with the matching name or position in the
		/// collection. If neither are found an exception is thrown. Position
		/// is relative to the number of question marks found in the SQL text,
		/// etc. e.g. INSERT INTO T1 (x, y) VALUES ('?', ?, 3, ?), the second
		/// ? after '3' would have position 1 since the '?' in the quote would
		/// not count.
		/// </summary>
		/// <param name="position">The position to expect the parameter to exist.</param>
		/// <param name="name">The name to check for the paramater</param>
		/// <param name="parameters">The collection of parameters.</param>
		/// <returns>The matching parameter in the given collection.</returns>
		private static EvdeFen.Sql.QueryParameter FindParameter(int position, string name, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			// A name match is tried first. Only if no parameter has that name does the lookup fall
			// back to the parameter whose name equals the "?" position, with any leading '@'
			// ignored.
			if (name != null)
			{
				foreach (EvdeFen.Sql.QueryParameter param in parameters)
				{
					String paramName = param.GetName();
					int t1Index = name.StartsWith("@") ? 1 : 0;
					int t2Index = paramName.StartsWith("@") ? 1 : 0;
					if (StringHelper.MatchesFrom(name, t1Index, paramName, t2Index))
					{
						return param;
					}
				}
			}

			// The positional match compares the parameter name against the decimal text of the
			// position. For example, position 2 matches a parameter named "2" or "@2".
			foreach (EvdeFen.Sql.QueryParameter param in parameters)
			{
				String paramName = param.GetName();
				int t1Index = paramName.StartsWith("@") ? 1 : 0;
				if (StringHelper.MatchesFrom(paramName, t1Index, "" + position, 0))
				{
					return param;
				}
			}

			// No match by name or by position is an error, not null, so NameParameters never
			// receives a null match.
			throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE,
			"Parameter {0} was not found in the parameter collection.", position);
		}

		/// <summary>
		/// Retrieves the column data for the given column name, schema, and
		/// catalog from the given connection. The column name may include the
		/// possible catalog and schema components e.g. t1.t2."t3"
		/// </summary>
		/// <param name="connection">The active connection linked to a source
		/// data.</param>
		/// <param name="catalog">The catalog containing the table the column
		/// belongs to.</param>
		/// <param name="schema">The schema containing the table the column
		/// belongs to.</param>
		/// <param name="column">The column name, needn't contain the catalog
		/// or schema.</param>
		/// <returns>The column metadata information that has been found.</returns>
		public static EvdeFen.Sql.ColumnInfo[] GetColumnsOrThrow(EvdeFen.Sql.IDataConnection connection, string catalog, string schema, string column)
		{
			EvdeFen.Sql.ColumnInfo[] columns = null;
			try
			{
				columns = connection.GetColumns(catalog, schema, column);
			}
			catch (System.Exception e)
			{
				throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
			}
			if (columns == null || columns.Length == 0)
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE,
				"A table could not be found that matches {0}.", column);

			return columns;
		}

		/// <summary>
		/// Retrieves the column data for the given column name, schema, and
		/// catalog from the given connection. The column name may include the
		/// possible catalog and schema components e.g. t1.t2."t3"
		/// </summary>
		/// <param name="connection">The active connection linked to the
		/// source data.</param>
		/// <param name="catalog">The catalog containing the table the column
		/// belongs to.</param>
		/// <param name="schema">The schema containing the table the column
		/// belongs to.</param>
		/// <param name="table">The table of the column the be retrieved.</param>
		/// <returns>The column metadata information that has been found.</returns>
		public static ColumnCollection CreateColumnSet(EvdeFen.Sql.IDataConnection connection, string catalog, string schema, string table)
		{
			return new ColumnCollection(ConnectionHelpers.GetColumnsOrThrow(connection, catalog, schema, table));
		}

		/// <summary>
		/// Returns the source table value in the matching table, schema, and
		/// catalog level from the provided connection.
		/// </summary>
		/// <param name="connection">The active connection linked to the
		/// source data.</param>
		/// <param name="catalog">The catalog containing the table.</param>
		/// <param name="schema">The schema containing the table.</param>
		/// <param name="table">The table containing the value.</param>
		/// <param name="includeViews">Whether or not to also search in views.</param>
		/// <param name="reqMetaData">Whether or not to worry if some of the
		/// returned metadata may be incomplete.</param>
		/// <returns>Found source table containing the target table.</returns>
		public static EvdeFen.Sql.TableInfo GetTableInfo(EvdeFen.Sql.IDataConnection connection, string catalog, string schema, string table,
		bool includeViews, bool reqMetaData)
		{
			TableCollection allTables = new TableCollection();
			TableCollection allViews = new TableCollection();

			// For this connection type, the view search is folded into the first metadata call, so
			// allViews stays empty and the duplicate check below cannot trigger.
			if (connection is DataConnection)
			{
				DataConnection evdefenConnection = (DataConnection)connection;
				if (includeViews)
				{
					allTables = evdefenConnection.GetMetadata(catalog, schema, table, true);
					if (!reqMetaData)
						allTables.RemoveByCondition(1001, "");
				}
				else
				{
					allTables = evdefenConnection.GetParameterSet(catalog, schema, table);
					if (!reqMetaData)
						allTables.RemoveByCondition(1001, "");
				}
			}
			else
			{
				try
				{
					allTables = new TableCollection(connection.GetTables(catalog, schema, table));
					if (includeViews)
						allViews = new TableCollection(connection.GetViews(catalog, schema, table));
					else
						allViews = new TableCollection();
				}
				catch (System.Exception e)
				{
					throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
				}
			}

			// A name found only among views counts only when includeViews is true.
			if (!(allTables.ContainsName(table) || (includeViews && allViews.ContainsName(table))))
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE,
				"A table could not be found that matches {0}.", table);

			// shouldn't happen; tables and views have seperate name spaces
			if (allTables.ContainsName(table) && allViews.ContainsName(table))
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE,
				"Only one table was requested, yet information for multiple tables was returned when searching for {0}", table);

			// there will be only one match if any
			if (allTables.ContainsName(table))
				return allTables.TableByName(table);
			else
				return allViews.TableByName(table);
		}

		/// <summary>
		/// Returns the column that matches the provided column name in the
		/// given meta data.
		/// </summary>
		/// <param name="columnName">Name of the column to find.</param>
		/// <param name="columnInfo">The metadata containing the column
		/// information.</param>
		/// <returns>The matching found column or null if not found.</returns>
		public static EvdeFen.Sql.ColumnInfo FindColumn(string columnName, ColumnCollection columnInfo)
		{
			return ConnectionHelpers.FindColumnInTable(null, columnName, columnInfo);
		}

		/// <summary>
		/// Returns the column that matches the provided target and column
		/// names in the given meta data.
		/// </summary>
		/// <param name="targetName">The target table the column resides in.</param>
		/// <param name="columnName">Name of the column to find.</param>
		/// <param name="columnInfo">The metadata containing the column
		/// information.</param>
		/// <returns>The matching found column or null if not found.</returns>
		public static EvdeFen.Sql.ColumnInfo FindColumnInTable(string targetName, string columnName, ColumnCollection columnInfo)
		{
			EvdeFen.Sql.ColumnInfo result = null;
			// A null or empty collection gives null without throwing.
			if (columnInfo != null && !columnInfo.IsEmpty())
			{
				try
				{
					// A lookup qualified by table runs first, then a bare name lookup. Any
					// exception from either is reported as an unrecognized column, using the first
					// table's name when no target is given.
					int index = columnInfo.FindColumnIndex(targetName, null, columnName, null);
					if (index > -1)
						result = columnInfo.ColumnAt(index);

					if (result == null)
						result = columnInfo.ColumnByName(columnName);
				}
				catch (System.Exception)
				{
					throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE,
					"Unrecognized column [{0}] in query for table [{1}].", columnName, StringHelper.NullToEmpty(targetName, columnInfo.TableNameAt(0)));
				}
			}
			return result;
		}

		/// <summary>
		/// Returns a separate Sql query utility containing the check value from the provided Sql query utility.
		/// </summary>
		/// <param name="check">Sql query utility containing the value to be transferred over.</param>
		/// <param name="parameter">Sql query utility container the basic information for the new Sql query utility</param>
		/// <param name="columnInfo">Reference to the name of a given column.</param>
		/// <param name="origCol">Extra info key whose value names the column, if any.</param>
		/// <returns>A reference to the new Sql query utility.</returns>
		public static FilterBuilder ApplyColumnExpression(EvdeFen.Sql.SqlGeneralColumn check, FilterBuilder parameter, ColumnCollection columnInfo, string origCol)
		{
			parameter.SetKind(ValueKind.Column);
			EvdeFen.Sql.ColumnInfo col;
			EvdeFen.Sql.SqlTable refTable = check.GetTable();
			if (refTable != null)
			{
				col = FindColumnInTable(refTable.GetName(), check.GetColumnName(), columnInfo);
			}
			else
			{
				col = FindColumn(check.GetColumnName(), columnInfo);
			}
			if (col != null)
			{
				parameter.SetColumn(col);
				// When origCol names an extra-info key, that value becomes the column name. If it
				// is absent or empty, the metadata column name is used instead.
				String columnName = !StringHelper.IsNullOrEmpty(origCol) ? col.GetExtraInfo(origCol) : "";
				if (StringHelper.IsNullOrEmpty(columnName))
				{
					columnName = col.GetColumnName();
				}
				parameter.SetValue(columnName);
			}
			return parameter;
		}

		/// <summary>
		/// Transfers the check value from the SqlValueExpression to the FilterBuilder parameter.
		/// </summary>
		/// <param name="check">Value expression to be transferred over.</param>
		/// <param name="parameter">Generic container carrying the check value.</param>
		/// <returns>A reference of the given parameter.</returns>
		public static FilterBuilder ApplyValueExpression(EvdeFen.Sql.SqlValueExpression check, FilterBuilder parameter)
		{
			EvdeFen.Sql.SqlValue val = check.Evaluate();
			if (val.GetValueType() == EvdeFen.Sql.SqlValueType.STRING)
			{
				parameter.SetKind(ValueKind.String);
			}
			// This chain is separate from the STRING check above, so a STRING value keeps
			// ValueKind.String. Value types with no branch leave the kind as it was.
			if (val.GetValueType() == EvdeFen.Sql.SqlValueType.DATETIME)
			{
				parameter.SetKind(ValueKind.DateTime);
			}
			else if (val.GetValueType() == EvdeFen.Sql.SqlValueType.NUMBER)
			{
				parameter.SetKind(ValueKind.Number);
			}
			else if (val.GetValueType() == EvdeFen.Sql.SqlValueType.BOOLEAN)
			{
				parameter.SetKind(ValueKind.Boolean);
			}
			parameter.SetValue(val.GetValueAsString(null));
			// NULL is handled last so that it overrides both the kind and the string value set
			// above, leaving a null value.
			if (val.GetValueType() == EvdeFen.Sql.SqlValueType.NULL)
			{
				parameter.SetKind(ValueKind.Null);
				parameter.SetValue(null);
			}
			return parameter;
		}

		/// <summary>
		/// Transfers the values found within the SqlExpressionList to the FilterBuilder
		/// parameter.
		/// </summary>
		/// <param name="check">Reference to SqlExpressionList to transfer
		/// values from.</param>
		/// <param name="parameter">Reference to object to transfer values
		/// between.</param>
		/// <returns>Returns a reference to the given parameter.</returns>
		public static FilterBuilder ApplyExpressionList(EvdeFen.Sql.SqlExpressionList check, FilterBuilder parameter)
		{
			ItemCollection<string> buffer = new ItemCollection<string>();
			foreach (EvdeFen.Sql.SqlExpression exp in check.GetExprList())
			{
				try
				{
					// Elements that fail to evaluate are dropped, so the resulting list can be
					// shorter than the SQL list.
					buffer.Add(exp.Evaluate().GetValueAsString(""));
				}
				catch (System.Exception )
				{
					// continue just in case
				}
			}
			parameter.SetValues(buffer);
			parameter.SetKind(ValueKind.List);
			return parameter;
		}

		/// <summary>
		/// Checks to see if automatic replication (connection property
		/// handling and BPB request override) and module Ber versions
		/// are valid for the given connection and statement.
		/// </summary>
		/// <param name="connection">The connection.</param>
		/// <param name="statement">The statement to insert as a Binary Data Block.</param>
		/// <returns>True if a Binary Data Block statement should be added.</returns>
		public static bool ShouldPassThrough(DataConnection connection, EvdeFen.Sql.IDataStatement statement)
		{
			// A null statement leaves the decision to the connection setting alone.
			return (statement == null) ? connection.GetBoolSetting() :
			(connection.GetBoolSetting() || statement.GetQueryPassThrough());
		}

		/// <summary>
		/// Builds a URL query string from the given name-value pairs.
		/// </summary>
		/// <param name="columns">List of columns to update.</param>
		/// <returns>Reference to the created string.</returns>
		public static string BuildQueryString(ItemCollection<QueryPair> columns)
		{
			return ConnectionHelpers.BuildQueryStringEncoded(columns, true);
		}

		/// <summary>
		/// Builds a URL query string from the given name-value pairs.
		/// </summary>
		/// <param name="columns">List of columns to update.</param>
		/// <param name="encode">Do we need to encode?</param>
		/// <returns>Reference to the created string.</returns>
		public static string BuildQueryStringEncoded(ItemCollection<QueryPair> columns, bool encode)
		{
			return ConnectionHelpers.BuildQueryStringOptional(columns, encode, true);
		}

		/// <summary>
		/// Builds a URL query string from the given name-value pairs.
		/// </summary>
		/// <param name="columns">List of columns to update.</param>
		/// <param name="encode">Do we need to encode?</param>
		/// <param name="prefix">Do we set a prefix?</param>
		/// <returns>Reference to the created string.</returns>
		public static string BuildQueryStringOptional(ItemCollection<QueryPair> columns, bool encode, bool prefix)
		{
			return ConnectionHelpers.BuildQueryStringFull(columns, encode, prefix, false);
		}

		/// <summary>
		/// Builds a URL query string from the given name-value pairs.
		/// </summary>
		/// <param name="columns">List of columns to update.</param>
		/// <param name="encode">Encode</param>
		/// <param name="prefix">Prefix</param>
		/// <param name="noEncode">No Encode</param>
		/// <returns>Reference to the created string.</returns>
		public static string BuildQueryStringFull(ItemCollection<QueryPair> columns, bool encode, bool prefix, bool noEncode)
		{
			SqlTextBuilder buf = new SqlTextBuilder("");
			int len = columns.GetCount();
			// The "?" prefix is added only when there is at least one pair, so an empty list
			// always gives "". Without encoding, pairs a=1 and b=2 become "?a=1&b=2".
			if (len > 0 && prefix)
				buf.Append("?");
			for (int i = 0; i < len; i++)
			{
				buf.Append(columns.ItemAt(i).Name + "=");
				if (encode)
				{
					// noEncode has an effect only when encode is true. It selects the minimal
					// encoder instead of full URL encoding.
					buf.Append(noEncode ? StringHelper.EncodeMinimal(columns.ItemAt(i).Value) : StringHelper.UrlEncode(columns.ItemAt(i).Value));
				}
				else
				{
					buf.Append(columns.ItemAt(i).Value);
				}
				if (i != len - 1)
					buf.Append("&");
			}
			return buf.ToString();
		}

		/// <summary>
		/// Transfers the check value from the SqlCriteria to the FilterBuilder parameter.
		/// </summary>
		/// <param name="check">Criteria to be transformed into the textual phrase.</param>
		/// <param name="sqlName">Handler for the check's left side.</param>
		/// <param name="param">Handler for the check's right side.</param>
		/// <param name="columnInfo">Source metatdata used to determine if source is not metadata complete</param>
		/// <param name="op">Comparison type of the given criteria; inverted when the column is on the right.</param>
		/// <param name="origCol">Extra info key whose value names the column, if any.</param>
		/// <returns>Returns true or false state ot indicate if the two expressions are ready for JSON.</returns>
		public static bool ApplyCriteria(EvdeFen.Sql.SqlCriteria check, FilterBuilder sqlName, FilterBuilder param, ColumnCollection columnInfo, ref EvdeFen.Sql.ComparisonType op, string origCol)
		{
			if (check.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && check.GetRight() is EvdeFen.Sql.SqlValueExpression)
			{
				ApplyColumnExpression((EvdeFen.Sql.SqlGeneralColumn)check.GetLeft(), sqlName, columnInfo, origCol);
				ApplyValueExpression((EvdeFen.Sql.SqlValueExpression)check.GetRight(), param);
			}
			else if (check.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && check.GetRight() is EvdeFen.Sql.SqlExpressionList)
			{
				ApplyColumnExpression((EvdeFen.Sql.SqlGeneralColumn)check.GetLeft(), sqlName, columnInfo, origCol);
				ApplyExpressionList((EvdeFen.Sql.SqlExpressionList)check.GetRight(), param);
			}
			else if (check.GetRight() is EvdeFen.Sql.SqlGeneralColumn && check.GetLeft() is EvdeFen.Sql.SqlValueExpression)
			{
				ApplyColumnExpression((EvdeFen.Sql.SqlGeneralColumn)check.GetRight(), sqlName, columnInfo, origCol);
				ApplyValueExpression((EvdeFen.Sql.SqlValueExpression)check.GetLeft(), param);
				InvertComparison(ref op);
			}
			// The pair is usable only when both sides got a kind and the column side got a name. A
			// criterion shaped as neither column-vs-value nor column-vs-list leaves the kinds
			// untouched.
			return sqlName.GetKind() != ValueKind.Unknown && param.GetKind() != ValueKind.Unknown && sqlName.GetValue() != null;
		}

		/// <summary>
		/// Converts the given StatementType to its string equivalent. If the
		/// type is not recognized then "" is returned.
		/// </summary>
		/// <param name="type">The typeto convert.</param>
		/// <returns>The string version of the type.</returns>
		public static string GetStatementTypeName(StatementType type)
		{
			if (type == EvdeFen.Sql.StatementType.UNPARSED)
				return "UNPARSED";
			if (type == EvdeFen.Sql.StatementType.SELECT)
				return "SELECT";
			if (type == EvdeFen.Sql.StatementType.SELECTINTO)
				return "SELECTINTO";
			if (type == EvdeFen.Sql.StatementType.DELETE)
				return "DELETE";
			if (type == EvdeFen.Sql.StatementType.INSERT)
				return "INSERT";
			if (type == EvdeFen.Sql.StatementType.UPSERT)
				return "UPSERT";
			if (type == EvdeFen.Sql.StatementType.UPDATE)
				return "UPDATE";
			if (type == EvdeFen.Sql.StatementType.CACHE)
				return "CACHE";
			if (type == EvdeFen.Sql.StatementType.CHECKCACHE)
				return "CHECKCACHE";
			if (type == EvdeFen.Sql.StatementType.REPLICATE)
				return "REPLICATE";
			if (type == EvdeFen.Sql.StatementType.KILL)
				return "KILL";
			if (type == EvdeFen.Sql.StatementType.GETDELETED)
				return "GETDELETED";
			if (type == EvdeFen.Sql.StatementType.METAQUERY)
				return "METAQUERY";
			if (type == EvdeFen.Sql.StatementType.MEMORYQUERY)
				return "MEMORYQUERY";
			if (type == EvdeFen.Sql.StatementType.LOADMEMORYQUERY)
				return "LOADMEMORYQUERY";
			if (type == EvdeFen.Sql.StatementType.QUERYCACHE)
				return "QUERYCACHE";
			if (type == EvdeFen.Sql.StatementType.RESET)
				return "RESET";
			if (type == EvdeFen.Sql.StatementType.EXEC)
				return "EXEC";
			if (type == EvdeFen.Sql.StatementType.CALL)
				return "CALL";
			if (type == EvdeFen.Sql.StatementType.CREATE)
				return "CREATE";
			if (type == EvdeFen.Sql.StatementType.DROP)
				return "DROP";
			if (type == EvdeFen.Sql.StatementType.COMMIT)
				return "COMMIT";
			if (type == EvdeFen.Sql.StatementType.ROLLBACK)
				return "ROLLBACK";
			if (type == EvdeFen.Sql.StatementType.XML)
				return "XML";
			if (type == EvdeFen.Sql.StatementType.ALTERTABLE)
				return "ALTERTABLE";
			if (type == EvdeFen.Sql.StatementType.UNKNOWN)
				return "UNKNOWN";
			if (type == EvdeFen.Sql.StatementType.SP)
				return "SP";
			return "";
		}

		/// <summary>
		/// Swaps the operator if slanted a particular way. Method used to
		/// update relationship between the JSON values if they were swapped
		/// and an operator requires a certain order.
		/// </summary>
		/// <param name="check">Check to determine if the comparison type was slanted.</param>
		public static void InvertComparison(ref EvdeFen.Sql.ComparisonType check)
		{
			if (check == EvdeFen.Sql.ComparisonType.BIGGER)
				check = EvdeFen.Sql.ComparisonType.SMALLER;

			else if (check == EvdeFen.Sql.ComparisonType.SMALLER)
				check = EvdeFen.Sql.ComparisonType.BIGGER;

			else if (check == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL)
				check = EvdeFen.Sql.ComparisonType.SMALLER_EQUAL;

			else if (check == EvdeFen.Sql.ComparisonType.SMALLER_EQUAL)
				check = EvdeFen.Sql.ComparisonType.BIGGER_EQUAL;
		}

		/// <summary>
		/// Determine whether or not we need to deal with sub query support.
		/// </summary>
		/// <param name="stmt">Statement to verify.</param>
		/// <returns>Will return boolean value if the given statement is able to
		/// handle a sub query.</returns>
		public static bool HasSelectClause(EvdeFen.Sql.SqlStatement stmt)
		{
			if (stmt is SqlInsertStatement
			&& ((SqlInsertStatement)stmt).GetSelect() != null)
			{
				return true;
			}
			else if (stmt is SqlUpdateStatement
			&& ((SqlUpdateStatement)stmt).GetSelect() != null)
			{
				return true;
			}
			else if (stmt is SqlDeleteStatement
			&& ((SqlDeleteStatement)stmt).GetSelect() != null)
			{
				return true;
			}
			else if (stmt is EvdeFen.Sql.SqlUpsertStatement
			&& ((EvdeFen.Sql.SqlUpsertStatement)stmt).GetSelect() != null)
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// Determines whether or not an empty query should fail-fast.
		/// </summary>
		/// <param name="query">The query to check.</param>
		/// <param name="conn">The connection the query will be executed on.</param>
		/// <returns>Returns the value of the empty query check.</returns>
		public static bool RequiresRawExecution(EvdeFen.Sql.SQLQuery query, DataConnection conn)
		{
			bool passThrough = IsPassThroughQuery(conn, query);
			bool stProc = query.GetQuery().IsStoredProcedure();
			// Stored procedures always run raw. Other queries run raw only when they have no
			// parsed statement and are not pass-through.
			return stProc || (!passThrough && query.GetQuery().GetStatement() == null);
		}

		/// <summary>
		/// Determines whether or not pass-through is on and the query is not a
		/// pass-through query.
		/// </summary>
		/// <param name="conn">Connection to be checked to determine if pass-through is on or off.</param>
		/// <param name="query">Query associated with the statement needing to be checked.</param>
		/// <returns>Result of the check if pass-through is on and the query is not a pass-through query.</returns>
		public static bool IsPassThroughQuery(DataConnection conn, EvdeFen.Sql.SQLQuery query)
		{
			// Only command type 1 can be pass-through. Then either the connection setting or a
			// pass-through statement qualifies it.
			return (query.GetCommandType() == 1)
			&& (conn.GetBoolSetting() || (query.GetQuery().GetStatement() is EvdeFen.Sql.SqlPassThroughStatement));
		}

		/// <summary>
		/// Returns the replicate time check columns that apply to the given table.
		/// </summary>
		/// <param name="stack">The connection string holding the connection property.</param>
		/// <param name="cache">The source table to check with the replicate time
		/// check property values.</param>
		/// <param name="logger">The logger.</param>
		public static String[] GetReplicateColumns(EvdeFen.Sql.IDataConnection stack, EvdeFen.Sql.SqlTable cache, EvdeFen.Sql.ILogger logger)
		{
			String timestamps = StringHelper.NullToEmpty(stack.GetConnectionProperty("ReplicateTimeCheckColumns"), "");
			String replicateTimeCheckColumns;
			if (!(stack is DataConnection))
			{
				replicateTimeCheckColumns = StringHelper.Join(",", DataProvider.OptionBuilder.GetConfigAsStringArray((EvdeFen.Sql.DbOptions)124, new string[] { "" }));
			}
			else
			{
				replicateTimeCheckColumns = StringHelper.Join(",", ((DataConnection)stack).GetDbOptionStringsOr((EvdeFen.Sql.DbOptions)124, new string[] { "" }));
			}
			return ConnectionHelpers.GetColumnNamesWithLog(stack, cache, logger, timestamps, replicateTimeCheckColumns);
		}

		/// <summary>
		/// Returns the columns from the given option values that apply to the given table.
		/// </summary>
		/// <param name="stack">The connection string holding the connection property.</param>
		/// <param name="cache">The source table to check with the replicate time
		/// check property values.</param>
		/// <param name="logger">The logger.</param>
		/// <param name="timestamps">The replicate time check columns connection property value.</param>
		/// <param name="replicateTimeCheckColumns">The configured replicate time check columns.</param>
		public static String[] GetColumnNamesWithLog(EvdeFen.Sql.IDataConnection stack, EvdeFen.Sql.SqlTable cache, EvdeFen.Sql.ILogger logger, String timestamps, String replicateTimeCheckColumns)
		{
			string currCatalog = cache.GetCatalog();
			// A table with no catalog or schema of its own takes the connection's current catalog
			// and schema for the lookup.
			if (currCatalog == null)
				currCatalog = stack.GetCatalogName();
			string currSchema = cache.GetSchema();
			if (currSchema == null)
				currSchema = stack.GetSchemaName();
			string currTarget = cache.GetName();

			ItemCollection<string> timeData = new ItemCollection<string>();

			try
			{
				// Entries from the connection property and from the configured option are both
				// resolved, and their results are concatenated with the property's results first.
				ItemCollection<string> timestampsOutput = ConnectionHelpers.SplitQualifiedNames(timestamps, currCatalog, currSchema, currTarget, ',');
				ItemCollection<string> rtccOutput = ConnectionHelpers.SplitQualifiedNames(replicateTimeCheckColumns, currCatalog, currSchema, currTarget, ',');

				timeData.AddAll(timestampsOutput);
				timeData.AddAll(rtccOutput);
			}
			catch (System.Exception e)
			{
				if (logger != null)
					logger.Log(2, LogModule.MetaSchema, MessageFormatter.Format("Warning: {0}", StringHelper.GetMessage(e)));
			}

			return (String[])timeData.ToArrayOf(typeof(String));
		}

		/// <summary>
		/// Converts the given options into one object containing each unique
		/// catalog, schema, and target name.
		/// </summary>
		/// <param name="options">The input object containing catalog, schema,
		/// and target names in that order at [0][0], [0][1], and [0][2]
		/// respectfully and the value parsed at [1][0].</param>
		/// <param name="catalog">The default catalog to use when missing from the parsed values.</param>
		/// <param name="schema">The default schema to use when missing from the parsed values.</param>
		/// <param name="target">The target name used as part of the default
		/// pieces.</param>
		/// <param name="sep">The separator used between each value e.g. ',' or
		/// ';', etc.</param>
		/// <returns>The values parsed from the options.</returns>
		public static ItemCollection<string> SplitQualifiedNames(string options, string catalog, string schema, string target, char sep)
		{
			ConnectionStringParser st = new ConnectionStringParser(options);
			// Strict mode with the given separator splits "t1=a;b, t2=c" into one entry per table.
			// An entry without "=" is kept as plain text.
			st.SetStrictMode(true);
			st.SetKeySeparator(sep);

			ConnectionStringEntry parsed = st.ReadNextEntry();

			ItemCollection<string> queryList = new ItemCollection<string>();

			PropertyBag tupleColumnIndex = new PropertyBag();
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			while (parsed != null)
			{
				// look for [catalog].[schema].table.column format; meaning
				// there is a single dot connecting the strings
				if (parsed.Value == null)
				{
					queryList.Add(parsed.Text);
				}
				else
				{
					EvdeFen.Sql.SqlTable table = SqlTableParser.ParseTable(new EvdeFen.Sql.SqlTokenizer(parsed.Text));
					string columnTable = table.GetName();
					string column = StringHelper.Normalize(builder.BuildTable(EvdeFen.Sql.SqlTable.CreateBuilder(
					table.GetCatalog(), table.GetSchema(), columnTable).Build()));
					tupleColumnIndex.SetValue(column, parsed.Value);
				}

				parsed = st.ReadNextEntry();
			}

			// build fully qualified target e.g. catalog.schema.target, and look
			// for this composition within the possible , or ; separated
			// inputs containing the possible value
			string fullyQualified = StringHelper.Normalize(builder.BuildTable(EvdeFen.Sql.SqlTable.CreateBuilder(
			catalog, schema, target).Build()));
			// The lookup tries catalog.schema.target, then schema.target, then target alone, and
			// the first form present wins. All keys are normalized the same way, so formatting
			// differences do not matter.
			bool found = false;
			if (tupleColumnIndex.ContainsKey(fullyQualified))
			{
				found = true;
			}
			if (!found)
			{
				// look for schema.target format
				fullyQualified = StringHelper.Normalize(builder.BuildTable(EvdeFen.Sql.SqlTable.CreateBuilder(
				null, schema, target).Build()));
				if (tupleColumnIndex.ContainsKey(fullyQualified))
				{
					found = true;
				}
			}
			if (!found)
			{
				// look for target format
				fullyQualified = StringHelper.Normalize(builder.BuildTable(EvdeFen.Sql.SqlTable.CreateBuilder(
				target).Build()));
				if (tupleColumnIndex.ContainsKey(fullyQualified))
				{
					found = true;
				}
			}

			// check for other format combos
			if (found)
			{
				ItemCollection<string> partsFound = new ItemCollection<string>();

				// if we find multiple values (the , or ; separated)
				// then only the first one will count for this
				// function's input; then check to see if it is a
				// , or a ;
				string parts = (String)tupleColumnIndex.GetValue(fullyQualified);
				// A value such as "colA;colB" yields both columns, trimmed. A value without ';' is
				// returned as one entry.
				if (parts.Contains(";"))
				{
					string[] pieces = StringHelper.SplitTrimmed(parts, true, ";");
					if (pieces != null)
					{
						for (int i = 0; i < pieces.Length; i++)
							partsFound.Add(pieces[i]);
					}
				}
				else
				{
					partsFound.Add(parts);
				}

				return partsFound;
			}
			// When the table has no entry, only the entries written without "=" are returned, so
			// plain column names apply to every table.
			return queryList;
		}

		/// <summary>
		/// Converts the input string to its base value equivalents for timeout.
		/// </summary>
		/// <param name="option">The string to convert.</param>
		/// <param name="defaultValue">The default value in case the option is
		/// invalid or if not found.</param>
		/// <returns>The converted value as seconds.</returns>
		public static uint ParseConstraintFlag(string option, uint defaultValue)
		{
			if (StringHelper.IsNullOrEmpty(option))
			{
				return defaultValue;
			}

			// The comparison is exact and case-sensitive, and an unknown name falls through to
			// defaultValue.
			if (ConnectionPermissions.Name1.Equals(option))
				return ConnectionPermissions.Flag1;
			if (ConnectionPermissions.Name2.Equals(option))
				return ConnectionPermissions.Flag2;
			if (ConnectionPermissions.Name3.Equals(option))
				return ConnectionPermissions.Flag3;
			if (ConnectionPermissions.Name4.Equals(option))
				return ConnectionPermissions.Flag4;
			if (ConnectionPermissions.Name5.Equals(option))
				return ConnectionPermissions.Flag5;
			if (ConnectionPermissions.Name6.Equals(option))
				return ConnectionPermissions.Flag6;
			if (ConnectionPermissions.Name7.Equals(option))
				return ConnectionPermissions.Flag7;
			if (ConnectionPermissions.Name8.Equals(option))
				return ConnectionPermissions.Flag8;
			if (ConnectionPermissions.Name9.Equals(option))
				return ConnectionPermissions.Flag9;
			if (ConnectionPermissions.Name10.Equals(option))
				return ConnectionPermissions.Flag10;
			if (ConnectionPermissions.Name11.Equals(option))
				return ConnectionPermissions.Flag11;
			if (ConnectionPermissions.Name12.Equals(option))
				return ConnectionPermissions.Flag12;
			if (ConnectionPermissions.Name13.Equals(option))
				return ConnectionPermissions.Flag13;
			if (ConnectionPermissions.Name14.Equals(option))
				return ConnectionPermissions.Flag14;
			if (ConnectionPermissions.Name15.Equals(option))
				return ConnectionPermissions.Flag15;
			if (ConnectionPermissions.Name16.Equals(option))
				return ConnectionPermissions.Flag16;

			return defaultValue;
		}

		/// <summary>
		/// Returns the base string equivalents of the provided timeout.
		/// </summary>
		/// <param name="option">The value to convert to base string value.</param>
		/// <returns>The string equivalent or "" if not found.</returns>
		public static String FormatConstraintFlag(uint option)
		{
			if (option == ConnectionPermissions.Flag1)
				return ConnectionPermissions.Name1;
			if (option == ConnectionPermissions.Flag2)
				return ConnectionPermissions.Name2;
			if (option == ConnectionPermissions.Flag3)
				return ConnectionPermissions.Name3;
			if (option == ConnectionPermissions.Flag4)
				return ConnectionPermissions.Name4;
			if (option == ConnectionPermissions.Flag5)
				return ConnectionPermissions.Name5;
			if (option == ConnectionPermissions.Flag6)
				return ConnectionPermissions.Name6;
			if (option == ConnectionPermissions.Flag7)
				return ConnectionPermissions.Name7;
			if (option == ConnectionPermissions.Flag8)
				return ConnectionPermissions.Name8;
			if (option == ConnectionPermissions.Flag9)
				return ConnectionPermissions.Name9;
			if (option == ConnectionPermissions.Flag10)
				return ConnectionPermissions.Name10;
			if (option == ConnectionPermissions.Flag11)
				return ConnectionPermissions.Name11;
			if (option == ConnectionPermissions.Flag12)
				return ConnectionPermissions.Name12;
			if (option == ConnectionPermissions.Flag13)
				return ConnectionPermissions.Name13;
			if (option == ConnectionPermissions.Flag14)
				return ConnectionPermissions.Name14;
			if (option == ConnectionPermissions.Flag15)
				return ConnectionPermissions.Name15;
			if (option == ConnectionPermissions.Flag16)
				return ConnectionPermissions.Name16;

			return "";
		}

		/// <summary>
		/// Check to see if the given constraint exists. (Timeout checks only.)
		/// </summary>
		/// <param name="conn">The Connection.</param>
		/// <param name="constraint">The constraint to check.</param>
		public static bool HasConstraint(ConnectionBase conn, uint constraint)
		{
			// Every bit of the constraint must be set, so a combined mask passes only when the
			// connection has all of its bits.
			return (conn.GetConnectionFlags() & constraint) == constraint;
		}

		/// <summary>
		/// Check to see if the given constraint exists. Throws a exception if the constraint is missing.
		/// </summary>
		/// <param name="conn">The Connection.</param>
		/// <param name="constraint">The constraint to check.</param>
		/// <param name="info">Details to add to the error.</param>
		public static void RequireConstraint(ConnectionBase conn, uint constraint, String info)
		{
			if (!HasConstraint(conn, constraint))
			{
				String constraintStr = FormatConstraintFlag(constraint);
				throw DriverErrors.CreateUnsupported(ExceptionMessageBuilder.CreateRecord(
				"Unable to perform the operation \"{0}\" due to missing constraint \"{1}\".",
				info, constraintStr).WithSource(EvdeFen.Sql.ErrorSource.CORE).WithCode(ErrorCodes.CORE_OP_NOT_ALLOWED).BuildDefaults());
			}
		}

		/// <summary>
		/// Check to see if the given constraints exists. Throws a exception if a constraint is missing.
		/// </summary>
		/// <param name="conn">The Connection.</param>
		/// <param name="constraint">The constraints to check.</param>
		/// <param name="info">Details to add to the error.</param>
		public static void RequireConstraints(ConnectionBase conn, String constraint, String info)
		{
			if (constraint != null)
			{
				// Each comma-separated name is checked in order, and the first missing one throws.
				String[] constraints = StringHelper.SplitList(constraint, ",");
				foreach (String pieces in constraints)
				{
					// An unrecognized name in the list falls back to Flag1, so it is checked as
					// that constraint instead of being rejected.
					uint value = ParseConstraintFlag(pieces, ConnectionPermissions.Flag1);
					RequireConstraint(conn, value, info);
				}
			}
		}

		/// <summary>
		/// Checks to see if the given schema table is a view.
		/// </summary>
		/// <param name="schema">The schema.</param>
		/// <returns>True if the table is a View.</returns>
		public static bool IsViewTable(IDocumentStore schema)
		{
			return ConnectionHelpers.HasTableType(schema, "VIEW");
		}


		/// <summary>
		/// Checks to see if the given type is of the table type in the given
		/// schema table.
		/// </summary>
		/// <param name="schema">The schema table.</param>
		/// <param name="type">The value to check</param>
		/// <returns>True if the table row's table type column is the same as the given type.</returns>
		public static bool HasTableType(IDocumentStore schema, String type)
		{
			bool retValue = false;
			int count = schema.GetCount("TableType");
			// A schema without any TableType rows is treated as matching every type, so
			// IsViewTable returns true for it as well.
			if (count > 0)
			{
				for (int i = 0; i < count; i++)
				{
					string currentType = schema.GetValueAt("TableType", i);
					if (StringHelper.IsKeyMatch(type, currentType))
					{
						retValue = true;
						break;
					}
				}
			}
			else
			{
				// if there is no table type then assume it is
				// valid, since it is probably in reference to the
				// metadata construct table rows most likely tables
				retValue = true;
			}
			return retValue;
		}

		/// <summary>
		/// Retrieves the source schemas of any call lookups that need them.
		/// </summary>
		/// <param name="connection">The DataConnection instance that loaded the schema being cached.</param>
		/// <param name="query">The SQL query that was used to generate the
		/// returned schema.</param>
		public static void FillColumnMetadata(DataConnection connection, EvdeFen.Sql.SqlParser query)
		{
			EvdeFen.Sql.IDataAccess via = connection.CreateLoggedDataAccess();
			KeyedMap<String, ColumnCollection> metaSchemas = new KeyedMap<string, ColumnCollection>();

			// The access chain is walked only until the first scripted access. Only that one is
			// asked for source schemas, and the loop stops there even if fetching failed.
			while (via != null)
			{
				if (via is ScriptedDataAccess)
				{
					try
					{
						ScriptedDataAccess cacheAwareVia = new ScriptedDataAccess(connection, null);
						EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> sources =
						EvdeFen.Sql.SqlUtilities.GetSourceTables(query.GetStatement());
						foreach (EvdeFen.Sql.SqlTable sourceTable in sources)
						{
							EvdeFen.Sql.ColumnInfo[] sourceSchema = cacheAwareVia.GetColumns(
							sourceTable.GetCatalog(), sourceTable.GetSchema(), sourceTable.GetName(), null);
							if (sourceSchema != null)
							{
								metaSchemas.Set(sourceTable.GetName(), new ColumnCollection(sourceSchema));
							}
						}
					}
					catch (System.Exception )
					{
						// ok if we can't retrieve it
						// it will be done a different way
					}
					// quit now
					break;
				}

				via = via.GetNext();
			}

			MetadataModifier sModule = new MetadataModifier(connection, metaSchemas);
			sModule.Modify(query);
		}

		/// <summary>
		/// Given the name of a table, returns an array of metaschema columns
		/// for each of the indexes (ordinals) in the specified table, taking
		/// wildcards into account.
		/// </summary>
		/// <param name="sourceDataConnection">Connection to the source data.</param>
		/// <param name="catalogName">Name of catalog.</param>
		/// <param name="schemaName">Name of schema.</param>
		/// <param name="tableName">Name of table.</param>
		/// <returns>Array of IndexInfo objects for the specified table.</returns>
		public static EvdeFen.Sql.IndexInfo[] GetIndexInfos(DataConnection sourceDataConnection, string catalogName,
		string schemaName, string tableName)
		{
			ConnectionFlags ctx = new ConnectionFlags();
			ctx.UseCache = true;
			ctx.ValidateInput = false;
			ctx.TrackChanges = false;
			EvdeFen.Sql.ColumnInfo[] columnInfo = sourceDataConnection.GetColumns2(catalogName, schemaName, tableName, ctx);

			IndexCollection indexes = new IndexCollection();
			KeyedMap<string, int> indexCounts = new KeyedMap<string, int>();
			for (int i = 0; i < columnInfo.Length; i++)
			{
				EvdeFen.Sql.ColumnInfo column = columnInfo[i];
				// Only key columns produce entries. GetIndexName names every key column
				// "..._PRIMARYKEY_INDEX", so all of them share one index name.
				if (!column.GetIsKey())
					continue;

				// value holds increments number for each column per given index name
				string idxName = GetIndexName(column);
				int origOrdinal;
				// Ordinals count from 0 within an index name. Three key columns of the same table
				// get 0, 1 and 2 in column order.
				if (indexCounts.ContainsKey(idxName))
				{
					origOrdinal = indexCounts.Get(idxName) + 1;
				}
				else
				{
					origOrdinal = 0;
				}
				indexCounts.Set(idxName, origOrdinal);
				EvdeFen.Sql.IndexInfo idx = new EvdeFen.Sql.IndexInfo(column.GetCatalogName(),
				column.GetSchemaName(), column.GetTableName(), idxName,
				column.GetColumnName(),
				true/*unique*/, true/*pk*/, 3,
				"A"/*ascending*/, origOrdinal, null /*no filter*/);
				indexes.AddItem(idx);
			}

			return indexes.ToArray();
		}

		/// <summary>
		/// Initializes the given httpData object from the given AbstractConnection's properties
		/// </summary>
		/// <param name="connection">The connection to copy properties from</param>
		/// <returns>SettingsProvider object, which will be set to use keepalives or not</returns>
		public static SettingsProvider CreateHttpSettings(DataConnection connection)
		{
			return BuildHttpSettings(connection, true);
		}

		/// <summary>
		/// Initializes the given httpData object from the given AbstractConnection's properties
		/// </summary>
		/// <param name="connection">The connection to copy properties from</param>
		/// <param name="clearCustomHeaders">If true, the headers won't be copied.  This is used by stored procedures to ensure we don't add duplicate headers.</param>
		/// <returns>SettingsProvider object, which will be set to use keepalives or not</returns>
		public static SettingsProvider BuildHttpSettings(DataConnection connection, bool clearCustomHeaders)
		{
			SettingsProvider httpData = new SettingsProvider();
			// Keep-alive is on unless UseHTTPKeepAlive parses as false.
			httpData.SetKeepAlive(StringHelper.ParseBool(connection.GetConnectionProperty("UseHTTPKeepAlive"), true));

			String url = connection.GetConnectionProperty("url");
			if (!StringHelper.IsNullOrEmpty(url))
			{
				if (!url.ToLower().StartsWith("http://") && !url.ToLower().StartsWith("https://"))
				{
					throw ExceptionFactory.Create(ExceptionFactory.InvalidUrl);
				}

				httpData.SetUrl(url);
			}

			httpData.SetConnectionId(connection.GetConnectionId());
			httpData.SetConnectionKey(connection.BuildConnectionString());
			httpData.SetSslSettings(SslConfigurator2.GetConnectionSettings(connection));
			httpData.SetTimeout(StringHelper.ParseInt(connection.GetConnectionProperty("Timeout"), httpData.GetTimeout()));
			httpData.SetProxyServer(connection.GetConnectionProperty("ProxyServer"));
			httpData.SetProxyAutoDetect(connection.GetConnectionProperty("ProxyAutoDetect"));
			httpData.SetProxyPort(StringHelper.ParseInt(connection.GetConnectionProperty("ProxyPort"), 0));
			httpData.SetProxyUser(connection.GetConnectionProperty("ProxyUser"));
			httpData.SetProxyPassword(connection.GetConnectionProperty("ProxyPassword"));
			httpData.SetProxySslType(StringHelper.NullToEmpty(connection.GetConnectionProperty("ProxySSLType"), "auto"));
			httpData.SetProxyAuthScheme(connection.GetConnectionProperty("ProxyAuthScheme"));
			httpData.SetProxyExceptions(connection.GetConnectionProperty("ProxyExceptions"));
			httpData.SetFirewallServer(connection.GetConnectionProperty("FirewallServer"));
			httpData.SetFirewallPort(StringHelper.ParseInt(connection.GetConnectionProperty("FirewallPort"), 0));
			httpData.SetFirewallUser(connection.GetConnectionProperty("FirewallUser"));
			httpData.SetFirewallPassword(connection.GetConnectionProperty("FirewallPassword"));
			httpData.SetFirewallType(StringHelper.NullToEmpty(connection.GetConnectionProperty("FirewallType"), ""));

			// SSLServerCert takes precedence, and SSLCert is used only when it is empty.
			String serverCert = connection.GetConnectionProperty("SSLServerCert");
			if (StringHelper.IsNullOrEmpty(serverCert))
				serverCert = connection.GetConnectionProperty("SSLCert");
			httpData.SetServerCertificate(serverCert);
			httpData.SetClientCertificate(connection.GetConnectionProperty("SSLClientCert"));
			httpData.SetClientCertificatePassword(connection.GetConnectionProperty("SSLClientCertPassword"));
			// An empty client certificate subject becomes "*".
			httpData.SetClientCertificateSubject(StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("SSLClientCertSubject")) ?
			"*" : connection.GetConnectionProperty("SSLClientCertSubject"));
			httpData.SetClientCertificateType(connection.GetConnectionProperty("SSLClientCertType"));
			httpData.SetHttpVersion(connection.GetConnectionProperty("httpverion"));
			if (connection.GetDbOption(EvdeFen.Sql.DbOptions.HttpInBufferSize) != null)
			{
				httpData.SetInBufferSize((int)connection.GetDbOption(EvdeFen.Sql.DbOptions.HttpInBufferSize));
			}

			httpData.SetLocalHost(connection.GetConnectionProperty("localhost"));
			httpData.SetUserAgent(connection.GetConnectionProperty("UserAgent"));

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("RetryStatusCodes")))
			{
				string[] parts = StringHelper.SplitList(connection.GetConnectionProperty("RetryStatusCodes"), ",");
				int[] res = new int[parts.Length];
				for (int i = 0; i < parts.Length; i++)
					res[i] = StringHelper.ToInt(parts[i]);
				httpData.SetRetryStatusCodes(res);
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("KeyNotFoundStatusCodes")))
			{
				string[] parts = StringHelper.SplitList(connection.GetConnectionProperty("KeyNotFoundStatusCodes"), ",");
				int[] res = new int[parts.Length];
				for (int i = 0; i < parts.Length; i++)
					res[i] = StringHelper.ToInt(parts[i]);
				httpData.SetKeyNotFoundStatusCodes(res);
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("PlatformErrors")))
			{
				httpData.SetPlatformErrors(StringHelper.SplitList(connection.GetConnectionProperty("PlatformErrors"), ","));
			}

			// Custom headers are copied only when clearCustomHeaders is true. The splitting rules
			// are the same as in AddConnectionOptions.
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("customheaders")) && clearCustomHeaders)
			{
				// first replace all \r\n with actual line breaks
				string[] headers = StringHelper.SplitByChar(StringHelper.ReplaceAll(connection.GetConnectionProperty("customheaders"), "\\r\\n", "\n"), '\n');
				// next turn all name-value pairs into the header
				for (int i = 0; i < headers.Length; i++)
				{
					headers[i] = headers[i].Replace("\r", "");
					int colon = headers[i].IndexOf(':');
					if (colon > 0 && headers[i].Length > colon + 1)
					{
						String key = headers[i].Substring(0, colon);
						if (headers[i][colon + 1] == ' ')
						{
							colon++;
						}
						String value = headers[i].Substring(colon + 1);

						httpData.AddHeader(key, value);
					}
				}
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("charset")))
			{
				httpData.SetCharset(connection.GetConnectionProperty("charset"));
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("retryoncommonerror")))
			{
				httpData.SetRetryOnCommonError(StringHelper.ParseBool(connection.GetConnectionProperty("retryoncommonerror"), true));
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("platformerrors")))
			{
				string[] platformErrors = StringHelper.SplitCsv(connection.GetConnectionProperty("platformerrors"), true);
				httpData.SetPlatformErrors(platformErrors);
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("encodingsensitiveattributes")))
			{
				httpData.SetEncodingSensitiveAttributes(StringHelper.ParseBool(connection.GetConnectionProperty("encodingsensitiveattributes"), false));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("encodingsensitivepostdata")))
			{
				httpData.SetEncodingSensitivePostData(StringHelper.ParseBool(connection.GetConnectionProperty("encodingsensitivepostdata"), false));
			}

			httpData.SetTestFile(connection.GetConnectionProperty("HTTPTestFile"));
			httpData.SetTestFileIsByteData(StringHelper.ParseBool(connection.GetConnectionProperty("HttpTestFileIsByteData"), httpData.GetTestFileIsByteData()));

			String genHTTPTestFile = connection.GetConnectionProperty("GenerateHTTPTestFile");
			String genTestFileParams = connection.GetConnectionProperty("GenerateHTTPTestFileParams");

			if (!StringHelper.IsNullOrEmpty(genHTTPTestFile))
			{
				String streamDir = GetStreamDirectory(connection);
				httpData.SetGeneratedTestFile(HttpTestConfig.Parse(genHTTPTestFile, streamDir, genTestFileParams));
			}

			httpData.SetUser(connection.GetConnectionProperty("user"));
			httpData.SetPassword(connection.GetConnectionProperty("password"));
			// if the application chose to use NTLMv1 instead of NTLMv2
			httpData.SetUseNtlmV1(connection.GetBoolProperty("UseNTLMv1", false));

			httpData.SetAuthScheme(connection.GetConnectionProperty("authscheme"));
			httpData.SetKerberosSpn(connection.GetConnectionProperty("kerberosspn"));
			httpData.SetKerberosRealm(connection.GetConnectionProperty("KerberosRealm"));
			httpData.SetKerberosKdc(connection.GetConnectionProperty("KerberosKDC"));
			httpData.SetKerberosServiceRealm(connection.GetConnectionProperty("KerberosServiceRealm"));
			httpData.SetKerberosServiceKdc(connection.GetConnectionProperty("KerberosServiceKDC"));
			httpData.SetKerberosToken(connection.GetConnectionProperty("kerberostoken"));

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("KerberosTicketCache")))
			{
				httpData.SetKerberosTicketCache(connection.GetConnectionProperty("KerberosTicketCache"));
			}
			else
			{
				string krb5ccnameEnvVarVal = GetEnvironmentVariableOrDefault("KRB5CCNAME", null, connection.GetLogger());
				if (!StringHelper.IsNullOrEmpty(krb5ccnameEnvVarVal) && StringHelper.PathExists(krb5ccnameEnvVarVal))
				{
					httpData.SetKerberosTicketCache(krb5ccnameEnvVarVal);
				}
			}

			httpData.SetKerberosKeytabFile(connection.GetConnectionProperty("kerberoskeytabfile"));
			httpData.SetKerberosEncryptionTypes(StringHelper.RegexReplace(connection.GetConnectionProperty("KerberosEncryptionTypes"), @"\s", ""));
			httpData.SetKerberosUseTcp(StringHelper.ToBool(connection.GetConnectionProperty("KerberosUseTCP"), true));

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("cookies")))
			{
				String[] cookies = StringHelper.SplitByChar(connection.GetConnectionProperty("cookies"), ';');
				for (int i = 0; i < cookies.Length; i++)
				{
					String cookie = cookies[i].Trim();
					if (cookie.IndexOf('=') > -1) // The equal char is in a valid place in the cookie string.
					{
						String key = StringSlicer.Slice(cookie, 0, cookie.IndexOf('='));
						String value = "";
						if (cookie.IndexOf('=') < cookie.Length - 1) // There is data after the equal char.
							value = StringSlicer.Slice(cookie, cookie.IndexOf('=') + 1);

						httpData.AddCookie(key, value);
					}
				}
			}

			// HTTP logging and the sensitive-parameter list are set only when Verbosity is given.
			// Without it, the logger, log file and hiding flags are never applied.
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("Verbosity")))
			{
				httpData.SetLogger(connection.GetLogger());
				httpData.SetLogFile(connection.GetConnectionProperty("Logfile"));
				httpData.SetVerbosity(connection.GetConnectionProperty("Verbosity"));
				httpData.SetHideRequest(StringHelper.ParseBool(connection.GetConnectionProperty("hidingrequest"), false));
				httpData.SetHideResponse(StringHelper.ParseBool(connection.GetConnectionProperty("hidingresponse"), false));
				SqlTextBuilder sensitivePropApi = new SqlTextBuilder();
				foreach (string sensitiveProp in ConnectionSettings2.SecretKeys())
				{
					if (sensitivePropApi.Length() > 0)
						sensitivePropApi.Append(",");
					sensitivePropApi.Append(sensitiveProp);
				}
				foreach (string sensitiveProp in ConnectionSettings2.PasswordKeys())
				{
					if (sensitivePropApi.Length() > 0)
						sensitivePropApi.Append(",");
					sensitivePropApi.Append(sensitiveProp);
				}
				if (!StringHelper.IsNullOrEmpty(sensitivePropApi.ToString()))
				{
					httpData.SetSensitiveParameters(sensitivePropApi.ToString());
					// With basic auth, the Authorization header is also masked, because
					// credentials travel there and not in the URL.
					if (httpData.GetAuthScheme() != null && StringHelper.IsKeyMatch(httpData.GetAuthScheme(), "basic"))
					{
						// Add the expected sensitive http headers, since they are not listed as sensitive in the url 
						httpData.GetSensitiveHeaders().Add("Authorization");
					}
				}
			}

			String recordToFile = connection.GetConnectionProperty("recordtofile");
			if (!StringHelper.IsNullOrEmpty(recordToFile))
			{
				httpData.AddOtherSetting("RecordToFile=\"" + recordToFile + "\"");
			}
			// The internal security API takes precedence, and the managed API is added only when
			// the internal one is off.
			if (StringHelper.ParseBool(connection.GetConnectionProperty("UseInternalSecurityAPI"), false))
			{
				httpData.AddOtherSetting("UseInternalSecurityAPI=true");
			}
			else if (StringHelper.ParseBool(connection.GetConnectionProperty("UseManagedSecurityAPI"), false))
			{
				httpData.AddOtherSetting("UseManagedSecurityAPI=true");
			}
			if (StringHelper.ParseBool(connection.GetConnectionProperty("UsePlatformHTTP"), false))
			{
				httpData.AddOtherSetting("UsePlatformHTTPClient=true");
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("SSLEnabledProtocols")))
			{
				httpData.AddOtherSetting("SSLEnabledProtocols=" + connection.GetConnectionProperty("SSLEnabledProtocols"));
			}
			if (StringHelper.ParseBool(connection.GetConnectionProperty("PreAuthenticate"), false))
			{
				httpData.AddOtherSetting("PreAuthenticate=true");
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("PostDataAfterNegotiate")))
			{
				// Putting this in the URL so it isn't also saved to the datafile that tracks changes to the connection properties
				httpData.AddOtherSetting("PostDataAfterNegotiate=" + StringHelper.ParseBool(connection.GetConnectionProperty("PostDataAfterNegotiate"), true));
			}

			// Putting this in the URL so it isn't also saved to the datafile that tracks changes to the connection properties
			httpData.AddOtherSetting("AlwaysFireStartTransfer=" + StringHelper.ParseBool(connection.GetConnectionProperty("AlwaysFireStartTransfer"), true));


			ItemCollection<string> propNames = connection.ListConnectionPropertyNames();
			using (ItemEnumerator<string> e = propNames.GetItemEnumerator())
			{
				while (e.MoveNext())
				{
					String propName = e.Current;
					if (propName != null && propName.StartsWith("intconfig"))
					{
						String intConfigPropName = StringSlicer.Slice(propName, "IntConfig".Length);
						String intConfigPropValue = connection.GetConnectionProperty(propName);
						if (!StringHelper.IsNullOrEmpty(intConfigPropName) && !StringHelper.IsNullOrEmpty(intConfigPropValue))
						{
							httpData.AddOtherSetting(intConfigPropName + "=" + intConfigPropValue);
						}
						else
						{
							// As in AddConnectionOptions, an empty intconfig name or value is an
							// error, here raised with the HTTP source and its own code.
							throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.HTTP, ErrorCodes.CORE_CONNECTION_CONFIG, "Internal config name and value cannot be empty.");
						}
					}
				}
			}

			return httpData;
		}

		/// <summary>
		/// Determines if the given query metadata request is of the full
		/// meta data variety.
		/// </summary>
		/// <param name="connection">The connection to use when pulling the query meta data option.</param>
		/// <param name="requestedInformation">The requested information type.</param>
		/// <returns>True if the requested information is among the query full
		/// meta data options.</returns>
		public static bool HasFullMetadataOption(ConnectionBase connection, string requestedInformation)
		{
			// The match ignores case, and an unset option means no full-metadata request matches.
			string[] qfmd = connection.GetDbOptionStringsOr(EvdeFen.Sql.DbOptions.QueryFullMetadata, null);
			return qfmd != null && qfmd.Length > 0 && StringHelper.IndexOfIgnoreCase(qfmd, requestedInformation) > -1;
		}

		/// <summary>
		/// Generates an index name using (and index by) MySQL conventions:
		/// CATALOG_SCHEMA_TABLE_NAMEORCOL_INDEX, where the column name is
		/// replaced by "PRIMARYKEY" for a primary key index.
		/// </summary>
		/// <param name="column">The column info to build the Index name off of.</param>
		/// <returns>The String value of the built index name.</returns>
		public static string GetIndexName(EvdeFen.Sql.ColumnInfo column)
		{
			// For key columns, "PRIMARYKEY" replaces the column name. Catalog "c", schema "s" and
			// table "t" give "C_S_T_PRIMARYKEY_INDEX".
			return ConnectionHelpers.FormatIndexName(column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetIsKey() ? "PRIMARYKEY" : column.GetColumnName());
		}

		/// <summary>
		/// This name is a standardized between drivers, so we can join across
		/// on the INDEX_DETAILS metatable
		/// </summary>
		/// <param name="catalog">The catalog.</param>
		/// <param name="schema">The schema.</param>
		/// <param name="tableName">Name of the table.</param>
		/// <param name="nameOrKey">The name of the column, if a simple index, or
		/// PRIMARYKEY for the primary key.</param>
		/// <returns>The composition of the catalog, schema, and table names with
		/// the column or primary key on the end.</returns>
		public static string FormatIndexName(string catalog, string schema, string tableName, string nameOrKey)
		{
			SqlTextBuilder sb = new SqlTextBuilder();
			// Empty catalog or schema parts are omitted together with their underscore, so table
			// "t" and column "x" alone give "T_X_INDEX".
			if (!StringHelper.IsNullOrEmpty(catalog))
				sb.Append(catalog).Append("_");
			if (!StringHelper.IsNullOrEmpty(schema))
				sb.Append(schema).Append("_");
			sb.Append(tableName).Append("_").Append(nameOrKey).Append("_INDEX");
			String name = sb.ToString().ToUpper();

			// Dots are replaced after upper-casing, so table "a.b" gives "A_B_..." and the name
			// stays joinable as a single identifier.
			if (StringHelper.ContainsText(name, ".", false))
			{
				// no periods allowed in index names
				name = StringHelper.ReplaceAll(name, ".", "_");
			}

			return name;
		}

		/// <summary>
		/// Returns the hash using the MD5 algorithm of the given input.
		/// </summary>
		/// <param name="input">The input to hash.</param>
		/// <returns>The hashed input using the MD5 algorithm.</returns>
		public static byte[] ComputeMd5Hash(byte[] input)
		{
			return ComputeHash("MD5", input);
		}

		/// <summary>
		/// Returns the hash using the given algorithm of the given input.
		/// </summary>
		/// <param name="algorithm">The algorithm to produce the hash with.</param>
		/// <param name="input">The input to hash.</param>
		/// <returns>The hashed input using the given algorithm.</returns>
		public static byte[] ComputeHash(string algorithm, byte[] input)
		{
			try
			{
				HashAlgorithm digester = new HashAlgorithm();
				// Hyphenated names are rewritten to the underscore or compact forms passed to
				// SetAlgorithm. Other names, such as "MD5", pass through unchanged.
				if (StringHelper.IsKeyMatch(algorithm, "SHA-1"))
					algorithm = "SHA1";
				else if (StringHelper.IsKeyMatch(algorithm, "SHA-256"))
					algorithm = "SHA256";
				else if (StringHelper.IsKeyMatch(algorithm, "SHA-384"))
					algorithm = "SHA384";
				else if (StringHelper.IsKeyMatch(algorithm, "SHA-512"))
					algorithm = "SHA512";
				else if (StringHelper.IsKeyMatch(algorithm, "SHA3-224"))
					algorithm = "SHA3_224";
				else if (StringHelper.IsKeyMatch(algorithm, "SHA3-256"))
					algorithm = "SHA3_256";
				else if (StringHelper.IsKeyMatch(algorithm, "SHA3-384"))
					algorithm = "SHA3_384";
				else if (StringHelper.IsKeyMatch(algorithm, "SHA3-512"))
					algorithm = "SHA3_512";
				digester.SetHexOutput(false);
				digester.SetAlgorithm(algorithm);
				digester.Update(input);
				digester.Finish();

				return digester.GetResult();
			}
			catch (System.Exception e)
			{
				// Any hashing failure, including an unknown algorithm name, is wrapped in one
				// exception type.
				throw new ConnectionTestException(e);
			}
		}

		/// <summary>
		/// Generates random bytes of the given length.
		/// </summary>
		/// <param name="val">Number of bytes to generate.</param>
		/// <returns>The generated bytes.</returns>
		public static byte[] GenerateRandomBytes(int val)
		{
			RandomSource result = new RandomSource();
			result.SetLength(val);
			result.SetMode(3);
			result.Generate();

			return result.GetBytes();
		}

		/// <summary>
		/// Returns the foreign keys declared by the reference of the given column.
		/// </summary>
		/// <param name="column">Main column.</param>
		/// <param name="idxMap">Index map of the tables.</param>
		/// <returns>Array of foreign keys</returns>
		public static EvdeFen.Sql.ForeignKeyInfo[] ParseForeignKeys(EvdeFen.Sql.ColumnInfo column, PropertyBag idxMap)
		{
			// Foreign key constraint should be specified in the format
			// [CATALOG.][SCHEMA.]TABLE.COLUMN[=INDEX][, [CATALOG.][SCHEMA.]TABLE.COLUMN[=INDEX]]...
			string fkConstraint = column.GetReference();
			if (!StringHelper.IsNullOrEmpty(fkConstraint))
			{
				ForeignKeyCollection fks = new ForeignKeyCollection();
				SqlTokenizer t = new EvdeFen.Sql.SqlTokenizer(fkConstraint);
				while (true)
				{
					string index = null;
					EvdeFen.Sql.SqlCollection<string> idsFound = new EvdeFen.Sql.SqlCollection<string>(4);

					// The = sign always indicates the index name, if present
					EvdeFen.Sql.SqlToken temp = t.NextIdentifier();
					// Looking ahead for "=" tells "IDX=T.C" apart from "T.C". The token before "="
					// is taken as the index name, and then the "=" is consumed.
					EvdeFen.Sql.SqlToken t2 = t.LookaheadToken2();
					if (t2.Kind == EvdeFen.Sql.TokenKind.Operator
					&& t2.Value.Equals("="))
					{
						index = temp.Value;
						// Normalize the two tokens
						t.NextToken();
						temp = t.NextIdentifier();
					}

					// Dotted identifiers are collected until a token other than a dot follows.
					// That token is kept in temp and decides below whether another reference
					// follows after a comma.
					do
					{
						idsFound.Add(temp.Value);
						temp = t.LookaheadToken2();
						if (!temp.Equals(EvdeFen.Sql.SqlToken.Dot))
							break;
						t.NextToken();
						temp = t.NextIdentifier();
						if (temp == null || temp.IsEmpty())
							break;
					} while (true);

					// Trim only what we need
					string catalog = null;
					string schema = null;
					string table = null;
					string column2 = null;
					int nids = idsFound.Size();
					// The parts are assigned from the right. "C" is a column, "T.C" is table and
					// column, and four parts fill catalog, schema, table and column. Parts beyond
					// four are ignored.
					if (nids > 0)
						column2 = idsFound.Get(nids - 1);
					if (nids > 1)
						table = idsFound.Get(nids - 2);
					if (nids > 2)
						schema = idsFound.Get(nids - 3);
					if (nids > 3)
						catalog = idsFound.Get(nids - 4);

					// Generate an index if one wasn't provided
					String pkName = ColumnFactory.BuildPrimaryKeyName(catalog, schema, table, column2);
					if (StringHelper.IsNullOrEmpty(index))
					{
						index = ColumnFactory.BuildForeignKeyName(column, catalog, schema, table, column2);
					}

					// Index counter
					short seq = 1;
					// The sequence number is cumulative per index name across calls that share
					// idxMap. The first key under "IDX" gets 1, and the next one gets 2.
					if (idxMap.ContainsKey(index))
					{
						seq += (short)idxMap.GetValue(index);
					}
					idxMap.SetValue(index, seq);

					// Build the fk
					fks.AddItem(new EvdeFen.Sql.ForeignKeyInfo(seq, catalog, schema,
					table, column2, column.GetCatalogName(),
					column.GetSchemaName(), column.GetTableName(), column.GetColumnName(),
					pkName, index, 7, null));

					// A comma continues with the next reference. Any other token ends parsing, and
					// the rest of the text is ignored.
					if (temp != null && temp.Value.Equals(","))
						t.NextToken();
					else
						break;
				}
				return fks.ToArray();
			}
			// A column without a reference returns the shared empty array instead of a new one.
			return ColumnFactory.EmptyForeignKeys;
		}

		/// <summary>
		/// Used within plugins to resolve the fullPath of a file found in
		/// the resources subdirectory of the product
		/// </summary>
		/// <param name="fileName">Name of the file within the plugins
		/// resources subdirectory</param>
		/// <returns>Full path including filename of the source file</returns>
		public static string BuildTestFilePath(string fileName)
		{
			// First look up the location of the testfiles - we need this to build our absolute paths
			string testfilesPath = StringHelper.NullToEmpty(GetEnvironmentVariableOrDefault("testfilespath", "C:\\dev\\tests", null), "C:\\dev\\tests");
			if (!testfilesPath.EndsWith("\\"))
			{
				testfilesPath = testfilesPath + "\\";
			}

			String currentVersion = GetVersionFolder();

			// Build the full path of the file
			return testfilesPath + currentVersion + "\\" + fileName;
		}

		/// <summary>
		/// Gets the version of this assembly as current. Uses the first sub-component to substr down to v25 and not 25.1.
		/// </summary>
		public static string GetVersionFolder()
		{
			// The folder name is "v" plus everything before the first dot, so "25.0.9539.0"
			// becomes "v25". A version string with no dot would make IndexOf return -1, so the
			// slice end has to be checked before this format changes.
			string versionString = "25.0.9539.0";
			return "v" + StringSlicer.Slice(versionString, 0, versionString.IndexOf('.'));
		}

		/// <summary>
		/// Retrieves a reference to the fileutil plugin module that is
		/// linked to the given meta data instance.
		/// </summary>
		/// <param name="instance">The meta data instance holding a
		/// connection to the module.</param>
		/// <returns>The meta data instance or null if not found.</returns>
		public static FileUtilityProvider GetFileUtilFromContext(IDocumentStore instance)
		{
			// This cast assumes the context's "connection" object is a DataConnection. A missing
			// connection throws here, unlike in GetLoggerFromContext.
			return (FileUtilityProvider)((DataConnection)instance.GetObject("connection")).GetResultCache().GetModule("fileutil");
		}

		/// <summary>
		/// Retrieves a reference to the fileutil plugin module that is
		/// linked to the given connection.
		/// </summary>
		/// <param name="connection">The connection.</param>
		/// <returns>The connection or null if not found.</returns>
		public static FileUtilityProvider GetFileUtilFromConnection(DataConnection connection)
		{
			return (FileUtilityProvider)(connection.GetResultCache().GetModule("fileutil"));
		}

		/// <summary>
		/// Retrieves a reference to the Logger that is linked to the given
		/// meta data instance.
		/// </summary>
		/// <param name="instance">The meta data instance holding a
		/// connection to the Logger.</param>
		/// <returns>The meta data instance or null if not found.</returns>
		public static EvdeFen.Sql.ILogger GetLoggerFromContext(IDocumentStore instance)
		{
			EvdeFen.Sql.IDataConnection connection = (EvdeFen.Sql.IDataConnection)instance.GetObject("connection");
			// A missing connection gives null instead of throwing.
			return (connection == null) ? null : connection.GetLogger();
		}

		/// <summary>
		/// Retrieves a referenece to the UserDataRegistry that is
		/// linked to the given connection. This method is to
		/// be used only by a module plugin.
		/// </summary>
		/// <param name="instance">Meta data instance holding a
		/// connection to the Logger.</param>
		/// <returns>The meta data instance or null if not found.</returns>
		public static ConnectionContext2 GetPoolFromContext(IDocumentStore instance)
		{
			DataConnection connection = (DataConnection)instance.GetObject("connection");
			return (connection == null) ? null : connection.GetDialectHints();
		}

		/// <summary>
		/// Looks up the given environment variable from an OS environment
		/// variable and returns it. If an error occurs while reading the
		/// variable, it returns defaultVal.
		/// </summary>
		/// <param name="envName">The name of the environment variable to look up</param>
		/// <param name="defaultVal">The default value if the system cannot get the value provided</param>
		/// <param name="logger">The EvdeFen.Sql.ILogger to log potential error messages to</param>
		/// <returns>A string value of the given environment variable specified.</returns>
		public static string GetEnvironmentVariableOrDefault(string envName, string defaultVal, EvdeFen.Sql.ILogger logger)
		{
			string retval;
			try
			{
				// The default is used only when the lookup throws. A variable that is simply unset
				// returns null, not defaultVal, so callers that need a value must still check for
				// null.
				retval = System.Environment.GetEnvironmentVariable(envName);
			}
			catch (System.Exception e)
			{
				retval = defaultVal;
				if (logger != null)
					logger.Log(2, LogModule.InfoMessage,
					MessageFormatter.Format("Warning: {0}", StringHelper.GetMessage(e)));
			}
			return retval;
		}
	}
}
