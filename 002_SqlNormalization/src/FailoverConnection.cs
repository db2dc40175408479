/*
 * Wraps a connection, forwarding nearly every call to the inner connection while keeping its own
 * list of cluster servers and ports and an index into them. Setting Server or Port to more than
 * one value stores the list here and turns clustering on. GetConnectionProperty then answers
 * Server and Port from the current index. When a FailoverDataAccess call throws, ShouldFailover
 * decides whether that error, or one recorded earlier by OnDisconnected, is retryable. If so,
 * TrySwitchServer moves the index to the next server that passes a connection test.
 */
namespace SqlNormalization {
	using System;
	
	internal class FailoverConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, IBlobWriter {
		private ConnectionBase inner;
		private string sourceName;
		/// <summary>
		/// Position in servers, and in ports when that list is long enough. It is changed by
		/// TrySwitchServer, and by SetConnectionProperty when a shorter server list replaces the
		/// old one.
		/// </summary>
		private int serverIndex;
		/// <summary>
		/// Set true by SetConnectionProperty and never reset in this class. While false,
		/// ShouldFailover returns false.
		/// </summary>
		private bool clusterEnabled;
		/// <summary>
		/// When non-null, holds at least two entries, because single values are forwarded to the
		/// inner connection instead.
		/// </summary>
		private ItemCollection<string> ports;
		private ItemCollection<string> servers;
		/// <summary>
		/// Disconnect notice recorded by OnDisconnected. It is consulted when the thrown exception
		/// is not retryable itself, and cleared after a successful switch.
		/// </summary>
		private System.Exception pendingError;
        public FailoverConnection() {
        }
        public bool ShouldFailover(System.Exception exc, EvdeFen.Sql.IDataAccess iDataAccess) {
            bool switched;
			bool proceed = this.clusterEnabled;
			if (!proceed) {
				return false;
			}
			System.Exception innerException = exc;
			while (true) {
				// Walks the InnerException chain and stops at the first link that carries the
				// cluster retry behavior or is a ProviderException. For example, a wrapper whose
				// inner exception is a ProviderException stops on the second link. The switch is
				// then attempted, and the outer exception is used in the log message.
				proceed = (innerException == null ? false : !FailoverErrors.HasRetryBehavior2(innerException) && !(innerException is ProviderException));
				if (!proceed) {
					break;
				}
				innerException = innerException.InnerException;
			}
			proceed = innerException == null;
			if (!proceed) {
				switched = this.TrySwitchServer(exc, iDataAccess);
			} else {
				// Nothing in the chain was retryable. Fall back to a disconnect notice recorded
				// earlier, if it carries the retry behavior.
				proceed = (this.pendingError == null ? false : FailoverErrors.HasRetryBehavior2(this.pendingError));
				if (!proceed) {
					switched = false;
				} else {
					switched = this.TrySwitchServer(this.pendingError, iDataAccess);
				}
			}
			return switched;
        }

        public string GetCatalogName() {
            return this.inner.GetCatalogName();
        }

        public string GetSchemaName() {
            return this.inner.GetSchemaName();
        }

        public ItemCollection<string> ListConnectionPropertyNames() {
            return this.inner.ListConnectionPropertyNames();
        }

        public EvdeFen.Sql.IDataAccess GetInnerDataAccess() {
            return this.inner.GetInnerDataAccess();
        }

        public EvdeFen.Sql.IDataAccess GetInnerDataAccessAlt() {
            return this.inner.GetInnerDataAccessAlt();
        }

        public CacheConnection GetInnerDriverInfo() {
            return this.inner.GetInnerDriverInfo();
        }

        public EvdeFen.Sql.IRealDbDataAccess GetRealDbDataAccess(bool flag) {
            return this.inner.GetRealDbDataAccess(flag);
        }

        public IParameterResolver GetInnerSourceInfo() {
            return this.inner.GetInnerSourceInfo();
        }

        /// <summary>
        /// Once clustering is on, Server comes from the current list entry. Port does too when
        /// ports has an entry at that index; otherwise, as for every other name, the inner
        /// connection answers. Example: servers [a,b], ports [p], serverIndex 1 gives Server b,
        /// while Port falls through to the inner value.
        /// </summary>
        public string GetConnectionProperty(string name) {
            string result;
			bool passThrough = !this.clusterEnabled || this.servers == null || !StringHelper.IsKeyMatch(name, "Server");
			if (!passThrough) {
				result = this.servers.ItemAt(this.serverIndex);
			} else {
				passThrough = !this.clusterEnabled || this.ports == null || this.serverIndex >= this.ports.GetCount() || !StringHelper.IsKeyMatch(name, "Port");
				if (!passThrough) {
					result = this.ports.ItemAt(this.serverIndex);
				} else {
					result = this.inner.GetConnectionProperty(name);
				}
			}
			return result;
        }

        public object GetOptionValue(EvdeFen.Sql.DbOptions dbOptions) {
            return this.inner.GetOptionValue(dbOptions);
        }

