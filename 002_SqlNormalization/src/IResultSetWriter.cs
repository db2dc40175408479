/*
 * Result set fed with column metadata and queued row batches, with an empty-queue test and a
 * restart request.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IResultSetWriter : IResultSet
    {
        void SetMetadata(ColumnInfo[] columns);

        void EnqueueRows(ItemCollection<IExpressionCollection> rows);

        bool IsQueueEmpty();

        void RequestRestart();
    }
}
