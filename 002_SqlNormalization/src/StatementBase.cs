/*
 * Runs one parsed SQL statement over a session connection and returns its result set, leaving the
 * actual opening of that result set to subclasses. Execute logs the query and its parameter list
 * with sensitive values masked. If no statement has been prepared, it then runs pass-through
 * handling, a hook and normalization (parameter binding plus rewrites), checks API limits, opens
 * the result and wraps it for usage tracking. Prepare runs the same preparation once and stores
 * CurrentStatement, which makes later Execute calls skip it. SetConnection must run before either,
 * because Session and Capabilities come from it. On failure, Execute logs the masked query and
 * error, then rethrows CodedException as is and wraps any other exception.
 */
using System;

namespace SqlNormalization
{
    /// <summary>
    /// Subclasses must implement OpenResultSet and may override the OnInitialize and
    /// OnBeforeExecute hooks, ShouldNormalize and the rewrite steps.
    /// </summary>
    public abstract class StatementBase
    {
        /// <summary>
        /// After SetConnection, Connection and Session refer to the same object, one typed as
        /// DataConnection and the other as ConnectionBase.
        /// </summary>
        protected internal DataConnection Connection;
        protected internal ConnectionBase Session;
        /// <summary>
        /// Set by Prepare and cleared by CloseStatement; while it is non-null, Execute skips
        /// pass-through, OnBeforeExecute and normalization.
        /// </summary>
        protected internal EvdeFen.Sql.IDataStatement CurrentStatement;
        protected internal EvdeFen.Sql.PreparedResult PreparedQuery;
        protected internal EvdeFen.Sql.ILogger Logger;
        protected internal int ExecutionFlags;
        /// <summary>
        /// Starts as an empty collection; Execute and SetParameters replace it, so null is possible
        /// after either is given null.
        /// </summary>
        protected internal EvdeFen.Sql.QueryParameterCollection Parameters = new EvdeFen.Sql.QueryParameterCollection();
        protected internal EvdeFen.Sql.SqlParser Parser;
        /// <summary>
        /// Returned by GetRetryCount, which subclasses may override.
        /// </summary>
        protected internal int RetryCount = 6;
        /// <summary>
        /// Passed to BuildTable, where 1 selects the resolved-table branch, and into the SQLQuery
        /// that Prepare builds.
        /// </summary>
        protected internal int Attempt;
        /// <summary>
        /// Applied to each statement made by CreateStatement2 and pushed to an existing
        /// CurrentStatement by SetTimeout.
        /// </summary>
        protected internal int StatementTimeout;
        protected internal bool AllowCaching = true;
        protected internal bool EnableNormalization = true;
        protected internal bool UseFilters = true;
        protected internal bool IsCompleted;
        protected internal EvdeFen.Sql.SqlTable TargetTable;
        /// <summary>
        /// Filled lazily by GetDependencies and then reused.
        /// </summary>
        protected internal KeyedMap<string, ColumnCollection> DependencyMap;
        protected internal bool AllowPassThrough;
        /// <summary>
        /// True only while Prepare runs, so that BindParameters leaves the parse tree unbound; the
        /// values go to the prepared statement instead.
        /// </summary>
        protected internal bool IsPreparing;
        protected internal ConnectionCapabilities Capabilities;
        protected internal EvdeFen.Sql.IDataMetadata Metadata;
        private SqlColumnResolver columnResolver;
        private KeyedMap<string, object> cachedValues;
        private string text;
        private KeyedMap<string, string> contextVariables;
        /// <summary>
        /// Volatile so that a CancelExecution call on another thread is seen by readers of
        /// IsCancelledState; Execute resets it to false at the start of each run.
        /// </summary>
        internal volatile bool IsCancelled;
        /// <summary>
        /// Created lazily by InitParameterMasker and used for every log line that may contain
        /// parameter values.
        /// </summary>
        private PageState parameterMasker;
        /// <summary>
        /// Set by CheckApiLimits just before the result set is opened.
        /// </summary>
        public long StartTicks;

        /// <summary>
        /// ExecutionFlags of 0 is one of the conditions ApplyRewrites needs before it adds the
        /// MaxRows limit.
        /// </summary>
        protected internal StatementBase()
        {
          ExecutionFlags = 0;
          AllowPassThrough = true;
          StatementTimeout = 0;
        }

        public abstract EvdeFen.Sql.IResultSet OpenResultSet();

