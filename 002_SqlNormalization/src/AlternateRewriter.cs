/*
 * Adds no behavior; the analyzer goes straight to SqlColumnRewriter.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class AlternateRewriter : SqlColumnRewriter
	{
		public AlternateRewriter(SqlQueryAnalyzer analyzer)
			: base(analyzer)
		{
		}
	}
}
