/*
 * ZeroBasedCounter whose ReadObject yields the square root of the value through ComputeSqrt, and
 * leaves null as null.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal class RootValueAccumulator : ZeroBasedCounter 
	{
		public RootValueAccumulator(FunctionContext context, ColumnInfo column, IQueryContext queryContext): base(context, column, queryContext)
		{
		}

		protected override object ReadObject(IValueNode value)
		{
			return ComputeSqrt(value);
		}
	}
}
