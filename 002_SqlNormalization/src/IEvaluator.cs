/*
 * Generic evaluator whose Dispatch2222 takes an IVisitorTarget and an argument and returns
 * TResult.
 */
namespace SqlNormalization
{
    internal interface IEvaluator<TResult, TArg>
    {
        TResult Dispatch2222(IVisitorTarget<TArg> target, TArg argument);
    }
}
