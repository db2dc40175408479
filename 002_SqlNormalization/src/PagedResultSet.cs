/*
 * Bounded result set that also offers page operations, forwarding each one to the wrapped page
 * result. Row movement still goes through the bounded base class. The inner object is passed to
 * the base cast to IResultSet, so it must implement both interfaces or construction throws.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;

    internal sealed class PagedResultSet : BoundedResultSet, IPageResult {
        private IPageResult pagedInner;

        public PagedResultSet(IPageResult inner, int pageSize) : base((IResultSet) inner, pageSize) {
            pagedInner = inner;
        }

        public bool SetIndexWithinPage(int index) {
            return pagedInner.SetIndexWithinPage(index);
        }

        public int GetRowsInPage() {
            return pagedInner.GetRowsInPage();
        }

        public void SetCacheSize(int size) {
            pagedInner.SetCacheSize(size);
        }

        public int GetCacheSize() {
            return pagedInner.GetCacheSize();
        }

        public bool MoveToFirstPage() {
            return pagedInner.MoveToFirstPage();
        }

        public bool NextPage() {
            return pagedInner.NextPage();
        }

        public bool IsPagingSupport() {
            // Always reports paging support, whatever the inner object would say.
            return true;
        }
    }
}
