/*
 * Builds rewritten query statements: CreateFor picks a StatementRewriter subclass from the
 * analyzer's operation rank, and GetStatement asks that subclass for its statement once and caches
 * it. The static helpers serve the subclasses. They resolve formula functions through the
 * connection's function resolver, wrap a select in an aliased outer select, collect columns that
 * may be pushed into a nested query, and hand out numbered aliases.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
    internal abstract class StatementRewriter {
        private readonly SqlQueryAnalyzer analyzer;
        private SqlQueryStatement cachedStatement;
        protected abstract SqlQueryStatement CreateStatement(SqlQueryAnalyzer queryAnalyzer, IStatementContext context);
        public StatementRewriter(SqlQueryAnalyzer queryAnalyzer) { analyzer = queryAnalyzer; }
        /// <summary>
        /// Builds the statement on the first call and returns that same object afterwards, ignoring
        /// any later context. A null result is not cached, so CreateStatement runs again on the
        /// next call.
        /// </summary>
        public SqlQueryStatement GetStatement(IStatementContext context) {
            if (cachedStatement == null) {
                cachedStatement = BuildStatement(context);
            }
            return cachedStatement;
        }
        /// <summary>
        /// Traces the created statement at DEBUG level through the context's tracer, and logs
        /// nothing when the subclass returns null.
        /// </summary>
        private SqlQueryStatement BuildStatement(IStatementContext context) {
            SqlQueryStatement statement = CreateStatement(analyzer, context);
            if (statement != null) {
                IStatementLogger logger = ExecModel.GetTracer(context);
                logger.LogOperation("Mocking statement created by " + this + " : " + statement, LogLevel.DEBUG);
            }
            return statement;
        }
        public virtual bool IsPassThrough() { return false; }
    protected static IFunction ResolveFunction(SqlFormulaColumn column, SqlQueryAnalyzer queryAnalyzer) {
            IFunctionResolver resolver = GetFunctionResolver(queryAnalyzer);
            return resolver.ResolveFunction(column, false);
        }
        protected static IFunctionResolver GetFunctionResolver(SqlQueryAnalyzer queryAnalyzer) {
            SqlStatement statement = queryAnalyzer.GetStatement2();
            IDataConnection connection = queryAnalyzer.GetOptions();
            return connection.GetFunctionResolver(statement);
        }
        /// <summary>
        /// Produces an outer select whose only column is a wildcard over the aliased inner select,
        /// with the given limit expression.
        /// </summary>
        internal static SqlSelectStatement WrapInNestedSelect(SqlSelectStatement select, string alias, SqlExpression limit) {
            return BuildNestedSelect(select, alias, limit, new SqlCollection<SqlColumn>());
        }
        /// <summary>
        /// Inserts the wildcard at position 0 of the caller's columns collection, so that
        /// collection changes and becomes the outer select list. The wildcard refers to a clone of
        /// the nested table, not the instance set on the outer select. The outer select reuses the
        /// inner select's dialect processor.
        /// </summary>
        internal static SqlSelectStatement BuildNestedSelect(SqlSelectStatement select, string alias, SqlExpression limit, SqlCollection<SqlColumn> columns) {
            SqlTable table = SqlTable.CreateNestedQueryBuilder(select).SetAlias(alias).Build();
            SqlColumn wildcard = new SqlWildcardColumn((SqlTable)table.Clone());
            columns.Add(0, wildcard);
            SqlSelectStatement nested = new SqlSelectStatement(select.GetDialectProcessor());
            nested.SetColumns(columns);
            nested.SetTable(table);
            nested.SetLimitExpr(limit);
            return nested;
        }
        /// <summary>
        /// Walks an expression tree, adds every column that may be pushed into a nested query, and
        /// returns whether the expression itself is pushable. Literal values and sub-queries are
        /// never pushable and add nothing.
        /// </summary>
        protected static bool CollectPushableColumns(SqlExpression expression, ItemCollection<object> blockers, SqlCollection<SqlColumn> columns, SqlQueryAnalyzer queryAnalyzer, bool check) {
            bool pushable;
            if (expression is SqlValueExpression || expression is SqlSubQueryExpression) {
                return false;
            }
            pushable = true;
            // When check is set, the expression is rejected if FindReference returns the default
            // MatchResult for any blocker. A formula must also resolve to a server-side function.
            // Without check, the expression counts as pushable.
            if (check) {
                if (blockers != null) {
                    ItemEnumerator<object> enumerator = blockers.GetItemEnumerator();

                    try {
                        while (enumerator.MoveNext()) {
                            object item = enumerator.get_Current();
                            if (SqlQueryAnalyzer.FindReference(expression, item) == default(SqlQueryAnalyzer.MatchResult)) {
                                pushable = false;
                                break;
                            }
                        }
                    } finally {
                        if (enumerator != null) {
                            ((IDisposable)enumerator).Dispose();
                        }
                    }
                }
                if (pushable && expression is SqlFormulaColumn) {
                    IFunction function = ResolveFunction((SqlFormulaColumn)expression, queryAnalyzer);
                    if (!function.IsServerSideFunction()) {
                        pushable = false;
                    }
                }
            }
            // A pushable column is collected whole, and its parts are not visited.
            if (pushable && expression is SqlColumn) {
                columns.Add((SqlColumn)expression);
                return true;
            }
            // Other nodes pass check = !pushable to their children. Below a node that failed its
            // own check, every child is checked. Below a node that was accepted without being a
            // column, the children are collected unchecked. The children's results never change
            // this node's result.
            if (expression is SqlFormulaColumn) {
                SqlCollectionEnum<SqlExpression> parameters = ((SqlFormulaColumn)expression).GetParameters().GetEnumerator();

                try {
                    while (parameters.MoveNext()) {
                        SqlExpression parameter = parameters.Current;
                        CollectPushableColumns(parameter, blockers, columns, queryAnalyzer, !pushable);
                    }
                } finally {
                    if (parameters != null) {
                        ((IDisposable)parameters).Dispose();
                    }
                }
            }
            else {
                if (expression is SqlCondition) {
                    SqlCondition condition = (SqlCondition)expression;
                    CollectPushableColumns(condition.GetLeft(), blockers, columns, queryAnalyzer, !pushable);
                    CollectPushableColumns(condition.GetRight(), blockers, columns, queryAnalyzer, !pushable);
                }
                else {
                    if (expression is SqlCriteria) {
                        SqlCriteria criteria = (SqlCriteria)expression;
                        CollectPushableColumns(criteria.GetLeft(), blockers, columns, queryAnalyzer, !pushable);
                        CollectPushableColumns(criteria.GetRight(), blockers, columns, queryAnalyzer, !pushable);
                    }
                    else {
                        if (expression is SqlConditionNot) {
                            CollectPushableColumns(((SqlConditionNot)expression).GetCondition(), blockers, columns, queryAnalyzer, !pushable);
                        }
                        else {
                            if (expression is SqlExpressionList) {
                                SqlExpression[] items = ((SqlExpressionList)expression).GetExprList();
                                int index = 0;

                                while (index < items.Length) {
                                    SqlExpression item = items[index];
                                    CollectPushableColumns(item, blockers, columns, queryAnalyzer, !pushable);
                                    index++;
                                }
                            }
                        }
                    }
                }
            }
            return pushable;
        }
        /// <summary>
        /// Maps the analyzer's operation rank to the rewriter subclass for that rank; any rank not
        /// listed gets a SqlColumnRewriter.
        /// </summary>
        public static StatementRewriter CreateFor(SqlQueryAnalyzer queryAnalyzer) {
            switch (queryAnalyzer.GetRank()) {
                case OperationRank.NoTableSelectListItem:
                    return new EmptySelectListRewriter(queryAnalyzer);
                case OperationRank.Where:
                    return new SimpleJoinFlattener(queryAnalyzer);
                case OperationRank.Join:
                    return new JoinFlattener(queryAnalyzer);
                case OperationRank.Grouping:
                    return new GroupByRewriter(queryAnalyzer);
                case OperationRank.Having:
                    return new HavingRewriter(queryAnalyzer);
                case OperationRank.OrderBy:
                    return new OrderPushdownRewriter(queryAnalyzer);
                case OperationRank.Offset:
                    return new LimitValueRewriter(queryAnalyzer);
                case OperationRank.Limit:
                    return new NestedLimitRewriter(queryAnalyzer);
                case OperationRank.SubSelect:
                    return new PassThroughRewriter(queryAnalyzer);
                case OperationRank.Union:
                    return new AlternateRewriter(queryAnalyzer);
                case OperationRank.SelectListItem:
                    return new ServerSideFormulaRewriter(queryAnalyzer);
                case OperationRank.Full:
                    return new ChildColumnRewriter(queryAnalyzer);
                default:
                    return new SqlColumnRewriter(queryAnalyzer);
            }
        }
        /// <summary>
        /// Shared by all rewriters, so aliases stay distinct across statements: NextAlias("t")
        /// gives t1000, then t1001.
        /// </summary>
        private static int aliasCounter = 1000;
        public static string NextAlias(string prefix) {
            return prefix + aliasCounter++;
        }
    }
}
