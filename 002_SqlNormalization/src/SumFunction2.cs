/*
 * SUM aggregate whose Evaluate returns its first argument, or null when the argument array is null
 * or empty; the flag is passed to the base.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class SumFunction2 : AggregateFunctionBase
	{
		public SumFunction2(bool bFlag)
			: base("SUM", -99, bFlag)
		{
		}

		public override object Evaluate(FunctionEvaluationContext functionEvaluationContext, object[] objArray)
		{
			object result;
			if (objArray != null && objArray.Length > 0)
			{
				result = objArray[0];
			}
			else
			{
				result = null;
			}
			return result;
		}
	}
}
