/*
 * Builds a per-key grouping accumulator for a formula column. Each incoming value is a two-part
 * key group: its first part becomes the lookup key in a NullKeyMap held by the cell, and its
 * second part is handed to the entry for that key. KeyValueColumn only supplies the accumulator,
 * and KeyValueAccumulator creates the cells and applies the values.
 */
namespace SqlNormalization
{
    internal sealed class KeyValueColumn : FunctionContext
    {
        public KeyValueColumn(EvdeFen.Sql.SqlFormulaColumn column, IExpressionBase parent) : base(column, parent)
        {
        }

        protected override WindowFunctionBase2 CreateColumnAccessor(IOperand operand, IQueryContext context)
        {
            return new KeyValueColumn.KeyValueAccumulator(this, operand.GetMetaInfo(-1, 1), context);
        }

        private sealed class KeyValueAccumulator : WindowFunctionBase2
        {
            public KeyValueAccumulator(KeyValueColumn column, EvdeFen.Sql.ColumnInfo info, IQueryContext context) : base(column, info, context)
            {
            }

            protected override AccumulatorBase CreateCell(IExpressionCollection row, int index, bool flag)
            {
                AccumulatorBase cell = base.CreateCell(row, index, flag);
                // When the row has no element at index, the new cell gets a fresh NullKeyMap from
                // this.u() as its owner. ApplyValue later casts cell.GetValue() to that map type.
                bool exists = row.Count > index;
                if (!exists)
                {
                    NullKeyMap map = new NullKeyMap(this.u());
                    cell.SetOwner(map);
                }

                return cell;
            }

            protected override IValueNode ApplyValue(AccumulatorBase cell, IValueNode value)
            {
                IKeyGroup pair = (IKeyGroup) value;
                IValueNode key = pair.@is(0);
                IValueNode item = pair.@is(1);
                IExpressionVector keyVector = ColumnResultSet.CreateWithDefault(key);
                NullKeyMap map = (NullKeyMap) cell.GetValue();
                IExpressionChain entry = map.FindValue(keyVector);
                IValueNode result;
                // A key seen for the first time gets a new ValueRow wrapping its key vector. Later
                // values with an equal key vector reuse that entry, so each distinct key has
                // exactly one entry.
                bool found = !(entry == null);
                if (!found)
                {
                    entry = new ValueRow(0, true, keyVector);
                    map.AddIfAbsent(keyVector, entry);
                }

                entry.lE(item);
                // The cell itself is returned as the result, not the entry or the item.
                result = (IValueNode) cell;
                return result;
            }
        }
    }
}
