/*
 * Running MIN window aggregate. A null accumulator takes the incoming value; otherwise the smaller
 * of the two under CompareWith with u() is kept.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class MinFunction : WindowFunctionBase2
	{
		public MinFunction(FunctionContext s, ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f)
		{
		}

		protected override IValueNode ga(AccumulatorBase o, IValueNode v)
		{
			IValueNode lowestVal = o.IsNull() ? v : (o.CompareWith(v, u()) > 0 ? v : o);
			o.SetOwner(lowestVal.GetValue());
			return o;
		}
		
		public override bool MZ()
		{
			return true;
		}
    }
}
