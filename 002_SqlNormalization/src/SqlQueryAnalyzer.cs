/*
 * Sorts the parts of a parsed SQL statement that a query evaluation reported as unsupported into
 * buckets by OperationRank, and from those buckets decides what can still be pushed down: limit,
 * offset, ORDER BY and WHERE filtering. Analyze must run first. It fills the unsupported map, the
 * lowest rank, the ORDER BY flag and the per-table tip data, and every CanPush, GetRankStatus and
 * alias query reads that shared state. Classification leans on FindReference, a recursive identity
 * search through the expression tree that tells a plain reference apart from one wrapped in an
 * aggregate. CreateResultSet then tries a fixed chain of statement builders and runs the first one
 * that yields a runner.
 */
namespace SqlNormalization
{
    using System;
    using System.Collections.Generic;
    using EvdeFen.Sql;

    internal partial class SqlQueryAnalyzer
    {
        /// <summary>
        /// The statement being analyzed. GetRankOf compares elements against its criteria, HAVING,
        /// joins, select list, ORDER BY, GROUP BY, limit and offset.
        /// </summary>
        private SqlStatement statement;
        /// <summary>
        /// True only when the evaluation result returned a non-null unsupported-operations map.
        /// Many pushdown answers take a separate path when it is false.
        /// </summary>
        private bool hasEvaluation;
        /// <summary>
        /// Tips keyed by statement elements. RegisterTableTips reads the SqlTable keys and
        /// CanPushRowLimit reads the SqlCriteria keys. It stays null when the evaluation returned
        /// none.
        /// </summary>
        private KeyedMap<object, object> executionTips;
        private ColumnLookup columnLookup;
        private ExecutionOptions executionOptions;
        private ConnectionBase connection;
        private bool orderByPartlyPushed;
        private readonly IStatementLogger logger;
        /// <summary>
        /// Keys built by GetTableKey, stored in both directions by AddAliasPair so that either side
        /// can be looked up.
        /// </summary>
        private KeyedMap<string, string> aliasPairs;
        /// <summary>
        /// Keys built by GetTableKey with the "&amp;&amp;&amp;" prefix, one for each table that
        /// received a usable TimeSpanSlicing tip.
        /// </summary>
        private HashSet<string> tipTables;
        /// <summary>
        /// Starts at Full and is only ever lowered by UpdateRank, so after Analyze it holds the
        /// smallest rank that has an entry in unsupported.
        /// </summary>
        private OperationRank lowestRank = OperationRank.Full;
        /// <summary>
        /// Analyze replaces this empty map, so the field is only meaningful after Analyze has run.
        /// </summary>
        private KeyedMap<OperationRank, ItemCollection<object>> unsupported = new KeyedMap<OperationRank, ItemCollection<object>>();
        private ResultInfo resultInfo = ResultInfo.None;

        /// <param name="sqlStatement">SQL statement</param>
        /// <param name="globals">Global variables</param>
        /// <param name="executionInfo">Execution information</param>
        public SqlQueryAnalyzer(SqlStatement sqlStatement, ConnectionBase globals, ExecutionOptions executionInfo, IStatementLogger communicator)
        {
            this.statement = sqlStatement;
            // The same connection object serves both as the ColumnLookup source and as the stored
            // connection returned by GetOptions.
            this.columnLookup = new ColumnLookup(globals, communicator);
            this.executionOptions = executionInfo;
            this.connection = globals;
            this.logger = communicator;
        }

