/*
 * Backs a table up by renaming it to a backup name, and restores it by dropping whatever now has
 * the original name and renaming the backup back. Initialize acts only while the base flags
 * include FlagReady. It drops any table already at the backup name, renames the original to it,
 * commits, and moves to FlagDropPending. Cleanup acts only in FlagDropPending and returns to
 * FlagReady after its commit. Each method runs inside one DDL transaction that is rolled back and
 * rethrown on failure, and no backup table is stored on the instance.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;

    internal sealed class RenameBackupStrategy : BackupTableBase
    {
        /// <summary>
        /// Passed as the third argument to every begin, commit and rollback helper call here; the
        /// same value also goes to the base constructor.
        /// </summary>
        private bool transactionFlag;

        public RenameBackupStrategy(RealDbDataAccess dataAccess, bool transactionFlag, ILogger logger) : base(dataAccess, transactionFlag, logger)
        {
            this.transactionFlag = transactionFlag;
        }

        public override void Initialize(SqlTable table, LoadOptions options)
        {
            if (base.HasFlag(BackupTableBase.FlagReady))
            {
                // The backup name is derived from the table, and Cleanup repeats this call instead
                // of reading a stored field, so both methods must be given the same table for the
                // names to match.
                SqlTable destination_table = BackupTableBase.CreateBackupTable(table);
                bool is_commit = true;
                try
                {
                    SqlSchemaHelper.BeginDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger);
                    try
                    {
                        // Dropping the backup name first leaves the rename below a free target
                        // name.
                        SqlSchemaHelper.DropTable(this.DataSource, destination_table);
                    }
                    catch (Exception exception1)
                    {
                        Exception exception = exception1;
                        if (base.Logger != null)
                        {
                            // This failure is logged and swallowed rather than rethrown, so the
                            // rename is still attempted; if the backup name is still taken, the
                            // rename fails and the whole transaction is rolled back.
                            base.Logger.Log(5, LogModule.SqlTransaction.WithConnId(this.DataSource.GetUserConnectionId()), "Unable to drop the table '{0}' for backup. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                    }
                    try
                    {
                        // After this commits, the original name is free until Cleanup renames the
                        // backup back, and Cleanup drops whatever table holds that name at that
                        // point.
                        SqlSchemaHelper.RenameTable(this.DataSource, table, destination_table);
                    }
                    catch (Exception exception2)
                    {
                        Exception exception = exception2;
                        if (base.Logger != null)
                        {
                            base.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.DataSource.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Unable to rename the table '{0}' for backup. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                        throw;
                    }
                    SqlSchemaHelper.CommitDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger);
                    // This is set only after the rename is committed, so Cleanup never tries to
                    // restore a backup that was never made or was rolled back.
                    base.activeFlags = BackupTableBase.FlagDropPending;
                }
                catch (Exception exception3)
                {
                    Exception exception = exception3;
                    // The rollback gets the same flags as the begin call plus the exception, which
                    // is then rethrown; activeFlags keeps its earlier value on this path.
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
                        // Unlike the drop in Initialize, this one rethrows, because the backup
                        // cannot be renamed onto a name that is still taken, so a failed drop
                        // rolls back the whole restore.
                        SqlSchemaHelper.DropTable(this.DataSource, table);
                    }
                    catch (Exception exception1)
                    {
                        Exception exception = exception1;
                        if (base.Logger != null)
                        {
                            base.Logger.Log(5, LogModule.SqlTransaction.WithConnId(this.DataSource.GetUserConnectionId()), "Unable to drop the table '{0}' for restoration. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                        throw;
                    }
                    SqlTable destination_table = BackupTableBase.CreateBackupTable(table);
                    try
                    {
                        // The rename runs opposite to Initialize, from the backup name to the
                        // original, so the pre-load table comes back under its own name with its
                        // rows.
                        SqlSchemaHelper.RenameTable(this.DataSource, destination_table, table);
                    }
                    catch (Exception exception2)
                    {
                        Exception exception = exception2;
                        if (base.Logger != null)
                        {
                            base.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.DataSource.GetUserConnectionId()), "Unable to rename the backup table back to the table '{0}' for restoration. Error: {1}", new object[] { table.GetFullName(), StringHelper.GetMessage(exception) });
                        }
                        throw;
                    }
                    SqlSchemaHelper.CommitDdlTransaction(this.DataSource, true, this.transactionFlag, base.Logger);
                    // The flag returns to FlagReady only after the commit, so a rolled-back
                    // restore keeps the backup marked for restoration.
                    base.activeFlags = BackupTableBase.FlagReady;
                }
                catch (Exception exception3)
                {
                    Exception exception = exception3;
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
