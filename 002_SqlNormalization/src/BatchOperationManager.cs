/*
 * Buffers batched INSERT, UPDATE, DELETE and UPSERT rows into in-memory tables held by the
 * connection's cache session, then runs one set-based statement per table and maps the per-row
 * outcomes back onto each AddBatch call. AddBatch uses the statement built by PrepareStatement, or
 * else one cached per SQL text; that statement turns the bound parameters into value rows, which
 * are written into its group's BatchTable and tracked by a new BatchOperation. Statements whose
 * uppercase temp-table key matches share one group, so equal table and kind pool their rows.
 * ExecuteBatch starts batch mode when needed, may switch auto-commit off, runs the groups kind by
 * kind, reads the results table and returns one count per operation. The executed flag,
 * processedRows and batchNumber carry state across calls, and an AddBatch after a completed
 * execution clears the previous batch first.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;
    using System.Globalization;

    internal class BatchOperationManager : IBatchOperationMgr, IBatchStateHandler, IBatchContextSetter, IBatchWriter
    {
        private DataConnection connection;
        /// <summary>
        /// Groups keyed by the uppercase bracketed temp-table name built in
        /// BatchStatementBase.GetTableKey. Every statement's Initialize either reuses the entry for
        /// its key or adds a new one, so statements share groups through this map.
        /// </summary>
        private KeyedMap<string, BatchGroup2> groups;
        /// <summary>
        /// Statements cached by the parser's original text; only consulted when no prepared
        /// statement exists.
        /// </summary>
        private KeyedMap<string, BatchStatementBase> statements;
        /// <summary>
        /// One BatchOperation per AddBatch call, in call order; the array returned by ExecuteBatch
        /// and the GetBatch* index lookups all follow this order.
        /// </summary>
        private ItemCollection<BatchOperation> operations;
        /// <summary>
        /// Set only when ExecuteBatch succeeds. While it is set, ExecuteBatch returns an empty
        /// array, and the next AddBatch clears the old batch before adding.
        /// </summary>
        private bool executed;
        private CachedDataAccess session;
        /// <summary>
        /// When set, AddBatch always uses this statement, and ClearBatch keeps the groups and their
        /// tables instead of discarding them.
        /// </summary>
        private BatchStatementBase preparedStatement;
        /// <summary>
        /// Batch sizes handed to Initialize. SetBatchSize stores kind 1 here and kind 2 in
        /// updateBatchSize; other kinds get 0 inside the statement.
        /// </summary>
        private int insertBatchSize;
        private int updateBatchSize;
        private CultureInfo culture;
        private bool batchModeStarted;
        /// <summary>
        /// Count of results-table rows already consumed by ExecuteGroups. The results table is only
        /// recreated in BeginBatchMode, so later groups skip rows that earlier groups already
        /// matched. BeginBatchMode resets it to 0.
        /// </summary>
        private int processedRows;
        /// <summary>
        /// Lazily filled copy of the results table's rows; null means it has not been built yet, or
        /// has been discarded by ClearCachedRecords.
        /// </summary>
        private ItemCollection<IPropertyBag> cachedRecords;
        private ILogger logger;
        /// <summary>
        /// Read once in the constructor and never changed afterwards.
        /// </summary>
        private readonly bool disableAutoCommit;
        /// <summary>
        /// Created on first use by SetContextVariable, with lowercased names, and passed to every
        /// statement run by ExecuteGroups.
        /// </summary>
        private KeyedMap<string, string> contextVariables;
        /// <summary>
        /// Starts at 1 and is incremented in ExecuteBatch's finally, so failed runs also advance
        /// it. It feeds BatchUpdateValidator.CanRunAsBatch and becomes the text of each executed
        /// statement.
        /// </summary>
        private int batchNumber;
        private bool recordCacheEnabled;
        private bool parameterizeValues;
        /// <summary>
        /// Decided by PrepareStatement. GetOrCreateStatement reads whatever value was last set
        /// here, which is false until PrepareStatement has run.
        /// </summary>
        private bool useCriteriaStatements;
        private bool verboseLogging;

        public BatchOperationManager(DataConnection connection)
        {
            this.batchNumber = 1;
            this.recordCacheEnabled = true;
            this.parameterizeValues = true;
            this.useCriteriaStatements = false;
            this.verboseLogging = false;
            this.connection = connection;
            this.groups = new KeyedMap<string, BatchGroup2>();
            this.statements = new KeyedMap<string, BatchStatementBase>();
            this.operations = new ItemCollection<BatchOperation>();
            this.executed = false;
            // The cache session through which every batch table and the results table are looked
            // up, created and removed.
            this.session = this.connection.GetLinkedCache().G();
            this.insertBatchSize = 0;
            this.updateBatchSize = 0;
            this.culture = this.connection.GetSettings().G();
            // The connection property "DisableAutoCommitInBatch" wins when it is set; otherwise
            // the database option is used, with true as its default.
            this.disableAutoCommit = this.connection.GetBoolProperty("DisableAutoCommitInBatch", this.connection.GetDbOptionBool(DbOptions.DisableAutoCommitInBatch, true));
            this.logger = this.connection.GetLogger();
            // Per-row and per-statement logging only happens with a logger present and verbosity 4
            // or higher; the flag is fixed at construction.
            if (this.logger != null && this.connection.GetVerbosity() >= 4)
            {
                this.verboseLogging = true;
            }
        }

        /// <summary>
        /// Builds the one statement that every later AddBatch reuses until ResetBatchState clears
        /// it; calling it again while a statement exists does nothing.
        /// </summary>
        public void PrepareStatement(SqlParser parser)
        {
            if (this.preparedStatement != null)
            {
                return;
            }
            // When the validator says the statement cannot run as a plain batch, a criteria
            // statement is chosen; it finds its rows with a SELECT instead of binding each
            // parameter set directly.
            this.useCriteriaStatements = !BatchUpdateValidator.CanRunAsBatch(parser, this.connection, this.batchNumber);
            BatchStatementBase statement;
            if (this.useCriteriaStatements)
            {
                statement = new CriteriaBatchStatement(this.connection, this.connection.GetTimeFormats(), this.culture);
            }
            else
            {
                statement = new ParameterBatchStatement(this.connection.GetTimeFormats(), this.culture);
            }
            // Any failure in Initialize, such as an unsupported statement kind, is rewrapped as a
            // query error naming the original SQL. In that case preparedStatement stays null.
            try
            {
                statement.Initialize(parser.GetStatement(), this.groups, this.insertBatchSize, this.updateBatchSize);
            }
            catch (Exception ex)
            {
                throw DriverExceptionFactory.WrapDriverException(ErrorSource.QUERY, ex, "The query cannot be executed: {0} is not supported.", new object[] { parser.GetOriginal() });
            }
            this.preparedStatement = statement;
            if (this.verboseLogging)
            {
                this.LogInsertTarget(statement, parser);
            }
        }

        public void EnableRecordCache(bool enabled)
        {
            this.recordCacheEnabled = true;
        }

        public void ClearCachedRecords()
        {
            this.cachedRecords = null;
            this.batchModeStarted = false;
        }

        /// <summary>
        /// Returns null when the record cache is off. Otherwise it copies the results table's rows
        /// once and returns that same collection on every call until ClearCachedRecords. A missing
        /// results table yields an empty collection, which is cached as well.
        /// </summary>
        public ItemCollection<IPropertyBag> GetCachedRecords()
        {
            if (!this.recordCacheEnabled)
            {
                return null;
            }
            if (this.cachedRecords == null)
            {
                // Looked up with false as the second argument, the same call ClearBatch and
                // ExecuteGroups use to read existing tables, unlike GetBatchTable, which passes
                // true.
                BatchTable results = this.session.S(BulkRowsTable.LastResultTable, false);
                this.cachedRecords = new ItemCollection<IPropertyBag>();
                if (results != null)
                {
                    ItemEnumerator<IPropertyBag> enumerator = results.W().GetItemEnumerator();
                    try
                    {
                        while (enumerator.MoveNext())
                        {
                            this.cachedRecords.Add(enumerator.Current);
                        }
                    }
                    finally
                    {
                        if (enumerator != null)
                        {
                            ((IDisposable)enumerator).Dispose();
                        }
                    }
                }
            }
            return this.cachedRecords;
        }

        /// <summary>
        /// Clearing preparedStatement before ClearBatch sends ClearBatch down its full-teardown
        /// branch, which removes the session tables and empties the statement and group maps.
        /// </summary>
        public void ResetBatchState()
        {
            this.preparedStatement = null;
            this.ClearBatch();
        }

        /// <summary>
        /// Overload with no parameters; the chosen statement's BuildParameterSets receives a null
        /// collection.
        /// </summary>
        public void AddBatch(IDataStatement statement, SqlParser parser)
        {
            this.AddBatch(statement, parser, (QueryParameterCollection)null);
        }

        /// <summary>
        /// Turns one execution's parameters into zero or more value rows, writes each row into the
        /// group's batch table, and registers a BatchOperation for them on both the group and the
        /// manager.
        /// </summary>
        public void AddBatch(IDataStatement statement, SqlParser parser, QueryParameterCollection parameters)
        {
            // The first AddBatch after a completed execution starts a fresh batch, so earlier
            // operations and rows are not executed again.
            if (this.executed)
            {
                this.ClearBatch();
            }
            BatchStatementBase batchStatement = this.preparedStatement;
            if (batchStatement == null)
            {
                // With no prepared statement, statements are looked up by SQL text, so repeated
                // AddBatch calls with the same text reuse one statement and one group.
                batchStatement = this.GetOrCreateStatement(parser);
                if (this.verboseLogging)
                {
                    this.LogInsertTarget(batchStatement, parser);
                }
            }
            BatchGroup2 group = batchStatement.GetCurrentGroup();
            BatchTable batchTable = group.GetBatchTable(this.session);
            ItemCollection<string> columnNames = null;
            ItemCollection<DataTypeList> rows;
            // A prepared statement lays values out in its own column order and passes its column
            // names to the session write. Otherwise mapToTable is true: values go to the batch
            // table's existing column positions, and unknown columns are appended.
            if (this.preparedStatement != null)
            {
                columnNames = batchStatement.GetColumnNames();
                rows = batchStatement.BuildParameterSets(batchTable, parameters, false);
            }
            else
            {
                rows = batchStatement.BuildParameterSets(batchTable, parameters, true);
            }
            // Created with the row count just built. For a criteria statement that is the number
            // of rows its SELECT matched, which can be zero; ExecuteGroups then gives the
            // operation A(0) without consuming a result row.
            BatchOperation operation = new BatchOperation(null, rows.GetCount());
            group.AddOperation(operation);
            this.operations.Add(operation);
            for (int i = 0; i < rows.GetCount(); i++)
            {
                DataTypeList row = rows.ItemAt(i);
                // Each parameter row is written separately, with the same column list and a final
                // argument of 1.
                this.session.S(batchTable, batchStatement.GetColumns(), columnNames, row, 1);
                if (this.verboseLogging)
                {
                    SqlTextBuilder text = new SqlTextBuilder();
                    text.Append("Inserted data. Parameters:");
                    for (int j = 0; j < row.A(); j++)
                    {
                        if (j != 0)
                        {
                            text.Append(",");
                        }
                        // A reference comparison against NullMarkers.l separates that marker,
                        // logged as EXPLICIT_NULL, from a plain null, logged as [null].
                        if (object.ReferenceEquals(row.n(j), NullMarkers.l))
                        {
                            text.Append("EXPLICIT_NULL");
                        }
                        else if (row.n(j) == null)
                        {
                            text.Append("[null]");
                        }
                        else
                        {
                            text.Append(row.n(j));
                        }
                    }
                    text.Append(".");
                    this.connection.GetLogger().Log(4, LogModule.SqlBulk, text.ToString(), new object[0]);
                }
            }
        }

        /// <summary>
        /// Has two modes. Without a prepared statement it removes each group's table from the
        /// session, then empties the statement and group maps. With a prepared statement it keeps
        /// the groups, whose objects that statement still points to, and only clears their
        /// operations and calls f() on their tables. Exceptions from the loops are swallowed in
        /// both modes.
        /// </summary>
        public void ClearBatch()
        {
            if (this.preparedStatement == null)
            {
                try
                {
                    try
                    {
                        if (this.groups != null)
                        {
                            IValueHolder keys = this.groups.f();
                            while (keys.pr())
                            {
                                string key = (string)keys.pE();
                                BatchGroup2 group = this.groups.v(key);
                                if (group != null)
                                {
                                    BatchTable batchTable = this.session.S(group.targetTable, false);
                                    if (batchTable != null)
                                    {
                                        this.session.x(batchTable);
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                finally
                {
                    // Runs in finally, so the maps are emptied even when removing a table throws;
                    // GetOrCreateStatement then rebuilds statements and groups from scratch.
                    this.statements.Clear();
                    this.groups.Clear();
                }
            }
            else
            {
                try
                {
                    if (this.groups != null)
                    {
                        IValueHolder keys = this.groups.f();
                        while (keys.pr())
                        {
                            string key = (string)keys.pE();
                            BatchGroup2 group = this.groups.v(key);
                            if (group != null)
                            {
                                group.GetOperations().Clear();
                                BatchTable batchTable = this.session.S(group.targetTable, false);
                                if (batchTable != null)
                                {
                                    batchTable.f();
                                }
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            // Shared by both branches: the operation list and the executed flag are reset whatever
            // the table cleanup did.
            this.operations.Clear();
            this.executed = false;
        }

        /// <summary>
        /// Runs all pending groups and returns, in AddBatch order, the P() value of each operation;
        /// a second call without new AddBatch calls returns an empty array.
        /// </summary>
        public int[] ExecuteBatch()
        {
            if (this.executed)
            {
                return new int[0];
            }
            // Batch mode recreates the results table. It is skipped on later runs until
            // ClearCachedRecords resets the flag.
            if (!this.batchModeStarted)
            {
                this.BeginBatchMode();
            }
            bool autoCommitChanged = false;
            try
            {
                // Auto-commit is only switched off when the option is enabled and the connection
                // is currently auto-committing. SetAutoCommit returns false when no data access
                // exists, and the commit, rollback and restore below are then all skipped. A
                // failure here is only logged at level 2, and execution goes on.
                if (this.disableAutoCommit && this.IsAutoCommit())
                {
                    autoCommitChanged = this.SetAutoCommit(false);
                }
            }
            catch (Exception ex)
            {
                this.connection.GetLogger().Log(2, LogModule.SqlBulk, ex.Message, new object[0]);
            }
            try
            {
                // Groups run in a fixed order by kind: inserts (1), then upserts (4), then updates
                // (2), then deletes (3).
                this.ExecuteGroups(1);
                this.ExecuteGroups(4);
                this.ExecuteGroups(2);
                this.ExecuteGroups(3);
                if (autoCommitChanged)
                {
                    this.connection.CommitChanges();
                }
                // For example, three AddBatch calls give a three-element array whose i-th entry is
                // the P() value of the i-th operation after the groups have run.
                int count = 0;
                if (this.operations != null)
                {
                    count = this.operations.GetCount();
                }
                int[] results = new int[count];
                for (int i = 0; i < count; i++)
                {
                    results[i] = this.operations.ItemAt(i).P();
                }
                this.executed = true;
                return results;
            }
            catch (Exception ex)
            {
                // A rollback only happens when this method switched auto-commit off. Rollback
                // errors are logged at level 1, and the original failure is rethrown as a BULK
                // error.
                try
                {
                    if (autoCommitChanged)
                    {
                        this.connection.RollbackChanges();
                    }
                }
                catch (Exception rollbackError)
                {
                    if (this.logger != null)
                    {
                        this.logger.Log(1, LogModule.SqlBulk, rollbackError.Message, new object[0]);
                    }
                }
                throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.BULK);
            }
            finally
            {
                // batchNumber advances on success and on failure, and auto-commit is switched back
                // on whenever it was switched off above.
                this.batchNumber = this.batchNumber + 1;
                if (autoCommitChanged)
                {
                    this.SetAutoCommit(true);
                }
            }
        }

        /// <summary>
        /// Returns 0 for any index outside the operation list instead of throwing; indexes match
        /// the array from ExecuteBatch.
        /// </summary>
        public int GetBatchAffectedRows(int index)
        {
            if (index <= -1 || index >= this.operations.GetCount())
            {
                return 0;
            }
            return this.operations.ItemAt(index).P();
        }

        /// <summary>
        /// Returns null for an out-of-range index; otherwise returns y() of that operation, which
        /// ExecuteGroups sets from failed result rows.
        /// </summary>
        public Exception GetBatchError(int index)
        {
            if (index <= -1 || index >= this.operations.GetCount())
            {
                return null;
            }
            return this.operations.ItemAt(index).y();
        }

        public int GetBatchCount()
        {
            return this.operations.GetCount();
        }

        /// <summary>
        /// Names are lowercased before storing, so names that differ only in case use the same key.
        /// </summary>
        public void SetContextVariable(string name, string value)
        {
            if (this.contextVariables == null)
            {
                this.contextVariables = new KeyedMap<string, string>();
            }
            this.contextVariables.v(name.ToLower(), value);
        }

        /// <summary>
        /// Only kinds 1 and 2 are stored; any other kind is ignored. The values only reach
        /// statements initialized afterwards.
        /// </summary>
        public void SetBatchSize(int kind, int size)
        {
            if (kind == 1)
            {
                this.insertBatchSize = size;
            }
            else if (kind == 2)
            {
                this.updateBatchSize = size;
            }
        }

        public void SetParameterizeValues(bool value)
        {
            this.parameterizeValues = value;
        }

        /// <summary>
        /// Writes a level-4 log line naming the current group's temp table and the SQL statement it
        /// came from.
        /// </summary>
        private void LogInsertTarget(BatchStatementBase statement, SqlParser parser)
        {
            SqlTextBuilder text = new SqlTextBuilder();
            text.Append("Inserting data into memory table ");
            text.Append(statement.GetCurrentGroup().targetTable.GetFullName());
            text.Append(".");
            text.Append(" Query:");
            text.Append(parser.GetStatement().ToString());
            text.Append(".");
            this.connection.GetLogger().Log(4, LogModule.SqlBulk, text.ToString(), new object[0]);
        }

        /// <summary>
        /// For each group of the given kind, builds and runs one SQL command over its batch table,
        /// then walks the new rows of the results table to assign an A() value and possibly an
        /// error to each operation in that group. It is called once per kind by ExecuteBatch.
        /// </summary>
        private void ExecuteGroups(int kind)
        {
            int verbosity = this.connection.GetVerbosity();
            ItemCollection<BatchGroup2> kindGroups = this.GetGroups(kind);
            for (int i = 0; i < kindGroups.GetCount(); i++)
            {
                BatchGroup2 group = kindGroups.ItemAt(i);
                // ExecuteGroups obtains the table here before BuildSqlCommand runs, and
                // BuildSqlCommand reads the group's table field directly.
                BatchTable batchTable = group.GetBatchTable(this.session);
                // A group whose batch table reports 0 is skipped with a warning; its operations
                // are left as they were and no statement is created.
                if (batchTable.G() == 0)
                {
                    this.connection.GetLogger().Log(2, LogModule.SqlBulk, "There is no rows to update/delete in the advanced batch mode!", new object[0]);
                    continue;
                }
                StatementBase statement = null;
                try
                {
                    try
                    {
                        string sql = group.BuildSqlCommand();
                        // Caching and normalization are turned off for this generated command, the
                        // batch number becomes its text, and the parameterize flag and context
                        // variables are passed on.
                        statement = new DefaultOptions().DT(this.connection, 1, sql);
                        statement.SetText(string.Concat(this.batchNumber));
                        statement.SetCaching(false);
                        statement.SetNormalization(false);
                        statement.SetFilters(this.parameterizeValues);
                        statement.SetContextVariables(this.contextVariables);
                        statement.Execute(QueryParameterCollection.Empty);
                    }
                    catch (Exception ex)
                    {
                        // With any verbosity the failure is logged at level 0 before it is
                        // rethrown; the finally below still closes the statement.
                        if (verbosity > 0)
                        {
                            this.connection.GetLogger().Log(0, LogModule.SqlBulk, ErrorFormatter.K(ex), new object[0]);
                        }
                        throw;
                    }
                    ItemCollection<BatchOperation> groupOperations = group.GetOperations();
                    int operationCount = groupOperations.GetCount();
                    BatchTable results = this.session.S(BulkRowsTable.LastResultTable, false);
                    // Without a results table, every operation in the group gets A(0), and the
                    // loop moves on to the next group.
                    if (results == null)
                    {
                        for (int j = 0; j < operationCount; j++)
                        {
                            groupOperations.ItemAt(j).A(0);
                        }
                        continue;
                    }
                    DataReaderBase reader = new CachedRowReader(results);
                    int successOrdinal = reader.GetOrdinal("Success");
                    int messageOrdinal = reader.GetOrdinal("ErrorMessage");
                    int descriptionOrdinal = reader.GetOrdinal("ErrorDescription");
                    int statusOrdinal = reader.GetOrdinal("ErrorStatusCode");
                    int affectedOrdinal = reader.GetOrdinal("AffectedRows");
                    int operationIndex = 0;
                    int rowsInOperation = 0;
                    int affectedInOperation = 0;
                    int rowIndex = 0;
                    // Rows before processedRows belong to earlier group executions and are
                    // skipped; rowIndex counts every row read, so it can become the new
                    // processedRows.
                    while (reader.MoveNext())
                    {
                        if (rowIndex++ < this.processedRows)
                        {
                            continue;
                        }
                        Exception error = null;
                        // AffectedRows is parsed with 1 as the fallback. A failed row turns its
                        // status code (or "BatchException"), message and description into one
                        // exception, joining message and description with " : ".
                        int affectedRows = StringHelper.ParseInt(reader.GetString(affectedOrdinal), 1);
                        bool success = StringHelper.Qc(reader.GetString(successOrdinal), false);
                        if (!success)
                        {
                            string code = StringHelper.NullToEmpty(reader.GetString(statusOrdinal), "BatchException");
                            string message = reader.GetString(messageOrdinal);
                            string description = reader.GetString(descriptionOrdinal);
                            if (StringHelper.IsNullOrEmpty(message))
                            {
                                error = ExceptionMessageBuilder.K(code, "An unknown exception occurred.", new object[0]);
                            }
                            else if (StringHelper.IsNullOrEmpty(description))
                            {
                                error = ExceptionMessageBuilder.K(code, message, new object[0]);
                            }
                            else
                            {
                                error = ExceptionMessageBuilder.K(code, message + " : " + description, new object[0]);
                            }
                        }
                        // A result row counts as at least one unit. For example, a row with
                        // AffectedRows 3 is spread over three units, each adding 1 on success, and
                        // may complete several operations.
                        int rowCount = affectedRows > 0 ? affectedRows : 1;
                        for (int j = 0; j < rowCount && operationIndex < operationCount; j++)
                        {
                            // Operations whose O() is 0 have no units to take; they get A(0) and
                            // are passed over before the current unit is assigned.
                            while (operationIndex < operationCount && groupOperations.ItemAt(operationIndex).O() == 0)
                            {
                                groupOperations.ItemAt(operationIndex).A(0);
                                operationIndex++;
                            }
                            if (operationIndex >= operationCount)
                            {
                                break;
                            }
                            BatchOperation operation = groupOperations.ItemAt(operationIndex);
                            if (success)
                            {
                                affectedInOperation = affectedInOperation + (affectedRows < 1 ? 0 : 1);
                            }
                            // The error is only stored while y() is still null, so later failed
                            // rows in the same operation do not replace the first one.
                            if (operation.y() == null)
                            {
                                operation.f(error);
                            }
                            rowsInOperation++;
                            // For example, with O() values 2 and 1 and result rows (success, 1),
                            // (success, 0) and (failure, 1): operation 0 takes the first two
                            // units, one of which counts, and gets A(1); operation 1 takes the
                            // failed unit and gets A(0) plus that row's error.
                            if (operation.O() == rowsInOperation)
                            {
                                operation.A(affectedInOperation);
                                affectedInOperation = 0;
                                rowsInOperation = 0;
                                operationIndex++;
                            }
                        }
                    }
                    // Stores the total rows read, so the next group or kind starts after this
                    // group's rows.
                    this.processedRows = rowIndex;
                    // At verbosity 2 or above, logs each failed operation's error, then a summary
                    // with the kind name, the source table, the operation count, the sum of P()
                    // and the failure count.
                    if (verbosity >= 2)
                    {
                        string kindName = "UNKNOWN";
                        switch (kind)
                        {
                            case 1:
                                kindName = "INSERT";
                                break;
                            case 2:
                                kindName = "UPDATE";
                                break;
                            case 4:
                                kindName = "UPSERT";
                                break;
                            case 3:
                                kindName = "DELETE";
                                break;
                        }
                        int totalAffected = 0;
                        int failures = 0;
                        ItemEnumerator<BatchOperation> enumerator = groupOperations.GetItemEnumerator();
                        try
                        {
                            while (enumerator.MoveNext())
                            {
                                BatchOperation operation = enumerator.Current;
                                totalAffected += operation.P();
                                if (operation.y() != null)
                                {
                                    this.connection.GetLogger().Log(1, LogModule.SqlBulk, "Executing batch failed. Error: " + StringHelper.GetMessage(operation.y()), new object[0]);
                                    failures++;
                                }
                            }
                        }
                        finally
                        {
                            if (enumerator != null)
                            {
                                ((IDisposable)enumerator).Dispose();
                            }
                        }
                        object[] args = new object[5];
                        args[0] = kindName;
                        args[1] = group.sourceTable.GetFullName();
                        args[2] = operationCount;
                        args[3] = totalAffected;
                        args[4] = failures;
                        string summary = MessageFormatter.L("Executed batch {0} on [{1}]. Operations: {2}. Affected rows: {3}. Failures: {4}.", args);
                        this.connection.LogMessage(2, LogModule.SqlBulk, summary, new object[0]);
                    }
                }
                finally
                {
                    // Runs whether the execution, the result parsing or the logging throws, so the
                    // generated statement is always closed.
                    if (statement != null)
                    {
                        statement.CloseStatement();
                    }
                }
            }
        }

        /// <summary>
        /// Collects the groups whose operationKind equals the requested kind, in the map's
        /// enumeration order; returns an empty collection when there are none.
        /// </summary>
        private ItemCollection<BatchGroup2> GetGroups(int kind)
        {
            ItemCollection<BatchGroup2> result = new ItemCollection<BatchGroup2>();
            if (this.groups != null)
            {
                IValueHolder keys = this.groups.f();
                while (keys.pr())
                {
                    string key = (string)keys.pE();
                    BatchGroup2 group = this.groups.v(key);
                    if (group.operationKind == kind)
                    {
                        result.Add(group);
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Returns the cached statement for the SQL text, or builds one of the type chosen by
        /// useCriteriaStatements. The new statement registers itself in the group map through
        /// Initialize and is cached by text. Unlike PrepareStatement, it does not wrap Initialize
        /// failures.
        /// </summary>
        private BatchStatementBase GetOrCreateStatement(SqlParser parser)
        {
            // The rewrite only runs when the "NormalizeBatchStatement" property is true, and only
            // for UPDATE and DELETE. It changes the parser in place before the cache key is read.
            if (this.connection.GetBoolProperty("NormalizeBatchStatement", false))
            {
                SqlStatement statement = parser.GetStatement();
                if (statement is SqlUpdateStatement || statement is SqlDeleteStatement)
                {
                    parser = this.NormalizeStatement(parser);
                }
            }
            string key = parser.GetOriginal();
            if (this.statements.ContainsKey(key))
            {
                return this.statements.v(key);
            }
            BatchStatementBase batchStatement = null;
            if (this.useCriteriaStatements)
            {
                batchStatement = new CriteriaBatchStatement(this.connection, this.connection.GetTimeFormats(), this.culture);
            }
            else
            {
                batchStatement = new ParameterBatchStatement(this.connection.GetTimeFormats(), this.culture);
            }
            batchStatement.Initialize(parser.GetStatement(), this.groups, this.insertBatchSize, this.updateBatchSize);
            this.statements.v(key, batchStatement);
            return batchStatement;
        }

        /// <summary>
        /// Fetches column metadata for the statement, then lets BatchRewriter modify the given
        /// parser; the same parser instance is returned.
        /// </summary>
        private SqlParser NormalizeStatement(SqlParser parser)
        {
            SqlStatement statement = parser.GetStatement();
            KeyedMap<string, ColumnCollection> columns = this.connection.ExecuteStatementCache(statement);
            new BatchRewriter(columns, statement.GetTable()).Modify(parser);
            return parser;
        }

        /// <summary>
        /// Reports false when the connection has no data access, which keeps ExecuteBatch from
        /// touching auto-commit.
        /// </summary>
        private bool IsAutoCommit()
        {
            IDataAccess access = this.connection.GetDataAccess2();
            if (access != null)
            {
                return access.GetAutoCommit();
            }
            return false;
        }

        /// <summary>
        /// Returns true only when the value was applied; ExecuteBatch uses that result to decide
        /// later whether to commit, roll back and restore.
        /// </summary>
        private bool SetAutoCommit(bool value)
        {
            IDataAccess access = this.connection.GetDataAccess2();
            if (access != null)
            {
                access.SetAutoCommit(value);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Resets the connection's cache session, drops any existing results table and creates a
        /// new one, so result rows from a previous batch mode are not read again; processedRows
        /// starts over at 0.
        /// </summary>
        protected internal void BeginBatchMode()
        {
            this.connection.ResetCacheSession();
            BulkRowsTable rowsTable = this.connection.GetSessionConnection();
            if (rowsTable.TableExists(BulkRowsTable.LastResultTable))
            {
                rowsTable.DropTable(BulkRowsTable.LastResultTable);
            }
            rowsTable.CreateResultsTable();
            this.batchModeStarted = true;
            this.processedRows = 0;
        }

        /// <summary>
        /// Base for one batch-able SQL statement. Initialize picks the kind, the batch size, the
        /// temp table and the shared group, then calls the subclass's InitializeColumns.
        /// BuildParameterSets later turns bound parameters into rows laid out by columns.
        /// </summary>
        internal abstract class BatchStatementBase
        {
            protected BatchGroup2 currentGroup;
            /// <summary>
            /// Column list for the batch rows. CopyColumns adds one entry here and one in
            /// valueExpressions per statement column, so the two match position by position over
            /// those columns.
            /// </summary>
            protected SqlCollection<SqlColumn> columns;
            /// <summary>
            /// Each entry is a SqlValueExpression still to be bound from the parameters, a literal
            /// already rendered as a string, or null for a SQL NULL literal.
            /// </summary>
            protected ItemCollection<object> valueExpressions;
            protected ItemCollection<string> columnNames;
            protected SqlTable table;
            protected SourceDataTimeFormats dateTimeFormats;
            protected CultureInfo culture;
            /// <summary>
            /// Left at 0 for DELETE and UPSERT statements, since only kinds 1 and 2 take a size
            /// from Initialize.
            /// </summary>
            protected int batchSize = 0;
            private int statementKind;
            private SqlTable tempTable;
            private string tableKey;

            protected BatchStatementBase(SourceDataTimeFormats dateTimeFormats, CultureInfo culture)
            {
                this.dateTimeFormats = dateTimeFormats;
                this.culture = culture;
            }

            public abstract ItemCollection<DataTypeList> BuildParameterSets(BatchTable batchTable, QueryParameterCollection parameters, bool mapToTable);

            protected abstract void InitializeColumns(SqlStatement statement);

            /// <summary>
            /// The statement type sets both the kind number and the table-name suffix; any other
            /// statement type throws a BULK error before any state changes.
            /// </summary>
            public void Initialize(SqlStatement statement, KeyedMap<string, BatchGroup2> groups, int insertBatchSize, int updateBatchSize)
            {
                string suffix;
                if (statement is SqlInsertStatement)
                {
                    this.statementKind = 1;
                    suffix = "@INSERT";
                }
                else if (statement is SqlUpdateStatement)
                {
                    this.statementKind = 2;
                    suffix = "@UPDATE";
                }
                else if (statement is SqlDeleteStatement)
                {
                    this.statementKind = 3;
                    suffix = "@DELETE";
                }
                else if (statement is SqlUpsertStatement)
                {
                    this.statementKind = 4;
                    suffix = "@UPSERT";
                }
                else
                {
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.BULK, "Unsupported statement type.", new object[0]);
                }
                if (this.statementKind == 1)
                {
                    this.batchSize = insertBatchSize;
                }
                else if (this.statementKind == 2)
                {
                    this.batchSize = updateBatchSize;
                }
                // The temp table copies the source's non-empty catalog and schema, and its name is
                // the source name plus the suffix; for example, an UPDATE on Orders gets
                // Orders@UPDATE. An empty source name leaves the temp name null.
                string catalog = null;
                string schema = null;
                string name = null;
                SqlTable source = statement.GetTable();
                if (!StringHelper.IsNullOrEmpty(source.GetCatalog()))
                {
                    catalog = source.GetCatalog();
                }
                if (!StringHelper.IsNullOrEmpty(source.GetSchema()))
                {
                    schema = source.GetSchema();
                }
                if (!StringHelper.IsNullOrEmpty(source.GetName()))
                {
                    name = source.GetName() + suffix;
                }
                this.table = source;
                this.tempTable = SqlTable.CreateBuilder(catalog, schema, name).Build();
                // The key comes from the temp table, so one source table and one kind always map
                // to one group, which is reused when it exists.
                string key = this.GetTableKey();
                if (groups.ContainsKey(key))
                {
                    this.currentGroup = groups.v(key);
                }
                else
                {
                    this.currentGroup = new BatchGroup2(this.table, this.tempTable, this.statementKind);
                    groups.v(key, this.currentGroup);
                }
                // Called last, because subclasses read this.table, which is set just above.
                this.InitializeColumns(statement);
            }

            public BatchGroup2 GetCurrentGroup()
            {
                return this.currentGroup;
            }

            public SqlCollection<SqlColumn> GetColumns()
            {
                return this.columns;
            }

            public ItemCollection<string> GetColumnNames()
            {
                return this.columnNames;
            }

            /// <summary>
            /// Adds, for each statement column, a plain named column to target and one value to
            /// values. Parameter columns keep their expression for binding later, a NULL literal
            /// becomes null, and other literals become strings. For example, a = ?, b = 5, c = NULL
            /// gives [expression, "5", null].
            /// </summary>
            protected void CopyColumns(SqlCollection<SqlColumn> source, SqlCollection<SqlColumn> target, ItemCollection<object> values)
            {
                int count = source.Size();
                for (int i = 0; i < count; i++)
                {
                    SqlColumn column = source.Get(i);
                    target.Add(new SqlGeneralColumn(column.GetColumnName()));
                    if (column.IsValueParameter())
                    {
                        values.Add(column.GetValueExpr());
                    }
                    else
                    {
                        SqlValue value = column.EvaluateValue();
                        if (value.GetValueType() == SqlValueType.NULL)
                        {
                            values.Add(null);
                        }
                        else
                        {
                            values.Add(value.GetValueAsString(""));
                        }
                    }
                }
            }

            /// <summary>
            /// The key is built once and then reused for the life of the statement.
            /// </summary>
            private string GetTableKey()
            {
                if (this.tableKey == null)
                {
                    this.tableKey = this.BuildTableKey(this.tempTable);
                }
                return this.tableKey;
            }

            /// <summary>
            /// Uppercasing the bracketed full name makes the group key case-insensitive; for
            /// example, a full name [dbo].[Orders@UPDATE] becomes [DBO].[ORDERS@UPDATE].
            /// </summary>
            private string BuildTableKey(SqlTable sqlTable)
            {
                string fullName = sqlTable.GetFullName('[', ']');
                return fullName.ToUpper();
            }
        }

        /// <summary>
        /// Used when the validator rejects plain batching. It keeps the statement's criteria and
        /// appends extra columns after the statement columns, then runs a SELECT of those extra
        /// columns with the original criteria and emits one row per match.
        /// </summary>
        internal sealed class CriteriaBatchStatement : BatchStatementBase
        {
            private DataConnection connection;
            private SqlConditionNode criteria;

            public CriteriaBatchStatement(DataConnection connection, SourceDataTimeFormats dateTimeFormats, CultureInfo culture) : base(dateTimeFormats, culture)
            {
                this.connection = connection;
            }

            protected override void InitializeColumns(SqlStatement statement)
            {
                this.columns = new SqlCollection<SqlColumn>();
                this.valueExpressions = new ItemCollection<object>();
                this.columnNames = new ItemCollection<string>();
                this.criteria = statement.GetCriteria();
                this.CopyColumns(statement.GetColumns(), this.columns, this.valueExpressions);
                // Extra columns are added to both columns and columnNames, but not to
                // valueExpressions, so they occupy the positions after the bound values.
                this.CollectKeyColumns(statement, this.columns, this.columnNames);
            }

            /// <summary>
            /// Builds a template row from the bound statement values, then clones it once for each
            /// SELECT result row and fills the extra columns from that row. With no matches, the
            /// result is empty.
            /// </summary>
            public override ItemCollection<DataTypeList> BuildParameterSets(BatchTable batchTable, QueryParameterCollection parameters, bool mapToTable)
            {
                ItemCollection<DataTypeList> rows = new ItemCollection<DataTypeList>();
                int columnCount = this.columns.Size();
                int[] positions = new int[columnCount];
                int width;
                // When mapping to the table, the width starts at batchTable.y() and each column's
                // position comes from batchTable.G(name). A negative position gets the next free
                // index, and the width grows by one. For example, width 3 with a at 1 and z
                // missing gives positions [1, 3] and width 4.
                if (mapToTable)
                {
                    width = batchTable.y();
                    for (int i = 0; i < columnCount; i++)
                    {
                        positions[i] = batchTable.G(this.columns.Get(i).GetColumnName());
                        if (positions[i] < 0)
                        {
                            positions[i] = width++;
                        }
                    }
                }
                else
                {
                    width = columnCount;
                    for (int i = 0; i < columnCount; i++)
                    {
                        positions[i] = i;
                    }
                }
                DataTypeList template = new DataTypeList(width);
                template.c(width);
                for (int i = 0; i < this.valueExpressions.GetCount(); i++)
                {
                    object value = this.valueExpressions.ItemAt(i);
                    if (value is SqlValueExpression)
                    {
                        string parameterName = ((SqlValueExpression)value).GetParameterName();
                        QueryParameter match = null;
                        // The first parameter that StringHelper.W accepts, comparing parameterName
                        // from offset 1 with the parameter name from offset 0, is used; no match
                        // throws "Unable to bind the parameter".
                        for (int j = 0; j < parameters.Size(); j++)
                        {
                            QueryParameter parameter = parameters.Get(j);
                            if (parameter != null && StringHelper.W(parameterName, 1, parameter.GetName(), 0))
                            {
                                match = parameter;
                                break;
                            }
                        }
                        if (match == null)
                        {
                            throw DriverExceptionFactory.CreateDriverException(ErrorSource.QUERY, "Unable to bind the parameter: {0}.", new object[] { ((SqlValueExpression)value).GetParameterName() });
                        }
                        // Parameters of data type 1 keep their original value. Any other type is
                        // rendered as a string using the statement's date-time formats and
                        // culture, and ApplyEmptyValueOption then receives the batch size.
                        if (match.GetDataType() == 1)
                        {
                            value = match.GetOriginalValue();
                        }
                        else
                        {
                            value = SqlValue.GetValueAsString(match.GetOriginalValue(), (string)null, this.dateTimeFormats, this.culture);
                        }
                    }
                    template.n(positions[i], BatchUpdateValidator.ApplyEmptyValueOption(value, this.batchSize));
                }
                IResultSet resultSet = null;
                try
                {
                    resultSet = this.ExecuteSelect(parameters);
                    ValueConverter2 converter = this.connection.GetViewCommands();
                    while (resultSet.Next())
                    {
                        // SELECT columns follow the bound values. For example, with two SET
                        // columns and one extra column, result column 0 goes to positions[2].
                        int position = this.valueExpressions.GetCount();
                        DataTypeList row = (DataTypeList)template.Clone();
                        for (int j = 0; j < resultSet.GetMetadata().Length; j++)
                        {
                            object cell = resultSet.GetValue(j);
                            row.n(positions[position], converter.ConvertToString(cell));
                            position++;
                        }
                        rows.Add(row);
                    }
                }
                finally
                {
                    if (resultSet != null)
                    {
                        resultSet.Close();
                    }
                }
                return rows;
            }

            /// <summary>
            /// Chooses the extra columns by statement type. UPDATE uses the resolver extension's
            /// BuildColumns and DELETE uses the column source's GetNonKeyColumns. INSERT and UPSERT
            /// use the table columns flagged as key. Each name is added to both the column list and
            /// the name list, in the same order.
            /// </summary>
            private void CollectKeyColumns(SqlStatement statement, SqlCollection<SqlColumn> target, ItemCollection<string> names)
            {
                if (statement is SqlUpdateStatement)
                {
                    IColumnResolver resolver = (IColumnResolver)this.connection.ResolveExtension(typeof(IColumnResolver));
                    SqlCollection<SqlColumn> resolved = resolver.BuildColumns(this.connection, new CachingMetadataProvider(this.connection), statement);
                    foreach (SqlColumn column in resolved)
                    {
                        names.Add(column.GetColumnName());
                        target.Add(column);
                    }
                }
                else if (statement is SqlDeleteStatement)
                {
                    IColumnSource source = (IColumnSource)this.connection.ResolveExtension(typeof(IColumnSource));
                    SqlCollection<SqlColumn> resolved = source.GetNonKeyColumns(this.connection, new CachingMetadataProvider(this.connection), statement);
                    foreach (SqlColumn column in resolved)
                    {
                        names.Add(column.GetColumnName());
                        target.Add(column);
                    }
                }
                else
                {
                    ColumnCollection tableColumns = this.connection.GetProcedureSet(this.table.GetCatalog(), this.table.GetSchema(), this.table.GetName());
                    for (int i = 0; i < tableColumns.GetCount(); i++)
                    {
                        ColumnInfo info = tableColumns.GetItemAt(i);
                        if (info.GetIsKey())
                        {
                            names.Add(info.GetColumnName());
                            target.Add(new SqlGeneralColumn(info.GetColumnName()));
                        }
                    }
                }
            }

            /// <summary>
            /// Runs the SELECT built from columnNames, the table and the original criteria with the
            /// same parameters, so placeholders in the criteria bind as in the original statement.
            /// The caller closes the returned result set.
            /// </summary>
            private IResultSet ExecuteSelect(QueryParameterCollection parameters)
            {
                SqlParser parser = SqlParser.Parse(this.BuildSelectQuery());
                SelectCommand command = new SelectCommand();
                command.SetConnection(this.connection);
                command.SetParser(parser);
                command.SetAttempt(1);
                command.ResolveTable();
                return command.Execute(parameters);
            }

            private string BuildSelectQuery()
            {
                // The SELECT lists columnNames in order and reuses the original table and criteria
                // unchanged.
                SqlSelectStatement select = new SqlSelectStatement((Dialect)null);
                select.SetColumns(this.BuildSelectColumns());
                select.SetTable(this.table);
                select.SetCriteria(this.criteria);
                return SqlBuilder.CreateBuilder().Build(select);
            }

            private SqlCollection<SqlColumn> BuildSelectColumns()
            {
                SqlCollection<SqlColumn> selectColumns = new SqlCollection<SqlColumn>();
                for (int i = 0; i < this.columnNames.GetCount(); i++)
                {
                    selectColumns.Add(new SqlGeneralColumn(this.columnNames.ItemAt(i)));
                }
                return selectColumns;
            }
        }

        /// <summary>
        /// Used when plain batching is allowed. The columns come from the statement's own columns
        /// plus each column-to-value comparison in its criteria, and every AddBatch yields exactly
        /// one row.
        /// </summary>
        internal sealed class ParameterBatchStatement : BatchStatementBase
        {
            public ParameterBatchStatement(SourceDataTimeFormats dateTimeFormats, CultureInfo culture) : base(dateTimeFormats, culture)
            {
            }

            protected override void InitializeColumns(SqlStatement statement)
            {
                this.columns = new SqlCollection<SqlColumn>();
                this.valueExpressions = new ItemCollection<object>();
                this.columnNames = new ItemCollection<string>();
                this.CopyColumns(statement.GetColumns(), this.columns, this.valueExpressions);
                this.CollectCriteria(statement.GetCriteria(), this.columns, this.valueExpressions, this.columnNames);
            }

            /// <summary>
            /// Walks the criteria tree depth first, left before right. Each comparison that names a
            /// column adds that column, its name, and either the parameter or the literal on the
            /// other side. For example, id = ? AND region = 'EU' adds id with its parameter and
            /// region with "EU"; comparisons without a column are ignored.
            /// </summary>
            private void CollectCriteria(SqlConditionNode node, SqlCollection<SqlColumn> target, ItemCollection<object> values, ItemCollection<string> names)
            {
                if (node is SqlCriteria)
                {
                    SqlCriteria criteria = (SqlCriteria)node;
                    string columnName = null;
                    SqlValueExpression parameter = null;
                    SqlValue value = null;
                    if (criteria.IsLeftParameter())
                    {
                        parameter = (SqlValueExpression)criteria.GetLeft();
                    }
                    else if (criteria.GetLeft() is SqlGeneralColumn)
                    {
                        columnName = ((SqlGeneralColumn)criteria.GetLeft()).GetColumnName();
                    }
                    else if (criteria.GetLeft() is SqlValueExpression)
                    {
                        value = ((SqlValueExpression)criteria.GetLeft()).Evaluate();
                    }
                    else if (criteria.GetLeft() is SqlFormulaColumn)
                    {
                        value = ((SqlFormulaColumn)criteria.GetLeft()).Evaluate();
                    }
                    // The right side is checked after the left, so when both sides give a
                    // parameter, a column or a literal, the right side's value is the one kept.
                    if (criteria.IsRightParameter())
                    {
                        parameter = (SqlValueExpression)criteria.GetRight();
                    }
                    else if (criteria.GetRight() is SqlGeneralColumn)
                    {
                        columnName = ((SqlGeneralColumn)criteria.GetRight()).GetColumnName();
                    }
                    else if (criteria.GetRight() is SqlValueExpression)
                    {
                        value = ((SqlValueExpression)criteria.GetRight()).Evaluate();
                    }
                    else if (criteria.GetRight() is SqlFormulaColumn)
                    {
                        value = ((SqlFormulaColumn)criteria.GetRight()).Evaluate();
                    }
                    // A comparison that pairs a column with no value is rejected.
                    if (!StringHelper.IsNullOrEmpty(columnName))
                    {
                        target.Add(new SqlGeneralColumn(columnName));
                        names.Add(columnName);
                        if (parameter != null)
                        {
                            values.Add(parameter);
                        }
                        else if (value == null)
                        {
                            throw DriverExceptionFactory.CreateDriverException(ErrorSource.QUERY, "Unsupported criteria in the batch statement.", new object[0]);
                        }
                        else if (value.GetValueType() == SqlValueType.NULL)
                        {
                            values.Add(null);
                        }
                        else
                        {
                            values.Add(value.GetValueAsString((string)null));
                        }
                    }
                }
                else if (node is SqlCondition)
                {
                    SqlCondition condition = (SqlCondition)node;
                    if (condition.GetLeft() is SqlConditionNode)
                    {
                        this.CollectCriteria((SqlConditionNode)condition.GetLeft(), target, values, names);
                    }
                    if (condition.GetRight() is SqlConditionNode)
                    {
                        this.CollectCriteria((SqlConditionNode)condition.GetRight(), target, values, names);
                    }
                }
            }

            public override ItemCollection<DataTypeList> BuildParameterSets(BatchTable batchTable, QueryParameterCollection parameters, bool mapToTable)
            {
                int columnCount = this.columns.Size();
                int[] positions = new int[columnCount];
                int width;
                if (mapToTable)
                {
                    width = batchTable.y();
                    for (int i = 0; i < columnCount; i++)
                    {
                        positions[i] = batchTable.G(this.columns.Get(i).GetColumnName());
                        if (positions[i] < 0)
                        {
                            positions[i] = width++;
                        }
                    }
                }
                else
                {
                    width = columnCount;
                    for (int i = 0; i < columnCount; i++)
                    {
                        positions[i] = i;
                    }
                }
                DataTypeList row = new DataTypeList(width);
                row.c(width);
                // Iterates all columns, including those from the criteria, each of which has a
                // matching valueExpressions entry.
                for (int i = 0; i < columnCount; i++)
                {
                    object value = this.valueExpressions.ItemAt(i);
                    if (value is SqlValueExpression)
                    {
                        string parameterName = ((SqlValueExpression)value).GetParameterName();
                        QueryParameter match = null;
                        for (int j = 0; j < parameters.Size(); j++)
                        {
                            QueryParameter parameter = parameters.Get(j);
                            string name = parameter.GetName();
                            // Leading "@" signs are skipped on both names before comparing; for
                            // example, "@id" is compared from offset 1 and "id" from offset 0.
                            int offset = parameterName.StartsWith("@") ? 1 : 0;
                            int otherOffset = name.StartsWith("@") ? 1 : 0;
                            if (parameter != null && StringHelper.W(parameterName, offset, name, otherOffset))
                            {
                                match = parameter;
                                break;
                            }
                        }
                        if (match == null)
                        {
                            throw DriverExceptionFactory.CreateDriverException(ErrorSource.QUERY, "Unable to bind the parameter: {0}.", new object[] { ((SqlValueExpression)value).GetParameterName() });
                        }
                        if (match.GetDataType() == 1)
                        {
                            value = match.GetOriginalValue();
                        }
                        else
                        {
                            value = SqlValue.GetValueAsString(match.GetOriginalValue(), (string)null, this.dateTimeFormats, this.culture);
                        }
                    }
                    row.n(positions[i], BatchUpdateValidator.ApplyEmptyValueOption(value, this.batchSize));
                }
                // Always returns exactly one row, so every operation from this statement takes one
                // unit of the results.
                ItemCollection<DataTypeList> rows = new ItemCollection<DataTypeList>();
                rows.Add(row);
                return rows;
            }
        }

        /// <summary>
        /// One group per temp table and kind: it holds the source table, the temp table, the kind
        /// number, the batch table (fetched on first use) and the operations added against it.
        /// </summary>
        internal sealed class BatchGroup2
        {
            public readonly SqlTable sourceTable;
            public readonly SqlTable targetTable;
            public readonly int operationKind;
            private BatchTable batchTable;
            private ItemCollection<BatchOperation> operations = new ItemCollection<BatchOperation>();

            public BatchGroup2(SqlTable sourceTable, SqlTable targetTable, int operationKind)
            {
                this.sourceTable = sourceTable;
                this.targetTable = targetTable;
                this.operationKind = operationKind;
            }

            /// <summary>
            /// The table is fetched from the session with true as the second argument only on the
            /// first call, then kept for the life of the group.
            /// </summary>
            public BatchTable GetBatchTable(CachedDataAccess session)
            {
                if (this.batchTable == null)
                {
                    this.batchTable = session.S(this.targetTable, true);
                }
                return this.batchTable;
            }

            public void AddOperation(BatchOperation operation)
            {
                this.operations.Add(operation);
            }

            /// <summary>
            /// Builds one SQL command over all columns of the batch table, reading from a table
            /// named after the temp table plus "#Temp" in the same catalog and schema. For example,
            /// an INSERT produces INSERT INTO [dbo].[Orders] ([a], [b]) SELECT [a], [b] FROM
            /// [dbo].[Orders@INSERT#Temp]. It uses the batch table field directly, so GetBatchTable
            /// must run first.
            /// </summary>
            public string BuildSqlCommand()
            {
                SqlTextBuilder columnList = new SqlTextBuilder();
                ColumnInfo[] batchColumns = this.batchTable.I();
                for (int i = 0; i < batchColumns.Length; i++)
                {
                    if (columnList.P() > 0)
                    {
                        columnList.Append(", ");
                    }
                    // Each column name passes through IdentifierQuoter.IX and is wrapped in square
                    // brackets; the list is comma-separated.
                    columnList.Append("[").Append(IdentifierQuoter.IX(batchColumns[i].GetColumnName())).Append("]");
                }
                string source = this.FormatTableName(this.sourceTable, '[', ']');
                string tempName = this.targetTable.GetName() + "#Temp";
                SqlTable tempTable = SqlTable.CreateBuilder(this.targetTable.GetCatalog(), this.targetTable.GetSchema(), tempName).Build();
                string temp = this.FormatTableName(tempTable, '[', ']');
                SqlTextBuilder sql = new SqlTextBuilder();
                if (this.operationKind == 1)
                {
                    sql.Append("INSERT INTO ").Append(source).Append(" (").Append(columnList.ToString()).Append(") ");
                    sql.Append("SELECT ").Append(columnList.ToString()).Append(" FROM ").Append(temp);
                }
                else if (this.operationKind == 2)
                {
                    sql.Append("UPDATE ").Append(source).Append(" (").Append(columnList.ToString()).Append(") ");
                    sql.Append("SELECT ").Append(columnList.ToString()).Append(" FROM ").Append(temp);
                }
                else if (this.operationKind == 3)
                {
                    sql.Append("DELETE FROM ").Append(source).Append(" ");
                    sql.Append("WHERE EXISTS SELECT ").Append(columnList.ToString()).Append(" FROM ").Append(temp);
                }
                else if (this.operationKind == 4)
                {
                    sql.Append("UPSERT INTO ").Append(source).Append(" (").Append(columnList.ToString()).Append(") ");
                    sql.Append("SELECT ").Append(columnList.ToString()).Append(" FROM ").Append(temp);
                }
                else
                {
                    // Any kind other than 1 to 4 throws a query error naming the source table.
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.QUERY, "Invalid query [{0}].", new object[] { source });
                }
                return sql.ToString();
            }

            public ItemCollection<BatchOperation> GetOperations()
            {
                return this.operations;
            }

            /// <summary>
            /// Joins the non-empty catalog, schema and name with '.', wrapping each part, after
            /// IdentifierQuoter.IX, in the given delimiters. With an empty catalog, for example,
            /// the result is [schema].[name]; all three parts empty give an empty string.
            /// </summary>
            private string FormatTableName(SqlTable sqlTable, char open, char close)
            {
                SqlTextBuilder text = new SqlTextBuilder();
                string catalog = sqlTable.GetCatalog();
                if (!StringHelper.IsNullOrEmpty(catalog))
                {
                    text.Append(open).Append(IdentifierQuoter.IX(catalog)).Append(close);
                }
                string schema = sqlTable.GetSchema();
                if (!StringHelper.IsNullOrEmpty(schema))
                {
                    if (text.P() != 0)
                    {
                        text.Append('.');
                    }
                    text.Append(open).Append(IdentifierQuoter.IX(schema)).Append(close);
                }
                string name = sqlTable.GetName();
                if (!StringHelper.IsNullOrEmpty(name))
                {
                    if (text.P() != 0)
                    {
                        text.Append('.');
                    }
                    text.Append(open).Append(IdentifierQuoter.IX(name)).Append(close);
                }
                return text.ToString();
            }
        }
    }
}