        public bool GetBoolSetting(string key, bool defaultValue) {
            return this.inner.GetBoolSetting(key, defaultValue);
        }

        public int GetIntSetting(string key, int defaultValue) {
            return this.inner.GetIntSetting(key, defaultValue);
        }

        public string GetStringOption(EvdeFen.Sql.DbOptions dbOptions, string defaultValue) {
            return this.inner.GetStringOption(dbOptions, defaultValue);
        }

        public bool GetBoolOption(EvdeFen.Sql.DbOptions dbOptions, bool defaultValue) {
            return this.inner.GetBoolOption(dbOptions, defaultValue);
        }

        public int GetIntOption(EvdeFen.Sql.DbOptions dbOptions, int defaultValue) {
            return this.inner.GetIntOption(dbOptions, defaultValue);
        }

        /// <summary>
        /// The source name is stored on this wrapper only and is not passed to the inner
        /// connection.
        /// </summary>
        public string GetSourceName() {
            return this.sourceName;
        }

        public void SetSourceName(string str) {
            this.sourceName = str;
        }

        public bool HasProperty(string str) {
            return this.inner.HasProperty(str);
        }

        public string GetInnerPropertyValue() {
            return this.inner.GetInnerPropertyValue();
        }

        public string[] GetOptionValues(EvdeFen.Sql.DbOptions dbOptions, string[] defaultValue) {
            return this.inner.GetOptionValues(dbOptions, defaultValue);
        }

        public EvdeFen.Sql.SourceDataTimeFormats GetInnerTimeFormats() {
            return this.inner.GetInnerTimeFormats();
        }

        public ValueConverter2 GetInnerResultFormat() {
            return this.inner.GetInnerResultFormat();
        }

        public ValueConverter2 GetInnerResultFormatAlt() {
            return this.inner.GetInnerResultFormatAlt();
        }

        public ValueConverter2 GetInnerResultFormatOther() {
            return this.inner.GetInnerResultFormatOther();
        }

        /// <summary>
        /// A Server or Port value for which Qt returns more than one piece is kept here and never
        /// reaches the inner connection. A single piece, and every other name, is forwarded at the
        /// end.
        /// </summary>
        public void SetConnectionProperty(string name, string value) {
            bool skip = !StringHelper.IsKeyMatch(name, "Server");
			if (!skip) {
				string[] serverValues = StringHelper.Qt(value, true, ",");
				skip = serverValues.Length <= 1;
				if (!skip) {
					// A new list replaces any earlier one, so serverIndex is reset when it points
					// past its end.
					this.servers = new ItemCollection<string>();
					int index = 0;
					while (index < serverValues.Length) {
						this.servers.Add(serverValues[index]);
						index++;
					}
					if (this.serverIndex >= this.servers.GetCount()) {
						this.serverIndex = 0;
					}
					// The list has at least two entries at this point, so this only switches
					// clustering on when it was off.
					skip = this.clusterEnabled || !(this.servers.GetCount() > 0);
					if (!skip) {
						this.clusterEnabled = true;
					}
					return;
				}
			} else {
				skip = !StringHelper.IsKeyMatch(name, "Port");
				if (!skip) {
					// A Port list alone also turns clustering on. In that state servers may still
					// be null, and TrySwitchServer reads it without a null check.
					string[] portValues = StringHelper.Qt(value, true, ",");
					skip = portValues.Length <= 1;
					if (!skip) {
						this.ports = new ItemCollection<string>();
						int portIndex = 0;
						while (portIndex < portValues.Length) {
							this.ports.Add(portValues[portIndex]);
							portIndex++;
						}
						skip = this.clusterEnabled || !(this.ports.GetCount() > 0);
						if (!skip) {
							this.clusterEnabled = true;
						}
						return;
					}
				}
			}
			this.inner.SetConnectionProperty(name, value);
        }

        public EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
            return this.inner.GetCatalogs();
        }

