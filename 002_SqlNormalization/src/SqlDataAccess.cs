/*
 * Wraps a data statement so that query rewriting and sub-query evaluation can attach extra
 * per-statement state, and defines the execution options and sub-query nodes that use it.
 * DataStatementWrapper forwards connection, timeout, pass-through and context-variable calls to
 * the statement it wraps, and keeps its own parameters, table limits, named sources and merge-join
 * bookkeeping; lookups it cannot answer fall through the chain of wrapped IStatementContext
 * objects. ApplyMergeJoin walks a single-join SELECT, records every table and some master-table
 * columns, and registers a placeholder result source for each master table that appears more than
 * once; CreateResultSource later turns that placeholder into a grouped result set.
 * SubQueryExpressionBase runs a nested query through an IDataAccessor, caches the converted value,
 * and leaves checking and reading the result to subclasses such as CorrelatedSubQuery, which binds
 * outer-row context items into the query before it runs.
 */
namespace SqlNormalization {
    /// <summary>
    /// Result set that reports a row count fixed at construction and adds nothing else to the base
    /// class.
    /// </summary>
    internal sealed class RowsAffectedResultSet : EvdeFen.Sql.ResultSetBase {
        private int rowsAffected = 0;

        public RowsAffectedResultSet(int rowsAffected) {
            this.rowsAffected = rowsAffected;
        }

        public override int GetRowsAffected() {
            return this.rowsAffected;
        }
    }

    /// <summary>
    /// Decorator around another data statement. Its constructor takes parameters and table limits
    /// from the wrapped chain when none are supplied, and ApplyMergeJoin must run before
    /// GetMergeableTables, GetMergeableColumns or the result-source methods return anything.
    /// </summary>
    internal sealed class DataStatementWrapper : IStatementContext, EvdeFen.Sql.IDataStatement, EvdeFen.Sql.ISubStatementSupport {
        private EvdeFen.Sql.IDataStatement inner;
        private EvdeFen.Sql.SQLQuery query;
        private EvdeFen.Sql.SqlTable table;
        private KeyedMap<string, IResultSetWriter> sources;
        private EvdeFen.Sql.QueryParameterCollection parameters;
        /// <summary>
        /// Per-table settings keyed by the table object; the inner map holds at most the "LIMIT"
        /// entry written by SetLimit.
        /// </summary>
        private KeyedMap<object, KeyedMap<string, object>> tableLimits;
        /// <summary>
        /// Keys are lowercased table names. A value starts as a CountedResultSet placeholder from
        /// ApplyMergeJoin and is replaced by a GroupedResultSet on the first CreateResultSource
        /// call.
        /// </summary>
        private KeyedMap<string, IConvertingResultSet> resultSources;
        private ItemCollection<EvdeFen.Sql.SqlTable> mergeableTables;
        /// <summary>
        /// Columns gathered by CollectMasterColumns, keyed by lowercased table name.
        /// </summary>
        private KeyedMap<string, ItemCollection<EvdeFen.Sql.SqlColumn>> mergeableColumns;
        private ExecutionOptions options;
        private ExecutionContext context = null;
        private EvdeFen.Sql.DataStatementStateStore stateStore = null;

        public DataStatementWrapper(EvdeFen.Sql.IDataStatement inner, EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, ExecutionContext context, ExecutionOptions options) {
            this.inner = inner;
            this.query = query;
            this.context = context;
            // A null argument means the parameters are rebuilt from the parsed query, with missing
            // values taken from the innermost wrapped statement.
            this.parameters = parameters == null ? ResolveParameters(inner, query) : parameters;
            // The map is kept as returned, so SetLimit on this wrapper writes into the same map
            // object that the inner statement handed out.
            this.tableLimits = FindTableLimits(inner);
            this.options = options;
        }

        /// <summary>
        /// Walks down the wrapper chain and returns the first non-null limit map. It stops with
        /// null as soon as a statement is not an IStatementContext.
        /// </summary>
        private static KeyedMap<object, KeyedMap<string, object>> FindTableLimits(EvdeFen.Sql.IDataStatement statement) {
            while (statement is IStatementContext) {
                KeyedMap<object, KeyedMap<string, object>> limits = ((IStatementContext)statement).GetTableLimits();

                if (limits != null) {
                    return limits;
                }

                statement = ((IStatementContext)statement).GetInnerStatement();
            }

            return null;
        }

