/*
 * Loads rows into a destination table by way of a staging table. It builds a staging-table name,
 * creates that table, inserts the result set into it, merges it into the destination when any row
 * arrived, and then drops it. The staging table is shaped either from the result set's own
 * metadata, with a one-to-one column mapping, or from the destination table, with the caller's
 * mapping. Each step runs in its own begin/commit/rollback block from SqlSchemaHelper; the second
 * argument is true for the create and drop steps and false for the row insert. ReadRows assigns
 * the BulkCopy member that CommitBatch consults for each batch.
 */
namespace SqlNormalization
{
    using System;
    using System.Data;
    using System.Data.Common;

    using EvdeFen.Sql;

    internal sealed class TempTableBulkLoader : BulkCopyBase
    {
        public TempTableBulkLoader(RealDbDataAccess session, ILogger logger, int batchSize) : base(session, logger, batchSize)
        {
        }

        public override ResultBuffer ReadRows(IResultSet resultSet, SqlTable destinationTable, ColumnInfo[] rColInfos, int[] colMapping, LoadOptions mergeOptions)
        {
            ResultBuffer result = null;

            DbCommand command = null;

            SqlTable st = null;

            // The outer catch only logs and rethrows. The finally drops the staging table and
            // disposes the command whether or not the transfer succeeded.
            try
            {
                if (this.Logger != null)
                {
                    this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Begin to transfer rows into the table {0}.", new object[] { destinationTable.GetFullName('[', ']') });
                }

                // Naming, creation, insert and merge all run while holding a lock on the session's
                // connection object, so other threads locking the same object wait for the whole
                // transfer.
                object obj = this.Session.GetDbConnection();

                lock (obj)
                {
                    // The staging name is schema_name_suffix, or name_suffix when the table has no
                    // schema, and a fixed default suffix is used when none is configured. For
                    // schema dbo, table Orders and suffix tmp this gives dbo_Orders_tmp; without a
                    // schema it gives Orders_tmp.
                    string temporaryTableSuffix = mergeOptions.TempTableSuffix;
                    if (StringHelper.IsNullOrEmpty(temporaryTableSuffix))
                    {
                        temporaryTableSuffix = "cdata_d_temp";
                    }

                    string tempTableName;

                    if (StringHelper.IsNullOrEmpty(destinationTable.GetSchema()))
                    {
                        tempTableName = destinationTable.GetName() + "_" + temporaryTableSuffix;
                    }
                    else
                    {
                        tempTableName = destinationTable.GetSchema() + "_" + destinationTable.GetName() + "_" + temporaryTableSuffix;
                    }

                    // The staging table keeps the destination's catalog and schema, and the name
                    // then passes through the session's LimitTableName. st is assigned here,
                    // before any table exists, so the finally block attempts the drop even if
                    // creation later fails.
                    st = SqlTable.CreateBuilder(destinationTable.GetCatalog(), destinationTable.GetSchema(), tempTableName).Build();
                    st = this.Session.LimitTableName(st, true);
                    // With source metadata, the staging columns come from the result set itself.
                    // The insert therefore uses those resolved ColumnInfos with an identity
                    // mapping instead of the caller's rColInfos and colMapping.
                    if (mergeOptions.UseSourceMetadata)
                    {
                        ColumnInfo[] columnInfos = SqlSchemaHelper.ResolveColumnTypes(resultSet.GetMetadata(), this.Session);

                        try
                        {
                            // Creation is committed before any row is inserted, so a failure here
                            // rolls back and rethrows before any data is written.
                            SqlSchemaHelper.BeginDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger);
                            st = this.RecreateTempTable(st, columnInfos, mergeOptions);
                            SqlSchemaHelper.CommitDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger);
                        }
                        catch (Exception exception)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger, exception);
                            throw;
                        }
                        finally
                        {
                            SqlSchemaHelper.NoOperation(this.Session, true);
                        }

