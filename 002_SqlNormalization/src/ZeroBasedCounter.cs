/*
 * ProductAccumulator whose ReadLong reports the cell's e() minus one, so a cell reading 5 gives 4.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal class ZeroBasedCounter : ProductAccumulator 
	{
		public ZeroBasedCounter(FunctionContext context, ColumnInfo column, IQueryContext queryContext): base(context, column, queryContext)
		{
		}

		protected override long ReadLong(AccumulatorBase cell)
		{
			return cell.e() - 1L;
		}
	}
}
