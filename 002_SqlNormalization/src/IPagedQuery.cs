/*
 * Paged query contract. It covers initialization with offset, limit, page size and depth,
 * preparation against a planner, fetching and advancing, row filtering and transforming, metadata,
 * completion and more-rows tests, and links to a parent, a table, a page watcher and a planner.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IPagedQuery
    {
        void Initialize(int offset, int limit, int pageSize, int depth);

        IRowSelector GetSelector();

        int GetPageSize();

        void Prepare(IQueryPlanner planner, int level, ColumnInfo[] columns);

        void SetReady(bool ready);

        void SetParent(IPagedQuery parent);

        bool FetchNext(bool wait);

        ItemCollection<IExpressionCollection> Filter(ItemCollection<IExpressionCollection> rows);

        ItemCollection<IExpressionCollection> GetRows();

        int GetRowCount();

        MetaInfo[] GetMetaInfos();

        bool Advance(bool force);

        bool IsComplete();

        bool HasMore();

        void SetPageWatcher(INextPageWatcher watcher);

        IExpressionCollection Transform(IExpressionCollection row);

        void SetTable(SqlTable table);

        EvdeFen.Sql.JoinType GetJoinType();

        void SetPlanner(IQueryPlanner planner);
    }
}
