/*
 * Runs a subquery whose rows become a set of distinct keys. Those keys are rendered either as an
 * IN or IS [NOT] DISTINCT FROM literal list, or as one expression list per key. Reading can stop
 * at a row limit; the open result set is then cached so the next read resumes at the row it
 * stopped on, and ReleaseBase waits until CloseResultSet closes it. SliceContext can copy the
 * outer query's LIMIT plus OFFSET into the subquery when both are simple key-column selects on the
 * same table. MultiColumnSubQueryCursor applies the same flow to multi-column keys.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization
{

    internal class SubQueryCursor : SubQueryExpressionBase
    {
        #region members

        // returning maximum row count
        private int rowCount;

        /// <summary>
        /// While this is true, ShouldFetchMore ignores rowCount. The constructor sets it, so a row
        /// limit applies only after DisableFetch.
        /// </summary>
        private bool fetchEnabled;

        // cached result set
        private IResultSet cachedResult;

        /// <summary>
        /// Set by SetResult and cleared by Reset. Together with exhausted, it keeps ShouldRefresh
        /// from running the query again.
        /// </summary>
        private bool resultRead;

        /// <summary>
        /// True once a read of a freshly executed result set reached its end.
        /// </summary>
        private bool exhausted;

        /// <summary>
        /// When true, keys are emitted in first-seen order from orderedKeys instead of comparer
        /// order. PrepareStatement sets it.
        /// </summary>
        private bool nativeOrder;

        /// <summary>
        /// True for IS DISTINCT FROM and IS NOT DISTINCT FROM, where null values are kept as keys.
        /// </summary>
        private bool distinctComparison;

        private readonly SliceContext sliceContext;
        /// <summary>
        /// Filled only while nativeOrder holds, and cleared after each TakeKeyExpressions.
        /// </summary>
        private ItemCollection<IValueNode> orderedKeys = new ItemCollection<IValueNode>();

        /// <summary>
        /// A value of -1 means no row-based slicing. Any other value acts as a floor for rowCount
        /// in UpdateRowCount.
        /// </summary>
        private int sliceSize = -1;

        #endregion

        #region constructors

        internal SubQueryCursor(SqlSubQueryExpression x,
            string alias, CriteriaCondition condition, bool col2colComparison,
            IDataAccessor sessionContext, IQueryContext dbDataMgr,
            SliceContext cs) : base(x, alias, condition, col2colComparison, true, sessionContext, dbDataMgr)
        {
            this.sliceContext = cs;
            // The subquery is registered under an alias only when every considered column of the
            // condition shares that alias.
            string y = GetCommonAlias(condition);
            if (y != null) dbDataMgr.RegisterSubQuery(y, x, this);

            // Checking rowCount in query
            rowCount = sessionContext.GetSettings().e();
            sliceSize = GetSliceSize(condition);
            fetchEnabled = true;
            ComparisonType comparison = condition.GetComparisonType();
            distinctComparison = comparison.Equals(ComparisonType.DISTINCT_FROM) || comparison.Equals(ComparisonType.NOT_DISTINCT_FROM);
        }

        #endregion

        #region helpers

        private string GetCommonAlias(IExpressionBase ce)
        {
            // Returns null for a null condition, for a condition with no columns, or when two
            // columns differ in alias ignoring case. Columns for which MD() is true are skipped,
            // so if every column is skipped the result is also null.
            if (ce == null)
            {
                return null;
            }
            ItemCollection<IJoinCondition> lst = QueryPlanner.CollectColumns(ce);
            if (lst.GetCount() == 0)
            {
                return null;
            }
            string n = null;
            foreach (IJoinCondition sq in lst)
            {
                if (sq.MD())
                {
                    continue;
                }
                if (n == null)
                {
                    n = sq.iF().GetAlias();
                }
                else if (!StringComparisons.EqualsIgnoreCase(n, sq.iF().GetAlias()))
                {
                    return null;
                }
            }
            return n;
        }

        private int GetSliceSize(IExpressionBase cond)
        {
            CriteriaCondition br = cond as CriteriaCondition;
            // The slice size stays -1 unless the condition is a CriteriaCondition and the context
            // lookup returns a row-based SlicingMode.
            object obj = br != null ? GetQueryContext().GetContext().lS(br.@is()) : null;
            int i      = -1;
            if (obj is SlicingMode && ((SlicingMode)obj).IsRowBased())
            {
                i = ((SlicingMode)obj).GetSize();
            }
            return i;
        }

        private bool UpdateRowCount(IResultSet rs)
        {
            // Only the -2 setting is resolved from the actual rows. A count of 0 or less becomes
            // -1; otherwise the larger of the count and sliceSize is used. For example, 30 rows
            // with a slice size of 50 gives 50, while 80 rows gives 80. The method always returns
            // true, so it never ends the read in MoveNextRow.
            if (rowCount == -2)
            {
                int rc = CountRows(rs);
                if (rc <= 0)
                {
                    rowCount = -1;
                }
                else
                {
                    rowCount = rc < sliceSize ? sliceSize : rc;
                }
            }
            return true;
        }

        #endregion

        #region private or protected methods

        protected bool IsDistinct()
        {
            return distinctComparison;
        }

        protected SliceContext GetSliceContext()
        {
            return this.sliceContext;
        }

        #endregion

        #region methods of super class

        public override void Prepare(IQueryContext m)
        {
            base.Prepare(m);
        }

        #endregion

        #region methods implemented for interface SelectConverter

        protected override ISubQuery CreateInstance(SqlSubQueryExpression newSqlExpr, string newAlias, IExpressionBase newCond, bool isJoin, IDataAccessor sessionCxt, IQueryContext dbMgr)
        {
            ISubQuery v    = new SubQueryCursor(newSqlExpr, newAlias, (CriteriaCondition)newCond, isJoin, sessionCxt, dbMgr, this.sliceContext);
            return v;
        }

        protected override bool IsValidResult(IResultSet ors)
        {
            return ors.GetColumnCount() == 1;
        }

        protected override bool ShouldRefresh(bool b)
        {
            // A refresh happens only when requested, no result has been read yet, and the last
            // read did not reach the end.
            return b && (!resultRead && !exhausted);
        }

        protected override IStatementContext PrepareStatement(SqlQueryStatement st, ExecutionContext dfn)
        {
            IStatementContext rd = base.PrepareStatement(st, dfn);
            // The limit is applied to the statement the base class prepared, before the
            // native-order check.
            this.sliceContext.ApplyLimit(rd);
            // nativeOrder is turned on when this context variable names the subquery's table,
            // compared case-insensitively with its full name. A blank variable or a missing table
            // leaves the flag unchanged.
            string n           = GetQueryContext().GetStatementSource().GetContextVariableValue("TableWithNativeOrderForSlicingKeys");
            if (StringComparisons.IsBlank(n))
            {
                return rd;
            }
            SqlTable table     = rd.GetQuery().GetQuery().GetStatement().GetTable();
            if (table == null)
            {
                return rd;
            }
            nativeOrder = StringComparisons.EqualsIgnoreCase(n, table.GetFullName());
            return rd;
        }

        protected override IResultSet ExecuteSubQuery(bool dc, int t)
        {
            // A cached result set is reused instead of running the subquery again, so reading
            // resumes where the previous ReadResult stopped.
            return cachedResult != null ? cachedResult : base.ExecuteSubQuery(dc, t);
        }

        #endregion

        #region class methods

        protected bool MoveNextRow(IResultSet rs)
        {
            try
            {
                // With a cached result set, the cursor already sits on an unread row, left there
                // by the last rs.Next() in the read loop, so it returns true without advancing.
                // Otherwise the first row is fetched and rowCount is updated.
                return cachedResult != null || rs.Next() && UpdateRowCount(rs);
            }
            finally
            {
                // rowCount passes through GetThreadCount after every call, whether or not a row
                // was found.
                rowCount = GetQueryContext().GetThreadCount(rowCount);
            }
        }

        protected bool ShouldFetchMore(int current)
        {
            // While fetchEnabled is true, rows are read without limit. When it is false, reading
            // continues while rowCount is 0 or less or current is below it, so a rowCount of 100
            // stops after the hundredth row.
            return fetchEnabled || (rowCount <= 0 || current < rowCount);
        }

        protected void SetResult(bool b, IResultSet r)
        {
            // exhausted is computed before cachedResult changes. It is true only when this read
            // started on a fresh result set and reached its end. The result set is kept only while
            // rows remain.
            exhausted = cachedResult == null && !b;
            cachedResult = b ? r : null;
            resultRead = true;
        }

        protected override IValueNode ReadResult(IResultSet rs)
        {
            if (rs == null)
            {
                return null;
            }
            ColumnInfo[] columnInfos = rs.GetMetadata();
            int dataType             = columnInfos[0].GetDataType();
            KeySet ret               = new KeySet(dataType, GetQueryContext());
            object element;
            IValueNode eo;
            int i                    = 0;
            bool hasMoreData         = MoveNextRow(rs);
            while (hasMoreData && ShouldFetchMore(i))
            {
                i++;
                element = rs.GetValue(0);
                // Null values are dropped unless the comparison is a distinct one. A dropped row
                // still counts toward i, as does a duplicate that TryAdd rejects.
                if (!(element == null && !IsDistinct()))
                {
                    eo = new DataValueWrapper(element, dataType, GetQueryContext().UsesRsbTime());
                    // Only keys new to the set are recorded in orderedKeys, which preserves
                    // first-seen order.
                    if (ret.TryAdd(eo) && nativeOrder)
                    {
                        this.orderedKeys.Add(eo);
                    }
                }
                hasMoreData = rs.Next();
            }
            // hasMoreData is true here only when the row limit stopped the loop. That is what
            // keeps the result set cached.
            SetResult(hasMoreData, rs);
            return ret;
        }

        public override bool ShouldCloseResult()
        {
            return cachedResult != null;
        }

        public bool Reset(bool refresh)
        {
            // Dropping the cache on refresh does not close the result set. Without refresh, the
            // return value tells whether a cached result set is still held.
            resultRead = false;
            if (refresh)
            {
                cachedResult = null;
                return true;
            }
            return this.ShouldCloseResult();
        }

        public string GetSqlText(bool rt)
        {
            return BuildInList(rt);
        }

        public ItemCollection<ItemCollection<SqlExpression>> TakeKeyExpressions(bool rt)
        {
            try
            {
                KeySet rr = (KeySet)base.GetCachedResult(rt);
                // An empty or missing set yields null. orderedKeys is cleared afterwards, even
                // when building throws.
                return rr == null || rr.f() == 0 ? null : this.BuildKeyValues(rr);
            }
            finally
            {
                this.orderedKeys.Clear();
            }
        }

        protected virtual ItemCollection<ItemCollection<SqlExpression>> BuildKeyValues(IValueNode o)
        {
            ItemCollection<ItemCollection<SqlExpression>> er = new ItemCollection<ItemCollection<SqlExpression>>();
            KeySet l                   = (KeySet)o;
            string n;
            ItemCollection<SqlExpression> list;
            // Keys come in comparer order unless nativeOrder is set, in which case orderedKeys
            // supplies first-seen order.
            ICollection<IValueNode> keys = !nativeOrder ? (ICollection<IValueNode>)l.Keys : this.orderedKeys;
            foreach (IValueNode key in keys)
            {
                if (key.IsNull() && !IsDistinct())
                {
                    continue;
                }
                n   = GetQueryContext().GetCache(false).ConvertToString(key.GetValue());
                list = new ItemCollection<SqlExpression>();
                // Each key becomes its own one-element list, holding the value's string form as a
                // STRING literal.
                list.Add(new SqlValueExpression(new SqlValue(SqlValueType.STRING, n)));
                er.Add(list);
            }
            return er;
        }

        protected virtual string BuildInList(bool rt)
        {
            KeySet r           = (KeySet)base.GetCachedResult(rt);
            if (r == null || r.f() == 0)
            {
                return null;
            }
            ComparisonType comparison = ((CriteriaCondition)Mk()).GetComparisonType();
            // IN maps to "IN (", NOT_DISTINCT_FROM maps to "IS NOT DISTINCT FROM (", and every
            // other comparison maps to "IS DISTINCT FROM (".
            string str1        = comparison.Equals(ComparisonType.IN) ? "IN (" : (comparison.Equals(ComparisonType.NOT_DISTINCT_FROM) ? "IS NOT DISTINCT FROM (" : "IS DISTINCT FROM (");
            SqlTextBuilder sb  = new SqlTextBuilder();
            sb.Append(str1);
            bool flag          = false;
            foreach (IValueNode key in r.Keys)
            {
                if (flag)
                {
                    sb.Append(", ");
                }
                // A null key is written as NULL only for distinct comparisons; under IN it is not
                // written.
                if (key.IsNull())
                {
                    if (IsDistinct())
                    {
                        sb.Append("NULL");
                        flag = true;
                    }
                    continue;
                }
                string it  = GetQueryContext().GetCache(false).ConvertToString(key.GetValue());
                if (it != null)
                {
                    // Single quotes are doubled, so the value ab'c is written as 'ab''c'.
                    sb.Append("'").Append(it.Replace("'", "''")).Append("'");
                }
                flag = true;
            }
            // If no key was written, the method returns null rather than an empty list.
            if (!flag)
            {
                return null;
            }
            sb.Append(")");
            return sb.ToString();
        }

        #endregion

        #region public interface of ResultCache

        public override bool IsSourceOf(object query)
        {
            // Matches either the wrapped expression itself or, when that is a subquery expression,
            // the query inside it.
            return this.Eb() == query || (this.Eb() is SqlSubQueryExpression && ((SqlSubQueryExpression)this.Eb()).GetQuery() == query);
        }

        public void EnableFetch()
        {
            this.fetchEnabled = true;
        }

        public void DisableFetch()
        {
            this.fetchEnabled = false;
        }

        public override void ReleaseBase()
        {
            // Base resources are kept while a cached result set is held, so its pending rows stay
            // readable.
            if (cachedResult != null)
            {
                return;
            }
            base.ReleaseBase();
        }

        public void CloseResultSet()
        {
            if (cachedResult != null)
            {
                // Errors on close are ignored. The cache is cleared before the base release, so
                // ReleaseBase no longer returns early.
                try
                {
                    cachedResult.Close();
                }
                catch (Exception)
                {
                }
                cachedResult = null;
            }
            ReleaseBase();
        }

        #endregion

        #region static methods

        public static int CountRows(IResultSet rs)
        {
            // A row counter reports its count directly. A paged result prefers the counter of a
            // wrapped inner result set, and otherwise gives the rows in its page. Anything else
            // gives 0, which UpdateRowCount turns into -1.
            if (rs is IRowCounter)
            {
                return ((IRowCounter)rs).GetRowCount();
            }
            if (rs is IPageResult)
            {
                if (rs is ResultSetBase && ((ResultSetBase)rs).GetInnerRS() is IRowCounter)
                {
                    return CountRows(((ResultSetBase)rs).GetInnerRS());
                }
                return ((IPageResult)rs).GetRowsInPage();
            }
            return 0;
        }

        #endregion

        #region inner class

        /// <summary>
        /// Holds the outer select, its connection and its tables, and decides whether the outer
        /// LIMIT can be copied into the subquery.
        /// </summary>
        public sealed class SliceContext
        {
            #region members

            private SqlQueryStatement statement;
            private IDataConnection connection;
            private ItemCollection<SqlTable> tables;
            private ColumnInfo[] columns;

            #endregion

            #region constructor

            public SliceContext(IDataStatement stmt, ItemCollection<SqlTable> vl)
            {
                // The outer query captured here is what ApplyLimit later compares against the
                // subquery.
                statement  = stmt.GetQuery().GetQuery().GetSelect();
                connection = stmt.GetConnection();
                tables     = vl;
            }

            #endregion

            #region helpers

            private bool ReferencesNonKeyColumn(SqlExpression exp, bool ib)
            {
                SqlTable tbl;
                ColumnInfo[] cols;
                int i;
                ColumnInfo field;
                // With ib false, a plain column never counts as non-key. With ib true, it must
                // match a key column by table and column name, ignoring case. An unqualified
                // column is resolved only when exactly one table is known.
                if (exp is SqlGeneralColumn && ib)
                {
                    tbl = ((SqlGeneralColumn)exp).GetTable();
                    if (tbl == null)
                    {
                        if (tables.GetCount() != 1)
                        {
                            return true;
                        }
                        tbl = tables.ItemAt(0);
                    }
                    // Column metadata is fetched once, for the first table resolved, and reused on
                    // later calls. A failed lookup counts as non-key.
                    if (this.columns == null)
                    {
                        this.columns = connection.GetColumns(tbl.GetCatalog(), tbl.GetSchema(), tbl.GetName());
                        if (this.columns == null)
                        {
                            return true;
                        }
                    }
                    cols = this.columns;
                    for (i = 0; i < cols.Length; ++i)
                    {
                        field = cols[i];
                        if (field.GetIsKey() && StringComparisons.EqualsIgnoreCase(field.GetTableName(), tbl.GetName()) && StringComparisons.EqualsIgnoreCase(field.GetColumnName(), ((SqlGeneralColumn)exp).GetColumnName()))
                        {
                            return false;
                        }
                    }
                    return true;
                }
                if (exp is SqlExpressionList)
                {
                    SqlExpression[] domainList = ((SqlExpressionList)exp).GetExprList();
                    for (i = 0; i < domainList.Length; ++i)
                    {
                        if (ReferencesNonKeyColumn(domainList[i], ib))
                        {
                            return true;
                        }
                    }
                    return false;
                }
                if (exp is SqlOperationExpression)
                {
                    return ReferencesNonKeyColumn(((SqlOperationExpression)exp).GetLeft(), ib) || ReferencesNonKeyColumn(((SqlOperationExpression)exp).GetRight(), ib);
                }
                if (exp is SqlFormulaColumn)
                {
                    // An aggregate call always counts as non-key, whatever its arguments.
                    if (SelectRewriter.IsAggregateName(((SqlFormulaColumn)exp).GetColumnName()))
                    {
                        return true;
                    }
                    using (SqlCollectionEnum<SqlExpression> eop = ((SqlFormulaColumn)exp).GetParameters().GetEnumerator())
                    {
                        while (eop.MoveNext())
                        {
                            if (ReferencesNonKeyColumn(eop.Current, ib))
                            {
                                return true;
                            }
                        }
                    }
                    return false;
                }
                if (exp is SqlCondition)
                {
                    return ((SqlCondition)exp).GetLeft() != null && ReferencesNonKeyColumn(((SqlCondition)exp).GetLeft(), ib) || ((SqlCondition)exp).GetRight() != null && ReferencesNonKeyColumn(((SqlCondition)exp).GetRight(), ib);
                }
                if (exp is SqlCriteria)
                {
                    return ((SqlCriteria)exp).GetLeft() != null && ReferencesNonKeyColumn(((SqlCriteria)exp).GetLeft(), ib) || ((SqlCriteria)exp).GetRight() != null && ReferencesNonKeyColumn(((SqlCriteria)exp).GetRight(), ib);
                }
                // Any other expression, such as a literal, references no column.
                return false;
            }

            private bool IsSimpleSelect(SqlQueryStatement st, bool ig)
            {
                // A simple select is a single-table select with no join, cross apply, GROUP BY or
                // HAVING, whose columns pass the key check. ORDER BY expressions are checked with
                // ib false, so there only aggregates fail.
                if (st == null || !(st is SqlSelectStatement))
                {
                    return false;
                }
                if (st.IsJoinQuery() || st.IsCrossApply())
                {
                    return false;
                }
                if (st.GetGroupBy() != null && !st.GetGroupBy().IsEmpty())
                {
                    return false;
                }
                if (((SqlSelectStatement)st).GetHavingClause() != null)
                {
                    return false;
                }
                using (SqlCollectionEnum<SqlColumn> eoc = st.GetColumns().GetEnumerator())
                {
                    while (eoc.MoveNext())
                    {
                        SqlColumn sc = eoc.Current;
                        if (ReferencesNonKeyColumn(sc, ig))
                        {
                            return false;
                        }
                    }
                }
                using (SqlCollectionEnum<SqlOrderSpec> eos = st.GetOrderBy().GetEnumerator())
                {
                    while (eos.MoveNext())
                    {
                        SqlOrderSpec os = eos.Current;
                        if (ReferencesNonKeyColumn(os.GetExpr(), false))
                        {
                            return false;
                        }
                    }
                }
                SqlCollection<SqlTable> stables = ((SqlSelectStatement)st).GetTables();
                return stables != null && stables.Size() == 1;
            }

            #endregion

            #region methods implemented for interface NativeOrder

            public void ApplyLimit(IStatementContext rd)
            {
                SqlQueryStatement ss              = rd.GetQuery().GetQuery().GetSelect();
                // The subquery must not already have LIMIT or OFFSET, and the outer query must
                // have a LIMIT and no ORDER BY.
                if (ss == null || ss.GetLimitExpr() != null || ss.GetOffsetExpr() != null)
                {
                    return;
                }
                if (this.statement.GetLimitExpr() == null)
                {
                    return;
                }
                if (!this.statement.GetOrderBy().IsEmpty())
                {
                    return;
                }
                if (!IsSimpleSelect(this.statement, false) || !IsSimpleSelect(ss, true))
                {
                    return;
                }
                // Both queries must read the same table name and schema, ignoring case.
                if (!StringComparisons.EqualsIgnoreCase(this.statement.GetTable().GetName(), ss.GetTable().GetName()) || !StringComparisons.EqualsIgnoreCase(this.statement.GetTable().GetSchema(), ss.GetTable().GetSchema()))
                {
                    return;
                }
                SqlConditionNode nd        = this.statement.GetCriteria();
                if (nd == null)
                {
                    return;
                }
                if (!(nd is SqlConditionInSelect))
                {
                    return;
                }
                // The outer criteria must be an IN-select whose right side is this very subquery,
                // compared by reference. Its left side must use only key columns.
                if (((SqlConditionInSelect)nd).GetRightQuery() != ss)
                {
                    return;
                }
                SqlValueExpression lx             = null;
                if (ReferencesNonKeyColumn(((SqlConditionInSelect)nd).GetLeft(), true))
                {
                    return;
                }
                int limit                         = this.statement.GetLimit();
                if (limit < 0)
                {
                    return;
                }
                int offset                        = this.statement.GetOffset();
                // The outer offset is added so the subquery returns every row the outer window can
                // reach. For example, LIMIT 10 OFFSET 20 gives the subquery LIMIT 30.
                if (offset > 0)
                {
                    limit += offset;
                }
                lx                                = new SqlValueExpression(new SqlValue(SqlValueType.NUMBER, Convert.ToString(limit)));
                ss.SetLimitExpr(lx);
            }

            #endregion
        }

        #endregion
    }

    /// <summary>
    /// Reads subqueries with several columns, storing each row as one composite key.
    /// </summary>
    internal class MultiColumnSubQueryCursor : SubQueryCursor
    {
        private int columnCount;

        internal MultiColumnSubQueryCursor(SqlSubQueryExpression x, string alias, CriteriaCondition condition, bool col2colComparison,
            IDataAccessor sessionContext, IQueryContext dbDataMgr,
            SubQueryCursor.SliceContext cs, int colCount) : base(x, alias, condition, col2colComparison, sessionContext, dbDataMgr, cs)
        {
            this.columnCount = colCount;
        }

        protected override ISubQuery CreateInstance(SqlSubQueryExpression newSqlExpr, string newAlias, IExpressionBase newCond, bool isJoin, IDataAccessor sessionCxt, IQueryContext dbMgr)
        {
            // The slice context and column count are carried into the new instance.
            return new MultiColumnSubQueryCursor(newSqlExpr, newAlias, (CriteriaCondition)newCond, isJoin, sessionCxt, dbMgr, GetSliceContext(), this.columnCount);
        }

        protected override bool IsValidResult(IResultSet ors)
        {
            return ors.GetColumnCount() == this.columnCount;
        }

        protected override IValueNode ReadResult(IResultSet rs)
        {
            if (rs == null)
            {
                return null;
            }
            CompositeKeySet result  = new CompositeKeySet(GetQueryContext());
            ColumnInfo[] columnInfos = rs.GetMetadata();
            int i      = 0;
            bool hasMoreData = MoveNextRow(rs);
            while (hasMoreData && ShouldFetchMore(i))
            {
                bool check  = true;
                IExpressionVector merged  = new ListBuilder();
                for (int j = 0; j < columnInfos.Length; j++)
                {
                    object element = rs.GetValue(j);
                    // check ends true only when every column of the row is null.
                    check = check && element == null;
                    merged.lE(new DataValueWrapper(element, columnInfos[j].GetDataType(), GetQueryContext().UsesRsbTime()));
                }
                // The next row is fetched before the current one is added, so hasMoreData already
                // shows whether rows remain when the loop stops.
                hasMoreData = rs.Next();
                // An all-null row is kept only for distinct comparisons. Unlike the single-column
                // reader, i counts only kept rows, including duplicates that TryAdd rejects.
                if (!check || IsDistinct())
                {
                    result.TryAdd(merged);
                    i++;
                }
            }
            SetResult(hasMoreData, rs);
            return result;
        }

        protected override string BuildInList(bool rt)
        {
            // Composite keys have no literal list form, so this always throws.
            throw DriverErrors.CreateUnsupported(new ErrorRecord(ErrorSource.STMT, 0, "Method not supported"));
        }

        protected override ItemCollection<ItemCollection<SqlExpression>> BuildKeyValues(IValueNode o)
        {
            CompositeKeySet keySet          = (CompositeKeySet)o;
            ItemCollection<ItemCollection<SqlExpression>> list   = new ItemCollection<ItemCollection<SqlExpression>>();
            // Keys come in comparer order; nativeOrder and orderedKeys are not used here.
            foreach (IValueNode key in keySet.Keys)
            {
                IKeyGroup ca    = (IKeyGroup)key;
                ItemCollection<SqlExpression> send = new ItemCollection<SqlExpression>();
                using (ItemEnumerator<IValueNode> fields = ca.e())
                {
                    while (fields.MoveNext())
                    {
                        IValueNode field = fields.Current;
                        if (field.IsNull())
                        {
                            // A null field becomes a NULL literal, so each list keeps one entry
                            // per column; other fields become STRING literals.
                            send.Add(new SqlValueExpression(new SqlValue(SqlValueType.NULL, "NULL")));
                            continue;
                        }
                        string text     = GetQueryContext().GetCache(false).ConvertToString(field.GetValue());
                        send.Add(new SqlValueExpression(new SqlValue(SqlValueType.STRING, text)));
                    }
                }
                list.Add(send);
            }
            return list;
        }
    }
}
