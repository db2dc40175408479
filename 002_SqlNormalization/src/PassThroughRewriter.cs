/*
 * Adds no behavior; the analyzer goes straight to SqlColumnRewriter.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class PassThroughRewriter : SqlColumnRewriter
	{
		public PassThroughRewriter(SqlQueryAnalyzer analyzer)
			: base(analyzer)
		{
		}
	}
}
