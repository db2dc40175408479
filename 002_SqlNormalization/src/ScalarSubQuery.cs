/*
 * Runs a subquery that must yield a single value. It wraps the first column of the first row as a
 * value node and keeps that column's metadata for GetMetaInfo. Prepare reads the result eagerly
 * through the cache rather than leaving it for later.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class ScalarSubQuery : SubQueryExpressionBase
    {
		#region members

        private MetaInfo metaInfo;
        #endregion

		#region constructor
		
		internal ScalarSubQuery(	SqlSubQueryExpression x,
						string 		alias,
                        IExpressionBase 	condition,
						bool 		col2colComparison,
						IDataAccessor 	sessionContext,
						IQueryContext 	dbDataMgr
		) : base (	x, 
					alias,
					condition, 
					col2colComparison,
					true,
					sessionContext,
					dbDataMgr
				) {}

		#endregion

		#region methods of super class

		protected override ISubQuery CreateInstance(	SqlSubQueryExpression newSqlExpr, 
									string 		newAlias, 
                                    IExpressionBase 	newCond, 
									bool 		isJoin, 
									IDataAccessor 	sessionCxt, 
									IQueryContext 	dbMgr) {
			return new ScalarSubQuery(newSqlExpr, 
										newAlias, 
                                        newCond, 
										isJoin, 
										sessionCxt, 
										dbMgr);
		}

		protected override bool IsValidResult(IResultSet ors) {
			// A result is accepted only with exactly one column and a row count of at most one.
			return
					ors.GetColumnCount() == 1 
					&& 
					ors.GetRowsAffected() <= 1;
		}
        
		protected override IValueNode ReadResult(IResultSet rs) {
			ColumnInfo[] columnInfos	= rs.GetMetadata();
            // metaInfo is taken from column 0 whether or not a row exists. When there is no row,
            // EmptyResult.u is returned instead of a value.
            metaInfo                    = CreateMetaInfo(0, columnInfos[0]);
			int dataType				= columnInfos[0].GetDataType();
			return	rs.Next() 
                ? (IValueNode) new DataValueWrapper(rs.GetValue(0, dataType), dataType, GetQueryContext().UsesRsbTime())
                : EmptyResult.u;
		}

        public override void Prepare(IQueryContext dbm)
        {
            GetCachedResult(false);
        }

        public override MetaInfo GetMetaInfo(int tableId, int colPointer)
        {
            // Until ReadResult has run, metaInfo is null and the base metadata is returned.
            return metaInfo != null ? metaInfo : base.GetMetaInfo(tableId, colPointer);
        }
		#endregion
	}
}
