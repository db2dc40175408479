/*
 * Provides three ways to write rows from an IResultSet into a SQL table, plus a base for managing
 * a backup copy of a table. TempTableInsertMode loads rows into a staging table and then copies or
 * renames them into the target. DeleteMode runs one parameterised DELETE, or a soft-delete UPDATE,
 * for each source row. UpdateDuplicateMode runs one keyed UPDATE per row. Each ReadRows locks on
 * the session's connection object and wraps its work in BeginDdlTransaction, CommitDdlTransaction
 * or RollbackDdlTransaction, followed by NoOperation. BackupTableBase tracks state in a bit-flag
 * field and drops a suffixed backup table when a drop is pending.
 */
using System;
using System.Data;
using System.Data.Common;
using EvdeFen;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Stages rows in a separate table, then moves them into the real target, so the target only
	/// changes once every row has loaded. The staging table is created, filled and then transferred
	/// or dropped in three transactions, in that order, all inside one lock.
	/// </summary>
	internal sealed class TempTableInsertMode : BulkCopyBase
    {
        public TempTableInsertMode(RealDbDataAccess mResource, ILogger logger, int connId) : base(mResource, logger, connId)
        {
        }

        /// <summary>
        /// Runs three phases and returns the loaded row count. Phase one recreates the staging
        /// table. Phase two fills it, using bulk copy when the session offers one and batched
        /// commands otherwise. Phase three moves the rows into the target and removes the staging
        /// table. Any failure is logged and rethrown, and the prepared command is disposed in every
        /// case.
        /// </summary>
        public override ResultBuffer ReadRows(IResultSet rs, SqlTable table, ColumnInfo[] targetColumns, int[] columnMap, LoadOptions option)
        {
            DbCommand dbCommand = null;
            ResultBuffer ret;
            // The suffix for the staging table name comes from option.n. A null or empty value
            // falls back to the fixed default.
            string touchId = option.n;
            if (StringHelper.IsNullOrEmpty(touchId))
            {
                touchId = "evdefen_d_temp";
            }
            // Starts as a name-only descriptor. CreateTemporaryTable may replace it with the
            // object the session returns when it builds the table.
            SqlTable insertTable = null;
            string rawName;
            // With a schema, the schema is folded into the name, e.g. schema "dbo", table "Orders"
            // and the default suffix give "dbo_Orders_evdefen_d_temp". The table is then built
            // inside that same schema.
            if (StringHelper.IsNullOrEmpty(table.GetSchema()))
            {
                // With no schema, table "Orders" and the default suffix give
                // "Orders_evdefen_d_temp".
                rawName = table.GetName() + "_" + touchId;
            }
            else
            {
                rawName = table.GetSchema() + "_" + table.GetName() + "_" + touchId;
            }
            // The staging table takes the target's catalog and schema, so both live side by side.
            insertTable = SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), rawName).Build();
            try
            {
                if (Logger != null)
                {
                    Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Begin to transfer rows into the table {0}.", new object[]
                    {
                        table.GetFullName('[', ']')
                    });
                }
                // Locking on the connection object serialises these phases with any other code
                // that locks on the same connection.
                object mLock = Session.GetDbConnection();

                lock (mLock)
                {
                    bool b = true;
                    try
                    {
                        try
                        {
                            // Phase one: drop any leftover staging table and create a fresh one in
                            // its own DDL transaction, so the empty table exists before rows are
                            // written.
                            SqlSchemaHelper.BeginDdlTransaction(Session, true, option.D, Logger);
                            insertTable = CreateTemporaryTable(table, insertTable, targetColumns, true, option);
                            SqlSchemaHelper.CommitDdlTransaction(Session, true, option.D, Logger);
                        }
                        catch (Exception e)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(Session, true, option.D, Logger, e);
                            throw;
                        }
                    }
                    finally
                    {
                        SqlSchemaHelper.NoOperation(Session, b);
                    }

                    // The insert command targets the staging table, not the real target. The
                    // DataTable it returns is the buffer that InsertRows fills for each batch.
                    dbCommand = PrepareInsertCommand(insertTable, targetColumns, columnMap, out DataTable dt, option);
                    LoadOptions options = option.K();
                    // A negative value in field a of the copied options is raised to 0 before
                    // InsertRows sees it.
                    if (options.a < 0)
                    {
                        options.a = 0;
                    }
                    // May return null. In that case BulkCopy stays null and CommitBatch falls back
                    // to the base class's data-adapter path.
                    BulkCopy = Session.CreateBulkCopy(option.x, option.E);
                    if (BulkCopy != null)
                    {
                        BulkCopy.SetDestinationTable(insertTable);
                        // Only source columns with a mapping are passed on as bulk-copy column
                        // mappings, so unmapped source positions are left out.
                        BulkCopy.SetColumnMappings(SqlSchemaHelper.SelectColumns(targetColumns, columnMap));
                        if (Logger != null)
                        {
                            Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Use the BulkCopy mode to insert data to temporary table {0}", new object[]
                            {
                                BulkCopy.GetDestinationTableName()
                            });
                        }
                    }
                    b = true;
                    try
                    {
                        try
                        {
                            // Phase two: PreWrite and PostWrite bracket the row load on the
                            // staging table. PostWrite runs in a finally block, so it also runs
                            // when InsertRows throws.
                            SqlSchemaHelper.BeginDdlTransaction(Session, false, option.D, Logger);
                            try
                            {
                                Session.PreWrite(insertTable, option);
                                ret = InsertRows(dbCommand, dt, rs, targetColumns, columnMap, options);
                            }
                            finally
                            {
                                Session.PostWrite(insertTable, option);
                            }
                            SqlSchemaHelper.CommitDdlTransaction(Session, false, option.D, Logger);
                        }
                        catch (Exception e)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(Session, true, option.D, Logger, e);
                            throw;
                        }
                    }
                    finally
                    {
                        SqlSchemaHelper.NoOperation(Session, b);
                    }
                    if (Logger != null)
                    {
                        Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "{0} row(s) is inserted into the temporary table {1}", new object[]
                        {
                            (ret == null) ? "0" : ret.ValidCount.ToString(),
                            insertTable.GetFullName('[', ']')
                        });
                    }
                    b = true;
                    try
                    {
                        try
                        {
                            // Phase three: the transfer and the staging-table cleanup share one
                            // DDL transaction. A failed transfer therefore rolls back and rethrows
                            // to the outer catch.
                            SqlSchemaHelper.BeginDdlTransaction(Session, true, option.D, Logger);
                            TransferToTarget(insertTable, table, rs.GetMetadata(), option);
                            if (Logger != null)
                            {
                                Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "{0} row(s) is inserted into the table {1}.", new object[]
                                {
                                    (ret == null) ? "0" : ret.ValidCount.ToString(),
                                    table.GetFullName('[', ']')
                                });
                            }
                            // When TransferToTarget renamed the staging table into the target, the
                            // table no longer exists under the staging name. The existence check
                            // then skips the drop.
                            if (insertTable != null)
                            {
                                try
                                {
                                    if (SqlSchemaHelper.TableExists(Session, insertTable))
                                    {
                                        SqlSchemaHelper.DropTable(Session, insertTable);
                                    }
                                    if (Logger != null)
                                    {
                                        Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "The temporary table {0} is deleted.", new object[]
                                        {
                                            insertTable.GetFullName('[', ']')
                                        });
                                    }
                                }
                                catch (Exception e)
                                {
                                    // A failed drop is only logged as a warning. The transfer is
                                    // still committed and the method still returns the row count.
                                    if (Logger != null)
                                    {
                                        Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Unable to delete the temporary table: {0}. Error: {1}", new object[]
                                        {
                                            insertTable.GetFullName('[', ']'),
                                            StringHelper.GetMessage(e)
                                        });
                                    }
                                }
                            }
                            SqlSchemaHelper.CommitDdlTransaction(Session, true, option.D, Logger);
                        }
                        catch (Exception e)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(Session, true, option.D, Logger, e);
                            throw;
                        }
                    }
                    finally
                    {
                        SqlSchemaHelper.NoOperation(Session, b);
                    }
                }
            }
            catch (Exception ex)
            {
                if (Logger != null)
                {
                    // Logs the failure and rethrows the original exception unchanged.
                    Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Unable to transfer rows. " + StringHelper.GetMessage(ex), new object[0]);
                }
                throw;
            }
            finally
            {
                if (dbCommand != null)
                {
                    dbCommand.Dispose();
                }
            }
            // InsertRows may return null. Callers always get a buffer, with a zero count in that
            // case.
            if (ret == null)
            {
                ret = new ResultBuffer();
            }

            return ret;
        }

        protected internal override string BuildCommandText(SqlTable localTarget, ColumnInfo[] targetColumns, int[] columnMap, LoadOptions option)
        {
            var columns = new SqlCollection<SqlColumn>();
            for (int i = 0; i < targetColumns.Length; i++)
            {
                if (columnMap[i] == -1)
                {
                    continue;
                }
                columns.Add(new SqlGeneralColumn(targetColumns[columnMap[i]].GetColumnName(), new SqlValueExpression("@p" + (i + 1))));
            }
            var insertStatement = new SqlInsertStatement();
            insertStatement.SetTable(localTarget);
            insertStatement.SetColumns(columns);
            return Session.RebuildSql(insertStatement);
        }

        /// <summary>
        /// With a bulk copy, the whole batch is written in one WriteToServer call inside the
        /// caller's transaction, and every row in the batch counts as valid. Without one, the base
        /// class's adapter path is used.
        /// </summary>
        protected internal override ResultBuffer CommitBatch(DbDataAdapter dataAdapter, DbTransaction tran, DataTable changes)
        {
            if (BulkCopy == null)
            {
                return base.CommitBatch(dataAdapter, tran, changes);
            }
            try
            {
                var ret = new ResultBuffer();
                BulkCopy.SetTransaction(tran);
                BulkCopy.WriteToServer(changes);
                ret.ValidCount = changes.Rows.Count;
                return ret;
            }
            finally
            {
                // The batch rows are cleared in a finally block, so the next batch starts from an
                // empty DataTable even when the write throws.
                changes.Rows.Clear();
            }
        }

        protected internal override void AddRow(DataTable dt, object[] o)
        {
            dt.Rows.Add(o);
        }

        #region Private methods

        /// <summary>
        /// Drops any staging table left from an earlier run, then creates a new one. Drop failures
        /// are only logged as warnings, so creation is still attempted. When SchemaHelper.bny.q is
        /// false, or option.A(1) and option.J(1) both hold, SchemaHelper.R builds the table from
        /// the target column list and the passed descriptor is returned. Otherwise the session
        /// creates it from the source table and its returned descriptor replaces the passed one.
        /// The only caller shown passes create as true.
        /// </summary>
        private SqlTable CreateTemporaryTable(SqlTable source, SqlTable temporaryTable, ColumnInfo[] targetColumns, bool create, LoadOptions option)
        {
            if (create)
            {
                try
                {
                    if (SqlSchemaHelper.TableExists(Session, temporaryTable))
                    {
                        SqlSchemaHelper.DropTable(Session, temporaryTable);
                    }
                    if (Logger != null)
                    {
                        // This message is logged whether or not a table actually existed to drop.
                        Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "The temporary table {0} was dropped.", new object[]
                        {
                            temporaryTable.GetFullName('[', ']')
                        });
                    }
                }
                catch (Exception)
                {
                    if (Logger != null)
                    {
                        Logger.Log(RealDbDataAccess.WarningLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Unable to drop the temporary table {0}.", new object[]
                        {
                            temporaryTable.GetFullName('[', ']')
                        });
                    }
                }
            }
            if (!SchemaHelper.bny.q || (option.A(1) && option.J(1)))
            {
                SchemaHelper.R(temporaryTable, targetColumns, option);
            }
            else
            {
                temporaryTable = Session.CreateTempTable(source, temporaryTable, true, option);
            }
            if (Logger != null)
            {
                Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "The temporary table {0} was created.", new object[]
                {
                    temporaryTable.GetFullName('[', ']')
                });
            }
            return temporaryTable;
        }

        /// <summary>
        /// Moves the staged rows into the target. It reads the target's columns first; a lookup
        /// that throws or returns no columns counts as a missing target. With option.A(1) and
        /// option.J(1), an existing target is dropped and then handled as missing. With option.A(2)
        /// and option.f(1), its rows are cleared and it is kept. A target that still exists
        /// receives the rows by CopyTableData. A missing target is replaced by renaming the staging
        /// table.
        /// </summary>
        private void TransferToTarget(SqlTable temporaryTable, SqlTable targetTable, ColumnInfo[] originalColumns, LoadOptions option)
        {
            ColumnInfo[] columns;
            try
            {
                columns = Session.GetColumns(targetTable.GetCatalog(), targetTable.GetSchema(), targetTable.GetName(), null);
            }
            catch (Exception)
            {
                columns = null;
            }
            bool tableExists = columns != null && columns.Length > 0;
            if (tableExists)
            {
                if (option.A(1) && option.J(1))
                {
                    SqlSchemaHelper.DropTable(Session, targetTable);
                    tableExists = false;
                    if (Logger != null)
                    {
                        Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Drop table {0}", new object[]
                        {
                            targetTable.GetFullName('[', ']')
                        });
                    }
                }
                else if (option.A(2) && option.f(1))
                {
                    SqlSchemaHelper.ClearTable(Session, targetTable);
                    if (Logger != null)
                    {
                        Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Truncate table {0}", new object[]
                        {
                            targetTable.GetFullName('[', ']')
                        });
                    }
                }
            }
            if (tableExists)
            {
                // Runs only on the keep-and-copy path. It passes the result-set metadata together
                // with the target's current columns to SchemaHelper.W before the rows are copied.
                if (option.A(1))
                {
                    SchemaHelper.W(targetTable, originalColumns, columns, option);
                }
                if (Logger != null)
                {
                    Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Ensure the schema for the table {0}", new object[]
                    {
                        targetTable.GetFullName('[', ']')
                    });
                }
                SqlSchemaHelper.CopyTableData(Session, temporaryTable, targetTable);
                if (Logger != null)
                {
                    Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Copy table rows from table {0} to {1}", new object[]
                    {
                        temporaryTable.GetFullName('[', ']'),
                        targetTable.GetFullName('[', ']')
                    });
                }
            }
            else
            {
                // Renaming uses up the staging table, so no copy is needed and the staging name is
                // left free.
                SqlSchemaHelper.RenameTable(Session, temporaryTable, targetTable);
                if (Logger != null)
                {
                    Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(Session.GetUserConnectionId()).WithCode("[Insert Temporary Table Mode]"), "Rename table {0} to {1}", new object[]
                    {
                        temporaryTable.GetFullName('[', ']'),
                        targetTable.GetFullName('[', ']')
                    });
                }
            }
        }
		
        #endregion
    }

    /// <summary>
    /// Applies each source row as a delete against the target table. It reuses the batched command
    /// path of BulkCopyBase with a DELETE, or soft-delete UPDATE, command in place of an INSERT.
    /// </summary>
    internal sealed class DeleteMode : BulkCopyBase
    {
        public DeleteMode(RealDbDataAccess mResource, ILogger logger, int connId) : base(mResource, logger, connId)
        {
        }

        /// <summary>
        /// Matches phase two of TempTableInsertMode, but runs directly against the target table.
        /// Each source row supplies the parameter values for one execution of the command built by
        /// BuildCommandText.
        /// </summary>
        public override ResultBuffer ReadRows(IResultSet rs, SqlTable table, ColumnInfo[] targetColumns, int[] columnMap, LoadOptions option)
        {
            DbCommand dbCommand = null;
            ResultBuffer ret;
            try
            {
                object mLock = Session.GetDbConnection();

                lock (mLock)
                {
                    dbCommand = PrepareInsertCommand(table, targetColumns, columnMap, out DataTable dt, option);
                    LoadOptions options = option.K();
                    // A negative value in field a of the copied options is raised to 0 before
                    // InsertRows sees it.
                    if (options.a < 0)
                    {
                        options.a = 0;
                    }
                    bool b = true;
                    try
                    {
                        try
                        {
                            SqlSchemaHelper.BeginDdlTransaction(Session, false, option.D, Logger);
                            try
                            {
                                Session.PreWrite(table, option);
                                ret = InsertRows(dbCommand, dt, rs, targetColumns, columnMap, options);
                            }
                            finally
                            {
                                Session.PostWrite(table, option);
                            }
                            SqlSchemaHelper.CommitDdlTransaction(Session, false, option.D, Logger);
                        }
                        catch (Exception e)
                        {
                            SqlSchemaHelper.RollbackDdlTransaction(Session, true, option.D, Logger, e);
                            throw;
                        }
                    }
                    finally
                    {
                        SqlSchemaHelper.NoOperation(Session, b);
                    }
                }
            }
            finally
            {
                if (dbCommand != null)
                {
                    dbCommand.Dispose();
                }
            }
            if (ret == null)
            {
                ret = new ResultBuffer();
            }

            return ret;
        }

        protected internal override string BuildCommandText(SqlTable sqlTable, ColumnInfo[] targetColumns, int[] columnMap, LoadOptions option)
        {
            SqlConditionNode conditionNode = null;
            for (int i = 0; i < targetColumns.Length; i++)
            {
                if (columnMap[i] == -1)
                {
                    continue;
                }
                SqlGeneralColumn sqlGeneralColumn = new SqlGeneralColumn(targetColumns[columnMap[i]].GetColumnName());
                SqlValueExpression values = new SqlValueExpression("@p" + (i + 1));
                if (conditionNode == null)
                {
                    conditionNode = new SqlCriteria(sqlGeneralColumn, ComparisonType.EQUAL, values);
                }
                else
                {
                    conditionNode = new SqlCondition(conditionNode, SqlLogicalOperator.And, new SqlCriteria(sqlGeneralColumn, ComparisonType.EQUAL, values));
                }
            }
            // When option.brm matches "SoftDelete", rows are flagged instead of removed. An UPDATE
            // sets _cdatasync_deleted to the session's converted form of true, using the same
            // criteria.
            if (StringHelper.IsKeyMatch(option.brm, "SoftDelete"))
            {
                SqlUpdateStatement updateStatement = new SqlUpdateStatement();
                updateStatement.SetTable(sqlTable);
                SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
                SqlExpression columnValue = new SqlValueExpression(SqlValueType.BOOLEAN, StringHelper.fd(Session.ConvertValue(true, 3, 0)));
                SqlColumn columnDeleted = new SqlGeneralColumn("_cdatasync_deleted", columnValue);
                columns.Add(columnDeleted);
                updateStatement.SetColumns(columns);
                updateStatement.SetCriteria(conditionNode);
                return Session.RebuildSql(updateStatement);
            }

            SqlDeleteStatement deleteStatement = new SqlDeleteStatement();
            deleteStatement.SetTable(sqlTable);
            deleteStatement.SetCriteria(conditionNode);
            return Session.RebuildSql(deleteStatement);
        }
    }

    /// <summary>
    /// Updates existing rows that match on key columns. It runs one UPDATE per source row rather
    /// than using the batched command path.
    /// </summary>
    internal sealed class UpdateDuplicateMode : BulkCopyBase
    {
        public UpdateDuplicateMode(RealDbDataAccess mResource, ILogger logger, int connId) : base(mResource, logger, connId)
        {
        }

        /// <summary>
        /// Builds one keyed UPDATE, parses it and binds its parameters to source columns. It then
        /// runs the statement once for each row of rs in a single DDL transaction. Any row failure
        /// is logged and rethrown, which rolls back the whole load. The returned ValidCount is the
        /// sum of rows affected, so source rows that match nothing add zero.
        /// </summary>
        public override ResultBuffer ReadRows(IResultSet rs, SqlTable table, ColumnInfo[] targetColumns, int[] columnMap, LoadOptions option)
        {
            object mLock = this.Session.GetDbConnection();

            ResultBuffer ret_1;
            lock (mLock)
            {
                ResultBuffer ret = new ResultBuffer();

                string sql = BuildUpdateSql(table, targetColumns, columnMap);

                SqlParser parser = SqlParser.Parse(sql);

                QueryParameterCollection parameters = new QueryParameterCollection();

                RebuildOptions ro = Session.CreateRebuildOptions();

                // Selects the parameter name form. With the EvdeFen driver the parser's own name
                // is used; otherwise the named form from the rebuild options is used.
                bool use_evdefen_driver = Session.GetRealDbOptions().IsEvdeFenDriver;

                ItemCollection<string> pNameList = new ItemCollection<string>();

                foreach (SqlValueExpression vv in parser.GetStatement().GetParameterList())
                {
                    pNameList.Add(vv.GetParameterName());
                    parameters.Add(new QueryParameter(use_evdefen_driver ? vv.GetParameterName() : vv.GetValueAsNamedParameter(ro), null));
                }

                ColumnInfo[] metaData = rs.GetMetadata();

                // For each statement parameter, this holds the columnMap position whose
                // destination index produced that parameter name.
                int[] query_column_idxs = new int[parameters.Size()];

                for (int i = 0; i < parameters.Size(); i++)
                {
                    string parameterName = pNameList.ItemAt(i);
                    //Mapping between destination index and query index
                    query_column_idxs[i] = -1;

                    // BuildUpdateSql names parameters "@p" plus the destination index, so
                    // StringHelper.W matches parameterName against "p" + columnMap[n] to recover
                    // n.
                    for (int n = 0; n < columnMap.Length; n++)
                        if (StringHelper.W(parameterName, 1, ("p" + columnMap[n]), 0))
                        {
                            query_column_idxs[i] = n;
                            break;
                        }
                }

                //columnMap index: source column index
                //ColumnMap value: destination column index
                int[] columnMap_ = new int[targetColumns.Length];

                // Every slot of columnMap_ is filled. Each slot holds the source column index for
                // destination column i, or -1 when the source has no such column.
                for (int i = 0; i < targetColumns.Length; i++)
                    columnMap_[i] = SqlSchemaHelper.FindColumnIndex(rs.GetMetadata(), targetColumns[i].GetColumnName(), option.I);

                SQLQuery query = new SQLQuery(parser, 1);

                bool b = true;
                try
                {
                    SqlSchemaHelper.BeginDdlTransaction(Session, true, option.D, Logger);

                    this.Session.PreWrite(table, option);

                    while (rs.Next())
                    {
                        IDataStatement stmt = null;
                        IResultSet insertResult = null;

                        try
                        {
                            SqlTextBuilder params_info = null;

                            for (int i = 0; i < query_column_idxs.Length; i++)
                            {
                                QueryParameter p = parameters.Get(i);

                                // Three lookups chain together here. query_column_idxs[i] gives
                                // source position n, columnMap[n] gives destination index d, and
                                // columnMap_[d] gives the result-set column found by d's name. For
                                // example, with columnMap {2, -1, 0}, parameter @p2 resolves to n
                                // = 0, then d = 2, then the rs column named like targetColumns[2].
                                int columnIdx = columnMap_[columnMap[query_column_idxs[i]]];
                                object val = null;

                                ColumnInfo targetColumn = null;

                                // When no result-set column has the target column's name, the
                                // parameter is bound to null.
                                if (columnIdx != -1)
                                {
                                    targetColumn = metaData[columnIdx];
                                    val = rs.GetValue(columnIdx);
                                }

                                p.SetValue(val);
                                // The parameter's type comes from the destination column, not from
                                // the source column.
                                p.SetDataType(targetColumns[columnMap[query_column_idxs[i]]].GetDataType());

                                if (Logger != null)
                                {
                                    if (params_info == null)
                                        params_info = new SqlTextBuilder();
                                    else
                                        params_info.Append(", ");

                                    if (targetColumn == null)
                                        params_info.Append(ErrorMessages.FormatMessage("[Parameter Column:{0}, DataType:{1}, Value:{2}]", p.GetName(), "<UNKNOWN>", "<NULL>"));
                                    else
                                        params_info.Append(ErrorMessages.FormatMessage("[Parameter Column:{0}, DataType:{1}, Value:{2}]", targetColumn.GetColumnName(), targetColumn.GetDataType(), (val == null) ? "<NULL>" : val));
                                }
                            }

                            // Because BuildUpdateSql requires at least one key parameter, the loop
                            // above runs at least once and the builder is set whenever a logger
                            // exists.
                            if (Logger != null)
                                Logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlTransaction.WithConnId(this.Session.GetUserConnectionId()), ErrorMessages.FormatMessage("Prepared Parameters: {0}.", params_info.ToString()));

                            // A new statement is created and closed for every row. The finally
                            // block closes the result before the statement.
                            stmt = this.Session.CreateStatement(query);
                            insertResult = this.Session.ExecuteQuery(stmt, parameters, 0);

                            ret.ValidCount += insertResult.GetRowsAffected();
                        }
                        catch (Exception e)
                        {
                            if (Logger != null)
                                Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.Session.GetUserConnectionId()), "Updating duplicate row is failed. Error:{0}", StringHelper.GetMessage(e));
                            throw;
                        }
                        finally
                        {
                            if (insertResult != null)
                                insertResult.Close();

                            if (stmt != null)
                                stmt.Close();
                        }
                    }

                    this.Session.PostWrite(table, option);
                    SqlSchemaHelper.CommitDdlTransaction(Session, true, option.D, Logger);
                }
                catch (Exception e)
                {
                    SqlSchemaHelper.RollbackDdlTransaction(Session, true, option.D, Logger, e);
                    throw;
                }
                finally
                {
                    SqlSchemaHelper.NoOperation(Session, b);
                }

                if (Logger != null)
                    Logger.Log(5, LogModule.SqlTransaction.WithConnId(this.Session.GetUserConnectionId()), "Updating duplicate row is successful. Effected Row: {0}", ret.ValidCount);

                ret_1 = ret;
            }

            return ret_1;
        }

        /// <summary>
        /// Returns null because ReadRows builds its own UPDATE through BuildUpdateSql and does not
        /// use the base command path.
        /// </summary>
        protected internal override string BuildCommandText(SqlTable localTarget, ColumnInfo[] targetColumns, int[] columnMap, LoadOptions option)
        {
            return null;
        }

        #region Protected methods

        protected internal string BuildUpdateSql(SqlTable localTarget, ColumnInfo[] targetColumns, int[] columnMap)
        {
            SqlUpdateStatement updateStatement = new SqlUpdateStatement();
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            SqlConditionNode conditionNode = null;
            for (int i = 0; i < columnMap.Length; i++)
            {
                if (columnMap[i] == -1)
                {
                    continue;
                }
                ColumnInfo columnInfo = targetColumns[columnMap[i]];
                // Key columns go into the WHERE clause and all other mapped columns go into SET.
                // If no column is a key, conditionNode stays null and the statement is rejected
                // below. If every column is a key, SET is empty.
                if (columnInfo.GetIsKey())
                {
                    SqlCriteria sqlCriteria = new SqlCriteria(new SqlGeneralColumn(columnInfo.GetColumnName()), ComparisonType.EQUAL, new SqlValueExpression("@p" + columnMap[i]));
                    if (conditionNode == null)
                    {
                        conditionNode = sqlCriteria;
                    }
                    else
                    {
                        conditionNode = new SqlCondition(conditionNode, SqlLogicalOperator.And, sqlCriteria);
                    }
                }
                else
                {
                    SqlColumn sqlColumn = new SqlGeneralColumn(columnInfo.GetColumnName(), new SqlValueExpression("@p" + columnMap[i]));
                    columns.Add(sqlColumn);
                }
            }
            if (conditionNode == null)
            {
                throw new InvalidOperationException("The update requires at least one mapped key column.");
            }
            updateStatement.SetColumns(columns);
            updateStatement.SetTable(localTarget);
            updateStatement.SetCriteria(conditionNode);
            SqlBuilder jsqb = SqlBuilder.CreateBuilder();
            jsqb.SetStatement(updateStatement);
            return jsqb.Build();
        }
		
        #endregion
    }

    /// <summary>
    /// Base for helpers that keep a backup copy of a table. Subclasses supply Initialize and
    /// Cleanup, and this class handles dropping the backup once a drop is pending.
    /// </summary>
    internal abstract class BackupTableBase
    {
        protected internal RealDbDataAccess DataSource;
        protected internal ILogger Logger;
        /// <summary>
        /// Bit set of FlagReady and FlagDropPending values. The constructor sets it to FlagReady,
        /// and a successful DropBackup resets it to FlagReady.
        /// </summary>
        protected internal int activeFlags;
        /// <summary>
        /// Created lazily by DropBackup when no subclass has set it already.
        /// </summary>
        protected internal SqlTable backupTable;
        /// <summary>
        /// Passed as the third argument of every DDL transaction call that DropBackup makes.
        /// </summary>
        private bool useBackupTable;

        public BackupTableBase(RealDbDataAccess mResource, bool useBackupTable, ILogger logger)
        {
            DataSource = mResource;
            this.Logger = logger;
            this.useBackupTable = useBackupTable;
            this.activeFlags = FlagReady;
        }

        /// <summary>
        /// Does nothing unless FlagDropPending is set. It drops the backup table in its own DDL
        /// transaction and then resets the flags to FlagReady. Failures are logged at level 2 and
        /// swallowed, so the flags keep FlagDropPending and a later call retries.
        /// </summary>
        public void DropBackup(SqlTable unused)
        {
           if (!HasFlag(FlagDropPending))
               return;

           if(backupTable == null)
               backupTable = CreateBackupTable(unused);

            try
            {
                bool v = true;
                try
                {
                    SqlSchemaHelper.BeginDdlTransaction(DataSource, true, useBackupTable, this.Logger);
                    SqlSchemaHelper.DropTable(DataSource, backupTable);
                    SqlSchemaHelper.CommitDdlTransaction(DataSource, true, useBackupTable, this.Logger);
                }
                catch (Exception e)
                {
                    SqlSchemaHelper.RollbackDdlTransaction(DataSource, true, useBackupTable, this.Logger, e);
                    throw;
                }
                finally
                {
                    SqlSchemaHelper.NoOperation(DataSource, v);
                }
                activeFlags = FlagReady;
            }
            catch (Exception e)
            {
                if (this.Logger != null)
                    this.Logger.Log(2, LogModule.SqlTransaction.WithConnId(DataSource.GetUserConnectionId()), "Unable to drop the backup table of '{0}'. Error: {1}", unused.GetFullName(), StringHelper.GetMessage(e));
            }
        }

        /// <summary>
        /// True when any bit of flag is set in activeFlags. For example, activeFlags 3 with flag 2
        /// gives 2 &amp; 3 = 2, which is true.
        /// </summary>
        public bool HasFlag(int flag)
        {
            return (flag & activeFlags) > 0;
        }

        protected internal static SqlTable CreateBackupTable(SqlTable bv)
        {
            // The name is always the table name with a fixed suffix in the same catalog and
            // schema, e.g. "Orders" becomes "Orders_evdefen_backup_table_".
            string tableName = bv.GetName() + "_evdefen_backup_table_";

            // The backup stays in the source table's catalog and schema.
            return SqlTable.CreateBuilder(bv.GetCatalog(), bv.GetSchema(), tableName).Build();
        }


        public abstract void Initialize(SqlTable table, LoadOptions option);

        public abstract void Cleanup(SqlTable table);

        /// <summary>
        /// FlagReady and FlagDropPending are distinct single bits, so they can be combined and
        /// tested separately with HasFlag.
        /// </summary>
        public static readonly int FlagReady = 1;
        public static readonly int FlagDropPending = 2;
    }
}
