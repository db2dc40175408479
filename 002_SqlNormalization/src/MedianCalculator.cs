/*
 * Finds medians of value-node lists without sorting large inputs, using median-of-medians
 * selection. ComputeAdjustedMedian and Median ask Select for the middle rank or ranks. Select
 * partitions the list around a pivot from PivotOf, which sorts small lists directly through
 * SortedMedian. Larger lists are cut into nine-item slices, and Median is applied recursively to
 * the slice medians. All ordering goes through IValueNode.CompareWith with the one context given
 * at construction, in NodeComparer and in Select alike.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Computes medians of value lists.
    /// </summary>
    internal class MedianCalculator
    {
        /// <summary>
        /// Used by Array.Sort in SortedMedian; Select compares with the same context directly, so
        /// both orderings agree.
        /// </summary>
        private NodeComparer comparer;
        private IQueryContext context;

        /// <summary>
        /// Creates a calculator whose operations will use the given configuration.
        /// </summary>
        public MedianCalculator(IQueryContext configuration)
        {
            this.comparer = new NodeComparer(configuration);
            this.context = configuration;
        }

        /// <summary>
        /// Sorts a copy of the list and reads the middle. For five items that is array[2]; for
        /// four, array[1] and array[2] go through ConfigRoot.A and then ConfigRoot.J with 2. The
        /// list must be non-empty, because array[cps / 2] is read unconditionally.
        /// </summary>
        private IValueNode SortedMedian(ItemCollection<IValueNode> list)
        {
            int cps = list.GetCount();

            IValueNode[] array = list.ToArrayOf(typeof(IValueNode));

            Array.Sort(array, this.comparer);

            IValueNode mb = array[cps / 2];
            IValueNode avg;

            bool sbv = (cps % 2 == 1);
            if (sbv)
            {
                avg = mb;
            }
            else
            {
                IValueNode lb = array[cps / 2 - 1];

                avg = ConfigRoot.J(ConfigRoot.A(lb, mb, this.context), 2L);
            }

            return avg;
        }

        /// <summary>
        /// Chooses the pivot for Select. For example, 20 items give slices of 9, 9 and 2, which
        /// yield three slice medians, and the median of those (rank 1 via Select) becomes the
        /// pivot.
        /// </summary>
        private IValueNode PivotOf(ItemCollection<IValueNode> list)
        {
            int cps = list.GetCount();

            if (cps < SliceSize)
            {
                return this.SortedMedian(list);
            }
            else
            {
                ItemCollection<ItemCollection<IValueNode>> slices = this.Split(list, SliceSize);

                ItemCollection<IValueNode> medians = new ItemCollection<IValueNode>();
                using (ItemEnumerator<ItemCollection<IValueNode>> items = slices.GetItemEnumerator())
                {
                    while (items.MoveNext())
                    {
                        medians.Add(this.SortedMedian(items.Current));
                    }
                }

                return this.Median(medians);
            }
        }

        /// <summary>
        /// Cuts the list into consecutive runs of cps items, with the last run holding the
        /// remainder: 20 items with cps 9 give 9, 9 and 2.
        /// </summary>
        private ItemCollection<ItemCollection<IValueNode>> Split(ItemCollection<IValueNode> list, int cps)
        {
            ItemCollection<ItemCollection<IValueNode>> slices = new ItemCollection<ItemCollection<IValueNode>>();
            for (int lt = 0; lt < list.GetCount(); lt += cps)
            {
                ItemCollection<IValueNode> slice = new ItemCollection<IValueNode>();
                for (int i = 0; i < cps; i++)
                {
                    int dex = (lt + i);
                    if (dex < list.GetCount())
                        slice.Add(list.ItemAt(dex));
                }

                slices.Add(slice);
            }

            return slices;
        }

        /// <summary>
        /// Returns the item at zero-based rank dx in sorted order. Items are split into less, equal
        /// and more than the pivot, and recursion enters only the part holding rank dx. Any
        /// pivot-equal item answers a rank in the equal band, so equal.ItemAt(0) suffices.
        /// </summary>
        private IValueNode Select(ItemCollection<IValueNode> list, int dx)
        {
            if (list.GetCount() == 1)
            {
                return list.ItemAt(0);
            }

            IValueNode m = this.PivotOf(list);

            ItemCollection<IValueNode> less = new ItemCollection<IValueNode>();
            ItemCollection<IValueNode> equal = new ItemCollection<IValueNode>();
            ItemCollection<IValueNode> more = new ItemCollection<IValueNode>();

            using (ItemEnumerator<IValueNode> items = list.GetItemEnumerator())
            {
                while (items.MoveNext())
                {
                    IValueNode item = items.Current;
                    int less_num = item.CompareWith(m, this.context);
                    if (less_num < 0)
                    {
                        less.Add(item);
                    }
                    else if (less_num > 0)
                    {
                        more.Add(item);
                    }
                    else
                    {
                        equal.Add(item);
                    }
                }
            }

            int less_cnt = less.GetCount();
            if (dx < less_cnt)
            {
                return this.Select(less, dx);
            }

            int equal_cnt = equal.GetCount();
            if (dx < (less_cnt + equal_cnt))
            {
                return equal.ItemAt(0);
            }

            // Example: with 3 less, 2 equal and dx 6, the search continues in more at rank 1.
            return this.Select(more, dx - less_cnt - equal_cnt);
        }

        /// <summary>
        /// Passes the value through ConfigRoot.A with a zero seed: decimal 0M when typeCode is 7,
        /// and double 0.0 for any other code.
        /// </summary>
        private IValueNode ConvertValue(IValueNode value, int typeCode)
        {
            return ConfigRoot.A(new DataValueWrapper((typeCode == 7) ? (object)0M : (object)0.0), value, this.context);
        }

        private IValueNode Median(ItemCollection<IValueNode> list)
        {
            int cnt = list.GetCount();

            // Rank cnt / 2 is the upper middle. For an even count, the lower middle at cnt / 2 - 1
            // is selected separately, which reruns the whole partitioning.
            IValueNode mb = this.Select(list, cnt / 2);

            IValueNode avg;

            bool sbv = (cnt % 2 == 1);
            if (sbv)
            {
                avg = mb;
            }
            else
            {
                IValueNode lb = this.Select(list, (cnt / 2) - 1);

                IValueNode suma = ConfigRoot.J(ConfigRoot.A(lb, mb, this.context), 2L);

                avg = suma;
            }

            return avg;
        }

        /// <summary>
        /// Computes the median of the values, converted according to the given type code.
        /// </summary>
        public IValueNode ComputeAdjustedMedian(ItemCollection<IValueNode> list, int typeCode)
        {
            // Uses the same two-rank selection as Median, but each middle value goes through
            // ConvertValue before combining, and the combined result is converted again. An odd
            // count therefore gets one conversion and an even count gets three.
            int cnt = list.GetCount();

            IValueNode mb = this.Select(list, cnt / 2);
            mb = this.ConvertValue(mb, typeCode);

            IValueNode avg;

            bool sbv = (cnt % 2 == 1);
            if (sbv)
            {
                avg = mb;
            }
            else
            {
                IValueNode lb = this.Select(list, (cnt / 2) - 1);
                lb = this.ConvertValue(lb, typeCode);

                IValueNode suma = ConfigRoot.J(ConfigRoot.A(lb, mb, this.context), 2L);
                suma = this.ConvertValue(suma, typeCode);

                avg = suma;
            }

            return avg;
        }

        /// <summary>
        /// Lists with fewer than nine items are sorted outright in PivotOf; larger ones are sliced
        /// into groups of nine.
        /// </summary>
        private const int SliceSize = 9;

        /// <summary>
        /// Compares value nodes.
        /// </summary>
        public sealed class NodeComparer : System.Collections.Generic.IComparer<IValueNode>
        {
            private IQueryContext context;

            /// <summary>
            /// Creates comparer whose operations will use the given configuration.
            /// </summary>
            public NodeComparer(IQueryContext configuration)
            {
                this.context = configuration;
            }

            /// <summary>
            /// Compares two value nodes.
            /// </summary>
            public int Compare(IValueNode x, IValueNode y)
            {
                // Delegates to CompareWith with the context captured at construction.
                return x.CompareWith(y, this.context);
            }
        }
    }
}
