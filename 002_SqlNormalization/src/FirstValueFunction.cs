/*
 * Stores input values only when the first non-null input has one of the sort-order kinds tested in
 * ga. Finalization then passes the result type and u() to the FirstValueAccumulator.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class FirstValueFunction : CachedTypeFunction
	{
		private bool storesValue = false;
		private bool firstCall = true;
		
		public FirstValueFunction(FunctionContext s, ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f)
		{
		}

		protected override AccumulatorBase wk(IExpressionCollection stack, int pos, bool needCached)
		{
			// Reuses the accumulator already on the stack at pos, or starts a new one when the
			// stack has no entry there.
			return (stack.Count <= pos)?new FirstValueAccumulator():(AccumulatorBase) (System.Object) stack.@is(pos);
		}

		protected override IValueNode ga(AccumulatorBase o, IValueNode v)
		{
			// The decision is made once, on the first non-null value. Nulls before it leave
			// firstCall set and are not stored, and every later value follows the same decision
			// for this instance's lifetime.
			if (firstCall && !v.IsNull())
			{
				int nxt = v.GetSortOrder();
				storesValue = nxt == ConfigRoot.Hf.cvz.Xh() || nxt == ConfigRoot.Hf.y.Xh() || nxt == ConfigRoot.Hf.p.Xh() || ConfigRoot.Hf.L(nxt);
				firstCall = false;
			}
			
			if (storesValue)
			{
				o.SetOwner(v);
			}
			return o;
		}

		protected override IValueNode lM(AccumulatorBase o)
		{
			if (o == null || o.IsNull())
			{
				return o;
			}

			FirstValueAccumulator s = (FirstValueAccumulator) o;
			s.c(Mh(), u());
			return o;
		}
    }
}