        /// <summary>
        /// Adds the inner query's columns to the shared column map, but only when the inner query
        /// reads a master table and evaluating the outer statement yields a SlicingMode tip for the
        /// outer criteria. Any failure while creating or evaluating that statement simply leaves
        /// the map unchanged.
        /// </summary>
        private static void CollectMasterColumns(IStatementContext owner, EvdeFen.Sql.SqlQueryStatement outer, EvdeFen.Sql.SqlQueryStatement inner, KeyedMap<string, ItemCollection<EvdeFen.Sql.SqlColumn>> columns, IDataAccessor accessor) {
            bool isMaster = inner.GetTable() != null && inner.GetTable().GetMetadata() != null && inner.GetTable().GetMetadata().isMaster;

            if (!isMaster) {
                return;
            }

            EvdeFen.Sql.SqlConditionNode criteria = outer.GetCriteria();
            KeyedMap<object, object> tips = null;

            try {
                // The outer query is wrapped around the owning statement and evaluated only to
                // read its execution tips; the statement is not executed here.
                EvdeFen.Sql.IDataStatement statement = accessor.CreateWrappedStatement(owner, new EvdeFen.Sql.SqlParser((EvdeFen.Sql.SqlStatement)outer), null, null);
                EvdeFen.Sql.IQueryEvaluationResult evaluation = accessor.EvaluateStatement(statement);
                tips = evaluation.GetExecutionTips();
            } catch (System.Exception) {
                return;
            }

            // Tips are keyed by condition node, so the lookup uses the same criteria object taken
            // from the outer query.
            if (tips == null || !tips.ContainsKey((object)criteria)) {
                return;
            }

            object tip = tips.Get((object)criteria);

            if (!(tip is SlicingMode)) {
                return;
            }

            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> innerColumns = inner.GetColumns();

            if (innerColumns.Size() <= 0) {
                return;
            }

            // Lowercased so that table names differing only in case share one column list, which
            // is how GetMergeableColumns looks them up.
            string tableName = inner.GetTable().GetName().ToLower();
            ItemCollection<EvdeFen.Sql.SqlColumn> list;

            // Existing lists are extended, not replaced, so two IN sub-queries over the same
            // master table contribute both sets of columns.
            if (columns.ContainsKey((object)tableName)) {
                list = columns.Get(tableName);
            } else {
                list = new ItemCollection<EvdeFen.Sql.SqlColumn>();
                columns.Put(tableName, list);
            }

            foreach (EvdeFen.Sql.SqlColumn column in innerColumns) {
                list.Add(column);
            }
        }

        /// <summary>
        /// Pre-order recursive walk that appends every table reachable from the given one: nested
        /// query sources, tables inside their criteria, nested joins and the next joined table.
        /// Duplicates are kept, which ApplyMergeJoin relies on when it counts how often a master
        /// table occurs.
        /// </summary>
        private static void CollectTables(IStatementContext owner, ItemCollection<EvdeFen.Sql.SqlTable> tables, EvdeFen.Sql.SqlTable table, KeyedMap<string, string> aliases, KeyedMap<string, ItemCollection<EvdeFen.Sql.SqlColumn>> columns, IDataAccessor accessor) {
            tables.Add(table);

            // For a derived table, its own FROM table is collected first, then either the
            // IN-select's right side (which can also contribute master columns) or every sub-query
            // found in its criteria tree.
            if (table.IsNestedQueryTable()) {
                CollectTables(owner, tables, table.GetQuery().GetTable(), aliases, columns, accessor);
                EvdeFen.Sql.SqlQueryStatement nestedQuery = table.GetQuery();
                EvdeFen.Sql.SqlConditionNode criteria = nestedQuery.GetCriteria();

                if (criteria is EvdeFen.Sql.SqlConditionInSelect) {
                    EvdeFen.Sql.SqlQueryStatement rightQuery = ((EvdeFen.Sql.SqlConditionInSelect)criteria).GetRightQuery();
                    CollectTables(owner, tables, rightQuery.GetTable(), aliases, columns, accessor);
                    CollectMasterColumns(owner, nestedQuery, rightQuery, columns, accessor);
                } else {
                    CollectConditionTables(owner, tables, table.GetQuery().GetCriteria(), aliases, columns, accessor);
                }
            }

            if (table.IsNestedJoinTable()) {
                CollectTables(owner, tables, table.GetNestedJoin(), aliases, columns, accessor);
            }

            if (table.HasJoin()) {
                CollectTables(owner, tables, table.GetJoin().GetTable(), aliases, columns, accessor);
            }
        }

        /// <summary>
        /// Walks a condition tree and collects the FROM table of each IN-select it contains.
        /// Expressions that are not condition nodes end the walk. The type checks run in this
        /// order, so a node matching several of them takes the first matching branch.
        /// </summary>
        private static void CollectConditionTables(IStatementContext owner, ItemCollection<EvdeFen.Sql.SqlTable> tables, EvdeFen.Sql.SqlExpression condition, KeyedMap<string, string> aliases, KeyedMap<string, ItemCollection<EvdeFen.Sql.SqlColumn>> columns, IDataAccessor accessor) {
            if (!(condition is EvdeFen.Sql.SqlConditionNode)) {
                return;
            }

            if (condition is EvdeFen.Sql.SqlConditionInSelect) {
                CollectTables(owner, tables, ((EvdeFen.Sql.SqlConditionInSelect)condition).GetRightQuery().GetTable(), aliases, columns, accessor);
            } else if (condition is EvdeFen.Sql.SqlCriteria) {
                CollectConditionTables(owner, tables, ((EvdeFen.Sql.SqlCriteria)condition).GetLeft(), aliases, columns, accessor);
                CollectConditionTables(owner, tables, ((EvdeFen.Sql.SqlCriteria)condition).GetRight(), aliases, columns, accessor);
            } else if (condition is EvdeFen.Sql.SqlConditionNot) {
                CollectConditionTables(owner, tables, ((EvdeFen.Sql.SqlConditionNot)condition).GetCondition(), aliases, columns, accessor);
            } else if (condition is EvdeFen.Sql.SqlCondition) {
                CollectConditionTables(owner, tables, ((EvdeFen.Sql.SqlCondition)condition).GetLeft(), aliases, columns, accessor);
                CollectConditionTables(owner, tables, ((EvdeFen.Sql.SqlCondition)condition).GetRight(), aliases, columns, accessor);
            }
        }

