/*
 * A single Execute call takes data access, a connection, a store, properties, a statement, a
 * query, a state object and a page size. It returns an IPageReader.
 */
namespace SqlNormalization
{
    internal interface IExecutor
    {
        IPageReader Execute(BaseDataAccess2 dataAccess, DataConnection connection, IDocumentStore store, PropertyBag properties, EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.SQLQuery query, object state, int pageSize);
    }
}
