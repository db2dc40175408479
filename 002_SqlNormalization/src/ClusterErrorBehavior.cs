/*
 * Wraps a data access object so that, when a call fails and the owning FailoverConnection judges
 * the error worth moving to another server, the wrapper disconnects, reconnects and repeats the
 * call once. Most forwarding methods share one shape. With no connection they call the inner
 * object directly. Otherwise they call it inside a try and pass any exception, together with the
 * inner object, to ShouldFailover. On true they run Disconnect, Connect and the same call again,
 * and a second failure propagates. ShouldFailover is where the server index moves, so the Connect
 * that follows reaches the server it chose. FailoverErrors builds and detects exceptions carrying
 * the cluster retry behavior that ShouldFailover looks for.
 */
namespace SqlNormalization {
	using EvdeFen.Sql;
	using System;

	internal class FailoverDataAccess : EvdeFen.Sql.IDataAccess, EvdeFen.Sql.IRelationalDataAccess, IResettable {
		/// <summary>
		/// The wrapped access object that every call goes to. On failover this same object is
		/// disconnected and reconnected, not replaced.
		/// </summary>
		private EvdeFen.Sql.IDataAccess inner;
		/// <summary>
		/// When null, most methods skip the try/catch and exceptions reach the caller unchanged.
		/// CreateStatement checks it only inside its catch, and Disconnect and ChangeCatalog never
		/// look at it.
		/// </summary>
		private FailoverConnection connection;
		/// <summary>
		/// Target of CloseInner; when null, CloseInner does nothing.
		/// </summary>
		private IResettable resettable;

        /// <summary>
        /// Closes the resettable target only in non-cluster mode. A null target, a null connection
        /// or an enabled cluster each make this a no-op.
        /// </summary>
        public void CloseInner() {
			bool flag = this.resettable == null || this.connection == null || this.connection.IsClusterEnabled();
			if (!flag) {
				try {
					this.resettable.CloseInner();
				}
				catch (System.Exception exception) {
					System.Exception exception1 = exception;
					bool flag1 = this.connection.GetLogger() == null;
					if (!flag1) {
						this.connection.GetLogger().Log(2, LogModule.Core, string.Concat("Failed to disconnect the DataConnection, error: ", StringHelper.GetMessage(exception1)), new object[0]);
					}
				}
			}
        }
		
        /// <summary>
        /// Hands back the wrapped object so callers can walk a chain of wrappers; no failover logic
        /// applies here.
        /// </summary>
        public EvdeFen.Sql.IDataAccess GetNext() {
            return this.inner;
        }

        /// <summary>
        /// On a failover-worthy error the sequence is Disconnect, Connect, GetIsolationLevel on the
        /// same inner object. If the retry throws, that exception propagates with no further
        /// failover attempt.
        /// </summary>
        public int GetIsolationLevel() {
            int isolationLevel;
			bool flag = this.connection == null;
			if (flag) {
				isolationLevel = this.inner.GetIsolationLevel();
				return isolationLevel;
			}

			try {
				isolationLevel = this.inner.GetIsolationLevel();
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				// ShouldFailover passes this inner object to TrySwitchServer, which calls its
				// TestConnection for each candidate server. So when true comes back, a candidate
				// has already answered one test. It returns false whenever clustering is off, so
				// non-cluster mode always rethrows here.
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					isolationLevel = this.inner.GetIsolationLevel();
					return isolationLevel;
				}
				// A bare throw keeps the original exception and stack trace.
				throw;
			}
			return isolationLevel;
        }

