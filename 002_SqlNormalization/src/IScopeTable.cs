/*
 * Bidirectional map from expression vectors to expression chains. It adds add-if-absent, find, an
 * emptiness test and bulk key removal.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IScopeTable : IBidirectionalMap<IExpressionVector, IExpressionChain>
    {
        void AddIfAbsent(IExpressionVector key, IExpressionChain value);

        IExpressionChain FindValue(IExpressionVector key);

        bool IsEmpty();

        void RemoveKeys(ItemCollection<IExpressionVector> keys);
    }
}
