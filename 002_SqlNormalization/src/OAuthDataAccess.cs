/*
 * OAuthDataAccess sits in front of a next data-access layer and makes sure an OAuth token is
 * usable before it forwards most calls. EnsureAuthenticated and EnsureCredentials run
 * GetSchemaScope when the token provider uses expiring tokens. GetSchemaScope loads persisted
 * credentials from a credential store and rates the token with GetTokenStatus. If the token is not
 * valid, it renews the token under a store lock and writes it back, and all of this state lives in
 * connection properties. When a forwarded call fails with a refresh-credential error,
 * HandleExpiredCredentials marks the token as nearly expired and the method calls itself again, so
 * the token is renewed first. MetadataProxyDataAccess wraps each metadata call in a MetadataScope
 * named from ProductInfo.Prefix and tagged with the call's arguments.
 */
using System;
namespace SqlNormalization {
internal partial class OAuthDataAccess : BaseDataAccess2, EvdeFen.Sql.INextPageWatcher {
private bool HandleExpiredCredentials(CodedException exception) {

            // Returns true only when the error is a refresh-credential error and the provider uses
            // expiring tokens. Setting "credentialsexpiresin" to "1" gives GetTokenStatus a
            // lifetime of 1000 ms, which is always under the 10000 ms margin. The token is
            // therefore rated ExpiringSoon, or Expired once 3000 ms have passed since the
            // timestamp, and the caller's retry renews it.
            if (DriverErrors.AsRefreshCredentialFileException(exception) != null && tokenProvider.UsesExpiringTokens(connection)) {
                connection.SetProperty("credentialsexpiresin", (object)"1");
                return true;
            }
            return false;
}
public override bool GetAutoCommit() {

            // Each transaction and metadata method runs the token check in Metadata mode before
            // delegating. A handled CodedException makes the method call itself, which repeats the
            // check and so picks up the renewed token.
            this.EnsureAuthenticated(AuthMode.Metadata);
            try {
                if (!(next is null))
                    return next.GetAutoCommit();
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetAutoCommit();
                throw;
            }
            // With no next layer, auto-commit is reported as on.
            return true;
}
public override void SetAutoCommit(bool auto) {

            this.EnsureAuthenticated(AuthMode.Metadata);
            try {
                if (!(next is null))
                    next.SetAutoCommit(auto);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex)) {
                    this.SetAutoCommit(auto);
                } else
                    throw;
            }
}
public override void BeginTransaction() {

            this.EnsureAuthenticated(AuthMode.Metadata);
            try {
                if (!(next is null))
                    next.BeginTransaction();
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex)) {
                    this.BeginTransaction();
                } else
                    throw;
            }
}
public override void CommitTransaction() {

            this.EnsureAuthenticated(AuthMode.Metadata);
            try {
                if (!(next is null))
                    next.CommitTransaction();
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex)) {
                    this.CommitTransaction();
                } else
                    throw;
            }
}
public override void RollbackTransaction() {

            this.EnsureAuthenticated(AuthMode.Metadata);
            try {
                if (!(next is null))
                    next.RollbackTransaction();
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex)) {
                    this.RollbackTransaction();
                } else
                    throw;
            }
}
public override int GetIsolationLevel() {

            this.EnsureAuthenticated(AuthMode.Metadata);
            try {
                if (!(next is null))
                    return next.GetIsolationLevel();
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetIsolationLevel();
                throw;
            }
            // With no next layer, the isolation level is reported as -1.
            return -1;
}
public override void SetIsolationLevel(int level) {

            this.EnsureAuthenticated(AuthMode.Metadata);
            try {
                if (!(next is null))
                    next.SetIsolationLevel(level);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex)) {
                    this.SetIsolationLevel(level);
                } else
                    throw;
            }
}
public override void Reset() {
}
public override EvdeFen.Sql.CatalogInfo[] GetCatalogs() {

            // Catalog and schema lookups have no catch block, so a CodedException from next
            // propagates without the expired-credential retry.
            this.EnsureAuthenticated(AuthMode.Metadata);

            if (!(next is null))
                return next.GetCatalogs();
            // An empty array rather than null is returned when there is no next layer, and most
            // other metadata methods here do the same.
            return new EvdeFen.Sql.CatalogInfo[0];
}
public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            if (!(next is null))
                return next.GetSchemas(catalog);
            return new EvdeFen.Sql.SchemaInfo[0];
}
public override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, string[] tableTypes) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            try {
                if (!(next is null))
                    return next.GetTables(catalog, schema, table, tableTypes);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetTables(catalog, schema, table, tableTypes);
                throw;
            }
            return new EvdeFen.Sql.TableInfo[0];
}
public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            try {
                if (!(next is null))
                    return next.GetColumns(catalog, schema, table, column);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetColumns(catalog, schema, table, column);
                throw;
            }
            return new EvdeFen.Sql.ColumnInfo[0];
}
public override EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table) {
            // Primary and foreign key lookups skip the token check and return null, not an empty
            // array, when there is no next layer.
            if (!(next is null))
                return next.GetPrimaryKeys(catalog, schema, table);
            return null;
}
public override EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int keyType) {
            if (!(next is null))
                return next.GetForeignKeys(catalog, schema, table, keyType);
            return null;
}
public override EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog, string schema, string table) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            try {
                if (!(next is null))
                    return next.GetIndexes(catalog, schema, table);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetIndexes(catalog, schema, table);
                throw;
            }
            return new EvdeFen.Sql.IndexInfo[0];
}
public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            try {
                if (!(next is null))
                    return next.GetProcedures(catalog, schema, procedure);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetProcedures(catalog, schema, procedure);
                throw;
            }
            return new EvdeFen.Sql.SpInfo[0];
}
public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            try {
                if (!(next is null))
                    return next.GetProcedureParameters(catalog, schema, procedure);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetProcedureParameters(catalog, schema, procedure);
                throw;
            }
            return new EvdeFen.Sql.SpParameterInfo[0];
}
public override EvdeFen.Sql.SpInfo[] GetFunctions(string catalog, string schema, string function) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            try {
                if (!(next is null))
                    return next.GetFunctions(catalog, schema, function);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetFunctions(catalog, schema, function);
                throw;
            }
            return new EvdeFen.Sql.SpInfo[0];
}
public override EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function) {

            this.EnsureAuthenticated(AuthMode.Metadata);

            try {
                if (!(next is null))
                    return next.GetFunctionParameters(catalog, schema, function);
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.GetFunctionParameters(catalog, schema, function);
                throw;
            }
            return new EvdeFen.Sql.SpParameterInfo[0];
}
public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows) {

            // Queries authenticate in Query mode rather than Metadata mode.
            this.EnsureAuthenticated(AuthMode.Query);

            try {
                if (!(next is null)) {
                    EvdeFen.Sql.IResultSet result = next.ExecuteQuery(statement, parameters, maxRows);
                    // Registers this instance on the result set as a page watcher, so paging can
                    // call back into OnNextPage and refresh credentials between pages.
                    result.AddNextPageWatcher(this);
                    return result;
                }
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex))
                    return this.ExecuteQuery(statement, parameters, maxRows);
                throw;
            }
            // Null is returned only when there is no next layer.
            return null;
}
public override void TestConnection() {

            this.EnsureAuthenticated(AuthMode.Query);

            try {
                if (!(next is null))
                    next.TestConnection();
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex)) {
                    this.TestConnection();
                } else
                    throw;
            }
}
public override void Connect() {

            // Connect uses EnsureCredentials, which behaves like EnsureAuthenticated with a
            // non-Internal mode.
            this.EnsureCredentials();

            try {
                if (!(next is null))
                    next.Connect();
            } catch (CodedException ex) {

                if (this.HandleExpiredCredentials(ex)) {
                    this.Connect();
                } else
                    throw;
            }
}
public override void Disconnect() {
            // Disconnect forwards without any token check.
            if (!(next is null))
                next.Disconnect();
}
public void EnsureCredentials() {
            // IsTokenValid only reports whether the provider uses expiring tokens. The full read,
            // check and renew cycle runs only in that case.
            if (this.IsTokenValid()) {
                this.GetSchemaScope();
            }
}
public override void OnNextPage(object cursor) {

            // The base handling runs first, and the token is re-checked only when expiring tokens
            // are in use.
            base.OnNextPage(cursor);
            if (tokenProvider.UsesExpiringTokens(connection)) {
                this.GetSchemaScope();
            }
}
public void OnPageEnd(EvdeFen.Sql.PageInfo pageInfo) {
}
public void EnsureAuthenticated(AuthMode purpose) {
            // Internal-mode calls never trigger the credential cycle.
            if (purpose != AuthMode.Internal && this.IsTokenValid()) {
                this.GetSchemaScope();
            }
}
protected internal virtual bool IsTokenValid() {

            // Subclasses may override this to change when the credential cycle runs.
            return tokenProvider.UsesExpiringTokens(connection);
}
private void ReadCredentials(CredentialStore store) {

            // Nothing is read unless a store exists and already holds a "credentials" entry.
            if (store is null || !store.Contains("credentials"))
                return;

            string text = null;
            try {
                // The read time is logged at level 4 in milliseconds.
                long _start = Clock.CurrentTimeMillis();
                text = store.Read("credentials");
                long _end = Clock.CurrentTimeMillis();
                this.connection.LogMessage(4, LogModule.AuthMessage, "readToken operation took {0} ms", new object[] { _end - _start });
            } catch (Exception _ex) {
                // Read failures are swallowed unless strictCredentialFile is set. In that case
                // text stays null and no properties are applied.
                if (this.strictCredentialFile)
                    throw DriverExceptionFactory.WrapDriverException((EvdeFen.Sql.ErrorSource)12, _ex, "An error was encountered when reading the credentials file: [{0}]", new object[] { StringHelper.GetMessage(_ex) });
            }

            if (!StringHelper.IsNullOrEmpty(text)) {
                string encryptKey = this.GetProperty("OAuthEncryptKey");
                string[] errMsg = new string[1];
                // Decrypts the stored text with the OAuthEncryptKey property, or with "" when that
                // is unset. Every returned key and value pair is then copied onto the connection.
                KeyedMap<string, string> properties = EncryptionHelper.DecryptProperties(text, encryptKey, errMsg);
                IValueHolder keys = properties.GetKeys();
                while (keys.MoveNext()) {
                    string key = (string)keys.GetCurrent();
                    this.connection.SetProperty(key, (object)properties.Get(key));
                }

                // The persisted token is a ';'-separated list of key=value pairs, each of which
                // becomes a connection property. Only the first '=' splits a pair, so "a=1;b=x=y"
                // sets a to "1" and b to "x=y".
                string token = this.GetProperty("_persist_credentialstoken");
                if (token.Length > 0) {
                    string[] array = StringHelper.Split(token, true, ';');
                    foreach (string s in array) {
                        string key = StringSlicer.Substring(s, 0, s.IndexOf('='));
                        string value = StringSlicer.Substring(s, s.IndexOf('=') + 1);
                        connection.SetProperty(key, (object)value);
                    }
                }
            }
}
private void WriteCredentials(CredentialStore store) {

            // Writing uses the same guard as reading, so a store without an existing "credentials"
            // entry is never written to.
            if (store is null || !store.Contains("credentials"))
                return;

            string aESKey = this.GetProperty("OAuthEncryptKey");
            CryptoScheme scheme = null;
            // Encryption is used when encryptCredentials is set or any OAuthEncryptKey is present.
            if (this.encryptCredentials || !StringHelper.IsNullOrEmpty(aESKey))
                scheme = EncryptionHelper.CreateScheme("AES256PKNEW", aESKey);

            string text = this.SerializeCredentials();
            if (!(scheme is null)) {
                try {
                    // Stored form is "encrypted:" followed by the scheme name, ':' and the
                    // ciphertext. The finally block resets the scheme even if Encrypt throws.
                    text = "encrypted:" + scheme.GetSchemeName() + ":" + scheme.Encrypt(text);
                } finally {
                    scheme.Reset();
                }
            }

            try {
                // An empty serialization writes nothing.
                if (text.Length > 0) {
                    long _start = Clock.CurrentTimeMillis();
                    store.Write("credentials", text);
                    long _end = Clock.CurrentTimeMillis();
                    this.connection.LogMessage(4, LogModule.AuthMessage, "writeToken operation took {0} ms", new object[] { _end - _start });
                }
            } catch (Exception _ex) {
                // As with reading, write failures are ignored unless strictCredentialFile is set.
                if (this.strictCredentialFile)
                    throw DriverExceptionFactory.WrapDriverException((EvdeFen.Sql.ErrorSource)12, _ex, "An error was encountered when writing the credentials file to disk: [{0}]", new object[] { StringHelper.GetMessage(_ex) });
            }
}
private string SerializeCredentials() {
            // Emits one "name=value" line per PropertyNameMap key whose connection value is
            // non-empty, joined by Environment.NewLine. For example, two set keys give "k1=v1" and
            // "k2=v2" on separate lines, while unset keys are left out.
            SqlTextBuilder builder = new SqlTextBuilder();
            string newLine = System.Environment.NewLine;
            IValueHolder names = PropertyNameMap.GetKeys();
            while (names.MoveNext()) {
                string text = (string)names.GetCurrent();
                if (!StringHelper.IsNullOrEmpty(this.GetProperty(text))) {
                    builder.Append(text).Append("=").Append(this.GetProperty(text)).Append(newLine);
                }
            }

            return builder.ToString();
}
public void GetSchemaScope() {

            // syncRoot is static, so this cycle runs one at a time across every instance in the
            // process.
            lock (syncRoot) {

                CredentialStore store = connection.GetProviderOptions();
                // The first read happens without the store lock. A valid token skips locking
                // entirely and goes straight to applying the token pairs.
                this.ReadCredentials(store);
                TokenState state = this.GetTokenStatus();

                if (state != TokenState.Valid) {

                    // Without a stored entry there is nothing to share, so the token is renewed
                    // without a lock. WriteCredentials then returns early for the same reason.
                    if (store is null || !store.Contains("credentials")) {
                        this.RenewToken(state, store);
                        return;
                    }

                    // The connection timeout is converted from seconds to milliseconds for the
                    // lock wait, so 30 becomes 30000.
                    int lockTimeout = connection.GetTimeout() * 1000;
                    // The lease time defaults to 2000 ms when the property gives no number.
                    int leaseTime = StringHelper.ParseInt(this.GetProperty("CredentialFileLeaseTime"), 2000);
                    long lockStart = Clock.CurrentTimeMillis();
                    store.AcquireLock("credentials", lockTimeout);
                    long lockEnd = Clock.CurrentTimeMillis();
                    this.connection.LogMessage(4, LogModule.AuthMessage, "acquireLock operation took {0} ms", new object[] { lockEnd - lockStart });

                    try {

                        // Re-reading under the lock picks up a token that another lock holder may
                        // have renewed while this one waited.
                        this.ReadCredentials(store);
                        state = this.GetTokenStatus();

                        // For ExpiringSoon or Unknown, the code waits the full lease time in 50 ms
                        // slices before deciding. An Unknown token is still not renewed, because
                        // RenewToken returns early for it.
                        if (state == TokenState.ExpiringSoon || state == TokenState.Unknown) {

                            if (leaseTime > 0) {

                                long waitStart = Clock.CurrentTimeMillis();
                                int interval = 50;
                                while (Clock.CurrentTimeMillis() - waitStart < leaseTime)
                                    StringHelper.WaitOn(waitLock, interval, true);
                            }
                        }

                        // The status from the locked re-read decides whether a renewal happens.
                        if (state != TokenState.Valid)
                            this.RenewToken(state, store);

                    } finally {
                        // The lock is released in finally, so a failed renewal still frees the
                        // store for others. The release time is logged.
                        long _start2 = Clock.CurrentTimeMillis();
                        store.ReleaseLock("credentials");
                        long _end2 = Clock.CurrentTimeMillis();
                        this.connection.LogMessage(4, LogModule.AuthMessage, "releaseLock operation took {0} ms", new object[] { _end2 - _start2 });
                    }
                }
                // The token's key=value pairs are reapplied on every path, including when no
                // renewal happened.
                string text = this.GetProperty("_persist_credentialstoken");
                if (text.Length > 0) {
                    string[] array = StringHelper.Split(text, true, ';');
                    foreach (string s in array) {
                        string key = StringSlicer.Substring(s, 0, s.IndexOf('='));
                        string value = StringSlicer.Substring(s, s.IndexOf('=') + 1);
                        connection.SetProperty(key, (object)value);
                    }
                }
            }
}
private void RenewToken(TokenState state, CredentialStore store) {

            // A missing token always gets a fresh token request.
            if (state == TokenState.Missing) {
                this.RequestNewToken();
            } else if (state == TokenState.Expired || state == TokenState.ExpiringSoon) {

                // Expired or soon-expiring tokens are refreshed when the provider offers a refresh
                // request, and otherwise a new token is requested.
                if (tokenProvider.CreateRefreshRequest() is null) {
                    this.RequestNewToken();
                } else {
                    this.RefreshOrRequestToken();
                }
            } else if (state == TokenState.Unknown) {
                // An Unknown status returns here, so the token is neither renewed nor written
                // back.
                return;
            }
            // A Valid status falls through to this write without any request. GetSchemaScope never
            // passes Valid.
            this.WriteCredentials(store);
}
private void RefreshOrRequestToken() {

            // Any failure during refresh is logged at level 1 and replaced by a new-token request.
            // Errors from that request propagate to the caller.
            try {
                this.RefreshToken();
            } catch (Exception ex) {

                this.connection.GetLogger().Log(1, LogModule.AuthMessage, ex);
                this.connection.LogMessage(1, LogModule.AuthMessage, "Failed refreshing access token, attempting to get a new token.", new object[0]);
                this.RequestNewToken();
            }
}
private string GetPersistedToken() {

            return this.GetProperty("_persist_credentialstoken");
}
private string GetExpiresIn() {

            string text = this.GetProperty("credentialsexpiresin");
            // Falls back to the persisted expiry and caches it under "credentialsexpiresin". A
            // value already set there, such as the "1" from HandleExpiredCredentials, wins over
            // the persisted one.
            if (text.Length <= 0) {
                text = this.GetProperty("_persist_expiresin");
                connection.SetProperty("credentialsexpiresin", (object)text);
            }
            return text;
}
private string GetProperty(string name) {

            string connectionProperty = this.connection.GetConnectionProperty(name);
            // Null is mapped to "" so that callers can test Length directly.
            return (connectionProperty is null) ? "" : connectionProperty;
}
private void RequestNewToken() {

            this.ExecuteAuthRequest(this.tokenProvider.CreateTokenRequest());
}
private void RefreshToken() {

            this.ExecuteAuthRequest(this.tokenProvider.CreateRefreshRequest());
}
private void ExecuteAuthRequest(AuthRequest request) {

            ItemCollection<IPropertyBag> results = null;
            // The issue timestamp is recorded in milliseconds before the request is sent.
            // GetTokenStatus measures token age from this value.
            this.connection.SetConnectionProperty("_persist_credentials_timestamp", (Clock.CurrentTimeMillis() + ""));
            results = this.ExecuteRequest(null, null, null, 0, request, new PropertyBag(), 0, AuthMode.Query);
            // Only the first result bag is applied. An empty result changes nothing but the
            // timestamp.
            if (results.GetCount() > 0)
                this.ApplyTokenResponse(results.ItemAt(0));
}
private void ApplyTokenResponse(IPropertyBag response) {

            // For each PropertyNameMap key, Lookup gives the field name to read from the response.
            // A non-empty value is stored under the key.
            IValueHolder names = PropertyNameMap.GetKeys();
            while (names.MoveNext()) {

                string name = (string)names.GetCurrent();
                string mappedName = PropertyNameMap.Lookup(name);
                string value = response.Get(mappedName);

                if (!StringHelper.IsNullOrEmpty(value)) {

                    connection.SetProperty(name, (object)value);

                    // The "credentialstoken" field is split into key=value pairs like the
                    // persisted token. Any other field is also stored under its response name.
                    if ("credentialstoken".Equals(mappedName)) {

                        string[] array = StringHelper.Split(value, true, ';');
                        foreach (string s in array) {
                            string key = StringSlicer.Substring(s, 0, s.IndexOf('='));
                            string part = StringSlicer.Substring(s, s.IndexOf('=') + 1);
                            connection.SetProperty(key, (object)part);
                        }
                    } else {
                        connection.SetProperty(mappedName, (object)value);
                    }
                }
            }
}
protected internal virtual TokenState GetTokenStatus() {

            // Statuses are checked in order: Missing when no persisted token, Unknown when the
            // expiry or timestamp is empty, and Valid when the expiry is -1. Both values must
            // parse as long, or long.Parse throws.
            if (this.GetPersistedToken().Length <= 0)
                return TokenState.Missing;

            string text = this.GetExpiresIn();
            string text2 = this.GetProperty("_persist_credentials_timestamp");

            if (text.Length <= 0 || text2.Length <= 0)
                return TokenState.Unknown;

            long expiresIn = long.Parse(text);

            if (expiresIn == -1L)
                return TokenState.Valid;

            long issuedAt = long.Parse(text2);
            long now = Clock.CurrentTimeMillis();
            long elapsed = now - issuedAt;
            // Expiry is in seconds and elapsed time in milliseconds, hence the factor of 1000.
            long lifetime = expiresIn * 1000L;

            // The token is soon-expiring once 90% of its lifetime has passed or under 10 s remain,
            // and expired from 2 s after its lifetime ends. For 3600 s, that is after 3240000 ms
            // and from 3602000 ms. For 20 s, the 10 s margin applies first, from 10001 ms, and it
            // expires at 22000 ms.
            if (elapsed > lifetime * 0.9 || lifetime - elapsed < 10000L) {

                if (elapsed >= lifetime + 2000L) {
                    return TokenState.Expired;
                }

                return TokenState.ExpiringSoon;
            }

            return TokenState.Valid;
}
static OAuthDataAccess() {
            // These static objects are shared by all instances. syncRoot guards GetSchemaScope,
            // and waitLock is used for the lease wait.
            waitLock = new object();
            defaultSchemaFiles = new KeyedMap<string, string>();
            syncRoot = new object();
}
}
}
namespace SqlNormalization {
internal partial class MetadataProxyDataAccess : EvdeFen.Sql.ProxyIDataAccess {
public override EvdeFen.Sql.CatalogInfo[] GetCatalogs() {

            // Each metadata call opens a scope named for its kind, begins it, tags it and
            // delegates to the base. The using block disposes the scope whether the base call
            // returns or throws.
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(catalogsName)) {
                scope.Begin();
                return base.GetCatalogs();
            }
}
public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {

            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(schemasName)) {
                scope.Begin();
                // Tags record the raw arguments, which may be null.
                scope.SetTag("db.metadata.catalog", catalog);
                return base.GetSchemas(catalog);
            }
}
public override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, string[] tableTypes) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(tablesName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                scope.SetTag("db.metadata.table", table);
                return base.GetTables(catalog, schema, table, tableTypes);
            }
}
public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(columnsName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                scope.SetTag("db.metadata.table", table);
                return base.GetColumns(catalog, schema, table, column);
            }
}
public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(proceduresName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                return base.GetProcedures(catalog, schema, procedure);
            }
}
public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(procedureParamsName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                scope.SetTag("db.metadata.procedure", procedure);
                return base.GetProcedureParameters(catalog, schema, procedure);
            }
}
public override EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(primaryKeysName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                scope.SetTag("db.metadata.table", table);
                return base.GetPrimaryKeys(catalog, schema, table);
            }
}
public override EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int keyType) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(foreignKeysName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                scope.SetTag("db.metadata.table", table);
                return base.GetForeignKeys(catalog, schema, table, keyType);
            }
}
public override EvdeFen.Sql.SpInfo[] GetFunctions(string catalog, string schema, string function) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(functionsName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                scope.SetTag("db.metadata.function", function);
                return base.GetFunctions(catalog, schema, function);
            }
}
public override EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function) {
            using (MetadataScope scope = MetadataScopeFactory.Instance.Start(functionParamsName)) {
                scope.Begin();
                scope.SetTag("db.metadata.catalog", catalog);
                scope.SetTag("db.metadata.schema", schema);
                scope.SetTag("db.metadata.function", function);
                return base.GetFunctionParameters(catalog, schema, function);
            }
}
static MetadataProxyDataAccess() {
            // Scope names are built as ProductInfo.Prefix followed by ".metadata." and the kind of
            // lookup.
            catalogsName = ProductInfo.Prefix + ".metadata.catalogs";
            schemasName = ProductInfo.Prefix + ".metadata.schemas";
            tablesName = ProductInfo.Prefix + ".metadata.tables";
            columnsName = ProductInfo.Prefix + ".metadata.columns";
            proceduresName = ProductInfo.Prefix + ".metadata.procedures";
            procedureParamsName = ProductInfo.Prefix + ".metadata.procedureparams";
            primaryKeysName = ProductInfo.Prefix + ".metadata.primarykeys";
            foreignKeysName = ProductInfo.Prefix + ".metadata.foreignkeys";
            functionsName = ProductInfo.Prefix + ".metadata.functions";
            functionParamsName = ProductInfo.Prefix + ".metadata.functionparams";
}
}
}
