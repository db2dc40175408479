/*
 * Scalar subquery that reads one value from its result set. It returns EmptyResult.u when there
 * are no rows and raises an error when there is more than one. Metadata for the single column is
 * cached on the first read. When deferral is off and nothing is cached, GetMetaInfo2 runs the
 * subquery with a temporary execution state to fill that cache, then restores the state.
 * ExecuteSubQuery always passes the stored state instead of the caller's.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;

    internal sealed class ScalarSubQuery2 : CorrelatedSubQuery {
        private bool deferAllowed;
        private MetaInfo cachedMetaInfo = null;
        private int subQueryState;

        public ScalarSubQuery2(bool allowDefer, ItemCollection<ContextItem> selectList, SqlSubQueryExpression subQuery, string alias, IExpressionBase parent,
            bool primeWithMin, IDataAccessor otherPredicate, IQueryContext rs)
            : base(selectList, subQuery, alias, parent, primeWithMin, otherPredicate, rs) {
            deferAllowed = allowDefer;
            // The execution state starts as the context's effective limit and returns to it after
            // each forced run.
            subQueryState = rs.GetEffectiveLimit();
        }

        protected override ISubQuery CreateInstance(SqlSubQueryExpression expr, string alias, IExpressionBase parent, bool primeWithMin,
            IDataAccessor otherPredicate, IQueryContext rs) {
            return new ScalarSubQuery2(deferAllowed, CopyTables(), expr, alias, parent, primeWithMin, otherPredicate, rs);
        }

        protected override IValueNode ReadResult(IResultSet rs) {
            ColumnInfo tmpColInfo = rs.GetMetadata()[0];
            // The first Next decides between a value and EmptyResult.u. A second successful Next
            // means several rows and raises an error.
            IValueNode result = rs.Next()
                ? new DataValueWrapper(rs.GetValue(0), tmpColInfo.GetDataType(), GetQueryContext().UsesRsbTime())
                : EmptyResult.u;
            if (rs.Next()) {
                throw DriverErrors.CreateFromRecord(new ErrorRecord("Sub-query result cannot be a set of rows: " +
                                           SqlBuilder.CreateBuilder().BuildExpr(Eb())));
            }

            // Only the first read's column info is kept for later metadata calls.
            if (null == cachedMetaInfo) {
                cachedMetaInfo = CreateMetaInfo(-1, tmpColInfo);
            }

            return result;
        }

        public override bool IsCached() {
            return deferAllowed;
        }

        protected override MetaInfo GetMetaInfo2(int index, int length) {
            MetaInfo result;
            if (IsCached()) {
                result = base.GetMetaInfo2(index, length);
            } else {
                if (cachedMetaInfo == null) {
                    try {
                        // State 2 applies only to this forced run. The finally block restores the
                        // effective limit even if the run throws.
                        subQueryState = 2;
                        GetCachedResult(false);
                    } finally {
                        subQueryState = GetQueryContext().GetEffectiveLimit();
                    }
                }

                result = CreateMetaInfo(index, cachedMetaInfo);
            }

            return result;
        }

        protected override IResultSet ExecuteSubQuery(bool force, int executionState) {
            return base.ExecuteSubQuery(force, subQueryState);
        }
    }
}