        /// <param name="evaluationResult">Query evaluation result</param>
        internal void Analyze(IQueryEvaluationResult evaluationResult, bool checkSelect)
        {
            // A null result here is what marks the evaluation as absent, and it sets hasEvaluation
            // on the lines below.
            this.unsupported = evaluationResult.GetUnsupportedOperations();
            ItemCollection<object> elements = evaluationResult.GetUnsupportedElements();
            this.resultInfo = evaluationResult.GetResultInfo();
            this.executionTips = evaluationResult.GetExecutionTips();
            this.hasEvaluation = this.unsupported != null;
            if (!this.hasEvaluation)
            {
                this.unsupported = new KeyedMap<OperationRank, ItemCollection<object>>();
                // Without an evaluation, forcing checkSelect for a None result, or for a Partial
                // result that has no element list, puts the WHERE marker in place further down.
                // Otherwise an empty Offset entry is recorded, which still caps lowestRank at
                // Offset in UpdateRank.
                if (this.resultInfo == ResultInfo.None || (this.resultInfo == ResultInfo.Partial && elements == null))
                {
                    checkSelect = true;
                }
                else
                {
                    this.unsupported.v(OperationRank.Offset, new ItemCollection<object>());
                }
            }
            // The WhereKey marker stands in for the whole WHERE clause and is added only when no
            // Where entry already exists, so a real Where list is never overwritten.
            if (checkSelect && !this.unsupported.ContainsKey(OperationRank.Where))
            {
                ItemCollection<object> whereItems = new ItemCollection<object>();
                whereItems.Add(QueryEvaluator.WhereKey);
                this.unsupported.v(OperationRank.Where, whereItems);
            }
            this.AddUnsupportedElements(elements);
            // Items the evaluator filed under SelectListItem or Having can really belong to a
            // lower rank, for example an element that also appears in WHERE. Rerank copies those
            // items down to that lower rank.
            if (this.hasEvaluation)
            {
                this.Rerank(OperationRank.SelectListItem);
                this.Rerank(OperationRank.Having);
            }
            // The steps after this point depend on the buckets being complete. UpdateRank must see
            // the constant-column and ORDER BY entries, which is why it runs after them.
            MoveConstantColumns(this.statement.GetColumns());
            this.EvaluateOrderBy();
            UpdateRank();
            RegisterTableTips();
        }

        /// <param name="unsupportedElements">Unsupported elements information</param>
        private void AddUnsupportedElements(ItemCollection<object> unsupportedElements)
        {
            // A null element list is allowed and leaves the buckets unchanged.
            if (unsupportedElements == null)
            {
                return;
            }
            using (ItemEnumerator<object> enumerator = unsupportedElements.GetItemEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    object element = enumerator.get_Current();
                    // Each element is filed under the first rank GetRankOf finds for it, so an
                    // element used in both WHERE and the select list lands under Where.
                    OperationRank elementRank = GetRankOf(element);
                    AddToRank(element, elementRank);
                }
            }
        }

        private void MoveConstantColumns(SqlCollection<SqlColumn> selectList)
        {
            // Splits the SelectListItem bucket. SqlConstantColumn items move to
            // NoTableSelectListItem and all other items stay, with the rebuilt list taking the
            // bucket's place.
            ItemCollection<object> selectItems = this.unsupported.v(OperationRank.SelectListItem);
            if (selectItems != null)
            {
                ItemCollection<object> remaining = new ItemCollection<object>();
                using (ItemEnumerator<object> enumerator = selectItems.GetItemEnumerator())
                {
                    while (enumerator.MoveNext())
                    {
                        object item = enumerator.get_Current();
                        if (item is SqlConstantColumn)
                        {
                            AddToRank(item, OperationRank.NoTableSelectListItem);
                        }
                        else
                        {
                            remaining.Add(item);
                        }
                    }
                }
                this.unsupported.v(OperationRank.SelectListItem, remaining);
            }
        }

        /// <summary>
        /// Walks ORDER BY in order and stops at the first spec that matches an unsupported OrderBy
        /// item. That spec and every later one are filed under OrderBy. orderByPartlyPushed records
        /// whether at least one leading spec came before it.
        /// </summary>
        private void EvaluateOrderBy()
        {
            if (!(statement is SqlSelectStatement))
            {
                return;
            }
            SqlCollection<SqlOrderSpec> orderBy = ((SqlSelectStatement)statement).GetOrderBy();
            if (orderBy == null || orderBy.Size() == 0)
            {
                return;
            }
            // Nothing is done unless the evaluator already reported OrderBy items, so an ORDER BY
            // without such items is left untouched.
            ItemCollection<object> orderItems = GetElements(OperationRank.OrderBy);
            if (orderItems == null || orderItems.GetCount() == 0)
            {
                return;
            }
            bool stillPushable = true;
            int pushedCount = 0;
            foreach (SqlOrderSpec spec in orderBy)
            {
                // After the first blocked spec every later one is blocked too, because sort keys
                // can only be pushed as a leading prefix.
                if (!stillPushable)
                {
                    AddToRank(spec, OperationRank.OrderBy);
                    continue;
                }
                pushedCount++;
                SqlExpression expression = spec.GetExpr();
                using (ItemEnumerator<object> enumerator = orderItems.GetItemEnumerator())
                {
                    while (enumerator.MoveNext())
                    {
                        object item = enumerator.get_Current();
                        // A spec matches when the item is the spec itself, its expression, or
                        // anything FindReference finds inside the expression.
                        if (spec == item || expression == item || FindReference(expression, item) != MatchResult.No)
                        {
                            stillPushable = false;
                            // The spec is added only when it is not already the matched item,
                            // which avoids storing the same spec twice in the bucket.
                            if (spec != item)
                            {
                                AddToRank(spec, OperationRank.OrderBy);
                            }
                            // Takes back the increment made for this spec. Example: ORDER BY a, b,
                            // c with b blocked gives a count of 1, then 2, then 1, so the flag
                            // becomes true. With a blocked, the count ends at 0 and the flag is
                            // false.
                            pushedCount--;
                            break;
                        }
                    }
                }
            }
            this.orderByPartlyPushed = pushedCount > 0;
        }

