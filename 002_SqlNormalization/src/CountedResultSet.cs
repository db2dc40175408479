/*
 * Wraps a GroupedResultSet with no pooled children, source or converter, adding an integer level
 * set once through Create.
 */
namespace SqlNormalization {
// 階層レベルだけを持つ結果セット.
internal class CountedResultSet : GroupedResultSet {

	private int level;


	public static CountedResultSet Create(int level, ExecutionOptions options) {
		return new CountedResultSet(level, options);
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
