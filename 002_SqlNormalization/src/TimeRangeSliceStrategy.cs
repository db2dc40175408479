/*
 * Splits a two-sided time range condition into consecutive sub-ranges of fixed duration.
 * PlanSlices uses CanSlice to require one term group holding exactly two bounds on a key of type
 * code 5, 6 or 17. BuildSlices then reads both bounds as counts through GetTicks and emits one
 * condition tree per step, rebuilding each bound through CreateBoundary.
 */
using System;
using System.Data;
using System.Windows.Forms;
using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class TimeRangeSliceStrategy : IEntityLoader
	{
		private bool CanSlice(ConditionTree tree)
		{
			bool result;
			// Besides a ConstantRef table whose K() is true and whose code is 5, 6 or 17, the tree
			// needs one group with exactly two terms; the first is read as the lower bound and the
			// second as the upper bound.
			if (!(tree.GetTable() is ConstantRef) || !((ConstantRef)tree.GetTable()).K())
			{
				result = false;
			}
			else if (tree.GetTable().A() != 6 && tree.GetTable().A() != 17 && tree.GetTable().A() != 5)
			{
				result = false;
			}
			else
			{
				result = (tree.GetCount() == 1 && tree.ItemAt(0).GetCount() == 2);
			}
			return result;
		}

		public ItemCollection<ConditionTree> PlanSlices(ConditionTree tree, SlicingMode mode, IQueryContext context)
		{
			ItemCollection<ConditionTree> result;
			if (!(mode is TimeSpanSlicing) || !this.CanSlice(tree))
			{
				result = null;
			}
			else
			{
                TermGroup terms = tree.ItemAt(0);
				result = TimeRangeSliceStrategy.BuildSlices(tree.GetTable(), (TimeSpanSlicing)mode, terms.ItemAt(0), terms.ItemAt(1), context);
			}
			return result;
		}

		private static ItemCollection<ConditionTree> BuildSlices(MasterKey key, TimeSpanSlicing slicing, KeyMatch lower, KeyMatch upper, IQueryContext context)
		{
			ItemCollection<ConditionTree> slices = null;
			ComparisonType comparisonType = lower.R();
			// Inner boundaries use the opposite side of the lower comparison so that each point
			// falls in exactly one slice: after BIGGER a slice is (current, next], otherwise it
			// ends with SMALLER. Only the last slice uses the upper bound's own comparison.
			ComparisonType comparisonType2 = (comparisonType == ComparisonType.BIGGER) ? ComparisonType.SMALLEREQUAL : ComparisonType.SMALLER;
			MasterKey lowerKey = lower.m();
			MasterKey upperKey = upper.m();
			long start = TimeRangeSliceStrategy.GetTicks(lowerKey, context);
            long end = TimeRangeSliceStrategy.GetTicks(upperKey, context);
			// The step is the duration in seconds times 10,000,000, so both bounds must be counted
			// in 10,000,000 units per second. With step 10, start 0 and end 25 this gives slices
			// 0–10, 10–20 and 20–25. When start is not below end, no slice is made and null is
			// returned.
			long step = slicing.GetDurationSeconds() * 10000000L;
            long current = start;
            while (current < end)
			{
				long next = Math.Min(current + step, end);
				if (next == end)
				{
					comparisonType2 = upper.R();
				}
				MasterKey lowerBound = TimeRangeSliceStrategy.CreateBoundary(key.A(), current, context);
				MasterKey upperBound = TimeRangeSliceStrategy.CreateBoundary(key.A(), next, context);
				TermGroup terms = new TermGroup();
                terms.Add(new KeyMatch(lowerBound, comparisonType, ConditionKind.And));
                terms.Add(new KeyMatch(upperBound, comparisonType2, ConditionKind.And));
				ConditionTree item = new ConditionTree(key, terms);
				if (slices == null)
				{
					slices = new ItemCollection<ConditionTree>();
				}
				slices.Add(item);
				current = next;
			}
			return slices;
		}

		private static MasterKey CreateBoundary(int type, long ticks, IQueryContext context)
		{
			DateValue value = DateValue.f(ticks, true);
			if (type == 17)
			{
				value.MI(2);
			}
			else if (type == 5)
			{
				value.MI(1);
			}
			// The boundary becomes a SqlValue carrying the key's type code, which is evaluated
			// against the context before it is wrapped in a MasterKey with the context's event
			// sink.
			IJoinCondition condition = new DerivedTableBase(new EvdeFen.Sql.SqlValueExpression(new SqlValue(type, value, (SourceDataTimeFormats)null)), null, null);
			condition.Evaluate(context);
			return new MasterKey(condition, context.GetEventSink());
		}

		private static long GetTicks(MasterKey key, IQueryContext context)
		{
			IValueNode node = key.K().lw(null);
			object obj = node.GetValue();
			long result;
			if (obj is DateValue)
			{
				result = ((DateValue)obj).bw().y();
			}
			else
			{
                // A non-date value gets a second try through ConfigRoot.P with code 6; if the
                // result is still not a DateValue, the bound counts as 0.
                node = ConfigRoot.P(node, 6, context);
				obj = node.GetValue();
				result = ((obj is DateValue) ? ((DateValue)obj).bw().y() : 0L);
			}
			return result;
		}
	}
}
