/*
 * NTILE window function. bC requires an OVER clause, no range framing, no v().P(), and an argument
 * that is a constant DerivedTableBase. ga then checks that the argument is a positive integer of
 * type 11 or 12. It passes the bucket count, the window's order index and the range flag to the
 * NtileAccumulator.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class NtileFunction : WindowFunctionBase2
	{
		public NtileFunction(FunctionContext s, EvdeFen.Sql.ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f)
		{
		}
		
		protected override AccumulatorBase wk(IExpressionCollection stack, int pos, bool needCached)
		{
			// A position past the stack's end starts a new NtileAccumulator built with 1.
			return (stack.Count <= pos)?new NtileAccumulator(1):(AccumulatorBase) (System.Object) stack.@is(pos);
		}
		
		public override void bC(System.String fn, IExpressionBase w, IExpressionBase p, IExpressionBase o, bool rangeFnd)
		{
			// NTILE must have an OVER clause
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
			
			if (!(w is DerivedTableBase && w.IsConstant()))
			{
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Only an outer scope or standalone expressions and sub-queries are allowed in the function 'NTILE'"));
			}
		}

		protected override IValueNode ga(AccumulatorBase o, IValueNode value)
		{
			// Evaluate window function parameters
			int type = value.GetSentinel();
			if (type != 11 && type != 12)
			{
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Only constant integer value is allowed in the 'NTILE' argument."));
			}
			// A type 11 value is unboxed as int and then widened, since unboxing a boxed int
			// straight to long throws.
			long n = (type == 11 ? (int) value.GetValue() : (long) value.GetValue());
			// A bucket count of zero or below, for example NTILE(0), fails here before the
			// accumulator sees it.
			if (n <= 0)
			{
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Function 'NTILE' takes only positive integer values"));
			}
			WindowFormulaColumn window = (WindowFormulaColumn) v();
			(o as NtileAccumulator).y(n, window.GetOrderIndex(), window.IsRangeMode());
			return o;
		}
    }
}
