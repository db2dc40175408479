/*
 * Holds join condition nodes added with an index and level, and reports whether more than one is
 * still open.
 */
namespace SqlNormalization {
// 式ノードの一覧.
internal class ExpressionList {

	private ItemCollection<IJoinCondition> nodes = new ItemCollection<IJoinCondition>();


	public ExpressionList() {
		}


	public void AddNode(int index, int level, IJoinCondition node) {
		Assertions.Assert(node != null);
		IExpressionBase owner = node.Mk();
		// The list stores the node returned by og, not the argument. The owner from Mk, when
		// present, receives both through BindArguments.
		IJoinCondition copy = node.og(index, this);
		copy.lb(level);
		if (owner != null) {
			owner.BindArguments(node, copy);
			}
		this.nodes.Add(copy);
		}


	// 未完了のノードが複数あるか.
	public bool HasMultipleOpen() {
		int openCount = 0;
		using (ItemEnumerator<IJoinCondition> enumerator = this.nodes.GetItemEnumerator()) {
			while (enumerator.MoveNext()) {
				if (!enumerator.Current.IsComplete()) {
					openCount++;
					}
				}
			}
		return openCount > 1;
		}


	public ItemCollection<IJoinCondition> GetNodes() {
		return this.nodes;
		}
	}
}
