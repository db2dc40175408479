/*
 * Routes a visitor target. A null target gives the default result, a target whose GetInner is null
 * is cast to StatementNode and sent to HandleTyped, and any other target goes to HandleGeneric.
 */
namespace SqlNormalization {
// ノードの種類に応じて処理を振り分ける.
internal abstract class ResultDispatcher<TResult, TContext> : IEvaluator<TResult, TContext> {

	public abstract TResult GetResult();
	protected abstract TResult HandleGeneric(IVisitorTarget<TContext> target, TContext context);
	protected abstract TResult HandleTyped(StatementNode<TContext> node, TContext context);
	protected abstract void Initialize(TContext context);


	protected ResultDispatcher(TContext context) {
		// Runs before the derived constructor body, so Initialize sees only the derived field
		// initializers.
		Initialize(context);
		}


	public TResult Dispatch2222(IVisitorTarget<TContext> target, TContext context) {
		if (target == null) {
			return default(TResult);
			}
		if (target.GetInner() == null) {
			return HandleTyped((StatementNode<TContext>)target, context);
			}
		return HandleGeneric(target, context);
		}
	}
}
