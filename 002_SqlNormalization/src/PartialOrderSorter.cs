/*
 * Completes an ORDER BY inside each partition for rows that arrive in batches already grouped by
 * partition. Initialize turns the sorter on only when the first expression is partitioned and the
 * second carries order specs. ProcessRows then buffers rows in a SortedSearchMap keyed by their
 * order value and releases the buffer into the output whenever the partition key changes, and
 * again on the final batch. lastPartitionKey and the buffer persist between calls, so a partition
 * split across batches is held until it ends.
 */
namespace SqlNormalization
{
    internal sealed class PartialOrderSorter
    {
        private IExpressionBase partitionExpression;

        private IExpressionBase orderExpression;

        private IQueryContext context;

        /// <summary>
        /// Partition key of the most recent row, kept across ProcessRows calls; null until the
        /// first row arrives.
        /// </summary>
        private IExpressionVector lastPartitionKey;

        private SortedSearchMap<IExpressionVector, IExpressionCollection> sortedRows;

        public void Initialize(ItemCollection<IExpressionBase> expressions, IQueryContext queryContext)
        {
            // Fewer than two expressions, a first one that is not partitioned, or a second one
            // without order specs all leave partitionExpression null, and ProcessRows then passes
            // rows through unchanged.
            bool skip = expressions == null || !(expressions.GetCount() > 1);
            if (!skip)
            {
                IExpressionBase first = expressions.ItemAt(0);
                IExpressionBase second = expressions.ItemAt(1);
                skip = !first.IsPartitioned() || !second.HasOrderSpecs();
                if (!skip)
                {
                    partitionExpression = first;
                    orderExpression = second;
                }
            }

            context = queryContext;
            skip = partitionExpression == null;
            if (!skip)
            {
                ExecModel.GetTracer((EvdeFen.Sql.IDataStatement) queryContext.GetStatementSource()).Tp("ORDER BY will be completed with partial list : " +
                                                            EvdeFen.Sql.SqlBuilder.CreateBuilder()
                                                                .BuildOrderBy(((OrderingClause) orderExpression).GetOrderSpecs()), LogLevel.Debug);
                // Both expressions and sortedRows are prepared only when the sorter is active,
                // which is the only case in which ProcessRows uses them.
                orderExpression.Evaluate(queryContext);
                partitionExpression.Evaluate(queryContext);
                sortedRows = new SortedSearchMap<IExpressionVector, IExpressionCollection>(queryContext);
            }
        }

        /// <summary>
        /// Appends the buffered rows in the order the map's value collection yields them, then
        /// empties the map for the next partition.
        /// </summary>
        private void FlushSortedRows(ItemCollection<IExpressionCollection> target)
        {
            System.Collections.Generic.IEnumerator<IExpressionCollection> values = ((System.Collections.Generic.IEnumerator<IExpressionCollection>) sortedRows.GetValueCollection().GetEnumerator());
            bool empty;
            try
            {
                while (values.MoveNext())
                {
                    IExpressionCollection row = values.Current;
                    target.Add(row);
                }
            }
            finally
            {
                empty = values == null;
                if (!empty)
                {
                    values.Dispose();
                }
            }

            sortedRows.Clear();
        }

        public ItemCollection<IExpressionCollection> ProcessRows(ItemCollection<IExpressionCollection> rows, bool isLast)
        {
            bool check = !(partitionExpression == null);
            if (!check)
            {
                return rows;
            }

            ItemCollection<IExpressionCollection> result = new ItemCollection<IExpressionCollection>();
            ItemEnumerator<IExpressionCollection> items = rows.GetItemEnumerator();

            try
            {
                while (items.MoveNext())
                {
                    IExpressionCollection row = items.Current;
                    IExpressionVector partitionKey = (IExpressionVector) partitionExpression.lw(row);
                    // A row whose key gs reports as non-zero against the previous key starts a new
                    // partition, so the rows gathered so far are flushed first. Sorting happens
                    // only within each consecutive run: keys arriving as A, B, A give two
                    // separately sorted A runs.
                    check = lastPartitionKey == null || lastPartitionKey.gs(partitionKey, context) == 0;
                    if (!check)
                    {
                        FlushSortedRows(result);
                    }

                    lastPartitionKey = partitionKey;
                    IExpressionVector orderKey = (IExpressionVector) orderExpression.lw(row);
                    sortedRows.oX(orderKey, row);
                }
            }
            finally
            {
                check = items == null;
                if (!check)
                {
                    ((System.IDisposable) items).Dispose();
                }
            }

            // On a non-final batch the current partition stays buffered, so the returned list can
            // be shorter than the input or empty.
            check = !isLast;
            if (!check)
            {
                FlushSortedRows(result);
            }

            return (ItemCollection<IExpressionCollection>) result;
        }
    }
}
