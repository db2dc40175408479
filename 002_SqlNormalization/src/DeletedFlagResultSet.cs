/*
 * Wraps another result set and shows every row with one extra trailing column whose value is
 * always false, while moving, closing, row counts and page watchers go straight to the wrapped
 * set. The extended metadata is built on the first GetMetadata call by copying the inner columns
 * and appending one new entry, then kept until Close clears it.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Decorator that appends a '_cdatasync_deleted' column to downstream result sets.
    /// </summary>
    internal class DeletedFlagResultSet : IResultSet
    {
        private IResultSet inner;
        /// <summary>
        /// Cached extended metadata; it is null until the first GetMetadata call and is reset to
        /// null by Close.
        /// </summary>
        private ColumnInfo[] metadata;

        // Wraps the given result set.
        public DeletedFlagResultSet(IResultSet r)
        {
            this.inner = r;
        }

        // IResultSet

        public bool Previous()
        {
            return this.inner.Previous();
        }

        public bool Next()
        {
            return this.inner.Next();
        }

        public bool Absolute(int position_)
        {
            return this.inner.Absolute(position_);
        }

        public void Close()
        {
            this.inner.Close();
            // Clearing the cache makes a later GetMetadata call build the extended column list
            // again from the inner set.
            this.metadata = null;
        }

        public ColumnInfo[] GetMetadata()
        {
            if (this.metadata == null)
            {
                ColumnInfo[] innerMetadata = this.inner.GetMetadata();
                int count = innerMetadata.Length;
                ColumnInfo[] extended = new ColumnInfo[count + 1];
                for (int i = 0; i < count; i++)
                {
                    extended[i] = innerMetadata[i];
                }
                // The new column's ordinal is the inner column count, so with three inner columns
                // (ordinals 0 to 2) it gets ordinal 3.
                MetaInfo metaInfo = new MetaInfo(count, "", "", "", "", "_cdatasync_deleted", "_cdatasync_deleted", 3, 0, 0, 0, 0, false, false, false, true, false, false, false, null, null, null);
                extended[count] = metaInfo;
                this.metadata = extended;
            }
            return this.metadata;
        }

        public object GetValue(int ordinal_)
        {
            // The last ordinal is the added column: it always returns false.
            object result;
            if (ordinal_ == this.inner.GetColumnCount())
            {
                result = false;
            }
            else
            {
                result = this.inner.GetValue(ordinal_);
            }
            return result;
        }

        public object GetValue(int ordinal_, int dataType_)
        {
            object result;
            // Same ordinal check as the single-argument overload; for the added column dataType_
            // is ignored and false is returned.
            if (ordinal_ == this.inner.GetColumnCount())
            {
                result = false;
            }
            else
            {
                result = this.inner.GetValue(ordinal_, dataType_);
            }
            return result;
        }

        public int GetColumnCount()
        {
            // One more than the inner count, so the added column's ordinal equals the inner count
            // that GetValue checks for.
            return this.inner.GetColumnCount() + 1;
        }

        public int GetRowsAffected()
        {
            return this.inner.GetRowsAffected();
        }

        public void AddNextPageWatcher(INextPageWatcher npw_)
        {
            this.inner.AddNextPageWatcher(npw_);
        }
    }
}
