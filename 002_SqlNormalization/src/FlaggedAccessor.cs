/*
 * Window function that keeps a counter per slot. The constructor flag chooses whether new slots
 * get a CountingAccumulator or a ResettingCounter. Each applied value calls ApplyStep with the
 * window column's row number, its range mode and u(). Validate runs the same three checks as
 * DefaultValueAccessor.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal class FlaggedAccessor : WindowFunctionBase2 
	{
		/// <summary>
		/// Fixed at construction and read only when CreateCell has to make a new cell.
		/// </summary>
		private bool useResettingCounter;

		public FlaggedAccessor(FunctionContext context, ColumnInfo column, IQueryContext queryContext, bool resetting): base(context, column, queryContext)
		{
			useResettingCounter = resetting;
		}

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

		protected override AccumulatorBase CreateCell(IExpressionCollection cells, int index, bool reset)
		{
			AccumulatorBase created;
			if(cells.Count > index)
			{
				created = (AccumulatorBase)cells.@is(index);
			}
			else if(!useResettingCounter)
			{
				created = new CountingAccumulator();
			}
			else
			{
				created = new ResettingCounter();
			}
			return created;
		}

		protected override IValueNode ApplyValue(AccumulatorBase cell, IValueNode value)
		{
			WindowFormulaColumn column = (WindowFormulaColumn)v();
			((CountingAccumulator)cell).ApplyStep(column.GetRowNumber(), column.IsRangeMode(), u());
			return cell;
		}

		public override int GetWidth()
		{
			return 12;
		}
	}
}
