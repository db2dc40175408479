/*
 * Binds a named source and an alias to a grouped result set and hands out aliased child result
 * sets from it.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
// 結果セットの取得元と別名を保持する.
internal sealed class ResultSetCursor {

	private IStatementContext context;
	private IConvertingResultSet resultSet;
	private string sourceName;
	private string alias;


	internal ResultSetCursor(IStatementContext context, string sourceName, string alias, IConvertingResultSet resultSet) {
		this.context = context;
		this.sourceName = sourceName;
		this.resultSet = resultSet;
		this.alias = alias;
		}


	// 実際の結果セットと結び付いているか.
	public bool IsBound() {
		return this.resultSet != null && !(this.resultSet is CountedResultSet);
		}


	// 結果セットと結び付けて別名付きの結果セットを取得.
	public IMutableResultSet Bind(IResultSet source) {
		// A null result set or a CountedResultSet is replaced through CreateResultSource. Once
		// bound, source is ignored, and each call acquires another child.
		if (!this.IsBound()) {
			this.resultSet = this.context.CreateResultSource(this.sourceName, source);
			}
		return this.AcquireNode();
		}


	public IMutableResultSet AcquireNode() {
		return (this.resultSet == null) ? null : this.resultSet.Acquire(this.alias);
		}
	}
}
