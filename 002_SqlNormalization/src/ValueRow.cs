/*
 * Row that carries a clearable flag and the key vector it came from. CloneRow uses the private
 * copy constructor, so clones keep both values.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;

    internal class ValueRow : RowBase, IExpressionChain {
        private bool mayContainChildren;
        private IExpressionVector origin;

        public ValueRow(int capacity, bool mayContainChildren, IExpressionVector key) : base(capacity) {
            this.mayContainChildren = mayContainChildren;
            origin = key;
        }

        /// <summary>
        /// The origin key reference is shared with the original row, not copied.
        /// </summary>
        private ValueRow(ValueRow original) : base(original) {
            mayContainChildren = original.mayContainChildren;
            origin = original.origin;
        }

        public bool IsFlagged() {
            return mayContainChildren;
        }

        /// <summary>
        /// Once cleared, the flag cannot be set again on this row.
        /// </summary>
        public void ClearFlag() {
            mayContainChildren = false;
        }

        public IExpressionVector GetOrigin() {
            return origin;
        }

        protected override RowBase CloneRow() {
            return new ValueRow(this);
        }
    }
}
