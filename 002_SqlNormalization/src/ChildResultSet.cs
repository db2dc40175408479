/*
 * A buffered result set fed by a parent IConvertingResultSet. It registers itself with the parent
 * on construction, the parent pushes each row it reads through PushRow, and LoadNextBatch asks the
 * parent to read more.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
#pragma warning disable 618

// 親の結果セットからレコードを受け取る結果セット.
internal class ChildResultSet : BufferedResultSet, IMutableResultSet, IResultSet, IRowCounter {

	private string alias;
	private ColumnInfo[] metadata;


	// コンストラクター.
	internal ChildResultSet(IConvertingResultSet resultSet)
			: base(resultSet, resultSet.GetValueConverter(), true) {
		resultSet.Register(this);
		}


	// 別名付きのメタデータを作成.
	private void BuildMetadata() {
		// GetMetadata returns null until SetAlias builds this copy, which keeps each source column
		// but replaces the table alias with this.alias.
		ColumnInfo[] columns = GetSource().GetMetadata();
		this.metadata = new ColumnInfo[columns.Length];
		for (int i = 0; i < columns.Length; i++) {
			ColumnInfo column = columns[i];
			this.metadata[i] = MetaInfo.CreateFrom(column.GetOrdinal(), column.GetTableName(), this.alias,
										column.GetColumnName(), column.GetColumnAlias(), column);
			}
		}


	// メタデータを取得.
	public override ColumnInfo[] GetMetadata() {
		return this.metadata;
		}


	// 次のレコード群を親の結果セットに読み込ませる.
	public override bool LoadNextBatch() {
		return ((IConvertingResultSet)GetSource()).LoadNextBatch();
		}


	// レコードを追加.
	public void PushRow(object[] values) {
		AddRow(values);
		}


	// 別名を設定.
	public void SetAlias(string alias) {
		this.alias = alias;
		BuildMetadata();
		}
	}
}
