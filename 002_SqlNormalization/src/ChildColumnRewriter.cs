/*
 * Subclass of SqlColumnRewriter that only passes its analyzer to the base.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal class ChildColumnRewriter : SqlColumnRewriter 
	{
		public ChildColumnRewriter(SqlQueryAnalyzer analyzer): base(analyzer)
		{
		}
	}
}