        /// <summary>
        /// Order matters: logging first, then OnInitialize, then preparation only when nothing was
        /// prepared, then CheckApiLimits, OpenResultSet and ProcessResultSet. Errors from any step
        /// after logging reach the outer catch, which logs and rethrows them.
        /// </summary>
        public virtual EvdeFen.Sql.IResultSet Execute(EvdeFen.Sql.QueryParameterCollection parameters)
        {
          // Disposed in the finally block on every exit path.
          MetadataScope scope = MetadataScopeFactory.v.m(ProductInfo.S + ".statement");
          try
          {
            // The original text is recorded first; when the logging block below runs, it is
            // replaced by the text chosen there.
            scope.f("db.operation.name", (object) this.Parser.GetStatementType().ToString());
            scope.f("db.query.text", this.Parser.GetOriginal());
            this.Logger = this.Session.GetLogger();
            this.Parameters = parameters;
            // Clears any cancellation left over from an earlier run of this object.
            this.IsCancelled = false;
            // This start tick is handed to LogQueryExecuted after success so the logged execution
            // can be timed from here.
            long kTimerTick = Clock.K();
            // The query and parameter logging below runs only when Capabilities.S() returns 2 or
            // more.
            if (this.Capabilities.S() >= 2)
            {
              this.InitParameterMasker();
              // With a Logger, the text comes from ConnectionHelpers.GetStatementSql; without one,
              // the parser's original text is used.
              string queryText = this.Logger != null ? ConnectionHelpers.GetStatementSql(this.Parser) : this.Parser.GetOriginal();
              scope.f("db.query.text", queryText);
              ConnectionHelpers.LogQueryStart(this.Session, this.parameterMasker.y(queryText, "parameter"), this.ExecutionFlags);
              // Builds one "name = value" list, e.g. parameters "@id" with 5 and "@pwd" with "x",
              // where the masker flags pwd, give "@id = 5, @pwd = ******".
              if (this.Parameters != null && this.Parameters.Size() > 0)
              {
                SqlTextBuilder builder = new SqlTextBuilder();
                for (int index = 0; index < this.Parameters.Size(); ++index)
                {
                  EvdeFen.Sql.QueryParameter queryParameter = this.Parameters.Get(index);
                  if (queryParameter != null)
                  {
                    if (index != 0)
                      builder.Append(", ");
                    // An unnamed parameter is labelled with StringHelper.nQ of its position.
                    string name = queryParameter.GetName() == null ? StringHelper.nQ(index) : queryParameter.GetName();
                    builder.Append(name);
                    builder.Append(" = ");
                    object obj = queryParameter.GetOriginalValue();
                    // str is the name checked against the masker and starts as the parameter's own
                    // name.
                    string str = name;
                    // For EXEC statements, the name at the same position in the exec column list
                    // is used when that position exists. For SP and CALL, a name is taken from the
                    // StoredProcedureQuery view of this object when StringHelper.fV accepts the
                    // name.
                    if (this.Parser.GetStatementType() != EvdeFen.Sql.StatementType.SP && this.Parser.GetStatementType() != EvdeFen.Sql.StatementType.CALL)
                    {
                      if (this.Parser.GetStatementType() == EvdeFen.Sql.StatementType.EXEC && index < this.Parser.GetExec().GetColumns().Size())
                        str = this.Parser.GetExec().GetColumns().Get(index).GetColumnName();
                    }
                    else if (StringHelper.fV(name))
                      str = ((StoredProcedureQuery) this).IsCancelledState().x(index);
                    // A leading "@" is dropped so "@pwd" and "pwd" are checked under the same key.
                    if (str.StartsWith("@"))
                      str = StringSlicer.n(str, 1);
                    if (this.parameterMasker.K("parameter", str))
                      obj = (object) "******";
                    // Null is written as the word null. A DateValue is formatted with "yyyy-MM-dd"
                    // when its uF() is 1 and with StringHelper.U otherwise. Any other value is
                    // appended as is.
                    if (obj == null)
                      builder.Append("null");
                    else if (obj is DateValue)
                    {
                      DateValue dateValue = (DateValue) obj;
                      builder.Append(dateValue.oY(dateValue.uF() == 1 ? "yyyy-MM-dd" : StringHelper.U));
                    }
                    else
                      builder.Append(obj);
                  }
                }
                // All parameters go into one log message at level 2 rather than one message per
                // parameter.
                this.Session.LogMessage(2, LogModule.ExecParsed, MessageFormatter.L("Parameter: {0}", new object[1]
                {
                  (object) builder.ToString()
                }), new object[0]);
              }
            }
            try
            {
              scope.c();
              this.OnInitialize();
              // A statement created by Prepare keeps its already normalized parser, so the
              // preparation steps are not repeated.
              if (this.CurrentStatement == null)
              {
                this.ApplyPassThrough();
                this.OnBeforeExecute();
                this.NormalizeStatement();
              }
              // Runs just before the result set is opened so StartTicks marks the execution
              // itself.
              this.CheckApiLimits();
              EvdeFen.Sql.IResultSet resultSet = this.OpenResultSet();
              // A null result means the subclass does not support this statement type; the
              // exception raised here is caught by the outer handler, which logs it like any other
              // failure.
              if (resultSet == null)
                throw DriverExceptionFactory.CreateDriverException((EvdeFen.Sql.ErrorSource) 4, "The query cannot be executed: {0} is not supported.", new object[1]
                {
                  (object) ConnectionHelpers.GetStatementTypeName(this.Parser.GetStatementType())
                });
              // If wrapping fails, the raw result set is closed so it does not stay open. Errors
              // from Close are swallowed so the original exception is the one rethrown.
              try
              {
                resultSet = this.ProcessResultSet(resultSet);
              }
              catch (Exception ex)
              {
                if (resultSet != null)
                {
                  try
                  {
                    resultSet.Close();
                  }
                  catch (Exception ex1)
                  {
                  }
                }
                throw;
              }
              // The row count is passed as -1 here; the affected-row count is handled in
              // ProcessResultSet.
              if (this.Capabilities.S() >= 2)
                ConnectionHelpers.LogQueryExecuted(this.Session, this.Parser, this.ExecutionFlags, -1L, kTimerTick, this.parameterMasker);
              return resultSet;
            }
            catch (Exception ex)
            {
              // The exception is recorded on the scope before anything else can fail.
              scope.f(ex);
              // The masker may not exist yet if the logging block above was skipped, so it is
              // created here before masking the query and error text.
              this.InitParameterMasker();
              string str = this.Parser == null ? "<NULL>" : this.parameterMasker.y(this.Parser.GetOriginal(), "parameter");
              string from = ErrorFormatter.K(ex);
              string y = this.parameterMasker.y(from, "parameter");
              this.Session.LogMessage(1, LogModule.SqlMessage, "Query Failed: [{0}]. Error: {1}", new object[2]
              {
                (object) str,
                (object) y
              });
              // Adds each string from StringHelper.d(6) as a level 5 message after the failure
              // line.
              foreach (string str1 in StringHelper.d(6))
                this.Session.LogMessage(5, LogModule.SqlMessage, str1, new object[0]);
              // The full exception object goes to the connection's own logger, apart from the
              // masked text above.
              this.Connection.GetLogger().Log(2, (EvdeFen.Sql.ILogModule) LogModule.ExecGeneral, ex);
              // Coded exceptions keep their code by being rethrown unchanged; any other exception
              // is wrapped with the STMT source and the unmasked error text.
              if (ex is CodedException)
                throw;
              else
                throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.STMT, ex, from, new object[0]);
            }
          }
          finally
          {
            if (scope != null)
              ((IDisposable) scope).Dispose();
          }
        }