        /// <summary>
        /// Builds the parameter list for the parsed query. Each parameter keeps its parsed value
        /// when it has one, and otherwise borrows the value and type of the same-named parameter on
        /// the innermost statement.
        /// </summary>
        private static EvdeFen.Sql.QueryParameterCollection ResolveParameters(EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.SQLQuery query) {
            // Stops at the deepest IStatementContext whose own inner statement is not a context,
            // or at the given statement if it is not a context at all.
            while (statement is IStatementContext && ((IStatementContext)statement).GetInnerStatement() is IStatementContext) {
                statement = ((IStatementContext)statement).GetInnerStatement();
            }

            EvdeFen.Sql.QueryParameterCollection existing = statement.GetQueryParameters();
            EvdeFen.Sql.SqlStatement sql = query.GetQuery().GetStatement();

            // With no parameters in the parsed SQL, the wrapped statement's collection is reused
            // as it is.
            if (sql.GetParameterList() == null || sql.GetParameterList().Size() == 0) {
                return existing;
            }

            EvdeFen.Sql.QueryParameterCollection resolved = new EvdeFen.Sql.QueryParameterCollection();

            foreach (EvdeFen.Sql.SqlValueExpression parameter in sql.GetParameterList()) {
                object value = parameter.GetParameterValue();
                int dataType = parameter.GetParameterDataType();

                if (value == null) {
                    // Names are compared case-insensitively after one leading "@" is dropped from
                    // each, so "@CustId" matches "custid". The first match wins; with no match the
                    // value stays null and the parsed data type is kept.
                    foreach (EvdeFen.Sql.QueryParameter candidate in existing) {
                        string candidateName = candidate.GetName();

                        if (candidateName.StartsWith("@")) {
                            candidateName = StringSlicer.SliceFrom(candidateName, 1);
                        }

                        string parameterName = parameter.GetParameterName();

                        if (parameterName.StartsWith("@")) {
                            parameterName = StringSlicer.SliceFrom(parameterName, 1);
                        }

                        if (StringComparisons.EqualsIgnoreCase(candidateName, parameterName)) {
                            value = candidate.GetOriginalValue();
                            dataType = candidate.GetDataType();
                            break;
                        }
                    }
                }

                // The parsed name is kept, including any "@", even when the value came from a
                // parameter named differently.
                EvdeFen.Sql.QueryParameter resolvedParameter = new EvdeFen.Sql.QueryParameter(parameter.GetParameterName(), dataType, value);
                resolved.Add(resolvedParameter);
            }

            return resolved;
        }

        /// <summary>
        /// Prepares merge-join data for a SELECT with exactly one join, unless the context variable
        /// disable_merge_join is "yes" (case-insensitive). On success it stores the collected
        /// tables and columns and registers a result source for each master table that appears more
        /// than once.
        /// </summary>
        public void ApplyMergeJoin(EvdeFen.Sql.SqlStatement statement, IDataAccessor accessor) {
            if (!(statement is EvdeFen.Sql.SqlSelectStatement)) {
                return;
            }

            EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;

            if (!select.IsJoinQuery()) {
                return;
            }

            if (select.GetJoins().Size() > 1) {
                return;
            }

            if (StringComparisons.EqualsIgnoreCase(GetContextVariableValue("disable_merge_join"), "yes")) {
                return;
            }

            ItemCollection<EvdeFen.Sql.SqlTable> tables = new ItemCollection<EvdeFen.Sql.SqlTable>();
            KeyedMap<string, ItemCollection<EvdeFen.Sql.SqlColumn>> columns = new KeyedMap<string, ItemCollection<EvdeFen.Sql.SqlColumn>>();
            // Aliases are passed as null; none of the collecting methods reads them.
            CollectTables(this, tables, select.GetTable(), null, columns, accessor);
            System.Collections.Generic.HashSet<string> masterNames = new System.Collections.Generic.HashSet<string>();
            ItemEnumerator<EvdeFen.Sql.SqlTable> tableEnumerator = tables.GetItemEnumerator();

            try {
                while (tableEnumerator.MoveNext()) {
                    EvdeFen.Sql.SqlTable table = tableEnumerator.Current;

                    if (table.GetMetadata() != null && table.GetMetadata().isMaster) {
                        string tableName = table.GetName();

                        // A master table without a name stops the whole setup, so nothing is
                        // stored; the finally block still disposes the enumerator.
                        if (StringComparisons.IsBlank(tableName)) {
                            return;
                        }

                        masterNames.Add(tableName.ToLower());
                    }
                }
            } finally {
                if (tableEnumerator != null) {
                    ((System.IDisposable)tableEnumerator).Dispose();
                }
            }

            KeyedMap<string, int> counts = new KeyedMap<string, int>();

            // Counts plain tables whose name equals a master name. If the first collected table,
            // the root FROM table, does not match a master name, the method returns. So with two
            // or more distinct master names it always stops, and with one it goes on only when the
            // root table is that master table. Example: orders joined to orders, with orders as
            // master, gives tables [orders, orders] and counts {orders: 2}.
            foreach (string masterName in masterNames) {
                for (int i = 0; i < tables.GetCount(); i++) {
                    EvdeFen.Sql.SqlTable table = tables.ItemAt(i);

                    if (!table.IsNestedQueryTable() && !table.IsNestedJoinTable() && StringComparisons.EqualsIgnoreCase(masterName, table.GetName())) {
                        int count = counts.ContainsKey((object)masterName) ? counts.Get(masterName) + 1 : 1;
                        counts.Put(masterName, count);
                    } else if (i == 0) {
                        return;
                    }
                }
            }

            foreach (string key in counts.GetKeys()) {
                // Only repeated master tables get a source; one occurrence needs no grouping. The
                // count is passed to the placeholder, and CreateResultSource later reads it back
                // through GetLevel.
                if (counts.Get(key) > 1) {
                    if (resultSources == null) {
                        resultSources = new KeyedMap<string, IConvertingResultSet>();
                    }

                    resultSources.Put(key, (IConvertingResultSet)CountedResultSet.Create(counts.Get(key), options));
                }
            }

            // Reached even when no master table exists, in which case counts is empty and only the
            // table list and the (empty) column map are stored.
            mergeableTables = tables;
            mergeableColumns = columns;
        }

