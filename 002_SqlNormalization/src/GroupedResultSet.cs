/*
 * Reads source rows in batches and pushes each row to every registered child result set; values
 * are read from those children, so its own GetValue always returns null. A child comes from
 * Acquire, which reuses pooled ChildResultSets, and must be passed to Register before
 * LoadNextBatch, because rows read before registration are not delivered to it.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
#pragma warning disable 618

// 読み込んだレコードを登録済みの結果セットに配る結果セットを表す.
internal class GroupedResultSet : BufferedResultSet, IConvertingResultSet, IResultSet, IRowCounter {

	private ItemCollection<IMutableResultSet> selectColumnResultSets;
	private ExecutionOptions options;
	private ItemCollection<IMutableResultSet> pooledResultSets = new ItemCollection<IMutableResultSet>();


	// コンストラクタ.
	internal GroupedResultSet(int nPooledResultSets,
										IResultSet tableResultSet,
										IValueConverter dataConv,
										ExecutionOptions options)
										: base(tableResultSet, dataConv, false) {
		this.options = options;

		// Pre-creates the requested number of ChildResultSets for Acquire to hand out.
		while (nPooledResultSets-- > 0) {
			this.pooledResultSets.Add(new ChildResultSet(this));
			}
		}


	// 行数分のレコードを読み込み、登録済みの結果セットに渡す.
	private bool DistributeRows() {

		ColumnInfo[] columns = GetMetadata();
		int rowCount = GetRowCount();

		int dataLoopCount = 0;

		// Stops when the batch size is reached or the source runs out.
		while (dataLoopCount < rowCount && GetSource().Next()) {

			// Uses a new array for each row, so a child that keeps a row does not see it
			// overwritten by the next one.
			object[] bufferValues = new object[columns.Length];

			for (int i = 0; i < columns.Length; i++) {
				bufferValues[i] = GetSource().GetValue(i);
				}

			if (this.selectColumnResultSets != null) {
				using (ItemEnumerator<IMutableResultSet> enumerator = this.selectColumnResultSets.GetItemEnumerator()) {
					while (enumerator.MoveNext()) {
						enumerator.Current.PushRow(bufferValues);
						}
					}
				}

			dataLoopCount++;
			}

		// False when no row was read, which marks the end of the data.
		return dataLoopCount > 0;
		}


	// 行数を取得.
	public override int GetRowCount() {
		int nPrqRowCount = SubQueryCursor.CountRows(this.GetSource());
		// Falls back to the configured batch size when the source count is zero or negative.
		return (nPrqRowCount > 0) ? nPrqRowCount : this.options.GetBatchSize();
		}


	// 次のレコード群を読み込む.
	public override bool LoadNextBatch() {
		return this.DistributeRows();
		}


	// 値は登録済みの結果セットから取得する.
	public override object GetValue(int idx) {
		return null;
		}


	public override object GetValue(int idx, int dataType) {
		return null;
		}


	// 値変換エンコーダを取得
	public IValueConverter GetValueConverter() {
		return this.ValueConverter;
		}


	// 別名付きの結果セットを取得
	public IMutableResultSet Acquire(string alias) {
		IMutableResultSet resultSet;
		if (this.pooledResultSets.GetCount() > 0) {
			// Takes from the end of the pool; a new child is created once the pool is empty.
			resultSet = this.pooledResultSets.ItemAt(this.pooledResultSets.GetCount() - 1);
			this.pooledResultSets.RemoveAt(this.pooledResultSets.GetCount() - 1);
			}
		else {
			resultSet = new ChildResultSet(this);
			}
		resultSet.SetAlias(alias);
		return resultSet;
		}


	// レコードを受け取る結果セットを登録
	public void Register(IMutableResultSet resultSet) {
		if (this.selectColumnResultSets == null) {
			this.selectColumnResultSets = new ItemCollection<IMutableResultSet>();
			}
		this.selectColumnResultSets.Add(resultSet);
		}
	}
}
