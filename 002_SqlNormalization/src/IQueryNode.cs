/*
 * Expression node for evaluation over partitions. It covers source column collection, evaluation
 * at an index within a partition, order and partition key names, binding and applying against
 * scope tables and row maps, output row production, buffer clearing and a row offset.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IQueryNode : IExpressionBase, IComparableValue
    {
        ItemCollection<IExpressionBase> CollectSourceColumns(ItemCollection<IExpressionBase> columns);

        IValueNode EvaluateAt(IExpressionCollection partition, IExpressionCollection row, int index);

        string GetOrderKeyName();

        string GetPartitionKeyName();

        /// <summary>
        /// Scopes and row maps are both passed as KeyedMaps keyed by string.
        /// </summary>
        bool TryBindSources(KeyedMap<string, IScopeTable> scopes, KeyedMap<string, IBidirectionalMap<IExpressionSeq, IExpressionCollection>> rowMaps);

        void ApplyWindowValues(IExpressionCollection row, int index, KeyedMap<string, IScopeTable> scopes, KeyedMap<string, IBidirectionalMap<IExpressionSeq, IExpressionCollection>> rowMaps);

        ItemCollection<IExpressionCollection> ProduceOutputRows(IQueryContext context, int count, KeyedMap<string, IScopeTable> scopes, KeyedMap<string, IBidirectionalMap<IExpressionSeq, IExpressionCollection>> rowMaps);

        void ClearBuffers();

        void SetRowOffset(int offset);

        bool RequiresFullPartition();
    }
}