        /// <summary>
        /// Does work only when the AllowPreparedStatement connection property passes
        /// StringHelper.Qc with false as the default. Otherwise it returns whatever
        /// CurrentStatement already holds, which may be null. IsPreparing is reset in the finally
        /// block even if a step throws.
        /// </summary>
        public virtual EvdeFen.Sql.IDataStatement Prepare()
        {
          this.IsPreparing = true;
          try
          {
            EvdeFen.Sql.IDataAccess access = this.GetDataAccess();
            if (StringHelper.Qc(this.Session.GetConnectionProperty("AllowPreparedStatement"), false))
            {
              this.ApplyPassThrough();
              this.OnBeforeExecute();
              this.NormalizeStatement();
              // Built after normalization so the data layer receives the rewritten parser.
              EvdeFen.Sql.SQLQuery stmt = new EvdeFen.Sql.SQLQuery(this.Parser, this.Attempt, (string) null, (string) null);
              this.CurrentStatement = access.CreateStatement(stmt);
              // Parameters are attached to the statement as a collection, because binding into the
              // parse tree was skipped while IsPreparing was set.
              this.CurrentStatement.SetQueryParameters(this.GetParameters2());
              this.PreparedQuery = access.PrepareQuery(this.CurrentStatement);
            }
            return this.CurrentStatement;
          }
          finally
          {
            this.IsPreparing = false;
          }
        }

        public EvdeFen.Sql.PreparedResult GetPreparedResult()
        {
          return this.PreparedQuery;
        }

        public DataConnection GetConnection()
        {
          return this.Connection;
        }

        /// <summary>
        /// Connection must be a ConnectionBase, or the cast throws InvalidCastException.
        /// Capabilities is rebuilt from the new connection each time this is called.
        /// </summary>
        public void SetConnection(DataConnection connection)
        {
          this.Connection = connection;
          this.Session = (ConnectionBase) connection;
          this.Capabilities = connection.CreateBuilder();
        }

        public EvdeFen.Sql.SqlParser GetParser()
        {
          return this.Parser;
        }

        public virtual void SetParser(EvdeFen.Sql.SqlParser parser)
        {
          this.Parser = parser;
        }

        public int GetAttempt()
        {
          return this.Attempt;
        }

        public void SetAttempt(int attempt)
        {
          this.Attempt = attempt;
        }

        /// <summary>
        /// Stored for statements created later and forwarded to the current statement if one
        /// exists.
        /// </summary>
        public void SetTimeout(int timeout)
        {
          this.StatementTimeout = timeout;
          if (this.CurrentStatement == null)
            return;
          this.CurrentStatement.SetTimeout(timeout);
        }

        public int GetExecutionFlags()
        {
          return this.ExecutionFlags;
        }

        public void SetExecutionFlags(int flags)
        {
          this.ExecutionFlags = flags;
        }

        public EvdeFen.Sql.QueryParameterCollection GetParameters2()
        {
          return this.Parameters;
        }

        /// <summary>
        /// Mutates the caller's parameter objects in place. Parameters with data type code 5 or 6
        /// holding a DateTime are turned into strings. A UTC value is converted to local time
        /// first, so 12:00 UTC in a UTC+2 zone becomes the 14:00 local string. A null collection
        /// skips the loop and is stored as null.
        /// </summary>
        public void SetParameters(EvdeFen.Sql.QueryParameterCollection parameters)
        {
          if (parameters != null)
          {
            using (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.QueryParameter> enumerator = parameters.GetEnumerator())
            {
              while (enumerator.MoveNext())
              {
                EvdeFen.Sql.QueryParameter current = enumerator.Current;
                if (((int) current.GetDataType() == 6 || (int) current.GetDataType() == 5) && current.GetOriginalValue() is DateTime)
                {
                  try
                  {
                    DateTime dateTime = (DateTime) current.GetOriginalValue();
                    // DateTime.ToString without a format uses the current culture's pattern.
                    string str = dateTime.Kind != DateTimeKind.Utc ? dateTime.ToString() : dateTime.ToLocalTime().ToString();
                    current.SetValue((object) str);
                  }
                  catch (Exception ex)
                  {
                    throw DriverExceptionFactory.WrapDriverException((EvdeFen.Sql.ErrorSource) 4, ex, "Error parsing date value in parameter [{0]}]", new object[1]
                    {
                      (object) current.GetName()
                    });
                  }
                }
              }
            }
          }
          this.Parameters = parameters;
        }

        public void SetCaching(bool value)
        {
          this.AllowCaching = value;
        }

        public void SetNormalization(bool value)
        {
          this.EnableNormalization = value;
        }

        public void SetFilters(bool value)
        {
          this.UseFilters = value;
        }

        /// <summary>
        /// The flag is set before the cancel request, so readers see cancellation even if
        /// CancelQuery throws. CurrentStatement is passed even when it is null.
        /// </summary>
        public virtual void CancelExecution()
        {
          this.IsCancelled = true;
          this.GetDataAccess().CancelQuery(this.CurrentStatement);
        }

