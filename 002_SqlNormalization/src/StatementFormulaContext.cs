/*
 * Supplies a formula evaluator with everything tied to one statement on one connection. That
 * covers converters and a comparer built from the connection's command sets, column metadata
 * looked up in the given column array, and function resolution through the connection's resolver.
 * It captures the values of the current date and time functions on first request, so later reads
 * within this context get the same stored values. A cursor set through SetCursor reports the
 * current row index, and ClearRowState resets releasable row states before the base class empties
 * the map.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    class StatementFormulaContext : FormulaEvaluationContext
    {
        public StatementFormulaContext(ConnectionBase connection, SqlStatement statement, ColumnInfo[] detail)
        {
            this.connection = connection;
            this.statement = statement;
            this.columns = detail;
            // The comparer and main converter use the view commands, while the client converter
            // uses the table commands.
            this.comparer = new SqlValueComparer(connection.GetViewCommands());
            this.converter = new ValueConverter3(connection.GetViewCommands());
            this.clientConverter = new ValueConverter3(connection.GetTableCommands());
            // Defaults to false when the property is not set.
            this._acceptSourceDateTimeString = this.connection.GetBoolProperty("AcceptDateTimeStringFromSource", false);
        }

        public void SetOption(DbOptions option, object value)
        {
            // Only SourceResolvesFunctions is handled, and its value must be a string. Any other
            // option is ignored.
            var isSourceOption = DbOptions.SourceResolvesFunctions == option;
            if (isSourceOption)
            {
                this.functionSource = (string)value;
            }

        }

        public int GetRowIndex()
        {
            if (this.cursor != null)
            {
                return this.cursor.GetRowIndex();
            }

            // -1 means no cursor has been set.
            return -1;
        }

        public override void ClearRowState()
        {
            if (_rowStates != null)
            {
                var enumerator = _rowStates.Values.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var o = enumerator.Current;
                    // Each releasable state is reset. An exception from one is discarded, so the
                    // rest are still reset and the map is still cleared.
                    var isReleasable = o is IReleasable;
                    if (isReleasable)
                    {
                        try
                        {
                            ((IReleasable)o).Reset();
                        }
                        catch (Exception)
                        {
                        }

                    }

                }

            }

            base.ClearRowState();
        }

        public override IDataConnection GetConnection()
        {
            return connection;
        }

        public override IValueConverter GetConverter()
        {
            return converter;
        }

        public override IValueConverter GetClientConverter()
        {
            return clientConverter;
        }

        public override ICoreTypeConverter GetInvariantTypeConverter()
        {
            return connection.GetProcCommands();
        }

        /// <summary>
        /// MetaInfo entries are matched on their alias and other entries on their column name, in
        /// both cases against the column's alias. The first match wins, and null means no match or
        /// no columns.
        /// </summary>
        public override ColumnInfo GetMetadata(SqlColumn column)
        {
            if (columns != null)
            {
                var alias = column.GetAlias();
                for (var i = 0; i < columns.Length; i++)
                {
                    var columnInfo = columns[i];
                    string text = null;
                    var isMetaInfo = columnInfo is MetaInfo;
                    if (isMetaInfo)
                    {
                        text = columnInfo.GetColumnAlias();
                    }
                    else
                    {
                        text = columnInfo.GetColumnName();
                    }

                    if (StringHelper.IsKeyMatch(alias, text))
                    {
                        return columnInfo;
                    }

                }

            }

            return null;
        }

        public override IFunction GetFunction(SqlFormulaColumn formulaColumn)
        {
            // When SetOption has set a function source, the resolver is fetched without a
            // statement and SelectFunction picks the function using that source. Otherwise the
            // statement's own resolver resolves it, with false as the second argument.
            if (this.functionSource != null)
            {
                return SqlFunctionResolver.SelectFunction((SqlFunctionResolver)connection.GetFunctionResolver(null), connection.GetQueryEvaluation(), statement, formulaColumn, this.functionSource);
            }

            return connection.GetFunctionResolver(statement).ResolveFunction(formulaColumn, false);
        }

        public override bool GetAcceptSourceDateTimeString()
        {
            return this._acceptSourceDateTimeString;
        }

        public override KeyedMap<string, object> GetPreEvaluateValues()
        {
            EnsurePreEvaluateValues();
            return _preEvaluateValues;
        }

        public override IValueComparer GetComparer()
        {
            return comparer;
        }

        private void EnsurePreEvaluateValues()
        {
            // Built only once. The map is assigned before the evaluations, so if one throws, the
            // keys added so far remain, the rest stay missing, and no later call retries.
            var missing = _preEvaluateValues == null;
            if (missing)
            {
                try
                {
                    var functionEvaluationContext = new ProviderEvaluationContext(connection);
                    _preEvaluateValues = new KeyedMap<string, object>();
                    _preEvaluateValues.v("CURRENT_TIMESTAMP", new CurrentTimestampFunction().Evaluate(functionEvaluationContext, null));
                    _preEvaluateValues.v("CURRENT_DATE", new CurrentDateFunction().Evaluate(functionEvaluationContext, null));
                    // CURDATE is evaluated on its own rather than reusing the CURRENT_DATE value.
                    _preEvaluateValues.v("CURDATE", new CurrentDateFunction().Evaluate(functionEvaluationContext, null));
                    _preEvaluateValues.v("CURRENT_TIME", new CurrentTimeFunction().Evaluate(functionEvaluationContext, null));
                    _preEvaluateValues.v("SYSDATETIME", new SysDateTimeFunction().Evaluate(functionEvaluationContext, null));
                    _preEvaluateValues.v("SYSUTCDATETIME", new SysUtcDateTimeFunction().Evaluate(functionEvaluationContext, null));
                    _preEvaluateValues.v("GETDATE", new GetDateFunction().Evaluate(functionEvaluationContext, null));
                    _preEvaluateValues.v("GETUTCDATE", new GetUtcDateFunction().Evaluate(functionEvaluationContext, null));
                }
                catch (Exception)
                {
                }
            }
        }

        public void SetCursor(ICountable result)
        {
            this.cursor = result;
        }

        private ConnectionBase connection;

        private SqlStatement statement;

        private ColumnInfo[] columns;

        private SqlValueComparer comparer;

        private ValueConverter3 clientConverter;

        private ValueConverter3 converter;

        private string functionSource;

        private ICountable cursor;
    }

}
