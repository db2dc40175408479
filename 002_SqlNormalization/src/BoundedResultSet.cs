/*
 * Wraps another result set and limits forward movement to a fixed number of rows, while every data
 * and metadata call passes straight through to it. A private position counter records how many
 * rows have been passed. Next checks the limit before it moves the inner set. Previous moves the
 * inner set first and only then steps the counter back. Absolute checks the requested index
 * against the limit before delegating.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;

    internal class BoundedResultSet : IResultSet {
        private IResultSet inner;
        private int maxRows;
        private int position;

        public BoundedResultSet(IResultSet inner, int pageSize) {
            // A negative page size becomes zero, so every later Next call returns false without
            // touching the inner set.
            if (pageSize < 0) {
                pageSize = 0;
            }

            this.inner = inner;
            maxRows = pageSize;
            this.position = 0;
        }

        private bool StepBack() {
            --this.position;
            if (this.position < 0) {
                this.position = 0;
            }

            return true;
        }

        private bool StepForward() {
            bool retValue;
            // Position counts rows already consumed. With maxRows 3, after three successful steps
            // position is 3, so a fourth call returns false and the inner set is not advanced.
            if (this.position >= maxRows) {
                retValue = false;
            } else {
                ++this.position;
                retValue = true;
            }

            return retValue;
        }

        private bool MoveToIndex(int pageIndex) {
            bool retValue;
            // Any negative index becomes -1, so position is set to 0 below, the state before the
            // first row.
            if (pageIndex < 0) {
                pageIndex = -1;
            }

            if (pageIndex >= maxRows) {
                retValue = false;
            } else {
                // Position is set one past the index to match the count of rows consumed.
                // Absolute(2) with a limit of 5 leaves position 3, and any index of 5 or more
                // fails.
                this.position = pageIndex + 1;
                retValue = true;
            }

            return retValue;
        }

        public bool Previous() {
            // The counter only steps back when the inner set actually moved. StepBack never lets
            // it drop below zero and always returns true.
            return inner.Previous() && this.StepBack();
        }

        public bool Next() {
            return StepForward() && inner.Next();
        }

        public bool Absolute(int index) {
            return MoveToIndex(index) && inner.Absolute(index);
        }

        public void Close() {
            inner.Close();
        }

        public ColumnInfo[] GetMetadata() {
            return inner.GetMetadata();
        }

        public object GetValue(int idx) {
            return inner.GetValue(idx);
        }

        public object GetValue(int idx, int timezoneOffset) {
            return inner.GetValue(idx, timezoneOffset);
        }

        public int GetColumnCount() {
            return inner.GetColumnCount();
        }

        public int GetRowsAffected() {
            return inner.GetRowsAffected();
        }

        public void AddNextPageWatcher(INextPageWatcher watcher) {
            inner.AddNextPageWatcher(watcher);
        }
    }
}
