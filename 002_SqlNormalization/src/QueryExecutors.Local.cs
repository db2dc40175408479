/*
 * Executes a SELECT as parsed. Normalization is skipped, each non-null statement created is
 * flagged for query pass-through, results come from the uncached path, and rows are returned
 * without base post-processing.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	// PASSTHROUGH query executor.
	internal class PassThroughSelectCommand : SelectCommand
	{
		// Don't need to resolve the fragments.
		public override void NormalizeStatement()
		{
		}

		// SET QUERY_PASSTHROUGH on
		protected internal override IDataStatement CreateStatement2(IDataAccess daowner, SQLQuery query)
		{
			IDataStatement ds = base.CreateStatement2(daowner, query);
			if (ds != null)
			{
				ds.SetQueryPassThrough(true);
			}

			return ds;
		}

		public override IResultSet OpenResultSet()
		{
			return ExecuteUncached();
		}

		protected internal override IResultSet ProcessResultSet(IResultSet rs)
		{
			return rs;
		}
	}
}