        public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
            return this.inner.GetSchemas(catalog);
        }

        public EvdeFen.Sql.TableInfo[] GetTables(string schema, string tableName, string tableType) {
            return this.inner.GetTables(schema, tableName, tableType);
        }

        public EvdeFen.Sql.TableInfo[] GetViews(string schema, string viewName, string viewType) {
            return this.inner.GetViews(schema, viewName, viewType);
        }

        public EvdeFen.Sql.ColumnInfo[] GetColumns(string schema, string tableName, string columnName) {
            return this.inner.GetColumns(schema, tableName, columnName);
        }

        public EvdeFen.Sql.SpInfo[] GetProcedures(string schema, string procName, string version) {
            return this.inner.GetProcedures(schema, procName, version);
        }

        public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string schema, string procName, string version) {
            return this.inner.GetProcedureParameters(schema, procName, version);
        }

        public object GetDbOption(EvdeFen.Sql.DbOptions dbOptions) {
            return this.inner.GetDbOption(dbOptions);
        }

        public EvdeFen.Sql.FormulaEvaluationContext GetFormulaContext() {
            return this.inner.GetFormulaContext();
        }

        public EvdeFen.Sql.NormalizationOption GetNormalizationOption() {
            return this.inner.GetNormalizationOption();
        }

        public ILogSettings GetInnerOptionsHolder() {
            return this.inner.GetInnerOptionsHolder();
        }

        public void RegisterFunction(EvdeFen.Sql.IFunction func) {
            this.inner.RegisterFunction(func);
        }

        public EvdeFen.Sql.IFunctionResolver GetFunctionResolver(EvdeFen.Sql.SqlStatement stmt) {
            return this.inner.GetFunctionResolver(stmt);
        }

        public EvdeFen.Sql.IQueryEvaluation GetQueryEvaluation() {
            return this.inner.GetQueryEvaluation();
        }

        public CacheSession GetInnerFunctionRegistry() {
            return this.inner.GetInnerFunctionRegistry();
        }

        public object GetTypedOption(Type type) {
            return this.inner.GetTypedOption(type);
        }

        public void WriteLog(int i, EvdeFen.Sql.ILogModule iLogModule, string str, params object[] objArray) {
            this.inner.WriteLog(i, iLogModule, str, objArray);
        }

        public void ResetState() {
        }

        public void NoOpCatalogHook(string connStr, string outputFile, string logID) {
        }

        public KeyedMap<string, ColumnCollection> GetStatementResolution(EvdeFen.Sql.SqlStatement stmt) {
            return this.inner.GetStatementResolution(stmt);
        }

        public ConnectionCapabilities GetInnerTypeMapper() {
            return this.inner.GetInnerTypeMapper();
        }

        /// <summary>
        /// Fixed result, not taken from the inner connection.
        /// </summary>
        public uint GetZeroCode() {
            return 0;
        }

        public DataConnection GetInnerCapabilities() {
            return this.inner.GetInnerCapabilities();
        }

        public void ClearSessionState() {
        }

        /// <summary>
        /// Always null here, not taken from the inner connection.
        /// </summary>
        public BulkRowsTable GetNullPolicy() {
            return null;
        }

        public ItemCollection<string> GetHostNames(string category) {
            return this.inner.GetHostNames(category);
        }

        public EvdeFen.Sql.ILogger GetLogger() {
            return this.inner.GetLogger();
        }

        /// <summary>
        /// These notification callbacks do nothing, except OnDisconnected, which is the only place
        /// pendingError is set.
        /// </summary>
        public void OnWarning(int byteSize, string text) {
        }

        public void OnInfo(string key, int byteSize, string text) {
        }

        public void OnBinaryEvent(byte[] bytes, bool flag) {
        }

        /// <summary>
        /// Replaces any earlier pending error. No cause exception is attached, so the error record
        /// is its only detail.
        /// </summary>
        public void OnDisconnected(int i, string str) {
            this.pendingError = FailoverErrors.CreateUnsupportedException(new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.CLUSTER, 0, "Connection disconnected."), null);
        }

        public void OnReconnected(int byteSize, string text) {
        }

        public void OnClosed() {
        }

        public void OnDataReceived(byte[] digest, string type, string reqMsg, string resMsg, bool[] results) {
        }

        public void OnMessage(string msg) {
        }

        /// <summary>
        /// Round-robin search for a working server. It starts after the current index and returns
        /// true on the first candidate whose test succeeds.
        /// </summary>
        private bool TrySwitchServer(System.Exception exc, EvdeFen.Sql.IDataAccess iDataAccess) {
            bool flag = false;
			int startIndex = this.serverIndex;
			// Stops when the index wraps back to the start. With 3 servers and serverIndex 1, it
			// tries index 2, then 0, and stops at i=4 because 4%3 equals 1. The current server is
			// never retested. If none passes, serverIndex stays at the last candidate tried.
			for (int i = startIndex + 1; i % this.servers.GetCount() != startIndex % this.servers.GetCount(); i++) {
				// The index moves before the test, so GetConnectionProperty reports the
				// candidate's server and port while TestConnection runs.
				this.serverIndex = i % this.servers.GetCount();
				try {
					iDataAccess.TestConnection();
				}
				catch (System.Exception) {
					continue;
				}
				flag = true;
				string server = this.servers.ItemAt(this.serverIndex);
				// Uses the per-server port when ports has an entry at this index, otherwise the
				// inner connection's Port property.
				string port = this.ports != null && this.serverIndex < this.ports.GetCount() ? this.ports.ItemAt(this.serverIndex) : this.inner.GetConnectionProperty("Port");
				EvdeFen.Sql.ILogger logger = this.inner.GetLogger();
				bool noLogger = logger == null;
				if (!noLogger) {
					logger.Log(2, LogModule.InfoConnect.WithCode("Cluster"), "Switch to Server [{0}:{1}], caused by [{2}]", server, port, StringHelper.GetMessage(exc));
				}
				break;
			}
			bool notSwitched = !flag;
			if (!notSwitched) {
				// Clearing the notice after a successful switch stops the same disconnect from
				// triggering another switch later.
				this.pendingError = null;
			}
			return flag;
        }

        public bool IsClusterEnabled() {
            return this.clusterEnabled;
        }
    }
}