                        if (this.Logger != null)
                        {
                            this.Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "The temporary table {0} was created by source metadata. ", new object[] { st.GetFullName('[', ']') });
                        }

                        // The identity mapping lines up parameter @p(i+1) with staging column i,
                        // which matches the column order given to the bulk copy below.
                        command = this.PrepareInsertCommand(st, columnInfos, this.CreateIdentityMapping(columnInfos), out DataTable dataTable, mergeOptions);
                        LoadOptions insertOptions = mergeOptions.Clone();
                        if (insertOptions.CommitInterval < 0)
                        {
                            // Unlike InsertLoader, a negative interval becomes BatchSize * 500
                            // here; with BatchSize 1000 that is 500000. Only the clone changes.
                            insertOptions.CommitInterval = insertOptions.BatchSize * 500;
                        }

                        // If the session returns null, CommitBatch uses the base path instead of
                        // bulk copy.
                        this.BulkCopy = this.Session.CreateBulkCopy(mergeOptions.UseBulkCopy, mergeOptions.BatchSize);
                        if (this.BulkCopy != null)
                        {
                            this.BulkCopy.SetDestinationTable(st);
                            this.BulkCopy.SetColumnMappings(columnInfos);
                            if (this.Logger != null)
                            {
                                this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Use the BulkCopy mode to insert data to temporary table {0}", new object[] { this.BulkCopy.GetDestinationTableName() });
                            }
                        }

                        try
                        {
                            SqlSchemaHelper.BeginDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger);
                            try
                            {
                                // PostWrite is in a finally so it runs even when InsertRows
                                // throws, and the commit follows it.
                                this.Session.PreWrite(st, mergeOptions);
                                result = this.InsertRows(command, dataTable, resultSet, columnInfos, this.CreateIdentityMapping(columnInfos), insertOptions);
                            }
                            finally
                            {
                                this.Session.PostWrite(st, mergeOptions);
                            }

