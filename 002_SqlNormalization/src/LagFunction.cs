/*
 * Implements LAG as a window function. On the first ga call it reads the offset and default value
 * from the window's arguments. It then feeds each row's value to a LagLeadWindow accumulator, as a
 * lookback in range mode or as a plain lag otherwise. With ignore_nulls set, a null input is
 * replaced by the last non-null value seen, kept in lastValue, which is cleared before each
 * range-mode call. bC rejects a missing OVER clause, range framing, and windows where v().P()
 * holds.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class LagFunction : WindowFunctionBase2
	{
		// Lagging offset.
		private int offset;

		// Default value.
		private System.Object defaultValue;

		// Paraneters fetched boolean flag.
		private bool parametersFetched;

		// Flag denoting that we should preserve previous value if NULL argument is detected
		private bool ignoreNulls;
		
		// Preserved value. Note that it's non-persistent and is required for the cursor only.
		private System.Object lastValue = null;
		
		public LagFunction(FunctionContext s, ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f)
		{
			// The option is read only when the window has options, and the cast requires its value
			// to be a bool.
			this.ignoreNulls = ((WindowFormulaColumn) s).GetOptions() != null && (bool) ((WindowFormulaColumn) s).GetOptions().v("ignore_nulls");
		}

		private void  FetchParameters(ItemCollection<IValueNode> arg)
		{
			if (this.parametersFetched)
			{
				return ;
			}
			
			// With no first argument the offset is 1, so LAG(x) looks back one row. Zero is
			// allowed, while negatives are rejected just below.
			this.offset = (arg == null || arg.GetCount() < 1)?1:this.u().GetValueConverter(true).GetValueAsInt(arg.ItemAt(0).GetValue(), 1);
			
			if (this.offset < 0)
			{
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Offset parameter for LAG function cannot be a negative value."));
			}
			
			// The default is converted through its string form into the function's own type Mh(),
			// so it matches the lagged values.
			this.defaultValue = (arg == null || arg.GetCount() < 2)?null:this.u().GetCache(true).ConvertToObject(this.u().GetCache(true).ConvertToString(arg.ItemAt(1).GetValue()), Mh(), gj(Mh(), true));
			
			// Parameters are kept for later rows only when v().e() is false. Otherwise they are
			// read again on every ga call.
			parametersFetched = !v().e();
		}

		private System.Object ApplyIgnoreNulls(System.Object val)
		{
			if (!ignoreNulls)
			{
				return val;
			}
			
			if (val != null)
			{
				lastValue = val;
			} else
			{
				val = lastValue;
			}
			return val;
		}
		
		protected override AccumulatorBase wk(IExpressionCollection stack, int pos, bool needCached)
		{
			// A position past the stack's end starts a new LagLeadWindow seeded with null.
			return (stack.Count <= pos)?new LagLeadWindow(null):(AccumulatorBase) (System.Object) stack.@is(pos);
		}
		
		public override void bC(System.String fn, IExpressionBase w, IExpressionBase p, IExpressionBase o, bool rangeFnd)
		{
			// LAG/LEAD must have an OVER clause
			if (o == null)
			{
				WindowFunctionBase2.I(fn);
			}
			
			if (rangeFnd)
			{
				WindowFunctionBase2.K(fn);
			}
			
			if (v().P())
			{
				WindowFunctionBase2.t(fn);
			}
		}

		protected override IValueNode ga(AccumulatorBase o, IValueNode value)
		{
			// Evaluate window function parameters
			WindowFormulaColumn window = (WindowFormulaColumn) v();
			FetchParameters(window.H());
			if (window.IsRangeMode())
			{
				lastValue = null;
				(o as LagLeadWindow).ApplyLookback(ApplyIgnoreNulls(value.GetValue()), this.offset, this.defaultValue);
				return o;
			}
			(o as LagLeadWindow).ApplyLag(ApplyIgnoreNulls(value.GetValue()), this.offset, this.defaultValue);
			return o;
		}

		public override bool MF()
		{
			return false;
		}
		
		public override bool MZ()
		{
			return false;
		}
    }
}
