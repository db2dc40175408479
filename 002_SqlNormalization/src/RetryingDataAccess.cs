/*
 * Wraps the next data access in a chain and repeats a call after a refreshable OAuth failure. Many
 * calls first run x with AuthMode.Metadata or AuthMode.Query, then forward to next; a
 * CodedException goes to TryRefresh, and on success the same public method is entered again from
 * the top, otherwise the exception is rethrown unchanged. With no next, methods return a fixed
 * default or do nothing. ExecuteQuery registers this object as a next page watcher on each result
 * set, which drives OnNextPage.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class RetryingDataAccess : EncryptionHelper, IDataAccess, INextPageWatcher, IRelationalDataAccess, IRefreshable {
        private IDataAccess next;

        public RetryingDataAccess(IDataConnection connection, IDataAccess next) : 
                base(connection) {
            this.next = next;
        }

        /// <summary>
        /// Walks from GetDataAccess2 through GetNext and returns the first RetryingDataAccess met,
        /// or null when the chain holds none.
        /// </summary>
        public static RetryingDataAccess FindInstance(DataConnection connection) {
            IDataAccess c = connection.GetDataAccess2();

            for (; c != null; c = c.GetNext()) {
                bool k = c is RetryingDataAccess;
                if (k) {
                    return (RetryingDataAccess) c;
                }
            }

            return null;
        }

        /// <summary>
        /// Retry is allowed only when AsRefreshOAuthException recognises the error and qf returns
        /// non-zero; qH then runs before the caller repeats. Any other failure gives false, so the
        /// caller rethrows.
        /// </summary>
        private bool TryRefresh(CodedException error) {
            bool c = DriverErrors.AsRefreshOAuthException(error) != null && this.qf() != 0;
            if (c) {
                this.qH();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Runs qH and then x with AuthMode.Query, the same steps as a successful TryRefresh
        /// followed by the x call query methods make, with no error needed.
        /// </summary>
        public void Recover() {
            this.qH();
            this.x(AuthMode.Query);
        }

        /// <summary>
        /// Returns true with no next layer. A retry re-enters this method, so x runs again and
        /// another refreshable failure starts another round, for as long as TryRefresh keeps
        /// returning true.
        /// </summary>
        public bool GetAutoCommit() {
            this.x(AuthMode.Metadata);
            bool h;
            try {
                h = this.next != null;
                if (h) {
                    return this.next.GetAutoCommit();
                }
            } catch (CodedException a) {
                h = this.TryRefresh(a);
                if (h) {
                    return this.GetAutoCommit();
                }
                throw;
            }
            return true;
        }

        /// <summary>
        /// Same pattern with no result: after a successful refresh the setting is sent to next
        /// again in full.
        /// </summary>
        public void SetAutoCommit(bool autoCommit) {
            this.x(AuthMode.Metadata);
            bool h;
            try {
                h = this.next != null;
                if (h) {
                    this.next.SetAutoCommit(autoCommit);
                }
            } catch (CodedException c) {
                h = this.TryRefresh(c);
                if (h) {
                    this.SetAutoCommit(autoCommit);
                } else {
                    throw;
                }
            }
        }

        /// <summary>
        /// The transaction calls follow the same pattern; a retried request is sent to next again
        /// in full.
        /// </summary>
        public void BeginTransaction() {
            this.x(AuthMode.Metadata);
            bool c;
            try {
                c = this.next != null;
                if (c) {
                    this.next.BeginTransaction();
                }
            } catch (CodedException a) {
                c = this.TryRefresh(a);
                if (c) {
                    this.BeginTransaction();
                } else {
                    throw;
                }
            }
        }

        public void CommitTransaction() {
            this.x(AuthMode.Metadata);
            bool c;
            try {
                c = this.next != null;
                if (c) {
                    this.next.CommitTransaction();
                }
            } catch (CodedException a) {
                c = this.TryRefresh(a);
                if (c) {
                    this.CommitTransaction();
                } else {
                    throw;
                }
            }
        }

        public void RollbackTransaction() {
            this.x(AuthMode.Metadata);
            bool c;
            try {
                c = this.next != null;
                if (c) {
                    this.next.RollbackTransaction();
                }
            } catch (CodedException a) {
                c = this.TryRefresh(a);
                if (c) {
                    this.RollbackTransaction();
                } else {
                    throw;
                }
            }
        }

        public IDataAccess GetNext() {
            return this.next;
        }

        /// <summary>
        /// Returns -1 when there is no next layer to ask.
        /// </summary>
        public int GetIsolationLevel() {
            this.x(AuthMode.Metadata);
            bool h;
            try {
                h = this.next != null;
                if (h) {
                    return this.next.GetIsolationLevel();
                }
            } catch (CodedException a) {
                h = this.TryRefresh(a);
                if (h) {
                    return this.GetIsolationLevel();
                }
                throw;
            }
            return -1;
        }

        public void SetIsolationLevel(int level) {
            this.x(AuthMode.Metadata);
            bool h;
            try {
                h = this.next != null;
                if (h) {
                    this.next.SetIsolationLevel(level);
                }
            } catch (CodedException c) {
                h = this.TryRefresh(c);
                if (h) {
                    this.SetIsolationLevel(level);
                } else {
                    throw;
                }
            }
        }

        /// <summary>
        /// Skips x and the retry, so any exception from next reaches the caller directly.
        /// </summary>
        public void CancelQuery(IDataStatement statement) {
            bool c = this.next != null;
            if (c) {
                this.next.CancelQuery(statement);
            }
        }

        /// <summary>
        /// Empty; the next layer is not reset from here.
        /// </summary>
        public void Reset() {
        }

        /// <summary>
        /// This and the lookups after it that run x return an empty array, not null, when there is
        /// no next layer.
        /// </summary>
        public CatalogInfo[] GetCatalogs() {
            this.x(AuthMode.Metadata);
            bool h;
            try {
                h = this.next != null;
                if (h) {
                    return this.next.GetCatalogs();
                }
            } catch (CodedException a) {
                h = this.TryRefresh(a);
                if (h) {
                    return this.GetCatalogs();
                }
                throw;
            }
            return new CatalogInfo[0];
        }

        public SchemaInfo[] GetSchemas(string catalog) {
            this.x(AuthMode.Metadata);
            bool h;
            try {
                h = this.next != null;
                if (h) {
                    return this.next.GetSchemas(catalog);
                }
            } catch (CodedException c) {
                h = this.TryRefresh(c);
                if (h) {
                    return this.GetSchemas(catalog);
                }
                throw;
            }
            return new SchemaInfo[0];
        }

        public TableInfo[] GetTables(string catalog, string schema, string table, string[] types) {
            this.x(AuthMode.Metadata);
            bool r;
            try {
                r = this.next != null;
                if (r) {
                    return this.next.GetTables(catalog, schema, table, types);
                }
            } catch (CodedException l) {
                r = this.TryRefresh(l);
                if (r) {
                    return this.GetTables(catalog, schema, table, types);
                }
                throw;
            }
            return new TableInfo[0];
        }

        public ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {
            this.x(AuthMode.Metadata);
            bool r;
            try {
                r = this.next != null;
                if (r) {
                    return this.next.GetColumns(catalog, schema, table, column);
                }
            } catch (CodedException l) {
                r = this.TryRefresh(l);
                if (r) {
                    return this.GetColumns(catalog, schema, table, column);
                }
                throw;
            }
            return new ColumnInfo[0];
        }

        /// <summary>
        /// Primary and foreign key lookups skip x and the retry and return null with no next layer.
        /// </summary>
        public PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table) {
            bool k = this.next != null;
            PrimaryKeyInfo[] l;
            if (k) {
                l = this.next.GetPrimaryKeys(catalog, schema, table);
                return l;
            }
            l = null;
            return l;
        }

        public ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int kind) {
            bool q = this.next != null;
            ForeignKeyInfo[] l;
            if (q) {
                l = this.next.GetForeignKeys(catalog, schema, table, kind);
                return l;
            }
            l = null;
            return l;
        }

        public IndexInfo[] GetIndexes(string catalog, string schema, string table) {
            this.x(AuthMode.Metadata);
            bool q;
            try {
                q = this.next != null;
                if (q) {
                    return this.next.GetIndexes(catalog, schema, table);
                }
            } catch (CodedException k) {
                q = this.TryRefresh(k);
                if (q) {
                    return this.GetIndexes(catalog, schema, table);
                }
                throw;
            }
            return new IndexInfo[0];
        }

        public SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
            this.x(AuthMode.Metadata);
            bool q;
            try {
                q = this.next != null;
                if (q) {
                    return this.next.GetProcedures(catalog, schema, procedure);
                }
            } catch (CodedException k) {
                q = this.TryRefresh(k);
                if (q) {
                    return this.GetProcedures(catalog, schema, procedure);
                }
                throw;
            }
            return new SpInfo[0];
        }

        public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
            this.x(AuthMode.Metadata);
            bool q;
            try {
                q = this.next != null;
                if (q) {
                    return this.next.GetProcedureParameters(catalog, schema, procedure);
                }
            } catch (CodedException k) {
                q = this.TryRefresh(k);
                if (q) {
                    return this.GetProcedureParameters(catalog, schema, procedure);
                }
                throw;
            }
            return new SpParameterInfo[0];
        }

        public SpInfo[] GetFunctions(string catalog, string schema, string function) {
            this.x(AuthMode.Metadata);
            bool q;
            try {
                q = this.next != null;
                if (q) {
                    return this.next.GetFunctions(catalog, schema, function);
                }
            } catch (CodedException k) {
                q = this.TryRefresh(k);
                if (q) {
                    return this.GetFunctions(catalog, schema, function);
                }
                throw;
            }
            return new SpInfo[0];
        }

        public SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function) {
            this.x(AuthMode.Metadata);
            bool q;
            try {
                q = this.next != null;
                if (q) {
                    return this.next.GetFunctionParameters(catalog, schema, function);
                }
            } catch (CodedException k) {
                q = this.TryRefresh(k);
                if (q) {
                    return this.GetFunctionParameters(catalog, schema, function);
                }
                throw;
            }
            return new SpParameterInfo[0];
        }

        /// <summary>
        /// Statement creation and preparation are forwarded without x or retry, giving null with no
        /// next layer.
        /// </summary>
        public IDataStatement CreateStatement(SQLQuery query) {
            bool h = this.next != null;
            IDataStatement c;
            if (h) {
                c = this.next.CreateStatement(query);
                return c;
            }
            c = null;
            return c;
        }

        public PreparedResult PrepareQuery(IDataStatement statement) {
            bool h = this.next != null;
            PreparedResult c;
            if (h) {
                c = this.next.PrepareQuery(statement);
                return c;
            }
            c = null;
            return c;
        }

        /// <summary>
        /// Each non-null result gets this object via AddNextPageWatcher so OnNextPage runs on later
        /// pages. A refreshable failure while executing or registering reruns the whole query with
        /// the same statement, parameters and flags.
        /// </summary>
        public IResultSet ExecuteQuery(IDataStatement statement, QueryParameterCollection parameters, int flags) {
            this.x(AuthMode.Query);
            bool r;
            try {
                r = this.next != null;
                if (r) {
                    IResultSet k = this.next.ExecuteQuery(statement, parameters, flags);
                    r = k != null;
                    if (r) {
                        k.AddNextPageWatcher(this);
                    }

                    return k;
                }
            } catch (CodedException l) {
                r = this.TryRefresh(l);
                if (r) {
                    return this.ExecuteQuery(statement, parameters, flags);
                }
                throw;
            }
            return null;
        }

        public void TestConnection() {
            this.x(AuthMode.Query);
            bool c;
            try {
                c = this.next != null;
                if (c) {
                    this.next.TestConnection();
                }
            } catch (CodedException a) {
                c = this.TryRefresh(a);
                if (c) {
                    this.TestConnection();
                } else {
                    throw;
                }
            }
        }

        /// <summary>
        /// Calls f rather than x before forwarding, and repeats the whole connect after a refresh.
        /// </summary>
        public void Connect() {
            this.f();
            bool c;
            try {
                c = this.next != null;
                if (c) {
                    this.next.Connect();
                }
            } catch (CodedException a) {
                c = this.TryRefresh(a);
                if (c) {
                    this.Connect();
                } else {
                    throw;
                }
            }
        }

        /// <summary>
        /// Forwarded as is, with no x call and no retry.
        /// </summary>
        public void Disconnect() {
            bool a = this.next != null;
            if (a) {
                this.next.Disconnect();
            }
        }

        /// <summary>
        /// u runs only when StringHelper.Qc, given the value H returns for _nextpage_ensureoauth
        /// and true, returns true.
        /// </summary>
        public void OnNextPage(object page) {
            bool c = !StringHelper.Qc(this.H("_nextpage_ensureoauth"), true);
            if (!c) {
                this.u();
            }
        }

        public void OnPageEnd(PageInfo page) {
        }

        /// <summary>
        /// The relational calls run x with AuthMode.Query and forward only when next implements
        /// IRelationalDataAccess, returning null otherwise; they do not retry.
        /// </summary>
        public IResultSet GetRelationalCatalogs(string filter) {
            this.x(AuthMode.Query);
            bool h = this.next is IRelationalDataAccess;
            IResultSet c;
            if (h) {
                c = ((IRelationalDataAccess) this.next).GetRelationalCatalogs(filter);
                return c;
            }
            c = null;
            return c;
        }

        public IResultSet GetRelationalUsers(string filter) {
            this.x(AuthMode.Query);
            bool h = this.next is IRelationalDataAccess;
            IResultSet c;
            if (h) {
                c = ((IRelationalDataAccess) this.next).GetRelationalUsers(filter);
                return c;
            }
            c = null;
            return c;
        }

        /// <summary>
        /// With a next layer that is not relational, nothing is forwarded after x runs.
        /// </summary>
        public void ChangeCatalog(string catalog) {
            this.x(AuthMode.Query);
            bool c = this.next is IRelationalDataAccess;
            if (c) {
                ((IRelationalDataAccess) this.next).ChangeCatalog(catalog);
            }
        }
    }
}
