/*
 * Hash set of rows that removes duplicate rows read from a result set, optionally comparing only
 * the columns a flag mask keeps. Rows are built from the result set's current position by
 * BuildRow. Rows of any other collection type are copied into a RowBuilder before insertion or
 * lookup, so members are always tested as RowBuilder instances. PopAny drains the set one
 * arbitrary row at a time.
 */
namespace SqlNormalization {
    using System.Collections.Generic;
    using EvdeFen.Sql;

    internal sealed class DistinctRowSet : HashSet<IExpressionCollection> {
        private IQueryContext context;

        public DistinctRowSet(IQueryContext rs) {
            context = rs;
        }

        private RowBuilder BuildRow(IResultSet rs, int[] flags) {
            ColumnInfo[] tmpCols = rs.GetMetadata();
            RowBuilder retValue = new RowBuilder(context);
            if (null == flags) {
                retValue.c(tmpCols.Length);
            }

            for (int i = 0; i < tmpCols.Length; ++i) {
                // A zero flag drops that column. Columns past the end of the flags array are kept,
                // so flags {1,0} on a three-column row keep columns 0 and 2.
                if (null != flags && i < flags.Length && flags[i] == 0) {
                    continue;
                }

                IValueNode tmpToAdd = new DataValueWrapper(rs.GetValue(i), tmpCols[i].GetDataType(), context.UsesRsbTime());
                retValue.lE(tmpToAdd);
            }

            return retValue;
        }

        private RowBuilder ToRowBuilder(IExpressionCollection row) {
            RowBuilder retValue;
            if (row is RowBuilder) {
                retValue = (RowBuilder) row;
            } else {
                retValue = new RowBuilder(context);
                foreach (IValueNode field in row) {
                    retValue.Add(field);
                }
            }

            return retValue;
        }

        private bool AddRow(RowBuilder newRow) {
            // Success is detected by a change in size, so a duplicate leaves Count unchanged and
            // returns false.
            int currentSize = Count;
            Add(newRow);
            return currentSize < Count;
        }

        internal IExpressionCollection ReadRowUnmasked(IResultSet rs) {
            return BuildRow(rs, null);
        }

        internal IExpressionCollection AddReadRow(IResultSet rs, int[] flags) {
            RowBuilder tmpToAdd = BuildRow(rs, flags);
            // If the row is new and a mask was used, a second row with all columns is built from
            // the same result set position and returned. The stored row stays the masked one. A
            // duplicate returns null.
            return this.AddRow(tmpToAdd) ? flags == null ? tmpToAdd : BuildRow(rs, null) : null;
        }

        internal bool Insert(IExpressionCollection row) {
            RowBuilder newRow = ToRowBuilder(row);
            return this.AddRow(newRow);
        }

        internal bool ContainsRow(IExpressionCollection row) {
            RowBuilder rowObj = ToRowBuilder(row);
            return Contains(rowObj);
        }

        internal IExpressionCollection PopAny() {
            // Returns whichever row the enumerator yields first, or null when the set is empty.
            // The row is removed only after it has been read from the enumerator.
            IExpressionCollection retValue = null;
            IEnumerator<IExpressionCollection> tmpIter = GetEnumerator();
            if (tmpIter.MoveNext()) {
                retValue = tmpIter.Current;
            }

            if (retValue != null) {
                Remove(retValue);
            }

            return retValue;
        }
    }
}