                            SqlSchemaHelper.CommitDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger);
                        }
                        catch (Exception exception)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger, exception);
                            throw;
                        }
                        finally
                        {
                            SqlSchemaHelper.NoOperation(this.Session, true);
                        }
                    }
                    else
                    {
                        // Without source metadata, the session builds the staging table from the
                        // destination table's definition, so the caller's rColInfos and colMapping
                        // still fit it.
                        try
                        {
                            SqlSchemaHelper.BeginDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger);
                            st = this.Session.CreateTempTable(destinationTable, st, true, mergeOptions);
                            SqlSchemaHelper.CommitDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger);
                        }
                        catch (Exception exception)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger, exception);
                            throw;
                        }
                        finally
                        {
                            SqlSchemaHelper.NoOperation(this.Session, true);
                        }

                        if (this.Logger != null)
                        {
                            this.Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "The temporary table {0} was created by destination metadata. ", new object[] { st.GetFullName('[', ']') });
                        }

                        command = this.PrepareInsertCommand(st, rColInfos, colMapping, out DataTable dataTable, mergeOptions);
                        LoadOptions insertOptions = mergeOptions.Clone();
                        if (insertOptions.CommitInterval < 0)
                        {
                            insertOptions.CommitInterval = insertOptions.BatchSize * 500;
                        }

                        this.BulkCopy = this.Session.CreateBulkCopy(mergeOptions.UseBulkCopy, mergeOptions.BatchSize);
                        if (this.BulkCopy != null)
                        {
                            this.BulkCopy.SetDestinationTable(st);
                            // The bulk-copy mappings here are only the columns the caller's
                            // mapping selects, which matches the insert command built just above.
                            this.BulkCopy.SetColumnMappings(SqlSchemaHelper.SelectColumns(rColInfos, colMapping));
                            if (this.Logger != null)
                            {
                                this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Use the BulkCopy mode to insert data to temporary table {0}", new object[] { this.BulkCopy.GetDestinationTableName() });
                            }
                        }

                        try
                        {
                            SqlSchemaHelper.BeginDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger);
                            try
                            {
                                this.Session.PreWrite(st, mergeOptions);
                                result = this.InsertRows(command, dataTable, resultSet, rColInfos, colMapping, insertOptions);
                            }
                            finally
                            {
                                this.Session.PostWrite(st, mergeOptions);
                            }

                            SqlSchemaHelper.CommitDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger);
                        }
                        catch (Exception exception)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger, exception);
                            throw;
                        }
                        finally
                        {
                            SqlSchemaHelper.NoOperation(this.Session, true);
                        }
                    }

                    // A null result is reported as 0 rows.
                    if (this.Logger != null)
                    {
                        this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "{0} row(s) is inserted into the temporary table {1}", new object[] { (result == null) ? "0" : string.Concat(result.ValidCount), st.GetFullName('[', ']') });
                    }

                    // Merging happens only when at least one row reached the staging table. A null
                    // result or a ValidCount of 0 skips it and leaves the destination untouched.
                    if (result != null && result.ValidCount > 0)
                    {
                        // IsMergeNeeded returns false, so the merge block is begun, committed or
                        // rolled back with false as its second argument.
                        bool flag = this.IsMergeNeeded(mergeOptions);
                        try
                        {
                            SqlSchemaHelper.BeginDdlTransaction(this.Session, flag, mergeOptions.TransactionEnabled, this.Logger);
                            this.MergeTables(st, destinationTable, mergeOptions);
                            SqlSchemaHelper.CommitDdlTransaction(this.Session, flag, mergeOptions.TransactionEnabled, this.Logger);
                        }
                        catch (Exception exception)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(this.Session, flag, mergeOptions.TransactionEnabled, this.Logger, exception);
                            throw;
                        }
                        finally
                        {
                            SqlSchemaHelper.NoOperation(this.Session, true);
                        }

                        if (this.Logger != null)
                        {
                            this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Merge rows from table {0} to {1}", new object[] { st.GetFullName('[', ']'), destinationTable.GetFullName('[', ']') });
                        }
                    }
                    else
                    {
                        if (this.Logger != null)
                        {
                            this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "No changes found in source table. Skip merging rows.", new object[0]);
                        }
                    }
                }

                if (this.Logger != null)
                {
                    // The count logged here is the staging insert count, because MergeTables
                    // returns no count.
                    this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "{0} row(s) is inserted/updated into the table {1}.", new object[] { (result == null) ? "0" : string.Concat(result.ValidCount), destinationTable.GetFullName('[', ']') });
                }
            }
            catch (Exception exception)
            {
                if (this.Logger != null)
                {
                    this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Unable to transfer rows. " + StringHelper.GetMessage(exception), new object[0]);
                }

                throw;
            }
            finally
            {
                // Drop failures are logged as a warning and swallowed, so they never replace the
                // original exception or a successful result. The inner catch first rolls back its
                // own transaction.
                if (st != null)
                {
                    try
                    {
                        try
                        {
                            SqlSchemaHelper.BeginDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger);
                            SqlSchemaHelper.DropTable(this.Session, st);
                            SqlSchemaHelper.CommitDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger);
                        }
                        catch (Exception exception)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger, exception);
                            throw;
                        }
                        finally
                        {
                            SqlSchemaHelper.NoOperation(this.Session, true);
                        }

                        if (this.Logger != null)
                        {
                            this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "The temporary table {0} is deleted.", new object[] { st.GetFullName('[', ']') });
                        }
                    }
                    catch (Exception exception)
                    {
                        if (this.Logger != null)
                        {
                            this.Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Unable to delete the temporary table: {0}. Error: {1}", new object[] { st.GetFullName('[', ']'), StringHelper.GetMessage(exception) });
                        }
                    }
                }

                // command is still null if the failure came before an insert command was prepared.
                if (command != null)
                {
                    command.Dispose();
                }
            }

            // Callers always get a non-null buffer.
            if (result == null)
            {
                result = new ResultBuffer();
            }

            return result;
        }

        protected internal override string BuildCommandText(SqlTable destinationTable, ColumnInfo[] sourceColInfos, int[] colMapping, LoadOptions mergeOptions)
        {
            SqlCollection<SqlColumn> strSqlCollection = new SqlCollection<SqlColumn>();
            // Builds columns and parameters the same way as InsertLoader: each position i whose
            // mapping is not -1 gives the column named by sourceColInfos[colMapping[i]], bound to
            // @p(i+1). Skipped positions therefore leave gaps in the numbering.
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
            // With no bulk copy, the base commit handles the batch; otherwise the buffered rows
            // are written in one call under the caller's transaction.
            if (this.BulkCopy == null)
            {
                return base.CommitBatch(dbDataAdapter, transaction, updatedDataTable);
            }

            ResultBuffer result;
            try
            {
                result = new ResultBuffer();
                this.BulkCopy.SetTransaction(transaction);
                this.BulkCopy.WriteToServer(updatedDataTable);
                result.ValidCount = updatedDataTable.Rows.Count;
                return result;
            }
            finally
            {
                // Rows are cleared even on failure so the next batch starts empty; ValidCount was
                // read before the clear.
                updatedDataTable.Rows.Clear();
            }
        }

        protected internal override void AddRow(DataTable dataTable, object[] varargs)
        {
            dataTable.Rows.Add(varargs);
        }

        protected internal bool IsMergeNeeded(LoadOptions mergeOptions)
        {
            return false;
        }

        protected internal void MergeTables(SqlTable source, SqlTable destination, LoadOptions mergeOptions)
        {
            // A set HistoryMode aborts with an exception before the session is asked to merge.
            // Otherwise the session merges source into destination using the same options.
            if (mergeOptions.HistoryMode)
            {
                throw new Exception("History mode is no longer supported in Replicate version 1");
            }

            this.Session.MergeTable(source, destination, mergeOptions);
        }

        /// <summary>
        /// Drops any table left under the staging name, then creates it fresh from columnInfos.
        /// Failures while checking or dropping are only logged as a warning, so creation is still
        /// attempted. Failures during creation propagate to the caller's rollback. Returns the same
        /// table it was given.
        /// </summary>
        private SqlTable RecreateTempTable(SqlTable sqlTable, ColumnInfo[] columnInfos, LoadOptions options)
        {
            try
            {
                if (SqlSchemaHelper.TableExists(this.Session, sqlTable))
                    SqlSchemaHelper.DropTable(this.Session, sqlTable);

                if (this.Logger != null)
                {
                    this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "The temporary table {0} was dropped.", new object[] { sqlTable.GetFullName('[', ']') });
                }
            }
            catch (Exception)
            {
                if (this.Logger != null)
                {
                    this.Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Unable to drop the temporary table {0}.", new object[] { sqlTable.GetFullName('[', ']') });
                }
            }

            // The session's temporary keyword is used only when UseTemporaryKeyword is set;
            // otherwise an empty keyword is passed.
            SqlSchemaHelper.CreateTempTable(this.Session, sqlTable, columnInfos, options.UseTemporaryKeyword ? this.Session.GetTemporaryKeyword(false) : "", null, options);
            if (this.Logger != null)
            {
                this.Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(this.Session.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "The temporary table {0} was created.", new object[] { sqlTable.GetFullName('[', ']') });
            }

            return sqlTable;
        }

        /// <summary>
        /// Returns {0, 1, …, n-1}; for three columns that is {0, 1, 2}. ReadRows calls it twice,
        /// and both calls yield equal arrays.
        /// </summary>
        private int[] CreateIdentityMapping(ColumnInfo[] columnInfos)
        {
            int[] numArray = new int[columnInfos.Length];
            for (int i = 0; i < columnInfos.Length; i++)
            {
                numArray[i] = i;
            }

            return numArray;
        }
    }
}