        /// <summary>
        /// After closing, the next Execute runs preparation again because CurrentStatement is null.
        /// </summary>
        public virtual void CloseStatement()
        {
          if (this.CurrentStatement != null)
          {
            this.CurrentStatement.Close();
            this.CurrentStatement = (EvdeFen.Sql.IDataStatement) null;
          }
          if (this.cachedValues == null)
            return;
          this.cachedValues = (KeyedMap<string, object>) null;
        }

        public virtual void ResolveTable()
        {
          this.TargetTable = this.GetTable3();
        }

        public virtual int GetRetryCount()
        {
          return this.RetryCount;
        }

        /// <summary>
        /// Returning false makes Normalize use NormalizationOption.DEFAULT_NORMALIZATIONS instead
        /// of the session's NormalizationOptions setting.
        /// </summary>
        public virtual bool ShouldNormalize()
        {
          return true;
        }

        public EvdeFen.Sql.SQLQuery GetQuery2()
        {
          return this.CurrentStatement != null ? this.CurrentStatement.GetQuery() : (EvdeFen.Sql.SQLQuery) null;
        }

        public void SetText(string value)
        {
          this.text = value;
        }

        public string GetText()
        {
          return this.text;
        }

        public bool IsCancelledState()
        {
          return this.IsCancelled;
        }

        /// <summary>
        /// Asks the session for a data access object on every call, so Prepare and CancelExecution
        /// may use different instances.
        /// </summary>
        public EvdeFen.Sql.IDataAccess GetDataAccess()
        {
          return this.Session.CreateLoggedDataAccess();
        }

        /// <summary>
        /// The variables are kept for statements made later by CreateStatement2 and copied now onto
        /// an existing CurrentStatement. Passing null clears the stored set but leaves the current
        /// statement unchanged.
        /// </summary>
        public void SetContextVariables(KeyedMap<string, string> variables)
        {
          this.contextVariables = variables;
          if (this.CurrentStatement == null || variables == null)
            return;
          IValueHolder enumerator = variables.f();
          while (enumerator.pr())
          {
            string str1 = (string) enumerator.pE();
            string str2 = variables.v(str1);
            this.CurrentStatement.SetContextVariable(str1, str2);
          }
        }

        /// <summary>
        /// Created on first use from Connection and reused afterwards.
        /// </summary>
        public EvdeFen.Sql.IDataMetadata GetMetadata()
        {
          if (this.Metadata == null)
            this.Metadata = (EvdeFen.Sql.IDataMetadata) new CachingMetadataProvider(this.Connection);
          return this.Metadata;
        }

        public PageState GetParameterMasker()
        {
          if (this.parameterMasker == null)
            this.InitParameterMasker();
          return this.parameterMasker;
        }

        /// <summary>
        /// Chooses the target table as follows. With no statement, it returns an empty-named table.
        /// When connection.CreateBuilder().H() is true, it returns the statement's table
        /// unresolved. On attempt 1 or for an exec, it returns the resolved table. For a callable,
        /// it returns the table unresolved. Otherwise it returns an empty name, so attempt 2 of a
        /// plain SELECT gets an empty-named table.
        /// </summary>
        public static EvdeFen.Sql.SqlTable BuildTable(ConnectionBase connection, EvdeFen.Sql.SqlParser parser, int attempt)
        {
          if (parser.GetStatement() == null)
            return EvdeFen.Sql.SqlTable.CreateBuilder("").Build();
          if (connection.CreateBuilder().H())
          {
            if (parser.GetStatement() != null)
              return parser.GetStatement().GetTable();
            return EvdeFen.Sql.SqlTable.CreateBuilder("").Build();
          }
          if (attempt == 1 || parser.GetExec() != null)
          {
            EvdeFen.Sql.SqlTable sqlTable = parser.GetStatement().GetTable();
            if (sqlTable != null)
              sqlTable = sqlTable.Resolve();
            return sqlTable;
          }
          if (parser.GetCallable() != null)
            return parser.GetStatement().GetTable();
          return EvdeFen.Sql.SqlTable.CreateBuilder("").Build();
        }

