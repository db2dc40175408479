/*
 * Window function that reports type 11. When wk asked for caching, ga narrows the accumulator's
 * long reading to an int and stores it as the owner. Otherwise ga returns the accumulator
 * unchanged.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class IndexFunction : WindowFunctionBase2
	{
		private bool needCached;
		
		public IndexFunction(FunctionContext s, IQueryContext f) : base(s, null, f)
		{
		}
		
		protected virtual System.Object ReadIndex(AccumulatorBase o)
		{
			int res = (int) o.e();
			return (System.Object) res;
		}
		
		protected override AccumulatorBase wk(IExpressionCollection stack, int pos, bool needCached)
		{
			// ga reads this flag, so it holds whatever the most recent wk call passed.
			this.needCached = needCached;
			// A position past the stack's end starts a fresh accumulator holding 0.
			return (stack.Count <= pos)?new CopyableValueNode((System.Object) 0):(AccumulatorBase) (System.Object) stack.@is(pos);
		}
		
		protected override IValueNode ga(AccumulatorBase o, IValueNode v)
		{
			if (!needCached)
			{
				return o;
			}
			o.W();
			o.SetOwner(ReadIndex(o));
			return o;
		}
		
		public override bool MZ()
		{
			return true;
		}
		
		public override int Mh()
		{
			return 11;
		}
    }
}
