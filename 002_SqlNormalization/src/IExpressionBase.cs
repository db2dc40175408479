/*
 * Core expression contract, extended by IOperand and IQueryNode among others. It covers the name
 * and parent, argument binding, shape and ordering tests, rank bounds, metadata, evaluation
 * against a query context or a row, equivalence checks and a stored result.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IExpressionBase : IComparableValue
    {
        string GetName();

        IExpressionBase GetParent();

        void BindArguments(IOperand left, IOperand right);

        ItemCollection<IOperand> GetChildRows();

        bool IsConstant();

        bool IsComplete();

        bool IsOptional();

        bool HasJoin();

        bool AllowsDistinct();

        bool IsPartitioned();

        bool HasOrderSpecs();

        bool RequiresOrdering();

        bool IsWindowFunction();

        void ApplyFilter(IScopeTable scope);

        string GetAliasPrefix();

        string GetTableAlias();

        /// <summary>
        /// The minimum and maximum ranks each have a getter and setter pair.
        /// </summary>
        int GetMinRank();

        void SetMinRank(int rank);

        int GetMaxRank();

        void SetMaxRank(int rank);

        MetaInfo GetMetaInfo(int index, int level);

        void Evaluate(IQueryContext context);

        /// <summary>
        /// Raw evaluation and value evaluation both take a row and return an IValueNode.
        /// </summary>
        IValueNode EvaluateRaw(IExpressionCollection row);

        IValueNode EvaluateValue(IExpressionCollection row);

        IExpressionBase[] GetInnerKeys();

        bool IsEquivalent(IExpressionBase other, IQueryContext context);

        void SetResult(IValueNode result);

        IValueNode GetResult();

        void ResolveChildren();
    }
}
