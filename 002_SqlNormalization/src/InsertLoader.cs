/*
 * Loads rows from a result set straight into a destination table with plain inserts, optionally
 * through a bulk-copy object that the session provides. ReadRows prepares the parameterized insert
 * command and assigns the BulkCopy member that CommitBatch later checks. It then runs the base
 * InsertRows between the session's PreWrite and PostWrite inside one data transaction, all while
 * holding a lock on the session's connection object. BuildCommandText supplies the INSERT text,
 * and AddRow appends each source row as a DataTable row.
 */
namespace SqlNormalization
{
    using System;
    using System.Data;
    using System.Data.Common;

    using EvdeFen.Sql;

    internal sealed class InsertLoader : BulkCopyBase
    {
        public InsertLoader(RealDbDataAccess session, ILogger logger, int batchSize) : base(session, logger, batchSize)
        {
        }

        public override ResultBuffer ReadRows(IResultSet resultSet, SqlTable destinationTable, ColumnInfo[] rColInfos, int[] colMapping, LoadOptions mergeOptions)
        {
            ResultBuffer result;
            DbCommand command = null;

            // Locking the connection object makes other threads that lock the same object wait
            // while the command, transaction and bulk copy are set up and used.
            lock (this.Session.GetDbConnection())
            {
                command = this.PrepareInsertCommand(destinationTable, rColInfos, colMapping, out DataTable dataTable, mergeOptions);

                // Works on a clone, so the caller's options keep their CommitInterval; a negative
                // interval becomes 0 for this insert only.
                LoadOptions insertOptions = mergeOptions.Clone();
                if (insertOptions.CommitInterval < 0)
                {
                    insertOptions.CommitInterval = 0;
                }

                // A null result means no bulk copy is used, and CommitBatch then falls back to the
                // base batch commit.
                this.BulkCopy = this.Session.CreateBulkCopy(mergeOptions.UseBulkCopy, mergeOptions.BatchSize);
                if (this.BulkCopy != null)
                {
                    this.BulkCopy.SetDestinationTable(destinationTable);
                    this.BulkCopy.SetColumnMappings(SqlSchemaHelper.SelectColumns(rColInfos, colMapping));
                    if (this.Logger != null)
                    {
                        this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Insert Mode]"), "Use the BulkCopy mode to insert data to table {0}", new object[] { this.BulkCopy.GetDestinationTableName() });
                    }
                }

                try
                {
                    try
                    {
                        SqlSchemaHelper.BeginDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger);
                        try
                        {
                            // PostWrite sits in a finally so it runs even when InsertRows throws;
                            // the commit happens only after PostWrite returns.
                            this.Session.PreWrite(destinationTable, mergeOptions);
                            result = this.InsertRows(command, dataTable, resultSet, rColInfos, colMapping, insertOptions);
                        }
                        finally
                        {
                            this.Session.PostWrite(destinationTable, mergeOptions);
                        }

                        SqlSchemaHelper.CommitDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger);
                    }
                    catch (Exception exception)
                    {
                        // The data transaction begins, commits and rolls back with false.
                        SqlSchemaHelper.RollbackDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger, exception);
                        throw;
                    }
                    finally
                    {
                        SqlSchemaHelper.NoOperation(this.Session, true);
                    }
                }
                finally
                {
                    if (command != null)
                    {
                        command.Dispose();
                    }
                }
            }

            // Callers always receive a non-null buffer, even when InsertRows returned null.
            if (result == null)
            {
                result = new ResultBuffer();
            }

            return result;
        }

        protected internal override string BuildCommandText(SqlTable destinationTable, ColumnInfo[] sourceColInfos, int[] colMapping, LoadOptions mergeOptions)
        {
            SqlCollection<SqlColumn> strSqlCollection = new SqlCollection<SqlColumn>();
            // Each source position i whose mapping is not -1 adds one column, named by
            // sourceColInfos[colMapping[i]] and bound to @p(i+1). For colMapping {2, -1, 0} the
            // columns are entry 2's name with @p1 and entry 0's name with @p3, so skipped
            // positions leave gaps in the numbering.
            for (int i = 0; i < sourceColInfos.Length; i++)
            {
                if (colMapping[i] == -1)
                {
                    continue;
                }

                strSqlCollection.Add(new SqlGeneralColumn(sourceColInfos[colMapping[i]].GetColumnName(), new SqlValueExpression("@p" + (i + 1))));
            }

            SqlInsertStatement insertStatement = new SqlInsertStatement(null);
            insertStatement.SetTable(destinationTable);
            insertStatement.SetColumns(strSqlCollection);

            return this.Session.RebuildSql(insertStatement);
        }

        protected internal override ResultBuffer CommitBatch(DbDataAdapter dbDataAdapter, DbTransaction transaction, DataTable updatedDataTable)
        {
            if (this.BulkCopy == null)
            {
                return base.CommitBatch(dbDataAdapter, transaction, updatedDataTable);
            }

            ResultBuffer result;
            try
            {
                result = new ResultBuffer();
                // The whole buffered table is written under the caller's transaction, and
                // ValidCount is its row count.
                this.BulkCopy.SetTransaction(transaction);
                this.BulkCopy.WriteToServer(updatedDataTable);
                result.ValidCount = updatedDataTable.Rows.Count;
                return result;
            }
            finally
            {
                // Rows are cleared even when WriteToServer throws, so the next batch starts empty;
                // ValidCount is read before this runs.
                updatedDataTable.Rows.Clear();
            }
        }

        protected internal override void AddRow(DataTable dataTable, object[] varargs)
        {
            dataTable.Rows.Add(varargs);
        }
    }
}
