/*
 * Row-joining contract: key scope setup, first-call and emit-on-miss tests, next-row stepping,
 * pairwise joins into an output collection, flushing with a force flag, and collecting unmatched
 * rows.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IJoinResolver
    {
        void SetKeyScope(IExpressionBase scope);

        bool ShouldEmitOnMiss();

        IExpressionCollection NextRow(IExpressionCollection row);

        bool IsFirstCall();

        bool TryJoin(IExpressionCollection left, IExpressionCollection right, ItemCollection<IExpressionCollection> output);

        bool TryFlush(bool force);

        void CollectUnmatched(IExpressionCollection row, ItemCollection<IExpressionCollection> output);
    }
}
