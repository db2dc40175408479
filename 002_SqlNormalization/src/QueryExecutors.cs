/*
 * Four sealed executors differ only in HandleResults. The select executor writes result rows
 * through BuildRows, while the insert, update and delete executors report the affected-row count.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class SelectQueryExecutor : QueryExecutorBase
	{
		protected internal override void HandleResults(IResultSet rs)
		{
			BuildRows(rs);
		}
	}

	internal sealed class InsertQueryExecutor : QueryExecutorBase
	{
		protected internal override void HandleResults(IResultSet rs)
		{
			ReportAffectedRows(rs);
		}
	}

	internal sealed class UpdateQueryExecutor : QueryExecutorBase
	{
		protected internal override void HandleResults(IResultSet rs)
		{
			ReportAffectedRows(rs);
		}
	}

	internal sealed class DeleteQueryExecutor : QueryExecutorBase
	{
		protected internal override void HandleResults(IResultSet rs)
		{
			ReportAffectedRows(rs);
		}
	}
}
