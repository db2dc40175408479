/*
 * Evaluates a SELECT by walking its parsed tree and marking the result Partial wherever a part
 * reads columns with either of two data type codes, then combines that verdict with an optional
 * inner evaluator. CanExecute resets the per-call state under a lock, VisitQuery opens a level for
 * each query or subquery, and the Check methods descend through columns, tables, joins,
 * conditions, grouping, ordering and HAVING, recording failing parts by clause rank. Column
 * metadata is fetched lazily from the connection once per level and kept on a stack. MergeResult
 * folds a Partial inner result into the same collections and returns the shared result.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
    internal class CacheCompatibilityEvaluator : IQueryEvaluation {
        /// <summary>
        /// Guards the per-call fields below, which CanExecute(IDataStatement) resets and fills on
        /// every call, so two evaluations on one instance cannot mix their findings.
        /// </summary>
        private readonly object syncRoot = new object();

        /// <summary>
        /// Set only when SetConnection receives a DataConnection; other connection types leave the
        /// previous value. It supplies table metadata through ExecuteStatementCache and backs
        /// statements built by CanExecute(SQLQuery).
        /// </summary>
        private DataConnection connection;

        private readonly IQueryEvaluation inner;

        /// <summary>
        /// The query level currently being checked; unqualified columns resolve against its main
        /// table.
        /// </summary>
        private SqlQueryStatement statement;

        /// <summary>
        /// Created fresh on each call as Complete; any failing check switches it to Partial, and
        /// this same object is returned.
        /// </summary>
        private QueryEvaluationResult result;

        /// <summary>
        /// With the next field, this holds everything flagged in the current call, the second
        /// grouped by the clause rank where it failed; MergeResult attaches both only to a result
        /// that is not Complete.
        /// </summary>
        private ItemCollection<object> unsupportedElements;

        private KeyedMap<OperationRank, ItemCollection<object>> unsupportedOperations;

        /// <summary>
        /// Holds one slot per open query level: null until the first column lookup at that level
        /// replaces it with the table-name-to-columns map for that statement.
        /// </summary>
        private NodeStack<KeyedMap<string, ColumnCollection>> tableColumns;

        public CacheCompatibilityEvaluator(IQueryEvaluation inner) {
            this.inner = inner;
            this.tableColumns = new NodeStack<KeyedMap<string, ColumnCollection>>();
        }

        /// <summary>
        /// The inner evaluator receives every connection, while this instance keeps it only if it
        /// is a DataConnection.
        /// </summary>
        public void SetConnection(IDataConnection conn) {
            if (inner != null) {
                inner.SetConnection(conn);
            }

            if (conn is DataConnection) {
                connection = (DataConnection) conn;
            }
        }

        /// <summary>
        /// Wraps the query in a statement bound to the stored connection, which is null until
        /// SetConnection receives a DataConnection, and evaluates it through the overload below.
        /// </summary>
        public virtual IQueryEvaluationResult CanExecute(SQLQuery query) {
            IQueryEvaluationResult ret
                = this.CanExecute(new DataStatementBase(this.connection, query));
            return ret;
        }

        public virtual IQueryEvaluationResult CanExecute(IDataStatement dataStatement) {
            lock (syncRoot)
            {
                // get reference to the query message
                SQLQuery query = dataStatement.GetQuery();
                // Per-call state is rebuilt here so findings from an earlier call never leak into
                // this one; holding the lock keeps this reset and the walk together.
                unsupportedElements = new ItemCollection<object>();
                unsupportedOperations = new KeyedMap<OperationRank, ItemCollection<object>>();
                this.result = new QueryEvaluationResult(ResultInfo.Complete);

                // check to see if this is a SELECT
                if (query.GetCommandType() == 1) {
                    SqlParser parser = query.GetQuery();
                    // A parser without a SELECT node skips the walk, so the result stays Complete
                    // unless the inner evaluator reports Partial.
                    if (parser.GetSelect() != null) {
                        this.VisitQuery(parser.GetSelect());
                    }

                    IQueryEvaluationResult innerResult = null;
                    if (this.inner != null) {
                        // The inner evaluator checks the same statement and its findings are
                        // merged, so a part counts as unsupported if either evaluator flags it.
                        innerResult = this.inner.CanExecute(dataStatement);
                    }

                    return this.MergeResult(innerResult);
                }
                // otherwise we'll just pass it on to the delegate
                else {
                    // Without an inner evaluator this is handled as in CanExecuteCUD.
                    if (this.inner == null) {
                        return new QueryEvaluationResult(ResultInfo.Complete);
                    }
                    return this.inner.CanExecute(dataStatement);
                }
            }
        }

        /// <summary>
        /// CUD commands are not walked here; the inner evaluator decides, or the answer is Complete
        /// without one.
        /// </summary>
        public virtual IQueryEvaluationResult CanExecuteCUD(SQLQuery query) {
            if (inner != null) {
                return inner.CanExecuteCUD(query);
            } else {
                return new QueryEvaluationResult(ResultInfo.Complete);
            }
        }

        public virtual IDataConnection GetConnection() {
            return inner.GetConnection();
        }

        /*
         *  priv methods
         */
        private IQueryEvaluationResult MergeResult(IQueryEvaluationResult innerResult) {
            // Only a Partial inner result contributes: its elements are appended and its
            // operations merged rank by rank. Example: ours {Join: [j2]} with inner {Join: [j1],
            // Where: [c]} gives {Join: [j2, j1], Where: [c]}, and the result becomes Partial.
            if (innerResult != null
                && innerResult.GetResultInfo() == ResultInfo.Partial
                ) {
                ItemCollection<object> elements = innerResult.GetUnsupportedElements();
                if (elements != null
                    && elements.GetCount() > 0
                    ) {
                    unsupportedElements.AddAll(elements);
                }

                KeyedMap<OperationRank, ItemCollection<object>> operations = innerResult.GetUnsupportedOperations();
                if (operations != null
                    && operations.GetCount() > 0
                    ) {
                    IValueHolder keys = operations.GetKeys();

                    // A rank already present gets the inner items appended; a new rank is put with
                    // the inner collection for that rank.
                    for (; keys.HasNext(); ) {
                        OperationRank rank = (OperationRank) keys.Next();
                        if (unsupportedOperations.ContainsKey(rank)) {
                            ItemCollection<object> existing = unsupportedOperations.Get(rank);
                            existing.AddAll(operations.Get(rank));
                        } else {
                            unsupportedOperations.Put(rank, operations.Get(rank));
                        }
                    }
                }

                if (this.result.GetResultInfo() != ResultInfo.Partial) {
                    this.result.SetResultInfo(ResultInfo.Partial);
                }
            }

            // Collections are set here only for a non-Complete outcome, so a Complete result is
            // returned without them being set by this call.
            if (this.result.GetResultInfo() == ResultInfo.Partial
                || this.result.GetResultInfo() == ResultInfo.None
                ) {
                this.result.SetUnsupportedElements(unsupportedElements);
                this.result.SetUnsupportedOperations(unsupportedOperations);
            }

            return this.result;
        }

        /// <summary>
        /// Opens a level for a query or subquery: it pushes an empty metadata slot so lookups at
        /// this level fetch columns for this statement, and pops it in finally even if a check
        /// throws.
        /// </summary>
        private void VisitQuery(SqlQueryStatement query) {
            // The field is set for this level and restored when the visit ends, so after a
            // subquery it refers to the outer query again.
            SqlQueryStatement previous = this.statement;
            this.statement = query;
            tableColumns.Push(null);

            try {
                this.CheckQuery(query);
            } finally {
                tableColumns.Pop();
                this.statement = previous;
            }
        }

        /// <summary>
        /// Checks one level in a fixed order (select list, DISTINCT columns, tables, joins, WHERE,
        /// GROUP BY, ORDER BY, HAVING), setting the shared result to Partial and recording each
        /// failing part under its clause rank. Failures inside nested subqueries are recorded by
        /// their own visits.
        /// </summary>
        private void CheckQuery(SqlQueryStatement query) {
            // Both union branches are visited as separate levels, and the union's own columns,
            // table and clauses are then still checked at this level.
            if (query is SqlSelectUnionStatement) {
                SqlSelectUnionStatement union = (SqlSelectUnionStatement) query;
                this.VisitQuery(union.GetLeft());
                this.VisitQuery(union.GetRight());
            }

            foreach (SqlColumn column in query.GetColumns()) {
                if (this.CheckSelectColumn(column) == false) {
                    this.result.SetResultInfo(ResultInfo.Partial);
                    this.AddUnsupportedOperation(column, OperationRank.SelectListItem);
                }
            }

            // With DISTINCT, a column that fails CheckColumn is the one recorded, as in the other
            // checks.
            if (query.IsDistinct()) {
                // Example: in SELECT DISTINCT COUNT(*) FROM Orders every column of orders is
                // type-checked, and a single column with code 16 or 23 records the COUNT column
                // under SelectListItem.
                foreach (SqlColumn column in query.GetColumns()) {
                    if (this.CheckColumn(column) == false) {
                        this.result.SetResultInfo(ResultInfo.Partial);
                        this.AddUnsupportedOperation(column, OperationRank.SelectListItem);
                    }
                }
            }

            // A SELECT may list several tables; other statement kinds are checked through their
            // single table. A failing table, such as one whose nested join condition fails, is
            // recorded under SubSelect.
            if (query is SqlSelectStatement) {
                foreach (SqlTable table in ((SqlSelectStatement) query).GetTables()) {
                    if (this.CheckTable(table) == false) {
                        this.result.SetResultInfo(ResultInfo.Partial);
                        this.AddUnsupportedOperation(table, OperationRank.SubSelect);
                    }
                }
            } else {
                if (this.CheckTable(query.GetTable()) == false) {
                    this.result.SetResultInfo(ResultInfo.Partial);
                    this.AddUnsupportedOperation(query.GetTable(), OperationRank.SubSelect);
                }
            }

            SqlCollection<SqlJoin> joins = query.GetJoins();
            if (joins != null) {
                foreach (SqlJoin join in joins) {
                    if (this.CheckJoin(join) == false) {
                        this.result.SetResultInfo(ResultInfo.Partial);
                        this.AddUnsupportedOperation(join, OperationRank.Join);
                    }
                }
            }

            // When any operand fails, the whole WHERE tree is recorded as one item rather than the
            // single failing comparison.
            SqlConditionNode criteria = query.GetCriteria();
            if (criteria != null) {
                if (this.CheckCondition(criteria) == false) {
                    this.result.SetResultInfo(ResultInfo.Partial);
                    this.AddUnsupportedOperation(criteria, OperationRank.Where);
                }
            }

            SqlCollection<SqlExpression> groupBy = query.GetGroupBy();
            if (groupBy != null) {
                foreach (SqlExpression expression in groupBy) {
                    if (this.CheckGroupBy(expression) == false) {
                        this.result.SetResultInfo(ResultInfo.Partial);
                        this.AddUnsupportedOperation(expression, OperationRank.Grouping);
                    }
                }
            }

            SqlCollection<SqlOrderSpec> orderBy = query.GetOrderBy();
            if (orderBy != null) {
                foreach (SqlOrderSpec orderSpec in orderBy) {
                    if (this.CheckOrderSpec(orderSpec) == false) {
                        this.result.SetResultInfo(ResultInfo.Partial);
                        this.AddUnsupportedOperation(orderSpec, OperationRank.OrderBy);
                    }
                }
            }

            // HAVING is recorded with no item, so the Having rank gets an entry while the element
            // list gains nothing.
            if (query is SqlSelectStatement
                && ((SqlSelectStatement) query).GetHavingClause() != null
                ) {
                if (this.CheckHaving(((SqlSelectStatement) query).GetHavingClause()) == false) {
                    this.result.SetResultInfo(ResultInfo.Partial);
                    this.AddUnsupportedOperation(null, OperationRank.Having);
                }
            }
        }

        /// <summary>
        /// Returns false when the column reads data of an unsupported type code. For COUNT-style
        /// and CASE formulas, a wildcard parameter tests every column of its table, while the first
        /// column parameter returns its own check at once, leaving later parameters unexamined.
        /// Other formulas and subquery columns return true, with the subquery visited for its own
        /// findings; a general column missing from the metadata also returns true.
        /// </summary>
        private bool CheckColumn(SqlColumn column) {
            if (column is SqlFormulaColumn) {
                SqlFormulaColumn formula = (SqlFormulaColumn) column;
                if (this.IsCountOrCaseFunction(formula)) {
                    SqlCollection<SqlExpression> parameters = formula.GetParameters();
                    foreach (SqlExpression parameter in parameters) {
                        if (parameter is SqlWildcardColumn) {
                            SqlTable table = column.GetTable();
                            if (table == null) {
                                table = this.statement.GetTable();
                            }

                            ColumnCollection columns = this.GetTableColumns(table);
                            if (columns != null) {
                                for (int i = 0; i < columns.GetCount(); i++) {
                                    // AddItem(i) is read as the type code of the i-th column.
                                    if (this.IsUnsupportedType(columns.AddItem(i))) {
                                        return false;
                                    }
                                }
                            }
                        } else if (parameter is SqlColumn) {
                            return this.CheckColumn((SqlColumn) parameter);
                        }
                    }
                }
            } else if (column is SqlSubQueryColumn) {
                SqlExpression expression = column.GetExpr();
                if (expression is SqlSubQueryExpression) {
                    SqlSubQueryExpression subQuery = (SqlSubQueryExpression) expression;
                    this.VisitQuery(subQuery.GetQuery());
                }
            } else if (column is SqlGeneralColumn) {
                ColumnInfo info = this.GetColumnInfo(column);
                if (info != null && this.IsUnsupportedType(info.GetDataType())) {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Always returns true: general columns are accepted without a lookup, and other columns go
        /// to CheckColumn only so that their nested subqueries get visited, with its verdict
        /// ignored.
        /// </summary>
        private bool CheckSelectColumn(SqlColumn column) {
            if (column is SqlGeneralColumn) {
                return true;
            }

            this.CheckColumn(column);
            return true;
        }

        /// <summary>
        /// A derived table is visited as its own level, and its findings reach the shared result
        /// without failing this table; only a nested join's condition decides the return. A null
        /// table passes.
        /// </summary>
        private bool CheckTable(SqlTable table) {
            if (table != null) {
                if (table.GetQuery() != null) {
                    SqlQueryStatement query = table.GetQuery();
                    this.VisitQuery(query);
                }

                // The nested join is tested, and its own condition is the one checked.
                if (table.GetNestedJoin() != null) {
                    SqlJoin join = table.GetNestedJoin().GetJoin();
                    SqlConditionNode condition = join.GetCondition();
                    return this.CheckCondition(condition);
                }
            }

            return true;
        }

        private bool CheckJoin(SqlJoin join) {
            if (join == null) {
                return true;
            }

            SqlConditionNode condition = join.GetCondition();
            return this.CheckCondition(condition);
        }

        /// <summary>
        /// Recursively checks a condition tree: binary condition nodes need both sides to pass, NOT
        /// passes through, and criteria nodes check both operands. EXISTS and IN (SELECT) visit
        /// their subquery as a new level but return true here, and any other expression, null
        /// included, passes.
        /// </summary>
        private bool CheckCondition(SqlExpression expression) {
            if (expression is SqlCondition) {
                SqlCondition condition = (SqlCondition) expression;
                // Both sides are evaluated before combining, so subqueries on the right are still
                // visited when the left side fails.
                bool left = this.CheckCondition(condition.GetLeft());
                bool right = this.CheckCondition(condition.GetRight());
                return left && right;
            }

            if (expression is SqlConditionNot) {
                return this.CheckCondition(((SqlConditionNot) expression).GetCondition());
            }

            if (expression is SqlConditionExists) {
                this.VisitQuery(((SqlConditionExists) expression).GetSubQuery());
            } else if (expression is SqlConditionInSelect) {
                this.VisitQuery(((SqlConditionInSelect) expression).GetRightQuery());
            } else if (expression is SqlCriteria) {
                SqlCriteria criteria = (SqlCriteria) expression;
                bool left = this.CheckOperand(criteria.GetLeft());
                bool right = this.CheckOperand(criteria.GetRight());
                return left && right;
            }

            return true;
        }

        /// <summary>
        /// Columns are type-checked and a subquery operand is visited for its own findings; every
        /// other operand passes.
        /// </summary>
        private bool CheckOperand(SqlExpression expression) {
            if (expression is SqlColumn) {
                return this.CheckColumn((SqlColumn) expression);
            }

            if (expression is SqlSubQueryExpression) {
                this.VisitQuery(((SqlSubQueryExpression) expression).GetQuery());
            }

            return true;
        }

        private bool CheckHaving(SqlConditionNode having) {
            if (having == null) {
                return true;
            }

            if (this.CheckCondition(having) == false) {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Only plain column expressions are checked; computed expressions and null entries pass,
        /// and CheckGroupBy applies the same rule.
        /// </summary>
        private bool CheckOrderSpec(SqlOrderSpec orderSpec) {
            if (orderSpec == null) {
                return true;
            }

            SqlExpression expression = orderSpec.GetExpr();
            if (expression is SqlColumn && this.CheckColumn((SqlColumn) expression) == false) {
                return false;
            }

            return true;
        }

        private bool CheckGroupBy(SqlExpression expression) {
            if (expression == null) {
                return true;
            }

            if (expression is SqlColumn && this.CheckColumn((SqlColumn) expression) == false) {
                return false;
            }

            return true;
        }

        /// <summary>
        /// On first use at this level, fills the top stack slot with the connection's metadata for
        /// the current statement in place of the null pushed by VisitQuery, so later lookups at the
        /// same level reuse that map. Tables match by lowercased valid name; for example, Orders
        /// looks up orders, and an unknown table yields null.
        /// </summary>
        private ColumnCollection GetTableColumns(SqlTable table) {
            KeyedMap<string, ColumnCollection> columnsByTable = tableColumns.Peek();
            if (columnsByTable == null) {
                columnsByTable = this.connection.ExecuteStatementCache(this.statement);
                tableColumns.Pop();
                tableColumns.Push(columnsByTable);
            }

            if (table == null) {
                table = this.statement.GetTable();
            }

            if (columnsByTable.ContainsKey(table.GetValidName().ToLower())) {
                return columnsByTable.Get(table.GetValidName().ToLower());
            }

            return null;
        }

        /// <summary>
        /// Uses the same lazy fill and table resolution as GetTableColumns, then finds the column
        /// by name within its table; an unknown table or column gives null, which CheckColumn
        /// treats as supported.
        /// </summary>
        private ColumnInfo GetColumnInfo(SqlColumn column) {
            KeyedMap<string, ColumnCollection> columnsByTable = tableColumns.Peek();
            if (columnsByTable == null) {
                columnsByTable = this.connection.ExecuteStatementCache(this.statement);
                tableColumns.Pop();
                tableColumns.Push(columnsByTable);
            }

            ColumnInfo info = null;
            SqlTable table = column.GetTable();
            if (table == null) {
                table = this.statement.GetTable();
            }

            if (columnsByTable.ContainsKey(table.GetValidName().ToLower())) {
                ColumnCollection columns = columnsByTable.Get(table.GetValidName().ToLower());
                info = columns.ColumnByName(column.GetColumnName());
            }

            return info;
        }

        /// <summary>
        /// Compares the column name with each entry of CountFunctions through
        /// StringHelper.IsKeyMatch; a null column never matches.
        /// </summary>
        private bool IsCountOrCaseFunction(SqlColumn column) {
            if (column != null) {
                string name = column.GetColumnName();
                for (int i = 0; i < CountFunctions.Length; i++) {
                    if (StringHelper.IsKeyMatch(name, CountFunctions[i])) {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Exactly the two type codes 16 and 23 count as unsupported, and every other code passes.
        /// </summary>
        private bool IsUnsupportedType(int dataType) {
            return dataType == 16 || dataType == 23;
        }

        /// <summary>
        /// Creates the rank's list on first use even when item is null, so a rank can appear with
        /// an empty list; a non-null item goes into both the rank's list and the flat element list.
        /// </summary>
        private void AddUnsupportedOperation(object item, OperationRank rank) {
            ItemCollection<object> items;
            if (unsupportedOperations.ContainsKey(rank)) {
                items = unsupportedOperations.Get(rank);
            } else {
                items = new ItemCollection<object>();
                unsupportedOperations.Put(rank, items);
            }

            if (item != null) {
                items.Add(item);
                this.AddUnsupportedElement(item);
            }
        }

        private void AddUnsupportedElement(object item) {
            if (this.unsupportedElements == null) {
                this.unsupportedElements = new ItemCollection<object>();
            }

            this.unsupportedElements.Add(item);
        }

        /// <summary>
        /// Function names whose parameters CheckColumn inspects; any other formula column is
        /// accepted without inspection.
        /// </summary>
        private static string[] CountFunctions
            = new string[]
                {
                    "COUNT",
                    "COUNT_BIG",
                    "COUNT_DISTINCT",
                    "CASE"
                }
                ;
    }
}
