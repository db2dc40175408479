/*
 * Holds the per-statement state a query run needs: the statement context, its parameters, the
 * analyzer, and the connection and converters read once in the constructor, plus caches built on
 * first use. Sub-query cursors are grouped under lower-cased names in SubQueryTracker instances,
 * which callers register and then acquire, test and release by name. ResetTimer, RecordDuration
 * and GetThreadCount form a feedback loop: the time per item is folded into averageDuration, and
 * later GetThreadCount calls hand that average to a ParameterOptimizer to pick a thread count.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class QueryContext : IQueryContext {
        private readonly IStatementContext statementSource;
        private readonly QueryParameterCollection parameters;
        private readonly SqlQueryAnalyzer analyzer;
        private readonly int limit;
        private readonly ExecutionContext mapping;
        private readonly SqlTable primaryTable;
        private readonly bool usesRsbTime;
        private bool active;
        private readonly IRowOrder eventSink;
        private readonly ConnectionBase connection;
        private readonly IValueConverter primaryConverter;
        private readonly IValueConverter secondaryConverter;
        private readonly bool caseSensitive;
        /// <summary>
        /// Created on the first RegisterSubQuery; while it is null every lookup by name returns
        /// false or does nothing.
        /// </summary>
        private KeyedMap<string, QueryContext.SubQueryTracker> subQueries;
        private ValueConverter2 primaryCache;
        private ValueConverter2 secondaryCache;
        private ParameterOptimizer optimizer;
        private long lastTimestamp;
        public static void WriteLog(int level, string message, ILogger logger) { logger.Log(level, LogModule.SqlMessage.WithCode("EM"), message); }
        public static void LogMessage(string message, ILogger logger) { WriteLog(6, message, logger); }
        private readonly KeyedMap<string, object> properties = new KeyedMap<string, object>();
        /// <summary>
        /// A negative value means no duration has been recorded yet, so RecordDuration takes its
        /// first sample as is.
        /// </summary>
        private double averageDuration = -1.0;
        public QueryContext(IStatementContext context, int limit, SqlQueryAnalyzer queryAnalyzer) {
            statementSource = context;
            analyzer = queryAnalyzer;
            parameters = context.GetQueryParameters();
            this.limit = limit;
            mapping = context.GetContext();
            primaryTable = context.GetTable2();
            eventSink = new MasterKey.oR(this);
            connection = (ConnectionBase)context.GetConnection();
            usesRsbTime = connection.Dh(DbOptions.UseRSBTime, false);
            // Case sensitivity is on only when the QueryEngineMode property equals CaseSensitive,
            // compared ignoring case.
            caseSensitive = StringComparisons.EqualsIgnoreCase(connection.GetConnectionProperty("QueryEngineMode"), "CaseSensitive");
            primaryConverter = new ValueConverter3(connection.wi());
            secondaryConverter = new ValueConverter3(connection.wE());
        }
        /// <summary>
        /// Returns the current Clock.K() reading minus the previous one, or 1000 on the first call,
        /// and stores the current reading as the new baseline. The finally block runs after the
        /// return value is computed, so the difference still uses the old value. Example: previous
        /// 5000 and now 5300 gives 300, and 5300 is stored.
        /// </summary>
        private long ElapsedSinceLast() {
            long now = Clock.K();

            try {
                return lastTimestamp == 0L ? 1000L : now - lastTimestamp;
            } finally {
                lastTimestamp = now;
            }
        }
        /// <summary>
        /// A count of zero or less falls back to requested. When the count equals requested and
        /// randomize is set, 1 to ProcessorCount threads are added. Example: count 0, requested 4
        /// and 8 processors gives 5 to 12. The result is never below 1.
        /// </summary>
        private int AdjustThreadCount(int count, int requested, bool randomize) {
            if (count <= 0) {
                count = requested;
            }
            if (count == requested && randomize) {
                int processors = Environment.ProcessorCount;
                count += new Random((int)Clock.K()).Next(processors) + 1;
            }
            return Math.Max(count, 1);
        }
        public ConnectionBase GetConnection() { return connection; }
        /// <summary>
        /// Each cache is built from its connection source on first request and reused after that.
        /// </summary>
        public ValueConverter2 GetCache(bool primary) {
            if (primary) {
                if (primaryCache == null) {
                    primaryCache = connection.wi().H();
                }
                return primaryCache;
            }
            if (secondaryCache == null) {
                secondaryCache = connection.wE().H();
            }
            return secondaryCache;
        }
        public IValueConverter GetValueConverter(bool primary) { return (primary ? primaryConverter : secondaryConverter); }
        public bool UsesRsbTime() { return usesRsbTime; }
        public bool IsActive() { return active; }
        public void SetActive(bool value) { active = value; }
        public KeyedMap<string, object> GetProperties() { return properties; }
        /// <summary>
        /// Names are lower-cased and a null name becomes the empty key, so names that differ only
        /// in case share one tracker.
        /// </summary>
        public void RegisterSubQuery(string name, SqlSubQueryExpression expression, SubQueryCursor cursor) {
            if (subQueries == null) {
                subQueries = new KeyedMap<string, SubQueryTracker>();
            }
            name = ((name == null) ? "" : name.ToLower());
            SubQueryTracker tracker;
            if (subQueries.ContainsKey(name)) {
                tracker = subQueries.v(name);
            }
            else {
                tracker = new SubQueryTracker();
                subQueries.v(name, tracker);
            }

            tracker.Register(expression, cursor);
        }
        /// <summary>
        /// Tries to advance the named tracker's cursors starting from the first one. If none can be
        /// advanced, every cursor in that tracker is closed and the result is false.
        /// </summary>
        public bool TryAcquireSubQuery(string name) {
            if (subQueries == null) { return false; }

            name = ((name == null) ? "" : name.ToLower());
            if (!subQueries.ContainsKey(name)) { return false; }

            SubQueryTracker tracker = subQueries.v(name);
            if (tracker != null) {
                if (tracker.TryActivateFrom(0)) { return true; }
                tracker.FinalizeAll();
            }
            return false;
        }
        public bool IsSubQueryComplete(string name) {
            bool complete;
            if (subQueries == null) {
                complete = false;
            }
            else {
                name = ((name == null) ? "" : name.ToLower());
                complete = subQueries.ContainsKey(name) && subQueries.v(name).AllResolved();
            }
            return complete;
        }
        public void ReleaseSubQuery(string name) {
            if (subQueries == null) {
                return;
            }

            name = ((name == null) ? "" : name.ToLower());
            if (!subQueries.ContainsKey(name)) {
                return;
            }

            subQueries.v(name).FinalizeAll();
        }
        public IRowOrder GetEventSink() { return eventSink; }
        public bool IsCaseInsensitive() { return !caseSensitive; }
        public SqlQueryAnalyzer GetContext() { return analyzer; }
        public QueryParameterCollection GetQueryParameters() { return parameters; }
        /// <summary>
        /// A zero limit, a limit carrying option flag two, or a limit without option flag eight is
        /// returned unchanged. With flag eight the limit drops to 0 when the select has criteria, a
        /// join, DISTINCT, GROUP BY, ORDER BY or an aggregate formula column.
        /// </summary>
        public int GetEffectiveLimit() {
            if (limit == 0 || OptionFlags.HasOptionTwo(limit)) { return limit; }

            if (!OptionFlags.HasOptionEight(limit)) { return limit; }

            SqlSelectStatement select = statementSource.GetQuery().GetQuery().GetSelect();
            if (select.GetCriteria() != null || select.IsJoinQuery() || select.IsDistinct() || (select.GetGroupBy().Size() > 0) || (select.GetOrderBy().Size() > 0)) {
                return 0;
            }

            SqlCollectionEnum<SqlColumn> columns = select.GetColumns().GetEnumerator();
            try {
                while (columns.MoveNext()) {
                    SqlColumn column = columns.Current;
                    if (column is SqlFormulaColumn && SelectRewriter.IsAggregateName(column.GetColumnName())) {
                        return 0;
                    }
                }
            }
            finally {
                if (columns != null) {
                    columns.Dispose();
                }
            }

            return limit;
        }
        public ExecutionContext GetMapping() { return mapping; }
        public SqlTable GetPrimaryTable() { return primaryTable; }
        public ColumnLookup GetExecutionOptions() { return analyzer.GetTableContext(); }
        public ExecutionOptions GetSelectOptions() { return analyzer.GetFilter(); }
        public IStatementContext GetStatementSource() { return statementSource; }
        public QueryParameter FindParameter(string name) {
            QueryParameterCollection parameterList = GetQueryParameters();
            if (parameterList == null || parameterList.Count == 0) {
                if (!OptionFlags.HasOptionTwo(limit)) { throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.STMT, "Parameters not assigned")); }

                return new QueryParameter(name, 16, "0");
            }
            if (name[0] == '@' || ((name[0] == '?') && (name.Length > 1))) {
                name = name.Substring(1);
            }

            SqlCollectionEnum<QueryParameter> enumerator = parameterList.GetEnumerator();

            try {
                while (enumerator.MoveNext()) {
                    QueryParameter parameter = enumerator.Current;
                    string parameterName = parameter.GetName();
                    if (parameterName[0] == '@' || ((parameterName[0] == '?') && (parameterName.Length > 1))) {
                        parameterName = parameterName.Substring(1);
                    }
                    if (StringComparisons.EqualsIgnoreCase(name, parameterName)) { return parameter; }
                }
            } finally {
                if (enumerator != null) {
                    enumerator.Dispose();
                }
            }

            throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.STMT, "Parameter '" + name + "' not found"));
        }
        /// <summary>
        /// Both sides need a non-null iF() with aliases equal ignoring case, neither side may be
        /// constant, and the analyzer must judge the iZ() values equivalent for that alias.
        /// </summary>
        public bool AreJoinable(IJoinCondition left, IJoinCondition right) {
            if (left.iF() != null && right.iF() != null && StringComparisons.EqualsIgnoreCase(left.iF().GetAlias(), right.iF().GetAlias())) { return !left.IsConstant() && !right.IsConstant() && analyzer.AreAliasesEquivalent(left.iF(), left.iZ(), right.iZ()); }

            return false;
        }
        /// <summary>
        /// Passes the duration as input and the thread count as a one-element point to Step, then
        /// rounds the first output up, so 3.2 becomes 4. GetThreadCount must have created the
        /// optimizer first.
        /// </summary>
        private int PredictThreadCount(double duration, double threads) {
            ParameterOptimizer model = optimizer;
            double input = duration;
            double[] point = new double[1];
            point[0] = threads;
            double[] output = model.Step(input, point);
            return (int)Math.Ceiling(output[0]);
        }

        /// <summary>
        /// Returns requested unchanged unless wildcards are enabled. The first call only creates
        /// and seeds the optimizer and returns requested, or 1 at least. Later calls predict from
        /// averageDuration, which stays -1 until RecordDuration runs.
        /// </summary>
        public int GetThreadCount(int requested) {
            if (!GetSelectOptions().IsWildcardEnabled()) { return requested; }

            if (optimizer == null) {
                optimizer = new ParameterOptimizer(1, 2);
                int low;
                int high;
                // Below twice the processor count the range is requested up to double that.
                // Otherwise it is requested plus a quarter, adding at least one. Example with 8
                // processors: 4 gives 4..8 and 20 gives 20..25.
                if (requested < (Environment.ProcessorCount * 2)) {
                    low = requested;
                    high = 2 * requested;
                }
                else {
                    low = requested;
                    high = requested + Math.Max(1, requested / 4);
                }
                double[][] samples = new double[][] { new double[] { low, high } };
                optimizer.SetSamples(samples);
                return AdjustThreadCount(low, requested, false);
            }

            int predicted = PredictThreadCount(averageDuration, requested);
            return AdjustThreadCount(predicted, requested, true);
        }
        /// <summary>
        /// Marks the start of a timed batch, so that RecordDuration measures only the work done
        /// after this call.
        /// </summary>
        public void ResetTimer() { ElapsedSinceLast(); }
        /// <summary>
        /// Divides the time since the last mark by the count, treating a count below 1 as 1, and
        /// weights the new value 0.8 in the running average. Example: average 10 and 400 over 20
        /// items gives 20, so the average becomes 0.8*20+0.2*10 = 18. Each call also moves the
        /// mark.
        /// </summary>
        public void RecordDuration(int count) {
            long elapsed = ElapsedSinceLast();
            double perItem = (double)elapsed / (double)Math.Max(1, count);
            averageDuration = ((averageDuration < 0.0) ? perItem : 0.8 * perItem + 0.2 * averageDuration);
        }
        private sealed class SubQueryTracker {
            /// <summary>
            /// A new expression is appended to the order. Registering it again replaces its cursor
            /// but keeps its place.
            /// </summary>
            public void Register(SqlSubQueryExpression expression, SubQueryCursor cursor) {
                if (!cursors.ContainsKey(expression)) { order.Add(expression); }
                cursors.v(expression, cursor);
            }
            /// <summary>
            /// Tries Reset(false) on the cursor at index and, if that fails, recurses to the next
            /// cursor. When a later cursor succeeds, this one gets Reset(true) on the way back.
            /// Example: cursor 0 fails and cursor 1 succeeds, so cursor 0 is Reset(true) and the
            /// result is true. Past the last cursor the result is false.
            /// </summary>
            public bool TryActivateFrom(int index) {
                if (index >= order.GetCount()) {
                    return false;
                }
                SqlSubQueryExpression expression = order.ItemAt(index);
                SubQueryCursor cursor = cursors.v(expression);
                if (cursor.Reset(false)) {
                    return true;
                }
                if (TryActivateFrom(index + 1)) {
                    cursor.Reset(true);
                    return true;
                }
                return false;
            }
            /// <summary>
            /// True as soon as any cursor reports ShouldCloseResult. False when none does or when
            /// no cursor is registered.
            /// </summary>
            public bool AllResolved() {
                ItemEnumerator<SqlSubQueryExpression> enumerator = order.GetItemEnumerator();

                try {
                    while (enumerator.MoveNext()) {
                        SqlSubQueryExpression expression = enumerator.get_Current();
                        SubQueryCursor cursor = cursors.v(expression);
                        if (cursor.ShouldCloseResult()) {
                            return true;
                        }

                    }
                } finally {
                    if (enumerator != null) {
                        ((IDisposable)enumerator).Dispose();
                    }
                }
                return false;
            }
            public void FinalizeAll() {
                ItemEnumerator<SqlSubQueryExpression> enumerator = order.GetItemEnumerator();
                try {
                    while (enumerator.MoveNext()) {
                        SqlSubQueryExpression expression = enumerator.get_Current();
                        SubQueryCursor cursor = cursors.v(expression);
                        cursor.CloseResultSet();
                    }

                } finally {
                    if (enumerator != null) {
                        ((IDisposable)enumerator).Dispose();
                    }
                }
            }
            private KeyedMap<SqlSubQueryExpression, SubQueryCursor> cursors = new KeyedMap<SqlSubQueryExpression, SubQueryCursor>();
            private ItemCollection<SqlSubQueryExpression> order = new ItemCollection<SqlSubQueryExpression>();
        }
    }
}
