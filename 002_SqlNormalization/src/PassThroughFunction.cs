using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Window function that ignores every input and returns the accumulator unchanged.
	/// </summary>
	class PassThroughFunction : WindowFunctionBase2
	{
		public PassThroughFunction(FunctionContext s, ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f)
		{
		}
		
		protected override IValueNode ga(AccumulatorBase o, IValueNode v)
		{
			return o;
		}
    }
}
