/*
 * Builds one QueryPlanner per dispatcher and returns that same instance from every handler after a
 * statement node has applied itself or its tables to it. Alias case is not kept.
 */
namespace SqlNormalization {
// 文ノードからクエリプランナーを作成する.
internal class StatementResultDispatcher : ResultDispatcher<IQueryPlanner, IQueryContext> {

	private IQueryPlanner planner;


	internal StatementResultDispatcher(IQueryContext context)
			: base(context) {
		}


	protected override void Initialize(IQueryContext context) {
		this.planner = new QueryPlanner(context);
		this.ConfigureAliasCase(false);
		}


	public override IQueryPlanner GetResult() {
		return this.planner;
		}


	private void ConfigureAliasCase(bool keepAliasCase) {
		GetResult().SetKeepAliasCase(keepAliasCase);
		}


	protected override IQueryPlanner HandleGeneric(IVisitorTarget<IQueryContext> target, IQueryContext context) {
		// Other generic targets leave the planner unchanged.
		if (target is StatementNode<ConnectionBase>) {
			((StatementNode<ConnectionBase>)target).ApplyTables(GetResult());
			}
		return GetResult();
		}


	protected override IQueryPlanner HandleTyped(StatementNode<IQueryContext> node, IQueryContext context) {
		node.Apply(GetResult());
		return GetResult();
		}
	}
}
