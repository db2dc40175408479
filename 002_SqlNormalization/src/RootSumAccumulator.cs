/*
 * ProductAccumulator whose ReadObject yields the square root of the value, decimal or double, and
 * leaves null as null.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal class RootSumAccumulator : ProductAccumulator 
	{
		public RootSumAccumulator(FunctionContext context, ColumnInfo column, IQueryContext queryContext): base(context, column, queryContext)
		{
		}

		protected override object ReadObject(IValueNode value)
		{
			return ComputeSqrt(value);
		}
	}
}
