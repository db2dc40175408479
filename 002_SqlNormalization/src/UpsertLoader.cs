/*
 * Writes result-set rows into the destination table through an upsert command that the session
 * prepares, with no staging table and no bulk copy. ReadRows holds a lock on the session's
 * connection object and runs the base InsertRows between PreWrite and PostWrite inside one data
 * transaction. The overridden PrepareInsertCommand and AddRow hand command creation and per-row
 * parameter binding to the session.
 */
namespace SqlNormalization
{
    using System;
    using System.Data;
    using System.Data.Common;

    using EvdeFen.Sql;

    internal sealed class UpsertLoader : BulkCopyBase
    {
        public UpsertLoader(RealDbDataAccess session, ILogger logger, int batchSize) : base(session, logger, batchSize)
        {
        }

        public override ResultBuffer ReadRows(IResultSet resultSet, SqlTable destinationTable, ColumnInfo[] rColInfos, int[] colMapping, LoadOptions mergeOptions)
        {
            ResultBuffer result;
            DbCommand command = null;

            lock (this.Session.GetDbConnection())
            {
                command = this.PrepareInsertCommand(destinationTable, rColInfos, colMapping, out DataTable dataTable, mergeOptions);

                LoadOptions insertOptions = mergeOptions.Clone();
                // A negative commit interval becomes 0, on the clone only.
                if (insertOptions.CommitInterval < 0)
                {
                    insertOptions.CommitInterval = 0;
                }

                try
                {
                    try
                    {
                        SqlSchemaHelper.BeginDdlTransaction(this.Session, false, mergeOptions.TransactionEnabled, this.Logger);
                        try
                        {
                            // PostWrite runs even when InsertRows throws, and the commit follows
                            // it.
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
                        SqlSchemaHelper.RollbackDdlTransaction(this.Session, true, mergeOptions.TransactionEnabled, this.Logger, exception);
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

            // A null InsertRows result becomes an empty buffer.
            if (result == null)
            {
                result = new ResultBuffer();
            }

            return result;
        }

        protected internal override string BuildCommandText(SqlTable destinationTable, ColumnInfo[] sourceColInfos, int[] colMapping, LoadOptions mergeOptions)
        {
            // Returns null. This class's PrepareInsertCommand does not call it and gets its
            // command from the session instead.
            return null;
        }

        protected internal override DbCommand PrepareInsertCommand(SqlTable destinationTable, ColumnInfo[] sourceColInfos, int[] colMapping, out DataTable dataTable, LoadOptions mergeOptions)
        {
            if (this.Logger != null)
            {
                this.Logger.Log(4, LogModule.SqlTransaction.WithConnId(this.Session.GetUserConnectionId()), "Preparing upsert statement.", new object[0]);
            }

            // The session also fills dataTable, which AddRow later passes back to it.
            return this.Session.PrepareUpsertCommand(destinationTable, sourceColInfos, colMapping, out dataTable);
        }

        protected internal override void AddRow(DataTable dataTable, object[] varargs)
        {
            // Rows are handed to the session as upsert parameter values rather than added as
            // DataTable rows. CommitBatch is not overridden here, so batches go through the base
            // commit.
            this.Session.SetUpsertParameters(dataTable, varargs);
        }
    }
}