        public KeyedMap<object, KeyedMap<string, object>> GetTableLimits() {
            return tableLimits;
        }

        /// <summary>
        /// Null table or limit is ignored. The limit map is created on first use, and a later call
        /// for the same table overwrites the earlier limit.
        /// </summary>
        public void SetLimit(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlExpression limit) {
            if (table == null || limit == null) {
                return;
            }

            if (tableLimits == null) {
                tableLimits = new KeyedMap<object, KeyedMap<string, object>>();
            }

            KeyedMap<string, object> limits;

            if (tableLimits.ContainsKey((object)table)) {
                limits = tableLimits.Get((object)table);
            } else {
                limits = new KeyedMap<string, object>();
                tableLimits.Put((object)table, limits);
            }

            limits.Put("LIMIT", (object)limit);
        }

        /// <summary>
        /// Returns null when no limit map exists, the table has no entry, or the entry holds no
        /// "LIMIT" key.
        /// </summary>
        public EvdeFen.Sql.SqlExpression GetLimit(EvdeFen.Sql.SqlTable table) {
            if (tableLimits == null || !tableLimits.ContainsKey((object)table)) {
                return null;
            }

            KeyedMap<string, object> limits = tableLimits.Get((object)table);
            return limits.ContainsKey((object)"LIMIT") ? (EvdeFen.Sql.SqlExpression)limits.Get("LIMIT") : null;
        }

        public EvdeFen.Sql.IDataStatement GetInnerStatement() {
            return inner;
        }

        public EvdeFen.Sql.IDataConnection GetConnection() {
            return inner.GetConnection();
        }

        public string GetUserStatementId() {
            return inner.GetUserStatementId();
        }

        public EvdeFen.Sql.SQLQuery GetQuery() {
            return query;
        }

        public void SetQuery(EvdeFen.Sql.SQLQuery query) {
            this.query = query;
        }

        public EvdeFen.Sql.QueryParameterCollection GetQueryParameters() {
            return parameters;
        }

        public void SetQueryParameters(EvdeFen.Sql.QueryParameterCollection parameters) {
        }

        public void Close() {
        }

        public int GetTimeout() {
            return inner.GetTimeout();
        }

        public void SetTimeout(int timeout) {
            inner.SetTimeout(timeout);
        }

        public bool GetQueryPassThrough() {
            return inner.GetQueryPassThrough();
        }

        public void SetQueryPassThrough(bool passThrough) {
            inner.SetQueryPassThrough(passThrough);
        }

        /// <summary>
        /// Same object as GetInnerStatement: the statement this wrapper was built around, not the
        /// innermost one in the chain.
        /// </summary>
        public EvdeFen.Sql.IDataStatement GetOriginalStatement() {
            return inner;
        }

        public void SetContext(ExecutionContext context) {
            this.context = context;
        }

        public ExecutionContext GetContext() {
            return context;
        }

        public bool HasContext() {
            return context != null;
        }

        public void SetTable(EvdeFen.Sql.SqlTable table) {
            this.table = table;
        }

        /// <summary>
        /// Returns the table stored by SetTable; no other method in this class reads that field.
        /// </summary>
        public EvdeFen.Sql.SqlTable GetTable2() {
            return table;
        }

        /// <summary>
        /// Names are lowercased here and in GetSource, so lookups ignore case.
        /// </summary>
        public void SetSource(string name, IResultSetWriter source) {
            if (this.sources == null) {
                this.sources = new KeyedMap<string, IResultSetWriter>();
            }

            this.sources.Put(name.ToLower(), source);
        }

        private IResultSetWriter GetInnerSource(string name) {
            return inner is IStatementContext ? ((IStatementContext)inner).GetSource(name) : null;
        }

        /// <summary>
        /// Local sources win; otherwise the lookup is passed to the wrapped statement if it is a
        /// context, and so on down the chain, ending in null.
        /// </summary>
        public IResultSetWriter GetSource(string name) {
            if (this.sources == null) {
                return this.GetInnerSource(name);
            }

            name = name.ToLower();
            return this.sources.ContainsKey((object)name) ? this.sources.Get(name) : this.GetInnerSource(name);
        }

        public string[] GetContextVariableNames() {
            return inner.GetContextVariableNames();
        }

        public string GetContextVariableValue(string name) {
            return inner.GetContextVariableValue(name);
        }

        public void SetContextVariable(string name, string value) {
            inner.SetContextVariable(name, value);
        }

        /// <summary>
        /// Created lazily on top of the inner statement's store and then reused, so every caller of
        /// this wrapper shares one store.
        /// </summary>
        public EvdeFen.Sql.DataStatementStateStore GetStateStore() {
            if (stateStore == null) {
                stateStore = new EvdeFen.Sql.DataStatementStateStore(inner.GetStateStore());
            }

            return stateStore;
        }

        public ItemCollection<EvdeFen.Sql.SqlTable> GetMergeableTables() {
            return mergeableTables;
        }