        /// <param name="executionInfoAboutUnsupported">Object not supported</param>
        /// <param name="rank">Operation rank</param>
        public void AddToRank(object executionInfoAboutUnsupported, OperationRank rank)
        {
            // Creates the list for a rank on first use, so callers never need to check whether the
            // rank already has one.
            ItemCollection<object> items = GetElements(rank);
            if (items == null)
            {
                items = new ItemCollection<object>();
                unsupported.v(rank, items);
            }
            items.Add(executionInfoAboutUnsupported);
        }

        /// <summary>
        /// Takes the smallest OperationRank yielded by unsupported.P(), starting from Full, and
        /// lowers lowestRank to it. Ranks whose list is empty still count, such as the empty Offset
        /// entry made in Analyze.
        /// </summary>
        private void UpdateRank()
        {
            OperationRank minimum = OperationRank.Full;
            foreach (OperationRank current in unsupported.P())
            {
                if (minimum.CompareTo(current) > 0)
                {
                    minimum = current;
                }
            }
            if (this.lowestRank.CompareTo(minimum) > 0)
            {
                this.lowestRank = minimum;
            }
        }

        /// <summary>
        /// Only SqlTable keys whose tip is a TimeSpanSlicing with non-blank GetLowerBound and
        /// IsRowBased values are used. Any other key is skipped without error.
        /// </summary>
        private void RegisterTableTips()
        {
            if (executionTips == null)
            {
                return;
            }
            foreach (object key in executionTips.x())
            {
                if (!(key is SqlTable))
                {
                    continue;
                }
                object obj = executionTips.v(key);
                if (!(obj is TimeSpanSlicing))
                {
                    continue;
                }
                TimeSpanSlicing slicing = (TimeSpanSlicing)obj;
                if (StringComparisons.IsBlank(slicing.GetLowerBound()) || StringComparisons.IsBlank(slicing.IsRowBased()))
                {
                    continue;
                }
                SqlTable table = (SqlTable)key;
                // Records the two names as equivalent for AreAliasesEquivalent and attaches the
                // table to the tip so that GetJoinInfos callers can reach it.
                AddAliasPair(table, slicing.GetLowerBound(), slicing.IsRowBased());
                slicing.SetTable(table);
                if (dbw == null)
                {
                    dbw = new KeyedMap<string, TimeSpanSlicing>();
                }
                // The empty prefix gives the key GetJoinInfo later builds, and the "&&&" key below
                // is the one IsTableAllowed and AreAliasesEquivalent check.
                dbw.v(GetTableKey(table, ""), slicing);
                if (tipTables == null)
                {
                    tipTables = new HashSet<string>();
                }
                tipTables.Add(GetTableKey(table, "&&&"));
            }
        }

