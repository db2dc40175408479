/*
 * Window function whose per-slot NumericCell starts at 0 and is updated only from the window
 * column's position. ApplyValue never reads the input value.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
	internal class DefaultValueAccessor : WindowFunctionBase2 
	{
		public DefaultValueAccessor(FunctionContext context, ColumnInfo column, IQueryContext queryContext): base(context, column, queryContext)
		{
		}

		protected override AccumulatorBase CreateCell(IExpressionCollection cells, int index, bool reset)
		{
			return cells.Count <= index ? new NumericCell(0d): (AccumulatorBase)cells.@is(index);
		}

		/// <summary>
		/// The three checks are independent, so one call can run none, some or all of I, K and t
		/// with the function name.
		/// </summary>
		public override void Validate(string functionName, IExpressionBase first, IExpressionBase second, IExpressionBase third, bool distinct)
		{
			bool skip = !(third == null);
			if(!skip)
			{
				I(functionName);
			}
			skip = !distinct;
			if(!skip)
			{
				K(functionName);
			}
			skip = !v().P();
			if(!skip)
			{
				t(functionName);
			}
		}

		protected override IValueNode ApplyValue(AccumulatorBase cell, IValueNode value)
		{
			WindowFormulaColumn column = (WindowFormulaColumn)v();
			((NumericCell)cell).f(column.GetOrderIndex(), column.IsRangeMode(), !(column.GetRowNumber() == 0));
			return cell;
		}

		public override bool AllowsNull()
		{
			return true;
		}

		public override int GetWidth()
		{
			return 8;
		}
	}
}
