/*
 * Window function keeping one SetterCell per slot. Each non-null input goes to the cell's v method
 * along with v().H() and u(). A null input leaves the cell unchanged, and the cell is returned in
 * both cases.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
	internal class ConditionalSetter : WindowFunctionBase2 
	{
		public ConditionalSetter(FunctionContext context, ColumnInfo column, IQueryContext queryContext): base(context, column, queryContext)
		{
		}

		protected override AccumulatorBase CreateCell(IExpressionCollection cells, int index, bool reset)
		{
			// An index at or past Count gets a new SetterCell; a lower index reuses the stored
			// cell.
			return cells.Count <= index ? new SetterCell() : (AccumulatorBase)cells.@is(index);
		}

		protected override IValueNode ApplyValue(AccumulatorBase cell, IValueNode value)
		{
			IValueNode result;
			bool hasValue = !value.IsNull();
			if(!hasValue)
			{
				result = cell;
			}
			else
			{
				((SetterCell)cell).v(value, v().H(), u());
				result = cell;
			}
			return result;
		}

		public override int GetWidth()
		{
			return 16;
		}
	}
}