        /// <summary>
        /// A missing Dialect option falls back to "Sqlite". A Dialect object or a string name is
        /// used directly. A value of any other type fails the string cast and is converted by the
        /// catch like other errors.
        /// </summary>
        protected internal static EvdeFen.Sql.SqlBuilder CreateSqlBuilder()
        {
          try
          {
            object configAsObject = DataProvider.OptionBuilder.GetConfigAsObject(EvdeFen.Sql.DbOptions.Dialect);
            if (null == configAsObject)
              return EvdeFen.Sql.SqlBuilder.CreateBuilder("Sqlite");
            if (configAsObject is EvdeFen.Sql.Dialect)
              return EvdeFen.Sql.SqlBuilder.CreateBuilder((EvdeFen.Sql.Dialect) configAsObject);
            return EvdeFen.Sql.SqlBuilder.CreateBuilder((string) configAsObject);
          }
          catch (Exception ex)
          {
            throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.STMT);
          }
        }

        /// <summary>
        /// Any CodedException from the dialect-hints call is logged as a warning and ignored,
        /// unless its code equals the string form of HTTP_LIMIT_EXCEEDED; that one is rethrown and
        /// stops execution.
        /// </summary>
        protected internal virtual void CheckApiLimits()
        {
          try
          {
            if (this.GetConnection().GetDialectHints() != null)
              this.GetConnection().GetDialectHints().M();
          }
          catch (CodedException ex)
          {
            if (ex.GetCode().Equals(string.Concat((object) EvdeFen.Sql.ErrorCodes.HTTP_LIMIT_EXCEEDED)))
              throw;
            else
              this.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()), "Update API Limit file failed. Message: {0}.", new object[1]
              {
                (object) StringHelper.GetMessage(ex)
              });
          }
          this.StartTicks = Clock.K();
          // When Capabilities.W() is true, the statement is not recorded in the default settings.
          if (this.Capabilities.W())
            return;
          ConnectionState2 state = ConnectionSettings2.GetDefaultSettings();
          if (state == null || this.Parser == null)
            return;
          EvdeFen.Sql.StatementType statementType = this.Parser.GetStatementType();
          // SELECT passes 1 and INSERT, UPDATE or DELETE pass 2 to state.d, each with a count of
          // 1; other statement types record nothing.
          if (EvdeFen.Sql.StatementType.SELECT == statementType)
            state.d((EvdeFen.Sql.IDataConnection) this.Session, 1, 1);
          else if (EvdeFen.Sql.StatementType.INSERT == statementType || EvdeFen.Sql.StatementType.UPDATE == statementType || EvdeFen.Sql.StatementType.DELETE == statementType)
            state.d((EvdeFen.Sql.IDataConnection) this.Session, 2, 1);
        }

        /// <summary>
        /// Repeats the API-limit check after execution, then wraps the result for usage tracking
        /// unless Capabilities.W() is true or no default settings exist.
        /// </summary>
        protected internal virtual EvdeFen.Sql.IResultSet ProcessResultSet(EvdeFen.Sql.IResultSet resultSet)
        {
          try
          {
            if (this.GetConnection().GetDialectHints() != null)
              this.GetConnection().GetDialectHints().M();
          }
          catch (CodedException ex)
          {
            if (ex.GetCode().Equals(string.Concat((object) EvdeFen.Sql.ErrorCodes.HTTP_LIMIT_EXCEEDED)))
              throw;
            else
              this.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()), "Update API Limit file failed. Message: {0}.", new object[1]
              {
                (object) StringHelper.GetMessage(ex)
              });
          }
          if (this.Capabilities.W())
            return resultSet;
          ConnectionState2 state = ConnectionSettings2.GetDefaultSettings();
          if (state != null)
          {
            int num = 0;
            if (resultSet != null)
            {
              // A failure reading the row count counts as 0 rows, so nothing is recorded for it.
              try
              {
                num = resultSet.GetRowsAffected();
              }
              catch (Exception ex)
              {
              }
            }
            if (num > 0)
              state.d((EvdeFen.Sql.IDataConnection) this.Session, 4, num);
            // The combined multiple-result and stored-procedure case is tested first; otherwise a
            // result implementing both interfaces would get one of the single-interface wrappers.
            if (resultSet is EvdeFen.Sql.IMultipleResultSet && resultSet is EvdeFen.Sql.ISPResultSet)
              return (EvdeFen.Sql.IResultSet) new StoredProcedureResultSet(this.Session, resultSet, state);
            if (resultSet is EvdeFen.Sql.IMultipleResultSet)
              return (EvdeFen.Sql.IResultSet) new MultiResultWrapper(this.Session, resultSet, state);
            if (resultSet is EvdeFen.Sql.ISPResultSet)
              return (EvdeFen.Sql.IResultSet) new StoredProcResultWrapper(this.Session, resultSet, state);
            if (resultSet != null)
              return (EvdeFen.Sql.IResultSet) new TelemetryResultSet(this.Session, resultSet, state);
          }
          return resultSet;
        }

        /// <summary>
        /// Parameters are bound before the rewrites so filters see concrete values. TargetTable is
        /// recomputed only when a rewrite reported a change.
        /// </summary>
        public virtual void NormalizeStatement()
        {
          this.BindParameters();
          if (!this.ApplyRewrites())
            return;
          this.TargetTable = this.GetTable3();
        }

        protected internal virtual void OnBeforeExecute()
        {
        }

        /// <summary>
        /// The option is set only when the connection's bool setting and AllowPassThrough are both
        /// true. The syntax check runs either way, and its failures are tolerated only under that
        /// same setting.
        /// </summary>
        public virtual void ApplyPassThrough()
        {
          if (this.Connection.GetBoolSetting() && this.AllowPassThrough)
            this.SetOption(DataConnection.DefaultFlags, "PASSTHROUGH");
          this.CheckSyntax();
        }

        protected internal virtual void OnInitialize()
        {
        }

        /// <summary>
        /// The return value is true if any step changed the parser. All filter rewrites are skipped
        /// when Capabilities.H() is true or there is no parsed statement.
        /// </summary>
        public virtual bool ApplyRewrites()
        {
          bool flag = false;
          if (!this.Capabilities.H() && this.Parser.GetStatement() != null)
          {
            // A provider function filter from the session options is used when present, otherwise
            // a default instance.
            CustomFunctionFilter functionFilter = CustomFunctionFilter.Q((CustomFunctionFilter) this.Session.GetDbOptionValue(EvdeFen.Sql.DbOptions.CustomizedProviderFunctionFilter));
            if (functionFilter == null)
              functionFilter = new CustomFunctionFilter();
            functionFilter.H(this.Session);
            flag |= functionFilter.Modify(this.Parser);
            if (this.Session.GetDbOptionBool(EvdeFen.Sql.DbOptions.CriteriaDateFilter, false))
              flag |= new CriteriaDateFilter(this.Session).Modify(this.Parser);
            // With AllowNormalizeSQL, the tree is rendered to dialect SQL and the parser is
            // replaced by one built from that text and a clone of the tree. This always counts as
            // a change, and ReplaceParser rebinds the parameters on the new tree.
            if (this.Session.GetDbOptionBool(EvdeFen.Sql.DbOptions.AllowNormalizeSQL, false))
            {
              string str = StatementBase.CreateSqlBuilder().Build(this.Parser.GetStatement());
              this.ReplaceParser(new EvdeFen.Sql.SqlParser(str, (EvdeFen.Sql.SqlStatement) this.Parser.GetStatement().Clone(), this.Parser.GetStatementType()));
              flag = true;
            }
            if (this.Parser.GetStatement() != null)
              flag |= this.ApplyModifiers();
          }
          // Uses -1 as the fallback. Because the check below requires a value of 0 or more, the -1
          // fallback adds no limit, while an explicit 0 sets a limit of 0.
          int num = StringHelper.ParseInt(this.Session.GetConnectionProperty("MaxRows"), -1);
          // Example: MaxRows 100 with flags 0 on a plain SELECT that has no limit and no stored
          // procedure gives LIMIT 100, but only if CacheTableVisitor reports the query as plain.
          if (this.ExecutionFlags == 0 && !this.Parser.IsStoredProcedure() && !this.Capabilities.H() && (this.Parser.GetStatementType() == EvdeFen.Sql.StatementType.SELECT && num >= 0) && this.Parser.GetSelect().GetLimit() <= 0)
          {
            CacheTableVisitor visitor = new CacheTableVisitor();
            visitor.Modify(this.Parser);
            if (visitor.IsPlainQuery())
            {
              EvdeFen.Sql.SqlQueryStatement select = this.Parser.GetSelect();
              select.SetLimitExpr(new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.NUMBER, string.Concat((object) num)));
              flag = true;
            }
          }
          return flag;
        }

        public virtual void Normalize(EvdeFen.Sql.SqlParser parser)
        {
          // The session option is cast to string[], so it must hold a string array when
          // ShouldNormalize returns true.
          string[] dsOption = this.ShouldNormalize() ? (string[]) this.Session.GetDbOptionValue(EvdeFen.Sql.DbOptions.NormalizationOptions) : EvdeFen.Sql.NormalizationOption.DEFAULT_NORMALIZATIONS;
          EvdeFen.Sql.NormalizationOption normalizationOption = EvdeFen.Sql.NormalizationOption.BuildNormalizationOption(dsOption);
          EvdeFen.Sql.SqlParser.Normalize(parser, (EvdeFen.Sql.IDataConnection) this.Session, normalizationOption);
        }

        protected internal void NormalizeWith(EvdeFen.Sql.SqlParser parser, EvdeFen.Sql.NormalizationOption option)
        {
          EvdeFen.Sql.SqlParser.Normalize(parser, (EvdeFen.Sql.IDataConnection) this.Session, option);
        }

        /// <summary>
        /// Skipped during Prepare and when OptionFlags.HasOptionTwo is true for ExecutionFlags.
        /// </summary>
        public void BindParameters()
        {
          if (this.IsPreparing || OptionFlags.HasOptionTwo(this.ExecutionFlags))
            return;
          this.BindParameterValues(this.Parser, this.Parameters, this.Session.GetTimeFormats());
        }

        public EvdeFen.Sql.SqlTable GetTable3()
        {
          return StatementBase.BuildTable(this.Session, this.Parser, this.Attempt);
        }

        /// <summary>
        /// Computed once, the first time TargetTable is non-null; until then it returns null.
        /// </summary>
        public virtual KeyedMap<string, ColumnCollection> GetDependencies()
        {
          if (this.DependencyMap == null && this.TargetTable != null)
            this.DependencyMap = this.Session.ExecuteStatementCache(this.Parser.GetStatement());
          return this.DependencyMap;
        }

        /// <summary>
        /// A new parser has a new parse tree whose parameter expressions are not yet bound, so
        /// binding runs again.
        /// </summary>
        protected internal void ReplaceParser(EvdeFen.Sql.SqlParser parser)
        {
          this.Parser = parser;
          this.BindParameters();
        }

        /// <summary>
        /// Any error from the formula modifier is converted with the STMT source before it
        /// propagates.
        /// </summary>
        protected internal bool ApplyModifiers()
        {
          FormulaEvaluationModifier modifier = new FormulaEvaluationModifier(this.GetConnection());
          try
          {
            return modifier.Modify(this.Parser);
          }
          catch (Exception ex)
          {
            throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.STMT);
          }
        }

        /// <summary>
        /// Checks catalog and schema names in the statement against the connection, using option
        /// 195 as the list of names to check (by default catalog and schema). Nothing is checked
        /// when Capabilities.n() is true, when the list is empty, or when the source supports both
        /// multiple catalogs and multiple schemas.
        /// </summary>
        protected internal void ApplyCatalogSchemaFilter()
        {
          string[] strArray = this.Session.GetDbOptionStringsOr((EvdeFen.Sql.DbOptions) 195, new string[2]
          {
            "catalog",
            "schema"
          });
          if (this.Capabilities.n() || strArray.Length <= 0)
            return;
          bool flag1 = this.Session.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
          bool flag2 = this.Session.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false);
          if (this.Parser == null || this.Parser.GetStatement() == null || (flag1 && flag2))
            return;
          StatementBase.CatalogSchemaFilter filter = new StatementBase.CatalogSchemaFilter(this.Session);
          // A part is not checked when the source supports several of it or when it is not in the
          // configured list.
          if (flag1 || !StringHelper.QB(strArray, "catalog"))
            filter.SetCheckCatalog(false);
          if (flag2 || !StringHelper.QB(strArray, "schema"))
            filter.SetCheckSchema(false);
          // The resolver walks the statement with the filter as its join listener, so an invalid
          // name throws during this walk.
          new SqlColumnResolver((EvdeFen.Sql.IDataConnection) this.Session, (EvdeFen.Sql.SqlStatement) null).VisitStatement(this.Parser.GetStatement(), (IJoinListener) filter);
        }

        /// <summary>
        /// Each parameter expression in the tree is matched by name and given a SqlValue carrying
        /// the parameter's data type, original value and the session's time formats. An unmatched
        /// name is an error unless the AllowUserVariables property is true, in which case the
        /// expression is left unbound.
        /// </summary>
        protected internal void BindParameterValues(EvdeFen.Sql.SqlParser parser, EvdeFen.Sql.QueryParameterCollection parameters, EvdeFen.Sql.SourceDataTimeFormats formats)
        {
          if (parser == null || parser.GetStatement() == null)
            return;
          EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlValueExpression> parameterList = parser.GetStatement().GetParameterList();
          if (parameterList == null)
            return;
          using (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlValueExpression> enumerator = parameterList.GetEnumerator())
          {
            while (enumerator.MoveNext())
            {
              EvdeFen.Sql.SqlValueExpression current = enumerator.Current;
              if (current.IsParameter())
              {
                EvdeFen.Sql.QueryParameter parameter = this.FindParameter(parameters, current.GetParameterName());
                if (parameter == null)
                {
                  if (!this.Session.GetBoolProperty("AllowUserVariables", false))
                    throw DriverExceptionFactory.CreateDriverException((EvdeFen.Sql.ErrorSource) 4, "Unable to bind the parameter: {0}.", new object[1]
                    {
                      (object) current.GetParameterName()
                    });
                }
                else
                  current.UpdateValue(new EvdeFen.Sql.SqlValue(parameter.GetDataType(), parameter.GetOriginalValue(), formats));
              }
            }
          }
        }

        /// <summary>
        /// Applies the stored timeout and context variables to each new statement, so settings made
        /// before the statement exists still take effect.
        /// </summary>
        protected internal virtual EvdeFen.Sql.IDataStatement CreateStatement2(EvdeFen.Sql.IDataAccess access, EvdeFen.Sql.SQLQuery query)
        {
          EvdeFen.Sql.IDataStatement dataStatement = access.CreateStatement(query);
          if (dataStatement != null)
          {
            dataStatement.SetTimeout(this.StatementTimeout);
            if (this.contextVariables != null)
            {
              IValueHolder enumerator = this.contextVariables.f();
              while (enumerator.pr())
              {
                string str1 = (string) enumerator.pE();
                string str2 = this.contextVariables.v(str1);
                dataStatement.SetContextVariable(str1, str2);
              }
            }
          }
          // The query id is recorded only when the creation call returned a statement.
          if (dataStatement != null)
            this.Connection.SetQueryId(dataStatement.GetUserStatementId());
          return dataStatement;
        }

        /// <summary>
        /// Runs a separate ResetCommand with "RESET SCHEMA CACHE", attempt 1 and no parameters, on
        /// the same connection. The result is not read, but it is closed in the finally block once
        /// it is obtained.
        /// </summary>
        protected internal void ResetSchemaCache()
        {
          EvdeFen.Sql.IResultSet resultSet = (EvdeFen.Sql.IResultSet) null;
          try
          {
            ResetCommand command = new ResetCommand();
            command.SetConnection(this.Connection);
            command.SetParser(EvdeFen.Sql.SqlParser.Parse("RESET SCHEMA CACHE"));
            command.SetAttempt(1);
            resultSet = command.Execute(new EvdeFen.Sql.QueryParameterCollection());
          }
          finally
          {
            if (resultSet != null)
              resultSet.Close();
          }
        }

        /// <summary>
        /// The base resolver is created once, with QuoteNames set when SupportMetaQueryFilter is
        /// on. Each call returns a clone bound to the given statement, so callers do not share
        /// statement state.
        /// </summary>
        protected internal SqlColumnResolver GetMetaQuery(ConnectionBase connection, EvdeFen.Sql.SqlStatement statement)
        {
          if (this.columnResolver == null)
          {
            this.columnResolver = new SqlColumnResolver((EvdeFen.Sql.IDataConnection) connection, (EvdeFen.Sql.SqlStatement) null);
            if (this.Connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportMetaQueryFilter, false))
              this.columnResolver.SetFlags(SqlColumnResolver.ResolveFlags.QuoteNames);
          }
          SqlColumnResolver resolver = this.columnResolver.CloneResolver();
          resolver.SetStatement(statement);
          return resolver;
        }

        /// <summary>
        /// TargetTable must already be set by ResolveTable or NormalizeStatement, or this throws
        /// NullReferenceException.
        /// </summary>
        protected internal virtual EvdeFen.Sql.ColumnInfo[] GetColumnMetadata(EvdeFen.Sql.IDataMetadata metadata)
        {
          return metadata.GetColumnMetadata(this.TargetTable.GetCatalog(), this.TargetTable.GetSchema(), this.TargetTable.GetName());
        }

        /// <summary>
        /// A semantic error is rethrown unless the connection's bool setting is true; in that case
        /// it is only logged, and only when a Logger exists.
        /// </summary>
        protected internal void CheckSyntax()
        {
          try
          {
            EvdeFen.Sql.SqlUtilities.CheckQuerySemantic(this.Parser.GetStatement());
          }
          catch (Exception ex)
          {
            if (!this.Connection.GetBoolSetting())
              throw;
            else if (this.Logger != null)
              this.Logger.Log(2, LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()), "The query's syntax is invalid, Query: {0}.", new object[1]
              {
                (object) this.Parser.GetOriginal()
              });
          }
        }

        /// <summary>
        /// Does nothing if the connection already has the flag. A connection with the readonly
        /// property set rejects the option with an error.
        /// </summary>
        public void SetOption(uint flag, string name)
        {
          if (this.Connection.HasFlag(flag))
            return;
          if (this.Connection.GetBoolProperty("readonly", false))
            throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "The read-only data source supports only SELECT queries.", new object[0]);
          this.Connection.LogByFlags(flag, name);
        }

        private EvdeFen.Sql.QueryParameter FindParameter(EvdeFen.Sql.QueryParameterCollection parameters, string name)
        {
          for (int index1 = 0; index1 < parameters.Size(); ++index1)
          {
            EvdeFen.Sql.QueryParameter queryParameter = parameters.Get(index1);
            if (queryParameter != null)
            {
              int index2 = name.StartsWith("@") ? 1 : 0;
              string strA = queryParameter.GetName() == null ? StringHelper.nQ(index1) : queryParameter.GetName();
              int index3 = strA.StartsWith("@") ? 1 : 0;
              if (StringHelper.W(name, index2, strA, index3))
                return queryParameter;
            }
          }
          return (EvdeFen.Sql.QueryParameter) null;
        }

        /// <summary>
        /// Runs its setup only once. For stored procedure queries, the names of parameters marked
        /// sensitive are added to the masker. Errors while reading that parameter information are
        /// ignored, so the masker keeps its base setup.
        /// </summary>
        private void InitParameterMasker()
        {
          if (this.parameterMasker != null)
            return;
          this.parameterMasker = new PageState();
          this.parameterMasker.y(StringHelper.pI(PageState.D));
          if (!(this is StoredProcedureQuery))
            return;
          try
          {
            foreach (EvdeFen.Sql.SpParameterInfo spParameterInfo in ((StoredProcedureQuery) this).IsCancelledState().H())
            {
              if (spParameterInfo.GetIsSensitive())
                this.parameterMasker.m(spParameterInfo.GetParameterName());
            }
          }
          catch (Exception ex)
          {
          }
        }

        /// <summary>
        /// Validates only source tables. A catalog must match the connection's catalog. A schema
        /// must match the connection's schema or the user-views schema name.
        /// </summary>
        internal sealed class CatalogSchemaFilter : IJoinListener
        {
          private ConnectionBase connection;
          private bool checkCatalog;
          private bool checkSchema;
          /// <summary>
          /// Not assigned anywhere in this class, so it stays false and names are compared with
          /// StringHelper.IsKeyMatch.
          /// </summary>
          private bool caseSensitive;
          private string catalogName;
          private string schemaName;
          private string userViewsSchemaName;

          public CatalogSchemaFilter(ConnectionBase connection)
          {
            this.connection = connection;
            this.checkCatalog = true;
            this.checkSchema = true;
          }

          public void SetCheckCatalog(bool value)
          {
            this.checkCatalog = value;
          }

          public void SetCheckSchema(bool value)
          {
            this.checkSchema = value;
          }

          /// <summary>
          /// A table with no catalog or schema in the query passes that check, because only names
          /// that are present are compared.
          /// </summary>
          public void Filter(MetaInfoReader reader, EvdeFen.Sql.SqlTable table)
          {
            if (!table.IsSourceTable())
              return;
            if (this.checkCatalog && table.GetCatalog() != null && !this.NamesMatch(this.GetCatalogName(), table.GetCatalog()))
              throw DriverExceptionFactory.CreateDriverException((EvdeFen.Sql.ErrorSource) 4, "The catalog name '{0}' is invalid.", new object[1]
              {
                (object) table.GetCatalog()
              });
            // Example: with connection schema "dbo" and the default user-views name, a table
            // qualified as UserViews.Orders passes, while Sales.Orders throws.
            if (!this.checkSchema || table.GetSchema() == null || (this.NamesMatch(this.GetSchemaName(), table.GetSchema()) || this.NamesMatch(this.GetUserViewsSchemaName(), table.GetSchema())))
              return;
            throw DriverExceptionFactory.CreateDriverException((EvdeFen.Sql.ErrorSource) 4, "The schema name '{0}' is invalid.", new object[1]
            {
              (object) table.GetSchema()
            });
          }

          /// <summary>
          /// Two nulls count as a match, and exactly one null does not. So a query naming a catalog
          /// fails when the connection reports no catalog.
          /// </summary>
          private bool NamesMatch(string expected, string actual)
          {
            if (expected == null || actual == null)
              return expected == null && actual == null;
            return this.caseSensitive ? expected != null && expected.Equals(actual) : StringHelper.IsKeyMatch(expected, actual);
          }

          /// <summary>
          /// The connection's catalog and schema names are fetched once per filter instance and
          /// then cached.
          /// </summary>
          private string GetCatalogName()
          {
            if (this.catalogName == null)
              this.catalogName = this.connection.GetCatalogName();
            return this.catalogName;
          }

          private string GetSchemaName()
          {
            if (this.schemaName == null)
              this.schemaName = this.connection.GetSchemaName();
            return this.schemaName;
          }

          /// <summary>
          /// Falls back to "UserViews" when the connection property is null or empty.
          /// </summary>
          private string GetUserViewsSchemaName()
          {
            if (this.userViewsSchemaName == null)
            {
              this.userViewsSchemaName = this.connection.GetConnectionProperty("UserViewsSchemaName");
              if (StringHelper.IsNullOrEmpty(this.userViewsSchemaName))
                this.userViewsSchemaName = "UserViews";
            }
            return this.userViewsSchemaName;
          }
        }
    }
}
