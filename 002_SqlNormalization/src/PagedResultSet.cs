/*
 * Adds page navigation to the bounded result set. Row movement still goes through the bound
 * inherited from the base class, while page operations and cache settings go directly to the paged
 * source. Because page calls bypass the base position counter, moving by pages does not change how
 * many further rows Next allows.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;

    internal sealed class PagedResultSet : BoundedResultSet, IPageResult {
        private IPageResult pagedInner;

        public PagedResultSet(IPageResult inner, int pageSize) : base((IResultSet) inner, pageSize) {
            pagedInner = inner;
        }

        public bool SetIndexWithinPage(int index) {
            bool result = pagedInner.SetIndexWithinPage(index);
            return result;
        }

        public int GetRowsInPage() {
            int rows = pagedInner.GetRowsInPage();
            return rows;
        }

        public void SetCacheSize(int size) {
            pagedInner.SetCacheSize(size);
        }

        public int GetCacheSize() {
            int size = pagedInner.GetCacheSize();
            return size;
        }

        public bool MoveToFirstPage() {
            bool moved = pagedInner.MoveToFirstPage();
            return moved;
        }

        public bool NextPage() {
            bool moved = pagedInner.NextPage();
            return moved;
        }

        /// <summary>
        /// Always reports paging support, whatever the wrapped source would report.
        /// </summary>
        public bool IsPagingSupport() {
            bool supported = true;
            return supported;
        }
    }
}
