/*
 * Passes every IDataAccess call on to the K field, the layer GetNext returns, and adds little of
 * its own except around connecting. When K is null, calls that return data or settings throw a
 * CORE driver exception with "Feature is not supported.". Setters, transaction calls, cancel and
 * disconnect quietly do nothing in that case. Connect runs u() before forwarding. TestConnection
 * runs x(AuthMode.OpenMode) first and may retry after checking the error. Reset is empty in this
 * class.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	/// <summary>
	/// K, u(), x() and qf() are not declared here and come from the EncryptionHelper base chain.
	/// </summary>
	internal sealed class DataAccessForwarder : EncryptionHelper, EvdeFen.Sql.IDataAccess {
		/// <summary>
		/// Throws rather than returning a default when there is no next layer, so callers never get
		/// an invented auto-commit value.
		/// </summary>
		public bool GetAutoCommit() {
			bool result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetAutoCommit();
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		/// <summary>
		/// With no next layer the requested mode is dropped silently, and a later GetAutoCommit
		/// then throws instead of echoing it back.
		/// </summary>
		public void SetAutoCommit(bool autoCommit) {
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.SetAutoCommit(autoCommit);
				return;
			}
		}
		/// <summary>
		/// Transaction calls follow the same rule: they are forwarded when K is set and are
		/// otherwise a no-op with no error. On a forwarder without K, begin, commit and rollback
		/// all return without effect.
		/// </summary>
		public void BeginTransaction() {
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.BeginTransaction();
				return;
			}
		}
		public void CommitTransaction() {
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.CommitTransaction();
				return;
			}
		}
		public void RollbackTransaction() {
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.RollbackTransaction();
				return;
			}
		}
		/// <summary>
		/// Returns K as is, null included, so the null checks in the other members are the only
		/// guard against a missing layer.
		/// </summary>
		public EvdeFen.Sql.IDataAccess GetNext() {
			return this.K;
		}
		/// <summary>
		/// Like GetAutoCommit, reading the level needs a next layer, while SetIsolationLevel below
		/// ignores the value when there is none.
		/// </summary>
		public int GetIsolationLevel() {
			bool noNext = this.K == null;
			if (!noNext) {
				return this.K.GetIsolationLevel();
			}
			throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
		}
		public void SetIsolationLevel(int level) {
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.SetIsolationLevel(level);
				return;
			}
		}
		/// <summary>
		/// Cancelling is forwarded with the same statement object; with no next layer nothing is
		/// cancelled and no error is raised.
		/// </summary>
		public void CancelQuery(EvdeFen.Sql.IDataStatement statement) {
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.CancelQuery(statement);
				return;
			}
		}
		/// <summary>
		/// Does nothing and does not forward to K, unlike every other member here.
		/// </summary>
		public void Reset() {
		}
		/// <summary>
		/// Each metadata lookup below passes its filter arguments to K unchanged and returns K's
		/// array as is. None of them checks or rewrites null or empty filters in this class.
		/// </summary>
		public EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
			EvdeFen.Sql.CatalogInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetCatalogs();
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
			EvdeFen.Sql.SchemaInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetSchemas(catalog);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, string[] types) {
			EvdeFen.Sql.TableInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetTables(catalog, schema, table, types);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {
			EvdeFen.Sql.ColumnInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetColumns(catalog, schema, table, column);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table) {
			EvdeFen.Sql.PrimaryKeyInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetPrimaryKeys(catalog, schema, table);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int kind) {
			EvdeFen.Sql.ForeignKeyInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetForeignKeys(catalog, schema, table, kind);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog, string schema, string table) {
			EvdeFen.Sql.IndexInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetIndexes(catalog, schema, table);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
			EvdeFen.Sql.SpInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetProcedures(catalog, schema, procedure);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
			EvdeFen.Sql.SpParameterInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetProcedureParameters(catalog, schema, procedure);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.SpInfo[] GetFunctions(string catalog, string schema, string function) {
			EvdeFen.Sql.SpInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetFunctions(catalog, schema, function);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function) {
			EvdeFen.Sql.SpParameterInfo[] result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.GetFunctionParameters(catalog, schema, function);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		/// <summary>
		/// Statements are created by K, and PrepareQuery and ExecuteQuery pass the statement,
		/// parameters and maxRows on to K without changes.
		/// </summary>
		public EvdeFen.Sql.IDataStatement CreateStatement(EvdeFen.Sql.SQLQuery query) {
			EvdeFen.Sql.IDataStatement result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.CreateStatement(query);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.PreparedResult PrepareQuery(EvdeFen.Sql.IDataStatement statement) {
			EvdeFen.Sql.PreparedResult result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.PrepareQuery(statement);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows) {
			EvdeFen.Sql.IResultSet result;
			bool noNext = this.K == null;
			if (!noNext) {
				result = this.K.ExecuteQuery(statement, parameters, maxRows);
			} else {
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Feature is not supported.", new object[0]);
			}
			return result;
		}
		public void TestConnection() {
			// x(AuthMode.OpenMode) runs before every attempt, including each retry, since the
			// retry re-enters this method.
			this.x(AuthMode.OpenMode);
			try {
				// Without a next layer the test returns normally once x() has run.
				bool noNext = this.K == null;
				if (!noNext) {
					this.K.TestConnection();
				}
			} catch (CodedException ex) {
				// The error is rethrown unless it converts to a refresh-OAuth exception and qf()
				// is nonzero; both conditions must hold before a retry.
				bool rethrow = DriverErrors.AsRefreshOAuthException(ex) == null || this.qf() == 0L;
				if (!rethrow) {
					// Sets "oauthexpiresin" to "1" and then calls TestConnection again. A second
					// failure lands in this same catch and goes through the same check.
					EnvironmentSettings.R("oauthexpiresin", "1");
					this.TestConnection();
				} else {
					throw;
				}
			}
		}
		public void Connect() {
			// u() runs first even when K is null, so Connect on a forwarder without K still
			// performs that step and then returns.
			this.u();
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.Connect();
				return;
			}
		}
		/// <summary>
		/// Disconnect calls neither u() nor x(); it only forwards.
		/// </summary>
		public void Disconnect() {
			bool noNext = this.K == null;
			if (!noNext) {
				this.K.Disconnect();
				return;
			}
		}
	}
}
