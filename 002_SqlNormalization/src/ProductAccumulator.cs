/*
 * Accumulating function whose CounterCell holds a running value that is updated from each input.
 * For every input it also adds up the product of two values computed from that input, one before
 * and one after the update. ReadObject returns the stored value unchanged, and ComputeSqrt gives
 * subclasses a square-root reading that keeps decimals as decimals.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
	internal class ProductAccumulator : CachedTypeFunction 
	{
		public ProductAccumulator(FunctionContext context, ColumnInfo column, IQueryContext queryContext): base(context, column, queryContext)
		{
		}

		protected override AccumulatorBase CreateCell(IExpressionCollection cells, int index, bool reset)
		{
			return cells.Count <= index ? new CounterCell() : (AccumulatorBase)cells.@is(index);
		}

		protected override IValueNode ComputeResult(AccumulatorBase cell, IValueNode value)
		{
			CounterCell counter = (CounterCell)cell;
			long count = counter.e();
			count++;
			IValueNode mean = counter.P();
			IValueNode delta = ConfigRoot.f(value, mean, u());
			mean = ConfigRoot.A(mean, ConfigRoot.J(delta, count), u());
			counter.f(mean);
			IValueNode deltaAfter = ConfigRoot.f(value, mean, u());
			object before = delta.GetValue();
			object after = deltaAfter.GetValue();
			IValueNode product;
			double left, right;
			IValueNode result;
			// Decimal arithmetic is kept only when both values are decimal. A mix such as decimal
			// 2.5 and double 1.0 falls back to double and gives 2.5.
			bool useDouble = !(before is decimal) || !(after is decimal);
			if(!useDouble)
			{
				product = new DataValueWrapper((object)((decimal)before * (decimal)after));
			}
			else
			{
				left = before is decimal ? decimal.ToDouble((decimal)before) : (double)before;
				right = after is decimal ? decimal.ToDouble((decimal)after) : (double)after;
				product = new DataValueWrapper((object)(left * right));
			}
			// The first product becomes the owned value directly; each later product is combined
			// with the existing value through ConfigRoot.A.
			cell.SetOwner(cell.IsNull() ? product.GetValue() : ConfigRoot.A(cell, product, u()).GetValue());
			cell.W();
			result = cell;
			return result;
		}

		protected override object ReadObject(IValueNode value)
		{
			return value.GetValue();
		}

		protected object ComputeSqrt(IValueNode value)
		{
			object raw, result;
			bool hasValue = !value.IsNull();
			if(!hasValue)
			{
				result = null;
			}
			else
			{
				raw = value.GetValue();
				hasValue = !(raw is decimal);
				if(!hasValue)
				{
					// A decimal is square-rooted through double and then cast back, so 2.25m
					// yields 1.5m.
					result = (decimal)System.Math.Sqrt(decimal.ToDouble((decimal)raw));
				}
				else
				{
					result = System.Math.Sqrt((double)raw);
				}
			}
			return result;
		}
	}
}
