/*
 * Protects a table's rows during a load by copying them into a separate backup table and, on
 * cleanup, putting them back. Initialize acts only while the base flags include FlagReady. It
 * creates the backup table, copies the rows into it, commits, and then switches the state to
 * FlagDropPending. Cleanup acts only in that state. It empties the original table, copies the
 * backup rows back, drops the backup, commits, and returns the state to FlagReady. Each method
 * runs inside one DDL transaction that is rolled back and rethrown on failure, and Cleanup reads
 * the backupTable set by Initialize on the same instance.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;

    internal sealed class CopyBackupStrategy : BackupTableBase
    {
        /// <summary>
        /// Passed as the third argument to every begin, commit and rollback helper call here; the
        /// same value also goes to the base constructor.
        /// </summary>
        private bool transactionFlag;

        public CopyBackupStrategy(RealDbDataAccess dataAccess, bool transactionFlag, ILogger logger) : base(dataAccess, transactionFlag, logger)
        {
            this.transactionFlag = transactionFlag;
        }

        public override void Initialize(SqlTable table, LoadOptions options)
        {
            if (base.HasFlag(BackupTableBase.FlagReady))
            {
                // The field gets a descriptor from CreateBackupTable before the transaction
                // starts; on success it is replaced just below by the table CreateTempTable
                // returns, and that returned table is what the copy and Cleanup use.
                this.backupTable = BackupTableBase.CreateBackupTable(table);
                bool is_commit = true;
                try
                {
                    SqlSchemaHelper.BeginDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger);
                    try
                    {
                        this.backupTable = this.DataSource.CreateTempTable(table, this.backupTable, true, options);
                    }
                    catch (Exception exception1)
                    {
                        Exception exception = exception1;
                        if (base.Logger != null)
                        {
                            // Each step logs its own context and rethrows with a bare throw, which
                            // keeps the original stack trace, so the outer catch still runs the
                            // rollback for the whole transaction.
                            base.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.DataSource.GetUserConnectionId()), "Unable to create the backup table of the '{0}' for backup. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                        throw;
                    }
                    // Only the committed copy of the data moves the state to FlagDropPending. A
                    // failure in either step or in the commit rolls back and keeps FlagReady.
                    try
                    {
                        // Rows move from the original table into the backup here; Cleanup calls
                        // the same helper with the two tables swapped to move them back.
                        SqlSchemaHelper.CopyTableData(this.DataSource, table, this.backupTable);
                    }
                    catch (Exception exception2)
                    {
                        Exception exception = exception2;
                        if (base.Logger != null)
                        {
                            base.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.DataSource.GetUserConnectionId()), "Unable to merge the original table '{0}' to the backup table for backup. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                        throw;
                    }
                    SqlSchemaHelper.CommitDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger);
                    base.activeFlags = BackupTableBase.FlagDropPending;
                }
                catch (Exception exception3)
                {
                    Exception exception = exception3;
                    // Failures from begin, create, copy or commit all reach this catch, where the
                    // rollback gets the same flags as the begin call plus the exception before it
                    // is rethrown to the caller.
                    SqlSchemaHelper.RollbackDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger, exception);
                    throw;
                }
                finally
                {
                    SqlSchemaHelper.NoOperation(this.DataSource, is_commit);
                }
            }
        }

        public override void Cleanup(SqlTable table)
        {
            if (base.HasFlag(BackupTableBase.FlagDropPending))
            {
                bool is_commit = true;
                try
                {
                    SqlSchemaHelper.BeginDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger);
                    try
                    {
                        // The original table is emptied first so that copying back does not add
                        // the backed-up rows on top of the rows the table holds now.
                        SqlSchemaHelper.ClearTable(this.DataSource, table);
                    }
                    catch (Exception exception1)
                    {
                        Exception exception = exception1;
                        if (base.Logger != null)
                        {
                            base.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.DataSource.GetUserConnectionId()), "Unable to clear rows of the original table '{0}'. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                        throw;
                    }
                    try
                    {
                        SqlSchemaHelper.CopyTableData(this.DataSource, this.backupTable, table);
                        // DropBackup shares this try block, so a failure to drop the backup is
                        // logged with the merge message under SqlBulk and also leads to the
                        // rollback of the restored rows.
                        base.DropBackup(table);
                    }
                    catch (Exception exception2)
                    {
                        Exception exception = exception2;
                        if (base.Logger != null)
                        {
                            base.Logger.Log(2, LogModule.SqlBulk.WithConnId(this.DataSource.GetUserConnectionId()), "Unable to merge the backup table back to the original table '{0}' for restoration. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                        throw;
                    }
                    SqlSchemaHelper.CommitDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger);
                    // The flag is reset only after the commit, so a failed commit keeps
                    // FlagDropPending.
                    base.activeFlags = BackupTableBase.FlagReady;
                }
                catch (Exception exception3)
                {
                    Exception exception = exception3;
                    // Because activeFlags is not touched on this path, a later Cleanup call on the
                    // same instance still passes the FlagDropPending check and tries the restore
                    // again.
                    SqlSchemaHelper.RollbackDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger, exception);
                    throw;
                }
                finally
                {
                    SqlSchemaHelper.NoOperation(this.DataSource, is_commit);
                }
            }
        }
    }
}