        /// <summary>
        /// Case-insensitive lookup into the columns gathered by ApplyMergeJoin; returns null for a
        /// null name or an unknown table.
        /// </summary>
        public ItemCollection<EvdeFen.Sql.SqlColumn> GetMergeableColumns(string tableName) {
            if (tableName == null) {
                return null;
            }

            string key = tableName.ToLower();
            return mergeableColumns.ContainsKey((object)key) ? mergeableColumns.Get(key) : null;
        }

        /// <summary>
        /// Blank names and a wrapper with no registered sources both give null.
        /// </summary>
        public IConvertingResultSet GetResultSource(string name) {
            if (StringComparisons.IsBlank(name)) {
                return null;
            }

            string key = name.ToLower();
            return resultSources != null && resultSources.ContainsKey((object)key) ? resultSources.Get(key) : null;
        }

        /// <summary>
        /// Returns null for a table without a registered source. The first call for a table swaps
        /// the CountedResultSet placeholder for a GroupedResultSet over the given results, using
        /// the connection's conversion settings; later calls return that same grouped set and
        /// ignore their results argument.
        /// </summary>
        public IConvertingResultSet CreateResultSource(string name, EvdeFen.Sql.IResultSet results) {
            string key = name.ToLower();

            if (!resultSources.ContainsKey((object)key)) {
                return null;
            }

            IConvertingResultSet source = resultSources.Get(key);

            if (source is CountedResultSet) {
                // Assumes the connection returned by the wrapped statement is a ConnectionBase;
                // any other type makes this cast throw.
                source = new GroupedResultSet(((CountedResultSet)source).GetLevel(), results, new ValueConverter3(((ConnectionBase)GetConnection()).GetConversionSettings()), options);
                resultSources.Put(key, source);
            }

            return source;
        }
    }

    /// <summary>
    /// Modifier whose Modify returns true for every statement it is given, without changing it.
    /// </summary>
    internal sealed class AcceptAllModifier : EvdeFen.Sql.SqlModifier {
        protected override bool Modify(EvdeFen.Sql.SqlStatement statement) {
            return true;
        }

        public AcceptAllModifier() {
        }
    }

    /// <summary>
    /// Execution settings shared by the components in this file. Subclasses change merge, expansion
    /// and single-step settings through protected setters, and callers read them back through the
    /// public getters.
    /// </summary>
    internal abstract class ExecutionOptions {
        private bool flattenable;
        private bool preferred;
        private bool singleStep = false;
        /// <summary>
        /// Upper bound on rows. SetMaxRowCount can only lower it.
        /// </summary>
        private int maxRowCount = 150000;
        private bool mergeEnabled = false;
        private int mergeDepth = 0;
        private string joinAlias = null;
        /// <summary>
        /// Starts with INNER and RIGHT, added in the constructor. ConfigureMergeOptions can replace
        /// the whole list.
        /// </summary>
        private ItemCollection<EvdeFen.Sql.JoinType> allowedJoinTypes = new ItemCollection<EvdeFen.Sql.JoinType>();
        private bool outerJoinAllowed = false;
        private bool expansionAllowed = true;
        private bool wildcardEnabled = false;
        private int minSampleSize = 10;
        private int maxDepth = -1;
        private bool strictMode = false;
        private bool loggingEnabled = false;
        private bool caseFolded = false;
        private bool statsEnabled = false;
        private bool serializable = true;
        private bool batchMode = true;
        private int batchSize = 10;

        /// <summary>
        /// Fills the default allowed join types; OUTER-style joins are governed separately by
        /// outerJoinAllowed, which starts false.
        /// </summary>
        public ExecutionOptions() {
            allowedJoinTypes.Add(EvdeFen.Sql.JoinType.INNER);
            allowedJoinTypes.Add(EvdeFen.Sql.JoinType.RIGHT);
        }

        public virtual ExecutionOptions Clone() {
            return null;
        }

        protected virtual void SetSingleStep(bool singleStep) {
            this.singleStep = singleStep;
        }

        /// <summary>
        /// Same as ConfigureMergeOptions with a null alias, so any alias stored earlier is cleared.
        /// </summary>
        protected virtual void ApplyMergeOptions(bool enabled, int depth, ItemCollection<EvdeFen.Sql.JoinType> joinTypes) {
            ConfigureMergeOptions(enabled, depth, joinTypes, null);
        }

        /// <summary>
        /// A depth of zero or less is stored as 0, and a null join-type list keeps the current one.
        /// The alias is always overwritten, even with null.
        /// </summary>
        protected virtual void ConfigureMergeOptions(bool enabled, int depth, ItemCollection<EvdeFen.Sql.JoinType> joinTypes, string alias) {
            mergeEnabled = enabled;
            mergeDepth = depth > 0 ? depth : 0;

            if (joinTypes != null) {
                allowedJoinTypes = joinTypes;
            }

            joinAlias = alias;
        }

        protected virtual void SetExpansionAllowed(bool allowed) {
            expansionAllowed = allowed;
        }

        public bool IsSingleStep() {
            return this.singleStep;
        }

        public bool IsMergeEnabled() {
            return mergeEnabled;
        }

        public int GetMergeDepth() {
            return mergeDepth;
        }

        public string GetJoinAlias() {
            return joinAlias;
        }

        public ItemCollection<EvdeFen.Sql.JoinType> GetAllowedJoinTypes() {
            return allowedJoinTypes;
        }

        public bool IsOuterJoinAllowed() {
            return outerJoinAllowed;
        }

