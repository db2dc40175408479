/*
 * Runs SQL statements for one link in a chain of data-access layers. Each statement is either
 * passed to the next access in the chain, or evaluated to see how much of it the source can run
 * and then split into joins and unions that run here. ExecuteQuery is the entry point: it tags new
 * statements with a per-thread tracer key, binds parameters, and retries a SELECT once with a
 * rewritten query when a QueryModificationException is raised. SELECTs go through ExecuteWithModel
 * and ExecuteEvaluated, which call EvaluateStatement, share result sets between nested statements
 * and wrap the result in a streaming projection. UPDATEs the source cannot run alone are rewritten
 * as one UPDATE per matching row and sent to the top executor. Metadata, transaction and
 * connection calls are forwarded to the chain through overridable On methods.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Can be subclassed: the On methods near the end are the hooks, and the constructor rejects a
    /// subclass that passes itself as its own source.
    /// </summary>
    internal class ExecModel : IDataAccessor, IDataAccess
    {
        public static int InstanceTotal = 0;
        public static bool TraceEnabled = false;
        public static bool LegacyPaging;
        /// <summary>
        /// Tracers keyed by the string from GetThreadKey. GetTracer looks statements up here
        /// through the key that ExecuteQuery stores in the statement's state.
        /// </summary>
        private static KeyedMap<string, IStatementLogger> tracers = new KeyedMap<string, IStatementLogger>();
        public static bool VerboseLogging;

        /// <summary>
        /// Builds the tracer key by joining the current thread's name and managed id. A thread
        /// named "Worker" with id 12 gives "Worker12". An unnamed thread gives just the id digits,
        /// because C# string concatenation treats a null name as empty.
        /// </summary>
        public static string GetThreadKey()
        {
            return System.Threading.Thread.CurrentThread.Name + System.Threading.Thread.CurrentThread.ManagedThreadId;
        }

        /// <summary>
        /// Shared by all instances. Each new instance copies the current value into instanceId and
        /// then increments it, so the first instance created gets 0.
        /// </summary>
        private static int instanceCounter;
        /// <summary>
        /// Wraps the source passed to the constructor. Every forwarded call and every "does a next
        /// access exist" check goes through it.
        /// </summary>
        private ChainedDataAccess chain;
        private ConnectionBase connection;
        /// <summary>
        /// Per-instance alias state. It is handed to every join and union query built in
        /// CreateLocalJoin and is returned by GetQueryContext.
        /// </summary>
        private SourceAliases sourceAliases = new SourceAliases();
        private ExecutionOptions options;
        /// <summary>
        /// Shown in trace messages through GetInstanceName, so traces from nested ExecModel
        /// instances can be told apart.
        /// </summary>
        private int instanceId = instanceCounter++;

        /// <summary>
        /// Uses ExecutionOptions.Default, so page-size configuration writes its row count into that
        /// default options object.
        /// </summary>
        public ExecModel(IDataConnection dataConnection, IDataAccess source)
            : this(dataConnection, source, ExecutionOptions.Default)
        {
        }

        public ExecModel(IDataConnection dataConnection, IDataAccess source, ExecutionOptions executionOptions)
            : base()
        {
            // A direct cast: a connection that is not a ConnectionBase throws InvalidCastException
            // here, while a null connection passes through as null.
            connection = (ConnectionBase)dataConnection;
            Assertions.Assert(null != source, "You should pass data source instance to ExecModel c-tor");
            // Using the instance as its own source would make the chain's next access point back
            // to this object, so calls forwarded through the chain would never reach a real
            // source.
            Assertions.Assert(this != source,
                "When class is inherited, you cannot use 'this' instance as argument value in c-tor. You should override ExecModel methods instead.");
            chain = new ChainedDataAccess(connection, source);

            // Registration happens before options are assigned. It only needs the connection.
            RegisterFunctions();

            // Must be set before ConfigurePageSize, which writes the computed row limit into this
            // options object.
            options = executionOptions;

            ConfigurePageSize();
        }

        public ConnectionBase GetDataConnection()
        {
            return connection;
        }

        /// <summary>
        /// Asks which part of a statement the source can run. The evaluator is the next access when
        /// it implements IQueryEvaluation, and otherwise the connection's own query evaluation. The
        /// result's ResultInfo (Complete, Partial or other) decides the execution path in
        /// ExecuteEvaluated, TryExecuteMeta and IsComplexUpdate.
        /// </summary>
        public IQueryEvaluationResult EvaluateStatement(IDataStatement statement)
        {
            var queryEvaluation =
                chain.GetNextAccess() is IQueryEvaluation evaluation
                    ? evaluation
                    : GetDataConnection().GetQueryEvaluation();

            // The difference between this Clock.K() reading and the one taken after evaluation is
            // what the trace line reports.
            long timestamp = Clock.K();
            IQueryEvaluationResult result;
            // UPDATE statements are checked with CanExecuteCUD on the query object. Everything
            // else is checked with CanExecute on the full statement.
            if (statement.GetQuery().GetQuery().GetUpdate() != null)
            {
                result = queryEvaluation.CanExecuteCUD(statement.GetQuery());
            }
            else
            {
                result = queryEvaluation.CanExecute(statement);
            }

            // GetTracer accepts any statement and falls back to the null trace writer, so this
            // logging never needs a null check.
            IStatementLogger tracer = ExecModel.GetTracer(statement);
            tracer.LogOperation(string.Format(" (evaluated in {0} msec)", Clock.K() - timestamp), LogLevel.Default);
            return result;
        }

        public ExecutionOptions GetSettings()
        {
            return this.options;
        }

        /// <summary>
        /// Creates a new accessor on each call, starting at the connection's GetDataAccess2. It is
        /// used both to run pushed-down queries and as the starting point for the chain walks in
        /// ChainContainsRs and IsTopExecModel.
        /// </summary>
        public TopOfChainDataAccess CreateExecutor()
        {
            return new TopOfChainDataAccess(GetDataConnection(), GetDataConnection().GetDataAccess2());
        }

        /// <summary>
        /// Wraps a statement around new SQL and bindings while keeping the source statement for its
        /// context. Merge-join rewriting is applied only to the first wrapping of a plain
        /// statement, never to a statement that is already an IStatementContext.
        /// </summary>
        public IStatementContext CreateWrappedStatement(IDataStatement source, SqlParser sql, QueryParameterCollection bindings, ExecutionContext context)
        {
            var statement = new DataStatementWrapper(source,
                new SQLQuery(sql, source.GetQuery().GetCommandType()),
                bindings,
                context,
                options);

            if (!(source is IStatementContext))
            {
                // Merge-join rewriting is skipped in batch mode and when the connection property
                // DisableMergeOptimization is true. It defaults to false when the property is not
                // set.
                if (!options.IsBatchMode() && !connection.GetBoolProperty("DisableMergeOptimization", false))
                {
                    statement.ApplyMergeJoin(sql.GetSelect(), this);
                }
            }

            return statement;
        }

        /// <summary>
        /// Hands the join to the next access when that access is itself an IDataAccessor and the
        /// statement is not a UNION-family statement. Otherwise the join is built locally by
        /// CreateLocalJoin.
        /// </summary>
        public virtual IPagedQuery CreateJoin(SqlStatement statement, IQueryContext queryContext, SqlTable sqlTable, JoinType joinType)
        {
            return IsDelegatedToNext(statement) ? ((IDataAccessor)chain.GetNextAccess()).CreateJoin(statement, queryContext, sqlTable, joinType) :
                CreateLocalJoin(statement, queryContext, sqlTable, joinType);
        }

        /// <summary>
        /// A statement counts as plain, meaning it came straight from the caller, when it has not
        /// been wrapped as an IStatementContext by CreateWrappedStatement.
        /// </summary>
        public virtual bool IsPlainStatement(IDataStatement statement)
        {
            return !(statement is IStatementContext);
        }

        /// <summary>
        /// Virtual so subclasses can change how instances are labelled in traces. Number 3 gives
        /// "instance #3".
        /// </summary>
        public virtual string GetInstanceName(int number)
        {
            return "instance #" + System.Convert.ToString(number);
        }

        /// <summary>
        /// Writes the query text to the connection logger at level 3. Nothing is logged when the
        /// connection has no logger.
        /// </summary>
        public void LogQueryExecution(IDataStatement statement)
        {
            var logger = GetDataConnection().GetLogger();

            if (null == logger)
            {
                return;
            }

            // Prefers the original query text. When none is kept, it falls back to the string form
            // of the parsed statement.
            var query = statement.GetQuery().GetQuery().GetOriginal();

            if (null == query)
            {
                query = statement.GetQuery().GetQuery().GetStatement().ToString();
            }

            // The "_userconnection" property is attached as the connection id of the log entry,
            // together with the statement's user statement id.
            string conn = GetDataConnection().GetConnectionProperty("_userconnection");

            logger.Log(3, LogModule.ExecNormalize.WithConnId(conn).WithQryId(statement.GetUserStatementId()),
                MessageFormatter.L("Executing query: [{0}]", query));
        }

        /// <summary>
        /// Looks for a result set that an enclosing statement already produced for the same source
        /// table. It walks outward from the statement through GetInnerStatement while each step is
        /// an IStatementContext, and returns the first match. It returns null for queries without a
        /// SELECT table, for tables that are not source tables, and for plain statements.
        /// </summary>
        internal static ResultSetCursor FindSharedResult(IDataStatement statement, IStatementLogger tracer)
        {
            string name;
            string alias;

            if (null != statement.GetQuery() && null != statement.GetQuery().GetQuery() &&
                null != statement.GetQuery().GetQuery().GetSelect() &&
                null != statement.GetQuery().GetQuery().GetSelect().GetTable())
            {
                var sqlTable = statement.GetQuery().GetQuery().GetSelect().GetTable();

                // Only real source tables can share results. Derived tables return null at once.
                if (!sqlTable.IsSourceTable())
                {
                    return null;
                }

                name = sqlTable.GetName();
                alias = sqlTable.GetAlias();
            }
            else
            {
                return null;
            }

            // Lookup is by table name only. The alias is recorded in the cursor, so two aliases of
            // one table can share a result set.
            while (statement is IStatementContext)
            {
                IConvertingResultSet source = ((IStatementContext)statement).GetResultSource(name);

                if (source != null)
                {
                    var cursor = new ResultSetCursor((IStatementContext)statement, name, alias, source);

                    // IsBound tells a cursor that reuses an existing result apart from one that is
                    // about to be filled by the current execution.
                    tracer.LogOperation("Shared result set for data source name: " + name + "; " +
                           (cursor.IsBound() ? "consumed by alias: " : "instantiated for alias: ") + alias, LogLevel.Debug);

                    return cursor;
                }

                // Moves one level down the wrapper chain. The loop ends when the inner statement
                // is a plain statement.
                statement = ((IStatementContext)statement).GetInnerStatement();
            }

            return null;
        }

        /// <summary>
        /// Sets the options' maximum row count from the PageSizeValueSource database option.
        /// "Fixed" reads FixedPageSize, "ConnectionString" reads the PageSize connection property,
        /// and any other value reads SQLEngineCacheSize. In the first two modes the cache is five
        /// pages, and a missing or non-positive page size throws.
        /// </summary>
        private void ConfigurePageSize()
        {
            // "Other" is the default when the database option is not set, and it selects the
            // SQLEngineCacheSize branch.
            string value = "Other";
            value = connection.GetDbOptionString(DbOptions.PageSizeValueSource, value);

            int err = -1;
            int pageSize, cacheSize;
            var pageSizeRequired = true;

            if (StringComparisons.EqualsIgnoreCase(value, "Fixed"))
            {
                pageSize = connection.GetDbOptionInt(DbOptions.FixedPageSize, err);
                // Example: FixedPageSize 200 gives a row count of 1000. A missing option returns
                // err (-1), so cacheSize becomes -5 and the check below throws.
                cacheSize = 5 * pageSize;
            }
            else if (StringComparisons.EqualsIgnoreCase(value, "ConnectionString"))
            {
                // Starts at -1 so that a missing or unparsable property ends with cacheSize -5,
                // which the required-page-size check rejects.
                pageSize = err;

                string propertyValue = connection.GetConnectionProperty("PageSize");

                if (null != propertyValue)
                {
                    try
                    {
                        // int.Parse throws on text like "200rows" and on values outside the int
                        // range. The exception is only logged, and pageSize stays -1.
                        pageSize = int.Parse(propertyValue);
                    }
                    catch (Exception ex)
                    {
                        var logger = connection.GetLogger();

                        if (null != logger)
                        {
                            QueryContext.WriteLog(2, "Wrong connection property 'PageSize' value: " + propertyValue + "[" + ex.Message + "]",
                                logger);
                        }
                    }
                }
                else
                {
                    var logger = connection.GetLogger();

                    if (null != logger)
                    {
                        QueryContext.WriteLog(2, "Connection property 'PageSize' is not initialized", logger);
                    }
                }

                // Example: PageSize "100" gives 500.
                cacheSize = 5 * pageSize;
            }
            else
            {
                // In this mode no positive size is required. A missing or unparsable
                // SQLEngineCacheSize leaves -1, which is passed to SetMaxRowCount as is.
                pageSizeRequired = false;
                int configuredSize = (-1);
                value = connection.GetConnectionProperty("SQLEngineCacheSize");
                if (null != value)
                {
                    try
                    {
                        configuredSize = int.Parse(value);
                    }
                    catch (Exception ex)
                    {
                        var logger = connection.GetLogger();

                        if (null != logger)
                        {
                            QueryContext.WriteLog(2,
                                "Wrong connection property 'SQLEngineCacheSize' (default value will be used): " +
                                value + "[" + ex.Message + "]",
                                logger);
                        }
                    }
                }

                // The configured value is used directly, with no five-page multiplier.
                cacheSize = configuredSize;
            }

            // Applies only to the Fixed and ConnectionString modes. Zero counts as invalid here as
            // well as negative values.
            if (cacheSize <= 0 && pageSizeRequired)
            {
                throw new Exception("Page size is either wrong or not assigned.");
            }

            options.SetMaxRowCount(cacheSize);
        }

        /// <summary>
        /// Builds the local join node. Any UNION-family statement gets a union executor chosen by
        /// its union type. Every other statement gets a JoinPushdownResultSet over the given table.
        /// All of them share the chain, this instance and sourceAliases.
        /// </summary>
        private IPagedQuery CreateLocalJoin(SqlStatement statement, IQueryContext queryContext, SqlTable sqlTable, JoinType joinType)
        {
            // DISTINCT is passed on only for a join type of NONE. A DISTINCT inside a joined
            // sub-statement is not applied at this level.
            bool distinct = joinType == JoinType.NONE && statement is SqlQueryStatement &&
                      ((SqlQueryStatement)statement).IsDistinct();
            IPagedQuery result;

            if (statement is SqlSelectUnionStatement)
            {
                var union = (SqlSelectUnionStatement)statement;

                switch (union.GetUnionType())
                {
                    // EXCEPT gets its own executor.
                    case UnionType.EXCEPT:
                        result = new ExceptUnionQuery(chain, this, union, joinType,
                            sourceAliases, distinct, queryContext);
                        break;
                    // INTERSECT uses the distinct union executor.
                    case UnionType.INTERSECT:
                        result = new DistinctUnionQuery(chain, this, union, joinType, sourceAliases, distinct, queryContext);
                        break;
                    // Any other union type, plain UNION included, uses the general union executor.
                    default:
                        result = new UnionQueryExecutor(chain, this, union, joinType, sourceAliases, distinct, queryContext);
                        break;
                }
            }
            else
            {
                result = new JoinPushdownResultSet(chain, this, sqlTable, joinType, sourceAliases, distinct, queryContext);
            }

            return result;
        }

        /// <summary>
        /// Finds the tracer for a statement through the "TracerIdStatementStateStoreKey" entry of
        /// its root state store. A null statement, a missing key or a key that is not in tracers
        /// all give the null trace writer, so callers can always log.
        /// </summary>
        public static IStatementLogger GetTracer(IDataStatement statement)
        {
            IStatementLogger tracer;

            if (null == statement)
            {
                tracer = NullTraceWriter.GetInstance();
            }
            else
            {
                string key = (string)statement.GetStateStore().GetRootStateStore().Get("TracerIdStatementStateStoreKey");

                tracer = null != key && ExecModel.tracers.ContainsKey(key) ? ExecModel.tracers.v(key) : NullTraceWriter.GetInstance();
            }

            return tracer;
        }

        /// <summary>
        /// Runs a decomposed query as a JoinResultSet that is opened with the analyzer's plan. The
        /// tracer brackets the work, and the reason text is prefixed with a distinct marker when
        /// the SELECT is DISTINCT.
        /// </summary>
        private IResultSet ExecuteJoin(IStatementContext statement, int timeout, SqlQueryAnalyzer analyzer, string reason)
        {
            var joinResult = new JoinResultSet(this);

            Exception error = null;

            IStatementLogger tracer = ExecModel.GetTracer(statement);

            try
            {
                // Each level is null-checked, so a statement without a parsed SELECT counts as
                // non-distinct instead of throwing.
                var isDistinctQuery =
                    statement.GetQuery() != null &&
                    statement.GetQuery().GetQuery() != null &&
                    statement.GetQuery().GetQuery().GetSelect() != null &&
                    statement.GetQuery().GetQuery().GetSelect().IsDistinct();

                tracer.BeginQuery(statement, (isDistinctQuery ? " ++ distinct projection ++ " : "") + reason);
                joinResult.Open(statement, timeout, analyzer);
            }
            catch (Exception ex)
            {
                // The exception is stored only so the finally block can pass it to the tracer. It
                // is then rethrown unchanged.
                error = ex;
                throw;
            }
            finally
            {
                // Runs on success and on failure. On failure the tracer receives the exception
                // along with the partly opened join result.
                tracer.EndOperation(error, joinResult);
            }

            return joinResult;
        }

        /// <summary>
        /// Sends a statement, usually an UPDATE, to a new top-of-chain executor instead of down
        /// this chain. It logs and traces the execution. On failure the tracer gets a null result.
        /// </summary>
        private IResultSet ExecutePushedUpdate(IDataStatement statement, QueryParameterCollection bindings, int timeout)
        {
            IResultSet result = null;
            Exception error = null;

            IStatementLogger tracer = ExecModel.GetTracer(statement);

            try
            {
                LogQueryExecution(statement);
                tracer.BeginQuery(statement, "UPDATE pushed to the top data access.");
                result = CreateExecutor().ExecuteQuery(statement, bindings, timeout);
            }
            catch (Exception ex)
            {
                error = ex;
                throw;
            }
            finally
            {
                tracer.EndOperation(error, result);
            }

            return result;
        }

        /// <summary>
        /// Runs an UPDATE the source cannot run alone. Each SET value must be a column, a literal
        /// or a single-column scalar SELECT, and sub-query values are resolved to constants first.
        /// Without a FROM clause the rewritten UPDATE is pushed up as a single statement. With FROM
        /// tables, the target rows are selected and one parameterised UPDATE is issued per row,
        /// keyed on the row's values.
        /// </summary>
        private IResultSet ExecuteJoinedUpdate(IDataStatement statement, SqlUpdateStatement update, QueryParameterCollection bindings, int timeout)
        {
            SqlTable table = update.GetTable();
            SqlCollection<SqlTable> tables = update.GetFromClause();
            SqlCollection<SqlColumn> columns = update.GetColumns();
            var values = new SqlCollection<SqlColumn>();
            var selects = new SqlSelectStatement[columns.Size()];
            // values and selects stay index-aligned with the SET columns. Position j holds either
            // a resolved value or a sub-query to resolve later.
            for (int j = 0; j < columns.Size(); ++j)
            {
                SqlColumn col = columns.Get(j);
                SqlExpression val = col.GetValueExpr();

                // A column reference is kept as its own expression, and no sub-query is recorded.
                if (val is SqlColumn)
                {
                    selects[j] = null;
                    values.Add((SqlColumn)col.GetValueExpr());
                }
                else if (val is SqlValueExpression)
                {
                    // selects[j] is not assigned here and keeps the array's default null, so
                    // ResolveSubQueryValues skips it.
                    values.Add(new SqlConstantColumn((SqlValueExpression)val));
                }
                else if (val is SqlSubQueryExpression)
                {
                    // Only a plain SELECT is accepted. SELECT INTO and other query kinds are
                    // rejected as unsupported.
                    SqlQueryStatement q = ((SqlSubQueryExpression)val).GetQuery();

                    if (q is SqlSelectStatement && !(q is SqlSelectIntoStatement))
                    {
                        selects[j] = (SqlSelectStatement)q;
                        // A null placeholder keeps the indexes aligned until ResolveSubQueryValues
                        // replaces it with a constant.
                        values.Add(null);
                    }
                    else
                    {
                        throw DriverErrors.CreateFromRecord(
                            new ErrorRecord(ErrorCodes.SQL_QUERY_NOT_SUPPORTED,
                                "Expression cannot be assigned in UPDATE statement"));
                    }
                }
                else
                {
                    // Any other expression kind, for example an arithmetic expression, cannot be
                    // assigned and raises SQL_QUERY_NOT_SUPPORTED.
                    throw DriverErrors.CreateFromRecord(
                        new ErrorRecord(ErrorCodes.SQL_QUERY_NOT_SUPPORTED,
                            "Expression cannot be assigned in UPDATE statement"));
                }
            }

            // After this call the collection holds no null placeholders. Each sub-query has become
            // a constant column, or an exception has been thrown.
            values = ResolveSubQueryValues(values, selects, bindings);
            // With no FROM tables the UPDATE affects only its own table, so the rewritten
            // statement can be sent as a whole.
            if (tables == null || tables.Size() == 0)
            {
                // Cloned so the caller's parsed UPDATE stays unchanged. Only the clone's columns
                // are replaced.
                update = (SqlUpdateStatement)update.Clone();
                SqlCollection<SqlColumn> newColumns = update.GetColumns();
                for (int j = 0; j < columns.Size(); ++j)
                {
                    SqlColumn column = columns.Get(j);

                    // This compares references. A SET column whose value object is not the column
                    // itself is rebuilt as a general column that carries the resolved value
                    // expression.
                    if (columns.Get(j) != values.Get(j))
                    {
                        newColumns.Set(j,
                            new SqlGeneralColumn(column.GetTable(), column.GetColumnName(), column.GetAlias(),
                                values.Get(j).GetExpr()));
                    }
                }

                update.SetColumns(newColumns);

                // Wrapped with the original statement as context and null execution context, then
                // sent to the top executor.
                IDataStatement wrapped = CreateWrappedStatement(statement, new SqlParser(update), bindings, null);
                return ExecutePushedUpdate(wrapped, bindings, timeout);
            }
            else
            {
                // The table's wildcard columns are added after the SET values. Result columns 0 to
                // n-1 are the new values and the rest identify the target row.
                values.Add(new SqlWildcardColumn(table));

                // Builds SELECT values, table.* FROM tables WHERE criteria, using the UPDATE's
                // dialect, criteria and parameter list.
                SqlSelectStatement select = new SqlSelectStatement(update.GetDialectProcessor());

                select.SetColumns(values);
                select.SetCriteria(update.GetCriteria());
                select.SetTables(tables);
                select.SetParameterList(update.GetParameterList());

                var sql = new SqlParser(select);

                // Normalised with the connection's options before wrapping, as a parsed user query
                // would be.
                SqlParser.Normalize(sql, connection, connection.GetNormalizationOptions());

                IDataStatement selectStatement = CreateWrappedStatement(statement, (SqlParser)sql, bindings, null);

                IDataAccess executor = CreateExecutor();

                // Runs with timeout 0 through a top-of-chain executor, so the SELECT also passes
                // through any ExecModel further up.
                IResultSet rows = executor.ExecuteQuery(selectStatement, bindings, 0);
                // The finally block closes the row source whether the per-row updates succeed or
                // throw.
                try
                {

                // The SET part is built once. Each row appends its own WHERE clause to a copy.
                var updateText = new SqlTextBuilder("UPDATE ");

                var builder = SqlBuilder.CreateBuilder();
                updateText.Append(builder.BuildTable(table)).Append(" SET ");

                QueryParameterCollection parameters = new QueryParameterCollection();
                ColumnInfo[] metadata = rows.GetMetadata();

                int index;

                // One positional parameter is made for every result column, named "1", "2" and so
                // on, and typed from the column metadata.
                for (index = 0; index < metadata.Length; ++index)
                {
                    String parameterName = System.Convert.ToString(index + 1);

                    var parameter = new QueryParameter(parameterName, metadata[index].GetDataType());
                    parameters.Add(parameter);

                    // Only the first n result columns become SET targets, in SET-column order.
                    // With two SET columns the text is "UPDATE t SET [a]=@1, [b]=@2".
                    if (index < columns.Size())
                    {
                        if (index > 0)
                        {
                            updateText.Append(", ");
                        }

                        updateText.Append("[")
                            .Append(columns.Get(index).GetColumnName())
                            .Append("]");
                        updateText
                            .Append("=@")
                            .Append(parameterName);
                    }
                }

                // Row counts from the per-row updates are added together and returned as one
                // total.
                int rowsAffected = 0;

                while (rows.Next())
                {
                    // A fresh builder per row keeps earlier rows' WHERE clauses out of the text.
                    SqlTextBuilder statementText = new SqlTextBuilder().Append(updateText).Append(" WHERE ");
                    for (index = 0; index < metadata.Length; ++index)
                    {
                        var parameter = parameters.Get(index);
                        object value = rows.GetValue(index);

                        parameter.SetValue(value);
                        // SET positions take their value from the row but add nothing to WHERE.
                        if (index < columns.Size())
                        {
                            continue;
                        }

                        // The first key column follows " WHERE " directly. Later ones are joined
                        // with " AND ".
                        if (index > columns.Size())
                        {
                            statementText.Append(" AND ");
                        }

                        statementText.Append("[")
                            .Append(metadata[index].GetColumnName())
                            .Append("]");

                        // A NULL value cannot match with "=", so IS NULL is written instead.
                        // Example with SET columns a and b and key columns id and name, where name
                        // is NULL: "... WHERE [id]=@3 AND [name] IS NULL".
                        if (null == value)
                        {
                            statementText.Append(" IS NULL");
                        }
                        else
                        {
                            statementText.Append("=@")
                                .Append(parameter.GetName());
                        }
                    }

                    // The row's text is parsed from scratch and wrapped with the original
                    // statement as context.
                    var rowStatement = CreateWrappedStatement(statement, ((SqlParser)SqlParser.Parse(statementText.ToString())), bindings, null);

                    // The positional parameters built above are passed as the bindings, not the
                    // caller's, and they now hold this row's values.
                    IResultSet result = ExecutePushedUpdate(rowStatement, parameters, timeout);
                    rowsAffected += result.GetRowsAffected();
                }

                // The result reports only the summed row count.
                return new RowsAffectedResultSet(rowsAffected);
                }
                finally
                {
                    rows.Close();
                }
            }
        }

        /// <summary>
        /// Replaces each sub-query placeholder with a constant column holding the single value its
        /// SELECT returns, and changes the given collection in place. Each SELECT must project
        /// exactly one column and return exactly one row. No rows and more than one row both throw.
        /// </summary>
        private SqlCollection<SqlColumn> ResolveSubQueryValues(SqlCollection<SqlColumn> columns, SqlSelectStatement[] selects,
            QueryParameterCollection bindings)
        {
            for (int i = 0; i < selects.Length; ++i)
            {
                SqlSelectStatement select = selects[i];

                if (null == select)
                {
                    continue;
                }

                // A multi-column SELECT cannot supply one SET value, so it is a syntax error
                // before anything runs.
                if (select.GetColumns().Size() != 1)
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                        "Multiple values cannot be assigned in the SET clause"));
                }

                IDataAccess executor = CreateExecutor();
                // Runs through a new top-of-chain executor with a statement from CreateStatement,
                // using the caller's bindings and timeout 0.
                IResultSet result = executor.ExecuteQuery(
                    CreateStatement(new SQLQuery(new SqlParser(select), 1)), bindings, 0);
                try
                {

                result.Absolute(-1);

                // An empty result is an error, not a NULL assignment.
                if (!result.Next())
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord("Result of the SELECT query in the SET clause is empty."));
                }

                // The constant takes the data type from the result's first column and the value
                // from the first row.
                SqlColumn column = new SqlConstantColumn(
                    new SqlValueExpression(new SqlValue(result.GetMetadata()[0].GetDataType(),
                        result.GetValue(0), (SourceDataTimeFormats)null)));

                // A second row makes the value non-scalar, so the assignment is rejected.
                if (result.Next())
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord("Result of the SELECT query is not scalar value in the SET clause."));
                }

                columns.Set(i, column);
                }
                finally
                {
                    // Closed on every path, including the two empty and non-scalar errors.
                    result.Close();
                }
            }

            return columns;
        }

        /// <summary>
        /// Runs a nested statement. With direct set, the statement is analysed and run as a local
        /// join here. Otherwise a SELECT is sent to the top of the chain and anything else is
        /// rejected as unsupported.
        /// </summary>
        public IResultSet ExecuteRecursive(IStatementContext statement, int timeout, bool direct)
        {
            IStatementLogger tracer = ExecModel.GetTracer(statement);

            if (direct)
            {
                SQLQuery q = statement.GetQuery();
                var analyzer = new SqlQueryAnalyzer(q.GetQuery().GetStatement(), GetDataConnection(), options, tracer);

                // Evaluation is repeated by default. For an AliasedSelectStatement it is repeated
                // only when that SELECT is DISTINCT, and the reason text records when it is
                // skipped.
                bool reevaluate = true;
                var select = q.GetQuery().GetSelect();
                if ((object)select is AliasedSelectStatement aliased)
                {
                    reevaluate = aliased.IsDistinct();
                }

                if (reevaluate)
                {
                    IQueryEvaluationResult evaluation = EvaluateStatement(statement);
                    analyzer.Analyze(evaluation, true);
                    tracer.LogEvaluation(evaluation, analyzer.GetRank());
                }

                // The analyzer is used as is when evaluation was skipped. The reason text notes
                // the skip.
                return ExecuteJoin(statement, timeout, analyzer, ("Direct recursion" +
                                    (reevaluate ? "" : " (re-evaluation bypassed)")));
            }

            // Non-direct SELECTs restart at the top of the chain with the statement's own query
            // parameters.
            if (ExecModel.StatementTypeMatcher.IsSelectQuery(statement.GetQuery()))
            {
                tracer.LogOperation("Pushing query to the top IDataAccess recursively", LogLevel.Basic);
                LogQueryExecution(statement);
                IDataAccess executor = CreateExecutor();
                tracer.LogParameters(statement);
                return executor.ExecuteQuery(statement, statement.GetQueryParameters(), timeout);
            }

            // The message includes the statement rebuilt as SQL text.
            throw DriverErrors.CreateFromRecord(
                new ErrorRecord(ErrorCodes.SQL_QUERY_NOT_SUPPORTED,
                    "Provider doesn't support query: " + SqlBuilder.CreateBuilder().Build(statement.GetQuery().GetQuery().GetStatement())));
        }

        /// <summary>
        /// Connect, Disconnect and GetNext all go straight to the chain.
        /// </summary>
        public virtual void Connect()
        {
            chain.Connect();
        }

        public virtual void Disconnect()
        {
            chain.Disconnect();
        }

        public virtual IDataAccess GetNext()
        {
            return chain.GetNextAccess();
        }

        /// <summary>
        /// Runs a metadata query with the meta evaluator. It returns null when the statement has no
        /// table or ColumnFactory.f rejects the table's catalog, schema and name, so the caller can
        /// fall back.
        /// </summary>
        private IResultSet ExecuteMetaQuery(IDataStatement statement, QueryParameterCollection bindings, int timeoutSec,
            QueryEvaluator2 evaluator)
        {
            SqlParser sql = statement.GetQuery().GetQuery();
            SqlTable table = sql.GetStatement().GetTable();

            if (null == table || !ColumnFactory.f(table.GetCatalog(), table.GetSchema(), table.GetName()))
            {
                return null;
            }

            // The query is rewritten by the wildcard expander for metadata before it is wrapped
            // and run.
            sql = WildcardExpander.ApplyMetaQueryModifier(sql, connection.GetConnection());
            IStatementContext context = CreateWrappedStatement(statement, sql, bindings, null);

            return evaluator.ExecuteQuery(context, bindings, timeoutSec);
        }

        /// <summary>
        /// Tries to run the statement as a metadata query. It returns null, meaning not handled,
        /// when the next access is a ConnectionAccessor, when the statement is pass-through, or
        /// when evaluation says neither Complete nor Partial. Complete runs the metadata query
        /// directly. Partial analyses the statement and runs it as a join.
        /// </summary>
        public IResultSet TryExecuteMeta(IDataStatement statement, QueryParameterCollection bindings, int timeout)
        {
            if (chain.GetNextAccess() is ConnectionAccessor)
            {
                return null;
            }

            if (statement.GetQueryPassThrough())
            {
                return null;
            }

            IResultSet result = null;
            Exception error = null;

            IStatementLogger tracer = ExecModel.GetTracer(statement);
            try
            {
                tracer.BeginQuery(statement, "Ensure meta query context.");

                var statementConnection = statement.GetConnection();
                // A ConnectionBase is unwrapped to its inner connection before the meta evaluator
                // is built.
                var evaluator = new QueryEvaluator2(statementConnection is ConnectionBase ? ((ConnectionBase)statementConnection).GetConnection() : statementConnection);

                IQueryEvaluationResult evaluation = evaluator.EvaluateStatement(statement);

                ResultInfo resultInfo = evaluation.GetResultInfo();

                tracer.LogOperation("Look for meta-query context with meta-query evaluation", LogLevel.Default);

                // Each case assigns result inside its return, so the finally block gives the
                // tracer the actual result.
                switch (resultInfo)
                {
                    case ResultInfo.Complete:
                        // May still return null, in which case ExecuteOnSource continues with the
                        // normal chain.
                        return result = ExecuteMetaQuery(statement, bindings, timeout, evaluator);

                    case ResultInfo.Partial:
                        // Partial evaluation is analysed with false as the second argument, as in
                        // the partial case of ExecuteEvaluated.
                        var analyzer = new SqlQueryAnalyzer(statement.GetQuery().GetQuery().GetStatement(), GetDataConnection(), options, tracer);
                        analyzer.Analyze(evaluation, false);
                        tracer.LogEvaluation(evaluation, analyzer.GetRank());
                        IStatementContext context = CreateWrappedStatement(statement, statement.GetQuery().GetQuery(), bindings, null);
                        return result = ExecuteJoin(context, timeout, analyzer, "Execution of complex meta-data or mixed meta-data/data query.");
                }
            }
            catch (Exception ex)
            {
                error = ex;
                throw;
            }
            finally
            {
                tracer.EndOperation(error, result);
            }

            // Reached for any other ResultInfo value. The caller then runs the query normally.
            return null;
        }

        /// <summary>
        /// Sends a statement down the chain inside a tracer bracket. With applyMetaAndLimit, a
        /// metadata result is tried first and the chain's result is cut to the SELECT's LIMIT.
        /// Pass-through and non-SELECT pushdowns call it with false.
        /// </summary>
        private IResultSet ExecuteOnSource(IDataStatement statement, QueryParameterCollection bindings, int timeout, string reason, bool applyMetaAndLimit)
        {
            IResultSet result = null;
            Exception error = null;

            IStatementLogger tracer = ExecModel.GetTracer(statement);
            try
            {
                tracer.BeginQuery(statement, reason);

                if (applyMetaAndLimit)
                {
                    result = TryExecuteMeta(statement, bindings, timeout);
                    if (null != result)
                    {
                        return result;
                    }
                }

                // A non-null metadata result has already been returned. Only the chain's result
                // gets the limit applied.
                result = chain.ExecuteQuery(statement, bindings, timeout);
                return applyMetaAndLimit ? ApplyLimit(statement, result) : result;
            }
            catch (Exception ex)
            {
                error = ex;
                throw;
            }
            finally
            {
                tracer.EndOperation(error, result);
            }
        }

        /// <summary>
        /// Runs a SELECT through evaluation and then, for top-of-chain serializable queries, wraps
        /// the result in a streaming projection built from the query's SELECT list. A statement
        /// without a SELECT throws the parser's stored failure, or a generic error when there is
        /// none.
        /// </summary>
        private IResultSet ExecuteWithModel(IDataStatement source, QueryParameterCollection bindings, int timeout, string reason)
        {
            SqlParser parser = source.GetQuery().GetQuery();

            if (parser.GetSelect() == null)
            {
                Exception parseError = parser.failedParseException;
                if (null == parseError)
                {
                    parseError = new Exception("Wrong query object");
                }

                throw parseError;
            }

            // Cloned before execution because ExecuteEvaluated may rewrite the statement's query
            // when it removes aliases. The projection must be built from the query as first given.
            SqlParser clone = (SqlParser)parser.Clone();

            var stateStore = source.GetStateStore();

            bool fromTopOfChain;

            // A value stored in the state store takes priority over the plain-statement test.
            if (stateStore.ContainsKey("ExecutedFromTopOfChain"))
            {
                fromTopOfChain = (bool)stateStore.Get("ExecutedFromTopOfChain");
            }
            else
            {
                fromTopOfChain = IsPlainStatement(source);
            }


            // The source-side alias option defaults to false.
            bool sourceResolvesAliases = connection.GetDbOptionBool(DbOptions.SourceResolvesAliases, false);
            bool hasProxy = ChainContainsRs(CreateExecutor());
            // Aliases are removed only when the source does not resolve them, no DataAccessProxy
            // is in the chain, the statement is top-of-chain and this is the first ExecModel from
            // the top.
            bool removeAliases = !sourceResolvesAliases && !hasProxy && fromTopOfChain && IsTopExecModel();

            IResultSet result = ExecuteEvaluated(source, bindings, timeout, reason, removeAliases);

            // With a proxy in the chain, or for nested statements, the result is returned without
            // projection.
            if (hasProxy)
            {
                return result;
            }

            if (!fromTopOfChain)
            {
                return result;
            }

            // A query with no table that is not a UNION needs no projection.
            if (clone.GetStatement().GetTable() == null
                && !(clone.GetSelect() is SqlSelectUnionStatement))
            {
                return result;
            }

            // The streaming projection is applied only when the settings say serializable.
            if (!GetSettings().IsSerializable())
            {
                return result;
            }

            var select = clone.GetSelect();
            bool aliasesResolved = sourceResolvesAliases;
            SqlStatement projection = null;

            if (select == null)
            {
                return result;
            }

            // For a UNION the projection is built from the result's own metadata, and aliases
            // count as resolved. Each result column becomes a general column qualified by its
            // table alias when it has one.
            if (select is SqlSelectUnionStatement)
            {
                aliasesResolved = true;

                var columns = new SqlCollection<SqlColumn>();
                ColumnInfo[] metadata = result.GetMetadata();

                foreach (var info in metadata)
                {
                    var column = StringHelper.IsNullOrEmpty(info.GetTableAlias())
                        ? new SqlGeneralColumn(info.GetColumnName(), info.GetColumnAlias())
                        : new SqlGeneralColumn(
                            SqlTable.CreateBuilder(info.GetCatalogName(), info.GetSchemaName(), info.GetTableAlias()).
                                Build(), info.GetColumnName(), info.GetColumnAlias());

                    column.SetMetadata(new SqlColumnMeta(info));
                    columns.Add(column);
                }

                var selectStatement = new SqlSelectStatement((Dialect)null);
                selectStatement.SetColumns(columns);

                var sourceTable = select.GetTable();
                SqlTable table = null;

                // A UNION without a table gets the placeholder table "DUMMY". Otherwise a clone of
                // its table is used.
                if (sourceTable == null)
                {
                    table = SqlTable.CreateBuilder("DUMMY").Build();
                }
                else
                {
                    table = (SqlTable)sourceTable.Clone();
                }

                selectStatement.SetTable(table);
                projection = selectStatement;
            }
            else
            {
                // SELECT * is expanded against the result's columns so the projection lists
                // explicit columns.
                if (select.IsAsteriskQuery())
                {
                    clone = WildcardExpander.ExpandWildcardsFromResultSet(clone, result);
                }

                projection = clone.GetStatement();
            }

            // The final result is the raw result read through a streaming cursor over the
            // projection.
            return new ResultSetBuilder(connection, result).WithStreamingCursor(new ExpressionBuilder(), projection, aliasesResolved).GetResultSet();
        }

        /// <summary>
        /// Core SELECT path. When the statement has no context yet and the chain has a next access,
        /// the source is asked what it can run. Complete queries go to the source, sharing results
        /// through FindSharedResult. Partial and other results are analysed, and the analyzer may
        /// return a result directly. Anything left is decomposed with ExecuteJoin. Every outcome is
        /// bracketed by the tracer.
        /// </summary>
        private IResultSet ExecuteEvaluated(IDataStatement source, QueryParameterCollection bindings, int timeout, string reason, bool removeAliases)
        {
            IResultSet result = null;
            Exception error = null;

            IStatementLogger tracer = ExecModel.GetTracer(source);

            try
            {
                tracer.BeginQuery(source, reason);

                // UNION queries are never alias-stripped.
                if (removeAliases && !(source.GetQuery().GetQuery().GetSelect() is SqlSelectUnionStatement))
                {
                    RemoveRedundantAliases(source, tracer);
                }

                var parser = source.GetQuery().GetQuery();
                var select = parser.GetSelect();

                GetQueryContext().S();

                var analyzer = new SqlQueryAnalyzer(select, GetDataConnection(), options, tracer);
                // A wrapped statement that already has context skips evaluation and goes straight
                // to join execution.
                var hasContext = source is IStatementContext && ((IStatementContext)source).HasContext();
                IStatementContext context = null;

                if (!hasContext && chain.HasNext())
                {
                    IQueryEvaluationResult evaluation = EvaluateStatement(source);
                    ResultInfo resultInfo = evaluation.GetResultInfo();
                    switch (resultInfo)
                    {
                        case ResultInfo.Complete:
                            // Several nested statements may read the same source table. The first
                            // one creates the result and the later ones reuse it.
                            ResultSetCursor shared = FindSharedResult(source, tracer);
                            {
                                // A cursor that is already bound means another statement holds the
                                // rows, and this one takes a node from it instead of querying
                                // again.
                                if (shared != null && shared.IsBound())
                                {
                                    return shared.AcquireNode();
                                }

                                // The source runs the whole query, with a metadata attempt first
                                // and the LIMIT applied.
                                result = ExecuteOnSource(source, bindings, timeout,
                                    "ExecModel is bypassed because the source is able to process the query entirely.",
                                    true);

                                if (shared == null)
                                {
                                    return result;
                                }

                                // Binding stores the new result for later readers. A null from
                                // Bind means the plain result is returned.
                                var bound = shared.Bind(result);
                                return bound == null ? result : bound;
                            }

                        // Partial results are analysed with false and others with true before
                        // ranking and logging.
                        case ResultInfo.Partial:
                            analyzer.Analyze(evaluation, false);
                            break;

                        default:
                            analyzer.Analyze(evaluation, true);
                            break;
                    }

                    tracer.LogEvaluation(evaluation, analyzer.GetRank());
                    // A plain statement is wrapped here so later stages always receive an
                    // IStatementContext.
                    context = source is IStatementContext ? (IStatementContext)source : CreateWrappedStatement(source, parser, bindings, null);

                    // A non-null result from the analyzer is final, and no join decomposition
                    // follows.
                    IResultSet directResult = analyzer.CreateResultSet(context, timeout, this, connection);

                    if (null != directResult)
                    {
                        result = directResult;
                        return directResult;
                    }
                }
                else
                {
                    // Without evaluation the statement is wrapped the same way and goes straight
                    // to the join path.
                    context = source is IStatementContext ? (IStatementContext)source : CreateWrappedStatement(source, parser, bindings, null);
                }

                result = ExecuteJoin(context, timeout, analyzer, "Decompose and execute evaluated query");

                return result;
            }
            catch (Exception ex)
            {
                error = ex;
                throw;
            }
            finally
            {
                tracer.EndOperation(error, result);
            }
        }

        /// <summary>
        /// Strips aliases from a clone of the statement's query. Only when the rewriter reports a
        /// change is the clone normalised with FixUniqueAlias and set back on the statement. With
        /// no change the statement is left untouched.
        /// </summary>
        private void RemoveRedundantAliases(IDataStatement statement, IStatementLogger tracer)
        {
            SQLQuery query = statement.GetQuery();
            var parser = (SqlParser)query.GetQuery().Clone();
            StatementColumnRewriter rewriter = new StatementColumnRewriter(parser, false);

            bool modified = rewriter.Modify(parser);

            if (modified)
            {
                tracer.LogOperation("Aliases were removed from the original query.", LogLevel.Debug);

                var builder = new NormalizationOptionBuilder();
                // Only FixUniqueAlias is enabled for this normalisation.
                builder.Config(NormalizationOptions.FixUniqueAlias, true);

                parser.Normalize(builder.Build(), connection);

                tracer.LogOperation("FixUniqueAlias normalization was applied to the query.", LogLevel.Debug);

                // Replaces the statement's parsed query, so later stages see the alias-free form.
                query.SetQuery(parser);
            }
        }

        /// <summary>
        /// Entry point for running a statement. Plain statements start a new trace. Pass-through
        /// goes to the source unchanged. A SELECT that is not delegated runs through ExecModel,
        /// with parameter binding and up to two attempts. Other statements are either rejected at
        /// the end of the chain, run as a per-row joined UPDATE, or pushed down.
        /// </summary>
        public IResultSet ExecuteQuery(IDataStatement statement, QueryParameterCollection bindings,
            int timeout)
        {
            bool isNewQuery = IsPlainStatement(statement);

            // The thread key is stored only for new queries. GetTracer reads it back through the
            // root state store.
            if (isNewQuery)
            {
                statement.GetStateStore().Put("TracerIdStatementStateStoreKey", ExecModel.GetThreadKey());
            }

            IStatementLogger tracer = ExecModel.GetTracer(statement);

            // Flushing at the start of each new query separates its trace from the previous one on
            // the same thread.
            if (isNewQuery)
            {
                tracer.Flush();
            }

            SQLQuery sQLQuery = statement.GetQuery();
            bool passThrough;

            // A DataConnection gives the pass-through flag through GetBoolSetting. Other
            // connections read the QueryPassthrough property, defaulting to false.
            if (connection is DataConnection dataConnection)
            {
                passThrough = dataConnection.GetBoolSetting();
            }
            else
            {
                passThrough = StringHelper.Qc(connection.GetConnectionProperty("QueryPassthrough"), false);
            }

            // A connection-wide or per-statement pass-through bypasses all ExecModel processing
            // and metadata handling.
            if (passThrough || statement.GetQueryPassThrough())
            {
                return ExecuteOnSource(statement, bindings, timeout, "Pass through statement. Bypassing ExecModel.", false);
            }

            IResultSet result = null;
            Exception error = null;

            SqlParser parser = sQLQuery.GetQuery();

            // SELECTs that the next access can join itself fall to the else branch with non-SELECT
            // statements.
            if (ExecModel.StatementTypeMatcher.IsSelectQuery(sQLQuery) && !IsDelegatedToNext(parser.GetStatement()))
            {
                try
                {
                    if (isNewQuery)
                    {
                        tracer.BeginStatement(statement, "Entering ExecModel (" + GetInstanceName(instanceId) + "). New Query.", true, instanceId);
                        tracer.LogOperation("ExecModel is going to execute new query", LogLevel.Debug);
                    }
                    else
                    {
                        tracer.BeginStatement(statement, "Entering ExecModel (" + GetInstanceName(instanceId) + ").", false, instanceId);
                    }

                    // Parameters are bound into the parsed query only when no DataAccessProxy is
                    // in the chain.
                    var hasProxy = ChainContainsRs(CreateExecutor());

                    if (!hasProxy)
                    {
                        // Binding is also skipped when OptionFlags.HasOptionTwo reports that flag
                        // in the timeout argument.
                        if (!OptionFlags.HasOptionTwo(timeout))
                        {
                            bool parametersBound = ConnectionHelpers.BindStatementParameters(parser, bindings, connection.GetTimeFormats());
                            if (parametersBound)
                            {
                                tracer.LogOperation("ExecModel resolved query parameters.", LogLevel.Debug);
                            }
                        }
                    }

                    QueryModificationException modification = null;

                    // n runs 1 and then 0, so the query runs at most twice. The first run is
                    // unchanged. If it raises a QueryModificationException, the second run
                    // rewrites the query by that exception's kind. A second such exception leaves
                    // the loop and ends in an internal error.
                    for (int n = 1; n >= 0; --n)
                    {
                        try
                        {
                            string reason = null;

                            if (null != modification)
                            {
                                var queryParser = statement.GetQuery().GetQuery();

                                SqlModifier modifier = null;

                                // The error kind picks the rewrite: join inversion, an IN
                                // sub-query replaced by a literal list, or an accept-all modifier
                                // with merge join turned off through the disable_merge_join
                                // context variable.
                                switch (modification.GetErrorKind())
                                {
                                    case QueryModificationException.aH.mx:
                                        modifier = new JoinInversionModifier(queryParser.GetStatement(), modification, tracer);
                                        reason = "Re-execution with inverted join";
                                        break;
                                    case QueryModificationException.aH.i:
                                        var subQueryNode = (SubQueryNode)modification.GetPayload();
                                        var condition = subQueryNode.u();
                                        var criteria = ResolveInSubQuery(statement, condition, bindings, subQueryNode.v());
                                        modifier = new ConditionReplacer(condition, criteria);
                                        reason =
                                            "Re-execution with sub-query node converted to expression list";
                                        break;
                                    case QueryModificationException.aH.U:
                                        modifier = new AcceptAllModifier();
                                        statement.SetContextVariable("disable_merge_join", "Yes");
                                        break;
                                    default:
                                        modifier = null;
                                        break;
                                }

                                // An unknown kind, or a modifier that changes nothing, would only
                                // repeat the failed run, so it is reported at once.
                                if (modifier == null || !modifier.Modify(queryParser))
                                {
                                    throw DriverErrors.CreateFromRecord(new ErrorRecord("Internal query modification error."));
                                }
                            }

                            // Success returns from inside the loop. The outer finally still
                            // reports the result to the tracer.
                            result = ExecuteWithModel(statement, bindings, timeout, reason == null ? "Executing input query" : reason);

                            return result;
                        }
                        catch (QueryModificationException modificationError)
                        {
                            modification = modificationError;
                        }
                    }

                    // Reached only when both attempts raised QueryModificationException.
                    throw DriverErrors.CreateFromRecord(new ErrorRecord("Internal query modification error."));
                }
                catch (Exception ex)
                {
                    error = ex;
                    throw;
                }
                finally
                {
                    tracer.EndOperation(error, result);
                }
            }
            else
            {
                // At the last link no source remains that could run the statement.
                if (chain.IsLast())
                {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_QUERY_NOT_SUPPORTED,
                        "Provider doesn't support query: " + parser.GetOriginal()));
                }

                // Only UPDATEs whose evaluation is neither Complete nor None take the per-row
                // path.
                if (IsComplexUpdate(statement))
                {
                    try
                    {
                        var update = parser.GetUpdate();
                        tracer.BeginQuery(update, "Joined UPDATE or UPDATE with SELECT queries in the SET is being executed.");
                        result = ExecuteJoinedUpdate(statement, update, bindings, timeout);
                    }
                    catch (Exception ex)
                    {
                        error = ex;
                        throw;
                    }
                    finally
                    {
                        tracer.EndOperation(error, result);
                    }

                    return result;
                }
                else
                {
                    // Anything else, including delegated SELECTs, is sent to the chain without a
                    // metadata attempt or limit.
                    return ExecuteOnSource(statement, bindings, timeout, "Query is not executed by ExecModel; pushing it down.", false);
                }
            }
        }

        /// <summary>
        /// Limits the rows of a source-run SELECT. A negative limit means none, and the result is
        /// returned as is. Paged results keep paging through PagedResultSet, and other results are
        /// cut by BoundedResultSet. With LIMIT 10, reading stops after ten rows.
        /// </summary>
        private IResultSet ApplyLimit(IDataStatement statement, IResultSet resultSet)
        {
            SqlQueryStatement select = statement.GetQuery().GetQuery().GetSelect();

            if (null == select)
            {
                return resultSet;
            }

            int limit = select.GetLimit();
            if (limit < 0)
            {
                return resultSet;
            }

            if (resultSet is IPageResult)
            {
                return new PagedResultSet(((IPageResult)resultSet), limit);
            }
            else
            {
                return new BoundedResultSet(resultSet, limit);
            }
        }

        /// <summary>
        /// Non-UPDATE statements are never complex. For an UPDATE the source is asked to evaluate
        /// it, and only Complete or None give false.
        /// </summary>
        private bool IsComplexUpdate(IDataStatement statement)
        {
            if (!(statement.GetQuery().GetQuery().GetStatement() is SqlUpdateStatement))
            {
                return false;
            }

            var evaluation = EvaluateStatement(statement);
            ResultInfo resultInfo = evaluation.GetResultInfo();
            switch (resultInfo)
            {
                case ResultInfo.Complete:
                    return false;
                case ResultInfo.None:
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Delegation needs a next access that can build joins itself. UNION statements are always
        /// handled locally.
        /// </summary>
        private bool IsDelegatedToNext(SqlStatement statement)
        {
            return chain.GetNextAccess() is IDataAccessor && !((statement is SqlSelectUnionStatement));
        }

        /// <summary>
        /// Registers aggregate, statistical and window functions on the connection at construction.
        /// It does nothing when the connection is null.
        /// </summary>
        private void RegisterFunctions()
        {
            if (null == connection)
            {
                return;
            }

            connection.RegisterFunction(new CountFunction());
            connection.RegisterFunction(new CountBigFunction());
            connection.RegisterFunction(new StatisticalAggregate());
            connection.RegisterFunction(new MedianFunction());
            connection.RegisterFunction(new StDevFunction());
            connection.RegisterFunction(new StDevPFunction());
            connection.RegisterFunction(new VarFunction());
            connection.RegisterFunction(new VarPFunction());
            connection.RegisterFunction(new SumFunction());
            connection.RegisterFunction(new MinFunction2());
            connection.RegisterFunction(new MaxFunction2());
            connection.RegisterFunction(new StringAggFunction());
            connection.RegisterFunction(new RankFunction());
            connection.RegisterFunction(new DenseRankFunction());
            connection.RegisterFunction(new RowNumberFunction2());
            connection.RegisterFunction(new NTileFunction());
            connection.RegisterFunction(new PercentRankFunction());
            connection.RegisterFunction(new LagFunction2());
        }

        /// <summary>
        /// Runs the right-hand SELECT of an IN condition through ExecuteWithModel. The first column
        /// of each row is converted to text and added as a string literal, producing "left IN
        /// (list)". An empty sub-query result gives an empty list.
        /// </summary>
        private SqlCriteria ResolveInSubQuery(IDataStatement statement, SqlConditionInSelect criteria, QueryParameterCollection bindings,
            ValueConverter2 converter)
        {
            IDataStatement subQuery = CreateWrappedStatement(statement, new SqlParser((SqlStatement)criteria.GetRightQuery()),
                bindings, null);

            ItemCollection<SqlExpression> values = new ItemCollection<SqlExpression>();
            IResultSet rows = null;
            try
            {
                rows = ExecuteWithModel(subQuery, bindings, 0, "Executing sub-query IN (SELECT ...) filter");
                while (rows.Next())
                {
                    // Values are compared as strings after conversion, whatever the column's type.
                    var text = converter.ConvertToString(rows.GetValue(0));
                    values.Add(
                        new SqlValueExpression(
                            new SqlValue(SqlValueType.STRING, text)));
                }
            }
            finally
            {
                // rows may be null when ExecuteWithModel threw, so it is closed only when it was
                // opened.
                if (rows != null)
                {
                    rows.Close();
                }
            }

            SqlExpression list =
                new SqlExpressionList(values.ToArrayOf(typeof(SqlExpression)));
            return
                new SqlCriteria(criteria.GetLeft(), ComparisonType.IN,
                    list);
        }

        /// <summary>
        /// Prefers a statement created by the next access. A missing next access, or a null from
        /// it, gives a DataStatementBase over this connection.
        /// </summary>
        public IDataStatement CreateStatement(SQLQuery query)
        {
            var dataStatement = chain.HasNext() ? chain.CreateStatement(query) : null;
            IDataStatement statement;

            if (dataStatement != null)
            {
                statement = dataStatement;
            }
            else
            {
                statement = new DataStatementBase(GetDataConnection(), query);
            }

            return statement;
        }

        /// <summary>
        /// Without a next access there is nothing to prepare, and null is returned.
        /// </summary>
        public PreparedResult PrepareQuery(IDataStatement statement)
        {
            return chain.HasNext() ? chain.PrepareQuery(statement) : null;
        }

        public CatalogInfo[] GetCatalogs()
        {
            return OnGetCatalogs();
        }

        public SchemaInfo[] GetSchemas(string catalog)
        {
            return OnGetSchemas(catalog);
        }

        public void TestConnection()
        {
            OnTestConnection();
        }

        public bool GetAutoCommit()
        {
            return OnGetAutoCommit();
        }

        public void SetAutoCommit(bool auto)
        {
            OnSetAutoCommit(auto);
        }

        public void BeginTransaction()
        {
            OnBeginTransaction();
        }

        public void CommitTransaction()
        {
            OnCommitTransaction();
        }

        public void RollbackTransaction()
        {
            OnRollbackTransaction();
        }

        public int GetIsolationLevel()
        {
            return OnGetIsolationLevel();
        }

        public void SetIsolationLevel(int il)
        {
            OnSetIsolationLevel(il);
        }

        public void Reset()
        {
        }

        public TableInfo[] GetTables(string catalog, string schema, string table, string[] type)
        {
            return OnGetTables(catalog, schema, table, type);
        }

        public ColumnInfo[] GetColumns(string catalog, string schema, string table, string column)
        {
            // Dummy table names are answered here with the dummy result's metadata and never reach
            // the chain.
            if (DummyResultSet.IsDummyTableName(table))
            {
                return DummyResultSet.CreateDummy().GetMetadata();
            }

            return OnGetColumns(catalog, schema, table, column);
        }

        public PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
        {
            return OnGetPrimaryKeys(catalog, schema, table);
        }

        public ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int type)
        {
            return OnGetForeignKeys(catalog, schema, table, type);
        }

        public IndexInfo[] GetIndexes(string catalog, string schema, string table)
        {
            return OnGetIndexes(catalog, schema, table);
        }

        public SpInfo[] GetProcedures(string catalog, string schemaPattern, string procedureNamePattern)
        {
            return OnGetProcedures(catalog, schemaPattern, procedureNamePattern);
        }

        public SpParameterInfo[] GetProcedureParameters(string catalog, string schemaPattern,
            string procedureNamePattern)
        {
            return OnGetProcedureParameters(catalog, schemaPattern, procedureNamePattern);
        }

        public SpInfo[] GetFunctions(string catalog, string schemaPattern, string functionNamePattern)
        {
            return OnGetFunctions(catalog, schemaPattern, functionNamePattern);
        }

        public SpParameterInfo[] GetFunctionParameters(string catalog, string schemaPattern,
            string functionNamePattern)
        {
            return OnGetFunctionParameters(catalog, schemaPattern, functionNamePattern);
        }

        /// <summary>
        /// Cancellation is forwarded to the chain only when a next access exists and options report
        /// logging enabled. Otherwise GetQueryContext().L() is called on the local alias state.
        /// </summary>
        public void CancelQuery(IDataStatement statement)
        {
            if (chain.HasNext() && options.IsLoggingEnabled())
            {
                chain.CancelQuery(statement);
                return;
            }

            GetQueryContext().L();
        }

        /// <summary>
        /// Returns the same SourceAliases object that the join and union executors receive.
        /// </summary>
        protected SourceAliases GetQueryContext()
        {
            return sourceAliases;
        }

        /// <summary>
        /// Each On method below asserts that a next access exists. A subclass at the end of a chain
        /// must override the ones it needs.
        /// </summary>
        protected virtual bool OnGetAutoCommit()
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetAutoCommit");
            return chain.GetAutoCommit();
        }

        protected virtual void OnSetAutoCommit(bool auto)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onSetAutoCommit");
            chain.SetAutoCommit(auto);
        }

        protected virtual void OnBeginTransaction()
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onBeginTransaction");
            chain.BeginTransaction();
        }

        protected virtual void OnCommitTransaction()
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onCommitTransaction");
            chain.CommitTransaction();
        }

        protected virtual void OnRollbackTransaction()
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onRollbackTransaction");
            chain.RollbackTransaction();
        }

        protected virtual int OnGetIsolationLevel()
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetIsolationLevel");
            return chain.GetIsolationLevel();
        }

        protected virtual void OnSetIsolationLevel(int il)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onSetIsolationLevel");
            chain.SetIsolationLevel(il);
        }

        protected virtual TableInfo[] OnGetTables(string catalog, string schema, string table, string[] type)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetTables");
            return chain.GetTables(catalog, schema, table, type);
        }

        protected virtual ColumnInfo[] OnGetColumns(string catalog, string schema, string table, string column)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetColumns");
            return chain.GetColumns(catalog, schema, table, column);
        }

        protected virtual PrimaryKeyInfo[] OnGetPrimaryKeys(string catalog, string schema, string table)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: getPrimaryKeys");
            return chain.GetPrimaryKeys(catalog, schema, table);
        }

        /// <summary>
        /// Unlike most On hooks this one, and OnGetIndexes, is not virtual, so subclasses cannot
        /// replace it.
        /// </summary>
        protected ForeignKeyInfo[] OnGetForeignKeys(string catalog, string schema, string table, int type)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: getForeignKeys");
            return chain.GetForeignKeys(catalog, schema, table, type);
        }

        protected IndexInfo[] OnGetIndexes(string catalog, string schema, string table)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetIndexes");
            return chain.GetIndexes(catalog, schema, table);
        }

        protected virtual SpInfo[] OnGetProcedures(string catalog, string schemaPattern, string procedureNamePattern)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetProcedures");
            return chain.GetProcedures(catalog, schemaPattern, procedureNamePattern);
        }

        protected virtual SpParameterInfo[] OnGetProcedureParameters(string catalog, string schemaPattern, string procedureNamePattern)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetProcedureParameters");
            return
                chain.GetProcedureParameters(catalog, schemaPattern, procedureNamePattern);
        }

        protected virtual SpInfo[] OnGetFunctions(string catalog, string schemaPattern, string functionNamePattern)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetFunctions");
            return chain.GetFunctions(catalog, schemaPattern, functionNamePattern);
        }

        protected virtual SpParameterInfo[] OnGetFunctionParameters(string catalog, string schemaPattern, string functionNamePattern)
        {
            Assertions.Assert(chain.HasNext(), "You should override the method: onGetFunctionParameters");
            return
                chain.GetFunctionParameters(catalog, schemaPattern, functionNamePattern);
        }

        /// <summary>
        /// These three forward without asserting a next access.
        /// </summary>
        public virtual CatalogInfo[] OnGetCatalogs()
        {
            return chain.GetCatalogs();
        }

        public virtual SchemaInfo[] OnGetSchemas(string catalog)
        {
            return chain.GetSchemas(catalog);
        }

        public virtual void OnTestConnection()
        {
            chain.TestConnection();
        }

        /// <summary>
        /// Statement-kind check used by ExecuteQuery and ExecuteRecursive.
        /// </summary>
        private sealed class StatementTypeMatcher
        {
            public static bool IsSelectQuery(SQLQuery q)
            {
                // Comparing through Enum.CompareTo gives 0 only for the SELECT value.
                return ((Enum)q.GetQuery().GetStatementType()).CompareTo(StatementType.SELECT) == 0;
            }
        }

        /// <summary>
        /// Walks GetNext from the given access and returns true on the first DataAccessProxy. A
        /// null start or a chain without one gives false.
        /// </summary>
        public static bool ChainContainsRs(IDataAccess access)
        {
            IDataAccess current = access;

            while (current != null)
            {
                if (current is DataAccessProxy)
                {
                    return true;
                }

                current = current.GetNext();
            }

            return false;
        }

        /// <summary>
        /// Walks the chain from a new top executor. The first ExecModel found decides the answer:
        /// true only when it is this instance.
        /// </summary>
        private bool IsTopExecModel()
        {
            IDataAccess current = CreateExecutor();

            while (current != null)
            {
                if (current is ExecModel)
                {
                    return current == this;
                }

                current = current.GetNext();
            }

            // No ExecModel found along the chain counts as being on top.
            return true;
        }
    }
}
