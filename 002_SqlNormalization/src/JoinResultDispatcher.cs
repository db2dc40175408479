/*
 * Turns a statement node into a linked chain of paged queries, one per level-0 table from the
 * planner. BuildJoinChain creates each link through the data accessor, connects the links with NU
 * and applies paging to the head. Build then stores the head as the result and calls wT on it.
 * Only HandleTyped produces a chain; HandleGeneric returns null.
 */
using System.Collections.Generic;

using EvdeFen.Sql;

namespace SqlNormalization {
// 文ノードから結合の連鎖を作成する.
internal class JoinResultDispatcher : ResultDispatcher<IPagedQuery, IQueryContext> {

	private IQueryPlanner planner;
	private IPagedQuery result;
	private IDataAccessor accessor;


	public override IPagedQuery GetResult() {
		return this.result;
		}


	internal JoinResultDispatcher(IQueryContext context, IDataAccessor accessor, IQueryPlanner planner)
			: base(context) {
		this.accessor = accessor;
		this.planner = planner;
		}


	private IPagedQuery Build(StatementNode<IQueryContext> node) {
		this.result = BuildJoinChain(node);
		this.result.wT(this.planner, 0, null);
		return this.result;
		}


	private void ApplyPaging(IPagedQuery query, StatementNode<IQueryContext> node) {
		// The limit becomes 1 when HasOptionEight holds for the context's effective limit;
		// otherwise it comes from the statement, as the offset does. Batch size and maximum row
		// count come from the select options.
		int limit = OptionFlags.HasOptionEight(this.planner.GetContext().GetEffectiveLimit()) ? 1 : GetLimit(node);
		int offset = GetOffset(node);
		ExecutionOptions options = this.planner.GetContext().GetSelectOptions();
		int batchSize = options.GetBatchSize();
		int maxRowCount = options.GetMaxRowCount();
		query.DV(limit, offset, batchSize, maxRowCount);
		}


	protected virtual IPagedQuery BuildJoinChain(StatementNode<IQueryContext> node) {
		IList<SqlTable> tables = this.planner.GetTablesAtLevel(0);
		// Requires at least one table. The first table gets JoinType.NONE, and each later table
		// takes the join type from the previous table's GetJoin, so tables a, b, c get NONE, a's
		// join type and b's join type.
		SqlTable firstTable = tables[0];
		SqlJoin join = firstTable.GetJoin();
		IPagedQuery head = CreateJoin(node.GetStatement(), node.GetNode(), firstTable, JoinType.NONE);
		IPagedQuery current = head;
		for (int i = 1; i < tables.Count; i++) {
			JoinType joinType = join.GetJoinType();
			SqlTable table = tables[i];
			IPagedQuery next = CreateJoin(node.GetStatement(), node.GetNode(), table, joinType);
			current.NU(next);
			current = next;
			join = table.GetJoin();
			}
		ApplyPaging(head, node);
		return head;
		}


	protected virtual int GetLimit(StatementNode<IQueryContext> node) {
		SqlSelectStatement statement = (SqlSelectStatement)node.GetStatement();
		return statement.GetLimit();
		}


	protected virtual int GetOffset(StatementNode<IQueryContext> node) {
		SqlSelectStatement statement = (SqlSelectStatement)node.GetStatement();
		return statement.GetOffset();
		}


	private IPagedQuery CreateJoin(SqlStatement statement, IQueryContext context, SqlTable table, JoinType joinType) {
		return this.accessor.CreateJoin(statement, context, table, joinType);
		}


	protected override IPagedQuery HandleTyped(StatementNode<IQueryContext> node, IQueryContext context) {
		return Build(node);
		}


	protected override IPagedQuery HandleGeneric(IVisitorTarget<IQueryContext> target, IQueryContext context) {
		return null;
		}


	protected override void Initialize(IQueryContext context) {
		}
	}
}
