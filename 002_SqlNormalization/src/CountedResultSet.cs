/*
 * A GroupedResultSet with no pooled children, source or converter that only carries a level;
 * ResultSetCursor treats it as not bound.
 */
namespace SqlNormalization {
// 階層レベルだけを持つ結果セット.
internal class CountedResultSet : GroupedResultSet {

	private int level;


	public static CountedResultSet Create(int level, ExecutionOptions options) {
		CountedResultSet result = new CountedResultSet(level, options);
		return result;
		}


	private CountedResultSet(int level, ExecutionOptions options)
			: base(0, null, null, options) {
		this.level = level;
		}


	public int GetLevel() {
		return this.level;
		}
	}
}
