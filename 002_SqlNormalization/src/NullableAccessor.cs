/*
 * FlaggedAccessor variant that passes true for the resetting flag. It overrides CreateCell to make
 * SimpleCounter cells, so the flag never picks the cell type here.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
	internal class NullableAccessor : FlaggedAccessor 
	{
		public NullableAccessor(FunctionContext context, ColumnInfo column, IQueryContext queryContext): base(context, column, queryContext, true)
		{
		}

		protected override AccumulatorBase CreateCell(IExpressionCollection cells, int index, bool reset)
		{
			return cells.Count <= index ? new SimpleCounter(): (AccumulatorBase)cells.@is(index);
		}
	}
}
