/*
 * Running MAX window aggregate. A null accumulator takes the incoming value; otherwise the larger
 * of the two under CompareWith with u() is kept.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class MaxFunction : WindowFunctionBase2
	{
		public MaxFunction(FunctionContext s, ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f)
		{
		}

		protected override IValueNode ga(AccumulatorBase o, IValueNode v)
		{
			IValueNode highestVal = o.IsNull() ? v : (o.CompareWith(v, u()) < 0 ? v : o);
			o.SetOwner(highestVal.GetValue());
			return o;
		}
		
		public override bool MZ()
		{
			return true;
		}
    }
}
