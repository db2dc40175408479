/*
 * Named function with no local evaluation: Evaluate returns null and IsServerSideFunction is
 * always true, so it only describes the call. The constructor flag decides whether it reports
 * being an aggregate.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class SimpleFunction : SqlFunctionBase
	{
		private bool isAggregate;

		public SimpleFunction(string text, int num, int minArgs, int maxArgs)
			: this(text, num, minArgs, maxArgs, bFlag: false)
		{
		}

		public SimpleFunction(string text, int num, int minArgs, int maxArgs, bool bFlag)
			: base(text, num, minArgs, maxArgs)
		{
			isAggregate = bFlag;
		}

		public override object Evaluate(FunctionEvaluationContext functionEvaluationContext, object[] objArray)
		{
			return null;
		}

		public override bool IsServerSideFunction()
		{
			return true;
		}

		public override bool IsAggregateFunction()
		{
			return isAggregate;
		}
	}
}