        /// <summary>
        /// Only values from 1 to 149999 are taken. Zero, negative numbers and anything from 150000
        /// up leave the current value, so SetMaxRowCount(200000) keeps 150000 and
        /// SetMaxRowCount(500) sets 500.
        /// </summary>
        public void SetMaxRowCount(int count) {
            if (count > 0 && count < 150000) {
                maxRowCount = count;
            }
        }

        public int GetMaxRowCount() {
            return maxRowCount;
        }

        public bool IsExpansionAllowed() {
            return expansionAllowed;
        }

        public bool IsWildcardEnabled() {
            return wildcardEnabled;
        }

        public int GetMinSampleSize() {
            return minSampleSize;
        }

        public int GetMaxDepth() {
            return maxDepth;
        }

        public bool IsStrictMode() {
            return strictMode;
        }

        public bool IsLoggingEnabled() {
            return loggingEnabled;
        }

        public bool IsCaseFolded() {
            return caseFolded;
        }

        public bool IsStatsEnabled() {
            return statsEnabled;
        }

        public bool IsFlattenable() {
            return this.flattenable;
        }

        public bool IsPreferred() {
            return preferred;
        }

        public bool IsSerializable() {
            return serializable;
        }

        public bool IsBatchMode() {
            return batchMode;
        }

        public int GetBatchSize() {
            return batchSize;
        }

        /// <summary>
        /// Single shared instance; callers that need their own settings use Clone on it.
        /// </summary>
        public static ExecutionOptions Default = new DefaultExecutionOptions();
    }

    internal sealed class DefaultExecutionOptions : ExecutionOptions {
        /// <summary>
        /// Returns a new object with the default field values, not a copy of this instance's
        /// current state.
        /// </summary>
        public override ExecutionOptions Clone() {
            return new DefaultExecutionOptions();
        }

        public DefaultExecutionOptions() {
        }
    }

    /// <summary>
    /// Expression node for a sub-query. It runs the query on demand through an IDataAccessor and
    /// caches the value that ReadResult produces. Subclasses decide how the statement is built,
    /// which result sets count as valid, and how a result set becomes a value.
    /// </summary>
    internal abstract class SubQueryExpressionBase : DerivedTableBase {
        private EvdeFen.Sql.SqlSubQueryExpression expression;
        private IDataAccessor accessor;
        private IQueryContext queryContext;
        private IValueNode cachedValue;
        private string alias;
        /// <summary>
        /// When false, ComputeValue drops the cache so every evaluation runs the query again.
        /// </summary>
        private bool cacheable;
        private bool optional;
        /// <summary>
        /// SQL of the last statement prepared for execution; it is used in the log line and the
        /// error message.
        /// </summary>
        private EvdeFen.Sql.SqlStatement statement;

        protected abstract ISubQuery CreateInstance(EvdeFen.Sql.SqlSubQueryExpression expression, string alias, IExpressionBase parent, bool optional, IDataAccessor accessor, IQueryContext queryContext);
        protected abstract bool IsValidResult(EvdeFen.Sql.IResultSet results);
        protected abstract IValueNode ReadResult(EvdeFen.Sql.IResultSet results);

        /// <summary>
        /// The alias is passed to the base class for both of its name arguments.
        /// </summary>
        internal SubQueryExpressionBase(EvdeFen.Sql.SqlSubQueryExpression expression, string alias, IExpressionBase parent, bool optional, bool cacheable, IDataAccessor accessor, IQueryContext queryContext) : base((EvdeFen.Sql.SqlExpression)expression, parent, alias, alias) {
            this.expression = expression;
            EvdeFen.Sql.IDataAccess access = accessor.CreateExecutor();

            try {
                // Walks the executor chain to the first IDataAccessor. Exceptions from GetNext are
                // swallowed, and if nothing is found the accessor passed in is used.
                while (access != null && !(access is IDataAccessor)) {
                    access = access.GetNext();
                }
            } catch (System.Exception) {
            }

            this.accessor = access == null ? accessor : (IDataAccessor)access;
            this.queryContext = queryContext;
            this.alias = alias;
            this.cacheable = cacheable;
            this.optional = optional;
        }

        private EvdeFen.Sql.MetaInfo CreateDefaultMetaInfo(int index, int dataType) {
            return new EvdeFen.Sql.MetaInfo(index, "", "", GetTableName(), GetTableName(), alias, alias, dataType, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null);
        }

        protected EvdeFen.Sql.MetaInfo CreateMetaInfo(int index, EvdeFen.Sql.ColumnInfo column) {
            return EvdeFen.Sql.MetaInfo.CreateFrom(index, GetTableName(), GetTableName(), alias, alias, column);
        }

        /// <summary>
        /// Default hook that ignores both arguments' types and returns the generic meta info with
        /// type code 16. Subclasses override it to describe real columns.
        /// </summary>
        protected virtual EvdeFen.Sql.MetaInfo GetMetaInfo2(int index, int dataType) {
            return this.CreateDefaultMetaInfo(index, 16);
        }

        /// <summary>
        /// Wraps the query around the statement source of the current query context. A null context
        /// runs the query on its own; a non-null one carries outer-row bindings.
        /// </summary>
        protected virtual IStatementContext PrepareStatement(EvdeFen.Sql.SqlQueryStatement query, ExecutionContext context) {
            return accessor.CreateWrappedStatement(queryContext.GetStatementSource(), new EvdeFen.Sql.SqlParser((EvdeFen.Sql.SqlStatement)query), null, context);
        }

        protected virtual bool ShouldRefresh(bool refresh) {
            return false;
        }

