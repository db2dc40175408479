/*
 * Adapts a StatementRewriter to the TableAwareBuilder pipeline. Statement resolution is forwarded
 * to it, and its IsPassThrough answer replaces the caller's ignoreErrorsFlag in the base
 * CreateResult.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class DelegatingRewriter : TableAwareBuilder
	{
		private StatementRewriter rewriter;

		internal static char[] delimiters;

		public DelegatingRewriter(StatementRewriter rewriter, IStatementContext c, IFunctionResolver r)
			: base(c, r)
		{
			this.rewriter = rewriter;
		}

		protected override SqlQueryStatement ResolveStatement(IStatementContext query)
		{
			return rewriter.GetStatement(query);
		}

		protected override MockQueryRunner CreateResult(IDataAccessor e, IStatementContext query, bool ignoreErrorsFlag)
		{
			return base.CreateResult(e, query, rewriter.IsPassThrough());
		}
	}
}