        /// <summary>
        /// Checks run in a fixed priority order, and the first hit wins. The order is the marker
        /// keys, WHERE, HAVING, subquery kinds, joins and join conditions, then plain operations,
        /// the select list, ORDER BY specs, limit and offset, ORDER BY expressions and GROUP BY.
        /// Anything left over is None.
        /// </summary>
        private OperationRank GetRankOf(object obj)
        {
            if (obj == QueryEvaluator.WhereKey)
            {
                return OperationRank.Where;
            }
            if (obj == QueryEvaluator.ReservedKey)
            {
                return OperationRank.Grouping;
            }
            if (FindReference((SqlExpression)statement.GetCriteria(), obj) != MatchResult.No)
            {
                return OperationRank.Where;
            }
            if (statement is SqlSelectStatement)
            {
                MatchResult havingMatch = FindReference((SqlExpression)((SqlSelectStatement)statement).GetHavingClause(), obj);
                if (havingMatch != MatchResult.No)
                {
                    // A HasFormula match means the element sits inside an aggregate in HAVING, so
                    // it is filed as Grouping rather than Having.
                    return havingMatch == MatchResult.Yes ? OperationRank.Having : OperationRank.Grouping;
                }
            }
            if (obj is SqlSubQueryExpression || obj is SqlConditionExists || obj is SqlConditionInSelect)
            {
                return OperationRank.SubSelect;
            }
            if (obj is SqlJoin)
            {
                return OperationRank.Join;
            }
            SqlTable table = statement.GetTable();
            // Follows the join chain table by table and tests each join condition. The loop ends
            // when a table has no further join.
            for (SqlJoin join = table.GetJoin(); join != null; join = table.GetJoin())
            {
                table = join.GetTable();
                if (FindReference((SqlExpression)join.GetCondition(), obj) != MatchResult.No)
                {
                    return OperationRank.Join;
                }
            }
            // An operation expression not found in WHERE, HAVING or a join condition is filed as
            // None before the select-list search is tried.
            if (obj is SqlOperationExpression)
            {
                return OperationRank.None;
            }
            if (obj is SqlExpression)
            {
                foreach (SqlColumn column in statement.GetColumns())
                {
                    MatchResult columnMatch = FindReference(column, obj);
                    if (columnMatch != MatchResult.No)
                    {
                        // For example, x inside SUM(x) in the select list yields HasFormula and
                        // goes to Grouping, while x inside x + 1 yields Yes and goes to
                        // SelectListItem.
                        return columnMatch == MatchResult.Yes ? OperationRank.SelectListItem : OperationRank.Grouping;
                    }
                }
            }
            if (obj is SqlOrderSpec)
            {
                return OperationRank.OrderBy;
            }
            if (statement is SqlSelectStatement)
            {
                // Limit and offset are matched by reference identity only, not by searching inside
                // the expression.
                if (((SqlSelectStatement)statement).GetLimitExpr() == obj)
                {
                    return OperationRank.Limit;
                }
                if (((SqlSelectStatement)statement).GetOffsetExpr() == obj)
                {
                    return OperationRank.Offset;
                }
                MatchResult orderMatch = FindInOrderBy(((SqlSelectStatement)statement).GetOrderBy(), obj);
                if (orderMatch != MatchResult.No)
                {
                    return orderMatch == MatchResult.Yes ? OperationRank.OrderBy : OperationRank.Grouping;
                }
                SqlCollection<SqlExpression> groupBy = ((SqlSelectStatement)statement).GetGroupBy();
                if (groupBy != null)
                {
                    foreach (SqlExpression groupExpression in groupBy)
                    {
                        if (FindReference(groupExpression, obj) != MatchResult.No)
                        {
                            return OperationRank.Grouping;
                        }
                    }
                }
            }
            if (statement is SqlSelectUnionStatement)
            {
                if (((SqlSelectUnionStatement)statement).GetLimitExpr() == obj)
                {
                    return OperationRank.Limit;
                }
                if (((SqlSelectUnionStatement)statement).GetOffsetExpr() == obj)
                {
                    return OperationRank.Offset;
                }
                MatchResult unionOrderMatch = FindInOrderBy(((SqlSelectUnionStatement)statement).GetOrderBy(), obj);
                if (unionOrderMatch != MatchResult.No)
                {
                    return unionOrderMatch == MatchResult.Yes ? OperationRank.OrderBy : OperationRank.Grouping;
                }
            }
            return OperationRank.None;
        }