        /// <summary>
        /// Builds and logs the statement, executes it with the given row limit, and throws a driver
        /// error containing the rebuilt SQL when IsValidResult rejects the result.
        /// </summary>
        protected virtual EvdeFen.Sql.IResultSet ExecuteSubQuery(bool refresh, int limit) {
            IStatementContext prepared = BuildStatement();
            statement = prepared.GetQuery().GetQuery().GetStatement();
            IStatementLogger logger = ExecModel.GetTracer((EvdeFen.Sql.IDataStatement)queryContext.GetStatementSource());
            logger.LogOperation("Preparing to execute correlated or scalar sub-query:\n\t" + statement, LogLevel.Info);
            EvdeFen.Sql.IResultSet results = accessor.ExecuteRecursive(prepared, limit, false);

            if (!this.CheckResult(results)) {
                EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
                string sql = builder.Build(statement);
                throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("Sub-query result is wrong or not supported: " + sql));
            }

            return results;
        }

        protected IQueryContext GetQueryContext() {
            return queryContext;
        }

        /// <summary>
        /// Returns the cached value unless ShouldRefresh says otherwise. The cache is cleared
        /// before running, so a failed execution leaves it empty and the next call tries again.
        /// </summary>
        protected IValueNode GetCachedResult(bool refresh) {
            if (this.cachedValue != null && !ShouldRefresh(refresh)) {
                return this.cachedValue;
            }

            this.cachedValue = null;
            EvdeFen.Sql.IResultSet results = null;

            try {
                results = ExecuteSubQuery(refresh, queryContext.GetEffectiveLimit());
                this.cachedValue = ConvertResult(results);
                return this.cachedValue;
            } finally {
                // Results are closed here when ShouldCloseResult returns false, which is the
                // default. A subclass that returns true keeps them open.
                if (results != null && !this.ShouldCloseResult()) {
                    results.Close();
                }
            }
        }

        public virtual bool ShouldCloseResult() {
            return false;
        }

        public override int GetSentinel() {
            // -99 is returned while nothing has been computed or after ReleaseBase.
            return this.cachedValue != null ? this.cachedValue.GetSentinel() : -99;
        }

        public override bool IsOptional() {
            // Optional when either the parent chain is optional or this node was created as
            // optional.
            return GetParent() != null && GetParent().IsOptional() || optional;
        }

        public override void BindArguments(IOperand source, IOperand target) {
        }

        public override ItemCollection<IOperand> GetChildRows() {
            return null;
        }

        public override bool IsConstant() {
            return true;
        }

        public override int CompareWith(IValueNode other, IQueryContext context) {
            try {
                // Two sub-query nodes compare equal (0) only when they wrap the very same source
                // expression object; every other case, including exceptions, gives -1.
                return other is SubQueryExpressionBase && (object)this.GetSourceExpression() == (object)((SubQueryExpressionBase)other).GetSourceExpression() ? 0 : -1;
            } catch (System.Exception) {
                return -1;
            }
        }

        public override void ReleaseBase() {
            this.cachedValue = null;
        }

        public override void Prepare(IQueryContext context) {
        }

        /// <summary>
        /// Each call either reuses the cached value or runs the query; the arguments are not used
        /// here.
        /// </summary>
        public override IValueNode ComputeValue(IExpressionCollection arguments) {
            if (!cacheable) {
                this.cachedValue = null;
            }

            return GetCachedResult(false);
        }

        public override IValueNode EvaluateValue(IExpressionCollection arguments) {
            return ComputeValue(arguments);
        }

        /// <summary>
        /// The copy gets the accessor resolved in this constructor, which the new constructor
        /// searches again from its executor.
        /// </summary>
        protected override ISubQuery CreateCopy() {
            return CreateInstance(this.expression, alias, GetParent(), optional, accessor, queryContext);
        }

        /// <summary>
        /// Falls back to the generic meta info when the subclass hook throws or returns null.
        /// </summary>
        public override EvdeFen.Sql.MetaInfo GetMetaInfo(int index, int dataType) {
            EvdeFen.Sql.MetaInfo info = null;

            try {
                info = GetMetaInfo2(index, dataType);
            } catch (System.Exception) {
            }

            return info == null ? this.CreateDefaultMetaInfo(index, 16) : info;
        }

        private IStatementContext BuildStatement() {
            return PrepareStatement(this.expression.GetQuery(), null);
        }

        private bool CheckResult(EvdeFen.Sql.IResultSet results) {
            return IsValidResult(results);
        }