        /// <summary>
        /// Same single-retry pattern as GetIsolationLevel; only the failed read is repeated.
        /// </summary>
        public bool GetAutoCommit() {
            bool autoCommit;
			bool flag = this.connection == null;
			if (flag) {
				autoCommit = this.inner.GetAutoCommit();
				return autoCommit;
			}

			try {
				autoCommit = this.inner.GetAutoCommit();
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					autoCommit = this.inner.GetAutoCommit();
					return autoCommit;
				}
				throw;
			}
			return autoCommit;
        }

        /// <summary>
        /// Metadata arrays come straight from the inner object, both on the first call and on the
        /// retry.
        /// </summary>
        public EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
            EvdeFen.Sql.CatalogInfo[] catalogs;
			bool flag = this.connection == null;
			if (flag) {
				catalogs = this.inner.GetCatalogs();
				return catalogs;
			}

			try {
				catalogs = this.inner.GetCatalogs();
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					catalogs = this.inner.GetCatalogs();
					return catalogs;
				}
				throw;
			}
			return catalogs;
        }

        /// <summary>
        /// The catalog argument is reused unchanged for the retry.
        /// </summary>
        public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
            EvdeFen.Sql.SchemaInfo[] schemas;
			bool flag = this.connection == null;
			if (flag) {
				schemas = this.inner.GetSchemas(catalog);
				return schemas;
			}

			try {
				schemas = this.inner.GetSchemas(catalog);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					schemas = this.inner.GetSchemas(catalog);
					return schemas;
				}
				throw;
			}
			return schemas;
        }

        /// <summary>
        /// Every argument, including tableTypes, is passed unchanged to both the first call and the
        /// retry. Any filter the caller gave therefore applies on the new server too.
        /// </summary>
        public EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string tableName, string[] tableTypes) {
            EvdeFen.Sql.TableInfo[] tables;
			bool flag = this.connection == null;
			if (flag) {
				tables = this.inner.GetTables(catalog, schema, tableName, tableTypes);
				return tables;
			}

			try {
				tables = this.inner.GetTables(catalog, schema, tableName, tableTypes);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					tables = this.inner.GetTables(catalog, schema, tableName, tableTypes);
					return tables;
				}
				throw;
			}
			return tables;
        }

        /// <summary>
        /// Same pattern; a null or partial columnName is forwarded as given.
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string tableName, string columnName) {
            EvdeFen.Sql.ColumnInfo[] columns;
			bool flag = this.connection == null;
			if (flag) {
				columns = this.inner.GetColumns(catalog, schema, tableName, columnName);
				return columns;
			}

			try {
				columns = this.inner.GetColumns(catalog, schema, tableName, columnName);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					columns = this.inner.GetColumns(catalog, schema, tableName, columnName);
					return columns;
				}
				throw;
			}
			return columns;
        }

        public EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog, string schema, string tableName) {
            EvdeFen.Sql.IndexInfo[] indexes;
			bool flag = this.connection == null;
			if (flag) {
				indexes = this.inner.GetIndexes(catalog, schema, tableName);
				return indexes;
			}

			try {
				indexes = this.inner.GetIndexes(catalog, schema, tableName);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					indexes = this.inner.GetIndexes(catalog, schema, tableName);
					return indexes;
				}
				throw;
			}
			return indexes;
        }

        /// <summary>
        /// Procedure and function lookups below follow the same shape. Each retries at most once
        /// after a reconnect.
        /// </summary>
        public EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procName) {
            EvdeFen.Sql.SpInfo[] procedures;
			bool flag = this.connection == null;
			if (flag) {
				procedures = this.inner.GetProcedures(catalog, schema, procName);
				return procedures;
			}

			try {
				procedures = this.inner.GetProcedures(catalog, schema, procName);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					procedures = this.inner.GetProcedures(catalog, schema, procName);
					return procedures;
				}
				throw;
			}
			return procedures;
        }

        public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procName) {
            EvdeFen.Sql.SpParameterInfo[] procedureParameters;
			bool flag = this.connection == null;
			if (flag) {
				procedureParameters = this.inner.GetProcedureParameters(catalog, schema, procName);
				return procedureParameters;
			}

			try {
				procedureParameters = this.inner.GetProcedureParameters(catalog, schema, procName);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					procedureParameters = this.inner.GetProcedureParameters(catalog, schema, procName);
					return procedureParameters;
				}
				throw;
			}
			return procedureParameters;
        }

        public EvdeFen.Sql.SpInfo[] GetFunctions(string catalog, string schema, string functionName) {
            EvdeFen.Sql.SpInfo[] functions;
			bool flag = this.connection == null;
			if (flag) {
				functions = this.inner.GetFunctions(catalog, schema, functionName);
				return functions;
			}

			try {
				functions = this.inner.GetFunctions(catalog, schema, functionName);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					functions = this.inner.GetFunctions(catalog, schema, functionName);
					return functions;
				}
				throw;
			}
			return functions;
        }

        public EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string functionName) {
            EvdeFen.Sql.SpParameterInfo[] functionParameters;
			bool flag = this.connection == null;
			if (flag) {
				functionParameters = this.inner.GetFunctionParameters(catalog, schema, functionName);
				return functionParameters;
			}

			try {
				functionParameters = this.inner.GetFunctionParameters(catalog, schema, functionName);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					functionParameters = this.inner.GetFunctionParameters(catalog, schema, functionName);
					return functionParameters;
				}
				throw;
			}
			return functionParameters;
        }

        /// <summary>
        /// With no inner object this returns null without calling anything. A null result from the
        /// inner object is passed through as well.
        /// </summary>
        public EvdeFen.Sql.IDataStatement CreateStatement(EvdeFen.Sql.SQLQuery query) {
            EvdeFen.Sql.IDataStatement dataStatement;
			bool flag = this.inner == null;
			if (flag) {
				dataStatement = null;
				return dataStatement;
			}

			try {
				dataStatement = this.inner.CreateStatement(query);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				// Here the connection check sits inside the catch. Without a connection the
				// exception is rethrown, rather than the try being bypassed as in the other
				// methods.
				flag = this.connection == null || !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					dataStatement = this.inner.CreateStatement(query);
					return dataStatement;
				}
				throw;
			}
			return dataStatement;
        }

        /// <summary>
        /// On failover the prepared state on the old connection cannot be reused, so the statement
        /// is rebuilt before preparing again.
        /// </summary>
        public PreparedResult PrepareQuery(EvdeFen.Sql.IDataStatement stmt) {
            PreparedResult preparedResult;
			bool flag = this.connection == null;
			if (flag) {
				preparedResult = this.inner.PrepareQuery(stmt);
				return preparedResult;
			}

			try {
				preparedResult = this.inner.PrepareQuery(stmt);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					// The old statement is closed and a new one is built from its query through
					// this wrapper's CreateStatement, which has its own failover attempt. The new
					// statement exists only in the local variable; the caller's reference still
					// points at the closed one.
					stmt.Close();
					stmt = this.CreateStatement(stmt.GetQuery());
					preparedResult = this.inner.PrepareQuery(stmt);
					return preparedResult;
				}
				throw;
			}
			return preparedResult;
        }

        /// <summary>
        /// Execution retries the same way as PrepareQuery. The parameters and limit are reused for
        /// the rebuilt statement.
        /// </summary>
        public EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement stmt, QueryParameterCollection parameters, int limit) {
            EvdeFen.Sql.IResultSet resultSet;
			bool flag = this.connection == null;
			if (flag) {
				resultSet = this.inner.ExecuteQuery(stmt, parameters, limit);
				return resultSet;
			}

			try {
				resultSet = this.inner.ExecuteQuery(stmt, parameters, limit);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					// As in PrepareQuery, the replacement statement is not handed back to the
					// caller, only the result set.
					stmt.Close();
					stmt = this.CreateStatement(stmt.GetQuery());
					resultSet = this.inner.ExecuteQuery(stmt, parameters, limit);
					return resultSet;
				}
				throw;
			}
			return resultSet;
        }

        /// <summary>
        /// With a connection, a failed test leads to a server switch. Inside that switch the inner
        /// object's own TestConnection is called directly, not this wrapper method.
        /// </summary>
        public void TestConnection() {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.TestConnection();
				return;
			}

			try {
				this.inner.TestConnection();
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				// A Connect is made before the retry, as in the other methods. The retried
				// TestConnection runs against the newly chosen server.
				this.inner.Disconnect();
				this.inner.Connect();
				this.inner.TestConnection();
				return;
			}
        }

        /// <summary>
        /// A failed Connect is retried as Disconnect then Connect, so the inner object is
        /// disconnected even though the first attempt never connected.
        /// </summary>
        public void Connect() {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.Connect();
				return;
			}

			try {
				this.inner.Connect();
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				return;
			}
        }
		
        /// <summary>
        /// No failover handling: guards only against a null inner object, and exceptions propagate.
        /// </summary>
        public void Disconnect() {
            bool flag = this.inner == null;
			if (!flag) {
				this.inner.Disconnect();
			}
        }
		
        /// <summary>
        /// Without a connection this returns at once and the inner object is not reset at all. Most
        /// other methods still forward in that case.
        /// </summary>
        public void Reset() {
            bool flag = this.connection == null;
			if (flag) {
				return;
			}

			try {
				flag = this.inner == null;
				if (!flag) {
					this.inner.Reset();
				}
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				// The retry calls Reset on the new server after an explicit Connect.
				this.inner.Reset();
			}
        }

        /// <summary>
        /// Only this mode change is reapplied on the new connection. Settings made earlier through
        /// this wrapper are not replayed.
        /// </summary>
        public void SetAutoCommit(bool newMode) {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.SetAutoCommit(newMode);
				return;
			}

			try {
				this.inner.SetAutoCommit(newMode);
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				this.inner.SetAutoCommit(newMode);
				return;
			}
        }

        /// <summary>
        /// After failover only the begin call is issued again, on whichever server ShouldFailover
        /// selected.
        /// </summary>
        public void BeginTransaction() {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.BeginTransaction();
				return;
			}

			try {
				this.inner.BeginTransaction();
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				this.inner.BeginTransaction();
				return;
			}
        }
		
        /// <summary>
        /// A commit that fails with a failover-worthy error is issued again after reconnecting,
        /// against the newly selected server.
        /// </summary>
        public void CommitTransaction() {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.CommitTransaction();
				return;
			}

			try {
				this.inner.CommitTransaction();
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				this.inner.CommitTransaction();
				return;
			}
        }
		
        /// <summary>
        /// Same shape as CommitTransaction; the rollback is sent once more to the new server.
        /// </summary>
        public void RollbackTransaction() {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.RollbackTransaction();
				return;
			}

			try {
				this.inner.RollbackTransaction();
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				this.inner.RollbackTransaction();
				return;
			}
        }
		
        /// <summary>
        /// The level value is forwarded unchanged to both attempts.
        /// </summary>
        public void SetIsolationLevel(int level) {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.SetIsolationLevel(level);
				return;
			}

			try {
				this.inner.SetIsolationLevel(level);
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				this.inner.SetIsolationLevel(level);
				return;
			}
        }
		
        /// <summary>
        /// The same statement object is passed to the retry. Unlike PrepareQuery and ExecuteQuery,
        /// it is not recreated.
        /// </summary>
        public void CancelQuery(EvdeFen.Sql.IDataStatement stmt) {
            bool flag = this.connection == null;
			if (flag) {
				this.inner.CancelQuery(stmt);
				return;
			}

			try {
				this.inner.CancelQuery(stmt);
				return;
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (flag) {
					throw;
				}
				this.inner.Disconnect();
				this.inner.Connect();
				this.inner.CancelQuery(stmt);
				return;
			}
        }

        /// <summary>
        /// Returns null when the inner object does not implement IRelationalDataAccess, on the
        /// direct path, inside the try and after a reconnect. The interface check is made again
        /// before the retry.
        /// </summary>
        public EvdeFen.Sql.IResultSet GetRelationalCatalogs(string catalog) {
            EvdeFen.Sql.IResultSet result;
			bool flag = this.connection == null;
			if (!flag) {
				try {
					// A non-relational inner object leaves the try without an exception and falls
					// through to the null result.
					flag = !(this.inner is EvdeFen.Sql.IRelationalDataAccess);
					if (!flag) {
						result = ((EvdeFen.Sql.IRelationalDataAccess)this.inner).GetRelationalCatalogs(catalog);
						return result;
					}
				}
				catch (Exception exception1) {
					Exception exception = exception1;
					flag = !this.connection.ShouldFailover(exception, this.inner);
					if (flag) {
						throw;
					}
					this.inner.Disconnect();
					this.inner.Connect();
					flag = !(this.inner is EvdeFen.Sql.IRelationalDataAccess);
					if (!flag) {
						result = ((EvdeFen.Sql.IRelationalDataAccess)this.inner).GetRelationalCatalogs(catalog);
						return result;
					}
				}
			} else {
				flag = !(this.inner is EvdeFen.Sql.IRelationalDataAccess);
				if (!flag) {
					result = ((EvdeFen.Sql.IRelationalDataAccess)this.inner).GetRelationalCatalogs(catalog);
					return result;
				}
			}
			result = null;
			return result;
        }

        /// <summary>
        /// Same structure as GetRelationalCatalogs, including the null result for a non-relational
        /// inner object.
        /// </summary>
        public EvdeFen.Sql.IResultSet GetRelationalUsers(string groupName) {
            EvdeFen.Sql.IResultSet result;
			bool flag = this.connection == null;
			if (!flag) {
				try {
					flag = !(this.inner is EvdeFen.Sql.IRelationalDataAccess);
					if (!flag) {
						result = ((EvdeFen.Sql.IRelationalDataAccess)this.inner).GetRelationalUsers(groupName);
						return result;
					}
				}
				catch (Exception exception1) {
					Exception exception = exception1;
					flag = !this.connection.ShouldFailover(exception, this.inner);
					if (flag) {
						throw;
					}
					this.inner.Disconnect();
					this.inner.Connect();
					flag = !(this.inner is EvdeFen.Sql.IRelationalDataAccess);
					if (!flag) {
						result = ((EvdeFen.Sql.IRelationalDataAccess)this.inner).GetRelationalUsers(groupName);
						return result;
					}
				}
			} else {
				flag = !(this.inner is EvdeFen.Sql.IRelationalDataAccess);
				if (!flag) {
					result = ((EvdeFen.Sql.IRelationalDataAccess)this.inner).GetRelationalUsers(groupName);
					return result;
				}
			}
			result = null;
			return result;
        }

        /// <summary>
        /// No failover handling. The call is forwarded only when the inner object is relational and
        /// is skipped without error otherwise; exceptions propagate as thrown.
        /// </summary>
        public void ChangeCatalog(string catalog) {
            bool flag = !(this.inner is EvdeFen.Sql.IRelationalDataAccess);
			if (!flag) {
				((EvdeFen.Sql.IRelationalDataAccess)this.inner).ChangeCatalog(catalog);
			}
        }

        /// <summary>
        /// Same single-retry pattern; the key lookup is repeated with identical arguments.
        /// </summary>
        public EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string tableName) {
            EvdeFen.Sql.PrimaryKeyInfo[] primaryKeys;
			bool flag = this.connection == null;
			if (flag) {
				primaryKeys = this.inner.GetPrimaryKeys(catalog, schema, tableName);
				return primaryKeys;
			}

			try {
				primaryKeys = this.inner.GetPrimaryKeys(catalog, schema, tableName);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					primaryKeys = this.inner.GetPrimaryKeys(catalog, schema, tableName);
					return primaryKeys;
				}
				throw;
			}
			return primaryKeys;
        }

        /// <summary>
        /// The direction value is forwarded unchanged to both the first call and the retry.
        /// </summary>
        public EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string tableName, int direction) {
            EvdeFen.Sql.ForeignKeyInfo[] foreignKeys;
			bool flag = this.connection == null;
			if (flag) {
				foreignKeys = this.inner.GetForeignKeys(catalog, schema, tableName, direction);
				return foreignKeys;
			}

			try {
				foreignKeys = this.inner.GetForeignKeys(catalog, schema, tableName, direction);
			}
			catch (Exception exception1) {
				Exception exception = exception1;
				flag = !this.connection.ShouldFailover(exception, this.inner);
				if (!flag) {
					this.inner.Disconnect();
					this.inner.Connect();
					foreignKeys = this.inner.GetForeignKeys(catalog, schema, tableName, direction);
					return foreignKeys;
				}
				throw;
			}
			return foreignKeys;
        }
    }

	/// <summary>
	/// Helpers that mark exceptions as cluster-retryable and recognize such marks.
	/// </summary>
	internal class FailoverErrors : DriverErrors {
		/// <summary>
		/// Refines the given exception with the error record and attaches a ClusterErrorBehavior.
		/// The exception may be null, as OnDisconnected passes. ShouldFailover tests the result
		/// through HasRetryBehavior2, which searches for this behavior type.
		/// </summary>
		public static DriverException CreateUnsupportedException(ErrorRecord errorRecord, Exception exception) {
			return DriverErrors.Refine(exception, errorRecord).SetBehavior(new ClusterErrorBehavior());
		}

		/// <summary>
		/// True when FindBehaviorException returns a match for the ClusterErrorBehavior behavior
		/// type or the ClusterException type; the final argument is passed as false.
		/// </summary>
		public static bool HasRetryBehavior2(Exception exception) {
			return !(DriverErrors.FindBehaviorException(exception, typeof(ClusterErrorBehavior), typeof(ClusterException), false) == null);
		}

        public FailoverErrors() {
        }
    }
}
