/*
 * Accepts an IEvaluator through VisitNode, pairing with IEvaluator.Dispatch2222, and exposes an
 * inner target.
 */
namespace SqlNormalization
{
    internal interface IVisitorTarget<T>
    {
        void VisitNode<TResult>(IEvaluator<TResult, T> evaluator);

        IVisitorTarget<T> GetInner();
    }
}