        /// <summary>
        /// Copies each item of the bucket whose own rank, as GetRankOf computes it, is lower than
        /// the bucket's rank into that lower bucket. Items whose computed rank is equal or higher
        /// are skipped. The original bucket keeps all its items.
        /// </summary>
        private void Rerank(OperationRank rank)
        {
            ItemCollection<object> items = unsupported.v(rank);
            if (items == null)
            {
                return;
            }
            using (ItemEnumerator<object> enumerator = items.GetItemEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    object item = enumerator.get_Current();
                    OperationRank itemRank = GetRankOf(item);
                    if (rank.CompareTo(itemRank) <= 0)
                    {
                        continue;
                    }
                    AddToRank(item, itemRank);
                }
            }
        }

        /// <summary>
        /// Returns the first non-No result found across the ORDER BY expressions in order. A null
        /// list gives No.
        /// </summary>
        private MatchResult FindInOrderBy(SqlCollection<SqlOrderSpec> orderBy, object info)
        {
            if (orderBy != null)
            {
                foreach (SqlOrderSpec spec in orderBy)
                {
                    MatchResult match = FindReference(spec.GetExpr(), info);
                    if (match != MatchResult.No)
                    {
                        return match;
                    }
                }
            }
            return MatchResult.No;
        }

        /// <summary>
        /// Callers treat a null runner as a signal to try the next builder.
        /// </summary>
        private MockQueryRunner TryBuild(QueryStatementBuilder builder, IDataAccessor accessor)
        {
            return builder.Build2(accessor);
        }

        private void Release(MockQueryRunner res)
        {
        }

        /// <param name="operationRank">Operation rank</param>
        private RankStatus GetRankStatus(OperationRank operationRank)
        {
            // When the asked rank is the lowest unsupported one, the answer is Yes only if its
            // list is non-empty and the rank is neither Limit nor Offset. Otherwise the answer is
            // No.
            if (this.lowestRank.CompareTo(operationRank) == 0)
            {
                ItemCollection<object> items = GetElements(operationRank);
                if (items == null)
                {
                    return RankStatus.No;
                }
                if (items.GetCount() > 0 && operationRank != OperationRank.Limit && operationRank != OperationRank.Offset)
                {
                    return RankStatus.Yes;
                }
                return RankStatus.No;
            }
            // A lowestRank below the asked rank gives No. A lowestRank above it gives
            // HasUnsupported.
            return this.lowestRank.CompareTo(operationRank) <= 0 ? RankStatus.No : RankStatus.HasUnsupported;
        }

        /// <param name="rank">Operation rank</param>
        private bool CanPushRowLimit(OperationRank rank)
        {
            // Applies only to Offset and Limit, and every other rank gives false. The answer is
            // true at once when all unsupported work ranks above the asked rank.
            if (rank == OperationRank.Offset || rank == OperationRank.Limit)
            {
                if (lowestRank.CompareTo(rank) > 0)
                {
                    return true;
                }

                ItemCollection<object> items = GetElements(rank);
                if (items != null && items.GetCount() > 0)
                {
                    return false;
                }

                // Past this point the only blockers allowed are in WHERE, so lowestRank must be
                // exactly Where.
                if (this.lowestRank.CompareTo(OperationRank.Where) != 0)
                {
                    return false;
                }

                // Every Where item must be a subquery expression, or an expression list that is
                // the right side of a SqlCriteria tip holding a SlicingMode. Any other item,
                // including the WhereKey marker, gives false. A null or empty Where list falls
                // through to false.
                ItemCollection<object> whereItems = GetElements(OperationRank.Where);
                if (whereItems != null && whereItems.GetCount() != 0)
                {
                    using (ItemEnumerator<object> enumerator = whereItems.GetItemEnumerator())
                    {
                        while (enumerator.MoveNext())
                        {
                            object item = enumerator.get_Current();
                            if (item is SqlSubQueryExpression)
                            {
                                continue;
                            }
                            if (item is SqlExpressionList)
                            {
                                if (executionTips == null)
                                {
                                    return false;
                                }
                                bool sliced = false;
                                foreach (object key in executionTips.x())
                                {
                                    if (key is SqlCriteria && executionTips.v(key) is SlicingMode &&
                                        ((SqlCriteria)key).GetRight() == item)
                                    {
                                        sliced = true;
                                        break;
                                    }
                                }
                                if (sliced)
                                {
                                    continue;
                                }
                            }
                            return false;
                        }
                    }
                    return true;
                }
            }
            return false;
        }

        private string GetTableKey(SqlTable table, string alias)
        {
            // Example: alias "T1" with table alias "Orders" gives "t1##orders". The lower-casing
            // makes later lookups ignore case.
            return (alias + "##" + table.GetAlias()).ToLower();
        }

        private void AddAliasPair(SqlTable table, string alias, string physicalTableName)
        {
            // Names that are equal ignoring case are not stored, because AreAliasesEquivalent
            // already treats them as equivalent directly.
            if (StringComparisons.EqualsIgnoreCase((alias), (physicalTableName)))
            {
                return;
            }
            string tableAliasPair = this.GetTableKey(table, alias);
            string tableNamePair = this.GetTableKey(table, physicalTableName);
            if (aliasPairs == null)
            {
                aliasPairs = new KeyedMap<string, string>();
            }
            aliasPairs.v(tableAliasPair, tableNamePair);
            aliasPairs.v(tableNamePair, tableAliasPair);
        }

        public bool IsTableAllowed(SqlTable table)
        {
            // Because && binds tighter than ||, single-step execution allows every table whether
            // or not it received a tip.
            return tipTables != null && tipTables.Contains(this.GetTableKey(table, "&&&")) || this.executionOptions.IsSingleStep();
        }

        public bool AreAliasesEquivalent(SqlTable table, string alias, string physicalTableName)
        {
            // With no alias pairs recorded this returns false, even when the two names are
            // identical.
            if (aliasPairs == null)
            {
                return false;
            }
            if (StringComparisons.EqualsIgnoreCase(alias, physicalTableName))
            {
                return true;
            }
            if (tipTables == null)
            {
                return false;
            }
            if (!tipTables.Contains(this.GetTableKey(table, "&&&")))
            {
                return false;
            }
            string tableAliasPair = this.GetTableKey(table, alias);
            string tableNamePair = this.GetTableKey(table, physicalTableName);
            // The pair is checked in both directions, matching the two entries written by
            // AddAliasPair.
            return (aliasPairs.ContainsKey(tableAliasPair) && StringComparisons.EqualsIgnoreCase(aliasPairs.v(tableAliasPair), tableNamePair))
                || (aliasPairs.ContainsKey(tableNamePair) && StringComparisons.EqualsIgnoreCase(aliasPairs.v(tableNamePair), tableAliasPair));
        }

        /// <summary>
        /// Searches the expression tree by reference identity. The result is Yes for a plain hit
        /// and HasFormula when the hit is, or lies inside, a formula column whose name
        /// IsAggregateName accepts. Left operands are searched before right operands, and the first
        /// non-No result is returned.
        /// </summary>
        public static MatchResult FindReference(SqlExpression expression, object target)
        {
            if (expression == null)
            {
                return MatchResult.No;
            }
            if (target == expression)
            {
                return (expression is SqlFormulaColumn && SelectRewriter.IsAggregateName(((SqlFormulaColumn)expression).GetColumnName())) ? MatchResult.HasFormula : MatchResult.Yes;
            }
            if (expression is SqlCondition)
            {
                var condition = (SqlCondition)expression;
                var leftMatch = FindReference(condition.GetLeft(), target);
                return leftMatch != MatchResult.No ? leftMatch : FindReference(condition.GetRight(), target);
            }
            if (expression is SqlCriteria)
            {
                var criteria = (SqlCriteria)expression;
                var criteriaMatch = FindReference(criteria.GetLeft(), target);
                return criteriaMatch != MatchResult.No ? criteriaMatch : FindReference(criteria.GetRight(), target);
            }
            if (expression is SqlConditionNot)
            {
                return FindReference(((SqlConditionNot)expression).GetCondition(), target);
            }
            // A subquery matches only when the target is its query object. Otherwise the method
            // ends with No, since none of the later type checks apply to a subquery.
            if (expression is SqlSubQueryExpression)
            {
                if (((SqlSubQueryExpression)expression).GetQuery() == target)
                {
                    return MatchResult.Yes;
                }
            }
            if (expression is SqlFormulaColumn)
            {
                SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)expression;
                var isAggregate = SelectRewriter.IsAggregateName(sqlFormulaColumn.GetColumnName());
                foreach (SqlExpression parameter in sqlFormulaColumn.GetParameters())
                {
                    var parameterMatch = FindReference(parameter, target);
                    // Any hit inside an aggregate's parameters is reported as HasFormula, so
                    // COUNT(x + 1) with target x gives HasFormula.
                    if (parameterMatch != MatchResult.No) return isAggregate ? MatchResult.HasFormula : parameterMatch;
                }
                return MatchResult.No;
            }
            if (expression is SqlOperationExpression)
            {
                var operation = (SqlOperationExpression)expression;
                var leftOperandMatch = FindReference(operation.GetLeft(), target);
                if (leftOperandMatch != MatchResult.No) return leftOperandMatch;
                MatchResult rightOperandMatch = FindReference(operation.GetRight(), target);
                if (rightOperandMatch != MatchResult.No) return rightOperandMatch;
            }
            return MatchResult.No;
        }

        public bool HasEvaluation()
        {
            return this.hasEvaluation;
        }

        public bool CanPushLimit(int offset)
        {
            if (!this.hasEvaluation)
            {
                ItemCollection<object> limitItems = GetElements(OperationRank.Limit);
                // Without an evaluation, a limit can be pushed only for a Partial result with no
                // Limit items and no positive offset.
                return (limitItems == null || limitItems.GetCount() == 0) && resultInfo == ResultInfo.Partial && offset <= 0;
            }
            return this.CanPushRowLimit(OperationRank.Limit);
        }

        public bool CanPushOffset()
        {
            if (!this.hasEvaluation)
            {
                return false;
            }
            return this.CanPushRowLimit(OperationRank.Offset);
        }

        public bool CanPushOrderBy(bool forbidPushDownOrderByClause)
        {
            bool nestedJoinTable;
            // This check runs before everything else, so when it is true no other rule can allow
            // ORDER BY pushdown.
            if (this.connection.Dj("DisablePushingOrderBy", false))
            {
                return false;
            }
            // HasUnsupported means lowestRank lies above OrderBy, so nothing at or below ORDER BY
            // blocks it.
            if (this.GetRankStatus(OperationRank.OrderBy) == RankStatus.HasUnsupported)
            {
                return true;
            }
            if (this.resultInfo == ResultInfo.None)
            {
                return false;
            }
            if (this.GetRankStatus(OperationRank.Where) == RankStatus.No)
            {
                return false;
            }
            ItemCollection<object> orderItems = GetElements(OperationRank.OrderBy);
            // With OrderBy items present, the method continues only when the caller forbids full
            // pushdown and a leading prefix of the ORDER BY was pushable.
            if (orderItems != null && orderItems.GetCount() > 0 && (!forbidPushDownOrderByClause || !this.orderByPartlyPushed))
            {
                return false;
            }
            ItemCollection<object> groupingItems = GetElements(OperationRank.Grouping);
            if (groupingItems != null && groupingItems.GetCount() > 0)
            {
                return false;
            }
            ItemCollection<object> havingItems = GetElements(OperationRank.Having);
            if (havingItems != null && havingItems.GetCount() > 0)
            {
                return false;
            }
            ItemCollection<object> items = GetElements(OperationRank.Join);
            if (items != null && items.GetCount() > 0)
            {
                return false;
            }
            // A partly pushed ORDER BY on a join query is kept only for a nested join table with
            // no further join whose alias starts with the fixed "mj1234567890" prefix.
            if (forbidPushDownOrderByClause && this.orderByPartlyPushed)
            {
                if (this.statement.IsJoinQuery())
                {
                    nestedJoinTable = this.statement.GetTable().IsNestedJoinTable() && !this.statement.GetTable().HasJoin() && this.statement.GetTable().GetAlias().StartsWith("mj1234567890");
                    if (!nestedJoinTable)
                    {
                        return false;
                    }
                }
            }
            if (this.hasEvaluation)
            {
                return true;
            }
            if (!(this.statement is SqlSelectStatement))
            {
                return false;
            }
            SqlSelectStatement select = (SqlSelectStatement)this.statement;
            // Without an evaluation, only a plain single-table SELECT with no GROUP BY or HAVING
            // and with a non-empty ORDER BY can qualify.
            if (select.IsJoinQuery() || select.GetHavingClause() != null || (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0))
            {
                return false;
            }
            SqlCollection<SqlOrderSpec> orderBy = select.GetOrderBy();
            if (orderBy == null || orderBy.Size() == 0)
            {
                return false;
            }
            // It then qualifies only if the statement's limit or offset clause also has
            // unsupported items recorded for it.
            SqlExpression rowExpression = select.GetLimitExpr();
            if (rowExpression != null)
            {
                items = GetElements(OperationRank.Limit);
                if (items != null && items.GetCount() > 0)
                {
                    return true;
                }
            }
            rowExpression = select.GetOffsetExpr();
            if (rowExpression != null)
            {
                items = GetElements(OperationRank.Offset);
                if (items != null && items.GetCount() > 0)
                {
                    return true;
                }
            }
            return false;
        }

        public bool HasWhereFilter()
        {
            // True unless GetRankStatus returns No, so it is also true when lowestRank lies above
            // Where.
            return this.GetRankStatus(OperationRank.Where) != RankStatus.No;
        }

        /// <param name="rank">Operation rank</param>
        public ItemCollection<object> GetElements(OperationRank rank)
        {
            // Returns null rather than an empty list when the rank has no entry, and callers check
            // for both.
            return unsupported.ContainsKey(rank) ? this.unsupported.v(rank) : null;
        }

        public ResultInfo GetResultInfo()
        {
            return this.resultInfo;
        }

        public SqlStatement GetStatement2()
        {
            return this.statement;
        }

        public OperationRank GetRank()
        {
            return this.lowestRank;
        }

        /// <param name="context">Statement context</param>
        /// <param name="maxRows">Maximum number of records</param>
        /// <param name="executeOut">Execute out</param>
        /// <param name="globals">Global variables</param>
        public IResultSet CreateResultSet(IStatementContext context, int maxRows, IDataAccessor executeOut, ConnectionBase globals)
        {
            // Kept outside the try block so the finally clause can pass the last built runner,
            // possibly null, to Release.
            MockQueryRunner localRecordSet = null;
            try
            {
                SqlQueryStatement query = context.GetQuery().GetQuery().GetSelect();
                IFunctionResolver functionResolver = globals.GetFunctionResolver(query);
                // Builders are tried in a fixed order, and the first one whose TryBuild returns a
                // runner produces the result set with maxRows applied.
                QueryStatementBuilder builder = new DelegatingRewriter(new FormulaColumnExpander(this), context, functionResolver);
                if ((localRecordSet = this.TryBuild(builder, executeOut)) != null)
                {
                    return localRecordSet.ExecuteMockQuery(maxRows);
                }
                builder = new AggregateSubqueryRewriter(context, functionResolver);
                if ((localRecordSet = this.TryBuild(builder, executeOut)) != null)
                {
                    return localRecordSet.ExecuteMockQuery(maxRows);
                }
                builder = new MinMaxRewriter(context, functionResolver);
                if ((localRecordSet = this.TryBuild(builder, executeOut)) != null)
                {
                    return localRecordSet.ExecuteMockQuery(maxRows);
                }
                builder = new CteStatementBuilder(context, functionResolver);
                if ((localRecordSet = this.TryBuild(builder, executeOut)) != null)
                {
                    return localRecordSet.ExecuteMockQuery(maxRows);
                }
                builder = new CrossApplyRewriter(context, functionResolver);
                if ((localRecordSet = this.TryBuild(builder, executeOut)) != null)
                {
                    return localRecordSet.ExecuteMockQuery(maxRows);
                }
                // The slice rewriters are only tried after an evaluation, and only for a
                // NumberedQueryStatement. The TableValuesQueryStatement kind gets the explicit
                // variant.
                if (this.hasEvaluation)
                {
                    SqlStatement innerStatement = context.GetQuery().GetQuery().GetStatement();
                    if (innerStatement is NumberedQueryStatement)
                    {
                        if (innerStatement is TableValuesQueryStatement)
                        {
                            builder = new ExplicitSliceRewriter(context, functionResolver, this);
                        }
                        else
                        {
                            builder = new FixedSizeSliceRewriter(context, functionResolver, this);
                        }
                        if ((localRecordSet = this.TryBuild(builder, executeOut)) != null)
                        {
                            return localRecordSet.ExecuteMockQuery(maxRows);
                        }
                    }
                }
                // The general rewriter also runs without an evaluation when the only unsupported
                // work was constant select-list columns.
                if (this.hasEvaluation || this.lowestRank == OperationRank.NoTableSelectListItem)
                {
                    StatementRewriter rewriter = StatementRewriter.CreateFor(this);
                    builder = new DelegatingRewriter(rewriter, context, functionResolver);
                    if ((localRecordSet = this.TryBuild(builder, executeOut)) != null)
                    {
                        return localRecordSet.ExecuteMockQuery(maxRows);
                    }
                }
                // Null means no builder could handle the statement.
                return null;
            }
            finally
            {
                this.Release(localRecordSet);
            }
        }

        public object GetExecutionTip(ISqlCloneable element)
        {
            // Returns null both when there are no tips and when the element has none.
            return executionTips == null || !executionTips.ContainsKey(element) ? null : executionTips.v(element);
        }

        public TimeSpanSlicing GetJoinInfo(SqlTable table)
        {
            if (dbw == null)
            {
                return null;
            }
            // Uses the empty-prefix key under which RegisterTableTips stored the tip.
            string tableAlias = this.GetTableKey(table, "");
            return dbw.ContainsKey(tableAlias) ? dbw.v(tableAlias) : null;
        }

        public ItemCollection<TimeSpanSlicing> GetJoinInfos()
        {
            // Returns null when no table tip was registered. Otherwise it wraps dbw.H() in a new
            // collection.
            return dbw == null ? null : new ItemCollection<TimeSpanSlicing>(dbw.H());
        }

        public ColumnLookup GetTableContext()
        {
            // Returns the ColumnLookup built in the constructor.
            return this.columnLookup;
        }

        public ExecutionOptions GetFilter()
        {
            // Returns the ExecutionOptions passed to the constructor.
            return this.executionOptions;
        }

        public ConnectionBase GetOptions()
        {
            // Returns the connection passed to the constructor as globals.
            return this.connection;
        }

        public IStatementLogger GetMetadata()
        {
            // Returns the logger passed to the constructor.
            return this.logger;
        }
    }
}
