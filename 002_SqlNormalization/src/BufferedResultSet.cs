/*
 * Base for forward-only result sets that serve rows from an in-memory batch, refilled through
 * LoadNextBatch when the cursor passes its end. Subclasses fill the batch with AddRow. GetValue
 * reads the current row and converts it with JoinResultSet.ConvertValue using the metadata and
 * converter.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
#pragma warning disable 618

// バッファリング付きの結果セットを表す.
internal abstract class BufferedResultSet : IResultSet, IRowCounter {

	private IResultSet resultSet;
	private int rowIndex;
	/// <summary>
	/// Null when doBuffering is false; AddRow, Next and the base GetRowCount and GetValue use it
	/// directly.
	/// </summary>
	private ItemCollection<object[]> bufferedResultSet;
	protected IValueConverter ValueConverter;


	// 次のレコード群を読み込む.
	public abstract bool LoadNextBatch();


	// コンストラクタ.
	protected BufferedResultSet(IResultSet resultSet, IValueConverter conv, bool doBuffering) {
		this.resultSet  = resultSet;
		this.ValueConverter = conv;
		this.rowIndex   = JoinResultSet.BeforeFirst;
		if (doBuffering) {
			this.bufferedResultSet = new ItemCollection<object[]>();
			}
		}


	// 元の結果セットの参照を取得.
	protected IResultSet GetSource() {
		return this.resultSet;
		}


	// バッファリングするレコードを追加.
	protected void AddRow(object[] values) {
		this.bufferedResultSet.Add(values);
		}


	// 行数を取得
	public virtual int GetRowCount() {
		return this.bufferedResultSet.GetCount();
		}


	// カーソルを移動.
	public bool Absolute(int row) {
		// Resets the cursor and reports success whenever buffered rows exist; only an empty buffer
		// asks the source to move to row.
		this.rowIndex =  JoinResultSet.BeforeFirst;
		return (((this.bufferedResultSet != null) && (this.bufferedResultSet.GetCount() > 0)) ||
				this.resultSet.Absolute(row));
		}


	// カーソルを前の行に移動.
	public bool Previous() {
		return false;
		}


	// カーソルを次の行に移動.
	public bool Next() {
		// When the batch is used up, the buffer is cleared and LoadNextBatch is expected to refill
		// it. The index is then stepped once past BeforeFirst, as on the first call.
		this.rowIndex++;
		if (this.rowIndex < this.bufferedResultSet.GetCount()) {
			return true;
			}
		this.rowIndex = JoinResultSet.BeforeFirst;
		this.bufferedResultSet.Clear();
		if (!LoadNextBatch()) {
			return false;
			}
		this.rowIndex++;
		return true;
		}


	// リソースを解放.
	public void Close() {
		this.resultSet.Close();
		}


	// メタデータを取得.
	public virtual ColumnInfo[] GetMetadata() {
		return this.resultSet.GetMetadata();
		}


	// カレント行の指定位置(0始まり)の値を取得.
	public virtual object GetValue(int idx) {
		return GetValue(idx, GetMetadata()[idx].GetDataType());
		}


	// カレント行の指定位置(0始まり)の値を指定型で取得.
	public virtual object GetValue(int idx, int typ) {
		return JoinResultSet.ConvertValue(bufferedResultSet.ItemAt(rowIndex)[idx], idx, typ, GetMetadata(), this.ValueConverter);
		}


	// カラム数を取得.
	public int GetColumnCount() {
		return this.resultSet.GetColumnCount();
		}


	// 更新/挿入/削除の件数を取得.
	public int GetRowsAffected() {
		return this.resultSet.GetRowsAffected();
		}


	// Next()で.次のページをフェッチするときに呼ばれるリスナーの登録
	public void AddNextPageWatcher(INextPageWatcher wtr) {
		this.resultSet.AddNextPageWatcher(wtr);
		}
	}
}
