/*
 * Clears the metadata cache tables named by a request. ResetCacheTables reads the cache type,
 * connection and optional name from the document store, opens cache access, and either drops whole
 * tables or deletes the rows for one table or procedure. Each drop or delete first confirms that
 * the table exists, runs its statement, logs success or failure, and closes the result set and
 * statement. Failures inside a drop or delete are logged and swallowed rather than thrown.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization{
    internal sealed class CacheTableManager : AuthRequest {
        private DataConnection connection;
        private ILogger logger;

        /// <summary>
        /// Returns null; this class produces no cache key.
        /// </summary>
        public string GetCacheKey() {
            return null;
        }

        public void ResetCacheTables(IDocumentStore store) {
            string cacheType = store.GetString("CacheType");
            this.connection = (DataConnection)store.GetObject("connection");
            this.logger = this.connection.GetLogger();

            IDataAccess access;
            try {
                // Failure to open cache access is the only error that escapes, rethrown as a
                // driver error with the metadata source.
                access = this.connection.CreateCacheAccess(false);
            }
            catch (Exception ex) {
                throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.METADATA);
            }

            // ALL or an empty type clears all four tables; a recognised single type clears one,
            // and any other value clears nothing.
            if (StringHelper.IsKeyMatch("ALL", cacheType) || StringHelper.IsNullOrEmpty(cacheType)) {
                this.DropCacheTable(access, "sys_tables");
                this.DropCacheTable(access, "sys_sps");
                this.DropCacheTable(access, "sys_tablecolumns");
                this.DropCacheTable(access, "sys_spparams");
            } else if (StringHelper.IsKeyMatch("TABLES", cacheType)) {
                this.DropCacheTable(access, "sys_tables");
            } else if (StringHelper.IsKeyMatch("PROCEDURES", cacheType)) {
                this.DropCacheTable(access, "sys_sps");
            } else if (StringHelper.IsKeyMatch("TABLECOLUMNS", cacheType)) {
                string tableName = store.GetString("Name");

                // Without a name the whole column cache table is dropped; with one, only that
                // table's rows are deleted, so Name=Orders removes rows whose TableName is Orders.
                if (StringHelper.IsNullOrEmpty(tableName)) {
                    this.DropCacheTable(access, "sys_tablecolumns");
                } else {
                    this.DeleteCacheRows(access, "sys_tablecolumns", "TableName", tableName);
                }
            } else if (StringHelper.IsKeyMatch("PROCEDUREPARAMETERS", cacheType)) {
                string procedureName = store.GetString("Name");

                if (StringHelper.IsNullOrEmpty(procedureName)) {
                    this.DropCacheTable(access, "sys_spparams");
                } else {
                    this.DeleteCacheRows(access, "sys_spparams", "ProcedureName", procedureName);
                }
            } 
        }

        /// <summary>
        /// A table counts as present only when its column lookup returns at least one column; any
        /// exception is treated as absent, so missing tables are skipped without error.
        /// </summary>
        private bool CacheTableExists(IDataAccess access, string table) {
            try {
                ColumnInfo[] columns = access.GetColumns(null, null, table, null);
                return columns != null && columns.Length > 0;
            } catch (Exception) {
                return false;
            }
        }

        private void DeleteCacheRows(IDataAccess access, string table, string column, string value) {
            bool exists = this.CacheTableExists(access, table);
            if (exists == false) {
                return;
            }

            IResultSet resultSet = null;
            IDataStatement statement = null;
            SqlTextBuilder sql = new SqlTextBuilder();

            try {
                QueryParameterCollection parameters = new QueryParameterCollection();
                sql.Append("DELETE FROM [").Append(table).Append("]");
                // The WHERE clause is added only when both column and value are non-empty;
                // otherwise every row of the table is deleted. The value is passed as parameter
                // p1, not spliced into the text.
                if (StringHelper.IsNullOrEmpty(column) == false && StringHelper.IsNullOrEmpty(value) == false) {
                    sql.Append(" WHERE ").Append("[").Append(column).Append("] = @p1");
                    parameters.Add(new QueryParameter("p1", 16, value));
                }

                statement = access.CreateStatement(new SQLQuery(SqlParser.Parse(sql.ToString()), 1));
                resultSet = access.ExecuteQuery(statement, parameters, 0);
 
                if (this.logger != null) {
                    this.logger.Log(3, LogModule.MetaCache.WithConnId(this.connection.GetConnectionId()), "Cleared the cache table '{0}'.", new object[] { table });
                }
            } catch (Exception ex) {
                if (this.logger != null) {
                    this.logger.Log(1, LogModule.MetaCache.WithConnId(this.connection.GetConnectionId()), "Unable to delete rows from the cache table '{0}'. Query:'{1}', Error: '{2}'", new object[] { table, sql.ToString(), StringHelper.GetMessage(ex) });
                }
            } finally {
                // Close errors are ignored so that closing the statement still runs after a failed
                // result-set close.
                if (resultSet != null) {
                    try {
                        resultSet.Close();
                    } catch (Exception) { }
                }

                if (statement != null) {
                    try {
                        statement.Close();
                    } catch (Exception) { }
                }
            }
        }

        private void DropCacheTable(IDataAccess access, string table) {
            bool exists = this.CacheTableExists(access, table);
            if (exists == false) {
                return;
            }

            IResultSet resultSet = null;
            IDataStatement statement = null;
            SqlTextBuilder sql = new SqlTextBuilder();

            try {
                QueryParameterCollection parameters = new QueryParameterCollection();
                sql.Append("DROP TABLE IF EXISTS [").Append(table).Append("]");
                statement = access.CreateStatement(new SQLQuery(SqlParser.Parse(sql.ToString()), 1));
                resultSet = access.ExecuteQuery(statement, parameters, 0);

                if (this.logger != null) {
                    this.logger.Log(3, LogModule.MetaCache.WithConnId(this.connection.GetConnectionId()), "Dropped the cache table '{0}'.", new object[] { table });
                }
            } catch (Exception ex) {
                if (this.logger != null) {
                    this.logger.Log(1, LogModule.MetaCache.WithConnId(this.connection.GetConnectionId()), "Unable to drop the cache table '{0}'. Query:'{1}', Error: '{2}'", new object[] { table, sql.ToString(), StringHelper.GetMessage(ex) });
                }
            } finally {
                if (resultSet != null) {
                    try {
                        resultSet.Close();
                    } catch (Exception) { }
                }

                if (statement != null) {
                    try {
                        statement.Close();
                    } catch (Exception) { }
                }
            }
        }
    }
}