        private IValueNode ConvertResult(EvdeFen.Sql.IResultSet results) {
            return ReadResult(results);
        }
    }

    /// <summary>
    /// Sub-query that can refer to columns of an outer row through context items. It counts as
    /// cacheable only when it has no such items, and it yields True when its query returns at least
    /// one row and False otherwise.
    /// </summary>
    internal class CorrelatedSubQuery : SubQueryExpressionBase {
        /// <summary>
        /// Only set when there are no context items; it then holds a single dummy formula column,
        /// so GetChildRows never returns an empty list for this node.
        /// </summary>
        private ItemCollection<IOperand> placeholders;
        private ExecutionContext context;

        public CorrelatedSubQuery(ItemCollection<ContextItem> items, EvdeFen.Sql.SqlSubQueryExpression expression, string alias, IExpressionBase parent, bool optional, IDataAccessor accessor, IQueryContext queryContext) : base(expression, alias, parent, optional, items == null || items.GetCount() == 0, accessor, queryContext) {
            context = new ExecutionContext(items);
            // Each item's parent is redirected to this node before the item is attached to it. The
            // loop reads items without a null check, so a caller must pass a collection.
            ItemEnumerator<ContextItem> enumerator = items.GetItemEnumerator();

            try {
                while (enumerator.MoveNext()) {
                    IJoinCondition item = enumerator.Current;
                    IExpressionBase itemParent = item.GetParent();

                    if (itemParent != null) {
                        itemParent.BindArguments(item, this);
                    }

                    item.AttachTo(this);
                }
            } finally {
                if (enumerator != null) {
                    ((System.IDisposable)enumerator).Dispose();
                }
            }

            if (items.GetCount() == 0) {
                placeholders = new ItemCollection<IOperand>();
                placeholders.Add(new FormulaColumnNode(new EvdeFen.Sql.SqlFormulaColumn("dummy", new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression>()), (IExpressionBase)this, EvdeFen.Sql.SqlTable.CreateBuilder("dummy").Build()));
            }
        }

        /// <summary>
        /// New list holding the same item objects, used so a copy of this node does not share the
        /// original's list.
        /// </summary>
        protected ItemCollection<ContextItem> CopyTables() {
            ItemCollection<ContextItem> copy = new ItemCollection<ContextItem>();
            ItemEnumerator<ContextItem> enumerator = context.GetItems().GetItemEnumerator();

            try {
                while (enumerator.MoveNext()) {
                    copy.Add(enumerator.Current);
                }
            } finally {
                if (enumerator != null) {
                    ((System.IDisposable)enumerator).Dispose();
                }
            }

            return copy;
        }

        /// <summary>
        /// Only acts when the target is a join condition. The rebinding is passed to every context
        /// item, and the first placeholder that is the source object is replaced by the target.
        /// </summary>
        public override void BindArguments(IOperand source, IOperand target) {
            if (!(target is IJoinCondition)) {
                return;
            }

            ItemCollection<ContextItem> items = context.GetItems();

            for (int i = 0; i < items.GetCount(); i++) {
                ContextItem item = items.ItemAt(i);
                item.BindArguments(source, target);
            }

            if (placeholders != null) {
                for (int i = 0; i < placeholders.GetCount(); i++) {
                    if ((object)source == (object)placeholders.ItemAt(i)) {
                        placeholders.SetAt(i, target);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// With no context items the placeholder list is returned. Otherwise a fresh list of the
        /// items, cast to join conditions, is built on each call.
        /// </summary>
        public override ItemCollection<IOperand> GetChildRows() {
            if (context.GetItems().GetCount() <= 0) {
                return placeholders;
            }

            ItemCollection<IOperand> rows = new ItemCollection<IOperand>();
            ItemEnumerator<ContextItem> enumerator = context.GetItems().GetItemEnumerator();

            try {
                while (enumerator.MoveNext()) {
                    rows.Add((IJoinCondition)enumerator.Current);
                }
            } finally {
                if (enumerator != null) {
                    ((System.IDisposable)enumerator).Dispose();
                }
            }

            return rows;
        }

        protected override ISubQuery CreateInstance(EvdeFen.Sql.SqlSubQueryExpression expression, string alias, IExpressionBase parent, bool optional, IDataAccessor accessor, IQueryContext queryContext) {
            return new CorrelatedSubQuery(CopyTables(), expression, alias, parent, optional, accessor, queryContext);
        }

        public override bool IsCached() {
            return true;
        }

        /// <summary>
        /// Passes the query context to the execution context so outer-column values can be resolved
        /// when the query runs.
        /// </summary>
        public override void Prepare(IQueryContext queryContext) {
            base.Prepare(queryContext);
            context.SetQueryContext(queryContext);
        }

        /// <summary>
        /// Binds the current outer-row arguments before evaluating. With context items the node is
        /// not cacheable, so the query runs again with the new bindings.
        /// </summary>
        public override IValueNode ComputeValue(IExpressionCollection arguments) {
            context.Bind(arguments);
            return base.ComputeValue(arguments);
        }

        protected override IStatementContext PrepareStatement(EvdeFen.Sql.SqlQueryStatement query, ExecutionContext executionContext) {
            if (context == null || context.GetItems() == null || context.GetItems().GetCount() == 0) {
                return base.PrepareStatement(query, null);
            }

            // Rewrites a clone so the stored expression keeps its outer-column references for
            // later evaluations.
            OuterColumnRewriter rewriter = new OuterColumnRewriter(context);
            EvdeFen.Sql.SqlQueryStatement copy = (EvdeFen.Sql.SqlQueryStatement)query.Clone();
            rewriter.Modify(new EvdeFen.Sql.SqlParser((EvdeFen.Sql.SqlStatement)copy));

            // If every outer column could be replaced, the rewritten query runs with no execution
            // context. Otherwise the original query runs with the context, which supplies the
            // bindings.
            if (rewriter.AllColumnsReplaced()) {
                return base.PrepareStatement(copy, null);
            }

            return base.PrepareStatement(query, context);
        }

        /// <summary>
        /// Any non-null result set is accepted, including an empty one.
        /// </summary>
        protected override bool IsValidResult(EvdeFen.Sql.IResultSet results) {
            return results != null;
        }

        /// <summary>
        /// Reads at most one row: True if Next finds a row, False if the set is empty.
        /// </summary>
        protected override IValueNode ReadResult(EvdeFen.Sql.IResultSet results) {
            return results.Next() ? ResultState.True : ResultState.False;
        }
    }
}
