using System;
using System.Collections.Generic;
using EvdeFen.Sql;
namespace SqlNormalization {
	/// <summary>
	/// Caches rows read from the master table of a join. When key conditions
	/// are known, the rows are indexed by their key values and a filter of the
	/// form <code>(key = value)</code> or <code>((key1, key2) IN ((v1, v2), ...))</code>
	/// is built for the subsequent detail query.
	/// </summary>
	internal class JoinRowCache: ItemCollection<IExpressionCollection> {private int cursor = 0 ; private int maxRows = 1;private INodeList index = null;


		/// <summary>
		/// Constructor.</summary>
		/// <param name="conditions">join conditions by master key</param>
		/// <param name="detailKeyCols">key columns compared with master
		///            values</param>
		/// <param name="formulaCols">columns whose values are matched
		///            against the keys</param>
		public JoinRowCache(KeyedSet conditions, ColumnInfo[] detailKeyCols, ColumnInfo[] formulaCols) {

						// With no conditions no index is built, so rows are kept in arrival order,
						// Load selects nothing and Lookup returns null.
						if (conditions != null && conditions.f() > 0) {

								// build key index
								this.index = new JoinRowCache.DetailJoinIndex(conditions, detailKeyCols, formulaCols);

						}
		}


		/// <summary>
		/// Gets the join filter for the cached master rows.
		/// Returns null if there is no key index or the number of master rows
		/// exceeds the maximum number of details.
		/// </summary>
		/// <param name="maxDetails">maximum number of details</param>
		/// <param name="function">function applied to the detail values</param>
		/// <param name="conn">current connection</param>
		/// <param name="em">the logger used to report a skipped filter</param>
		/// <returns>detail join expression or null</returns>
		public string Lookup(int maxDetails, string function, IDataConnection conn, IStatementLogger em) {

				// A new FunctionFilter is built on every call, so the function is looked up again
				// each time.
				return this.index != null ? ((JoinRowCache.DetailJoinIndex) this.index).BuildJoinCriteria( new FunctionFilter(maxDetails, function, conn), em) : null;
		}

		/// <summary>
		/// Selects the cached rows that match the given row.
		/// </summary>
		/// <param name="masterRow">row to match</param>
		public void Load(IExpressionCollection masterRow) {

				// Without an index this only rewinds the cursor; Next then walks over all cached
				// rows whatever the given row is.
				if (this.index != null)
					this.index.LoadRows(masterRow);

				// reset cursor                                              
				this.cursor = 0;
		}
		/// <summary>
		/// Gets the next cached row.
		/// </summary>
		/// <returns>the next row or null if there are no more rows</returns>
		public IExpressionCollection Next() {

				IExpressionCollection set;

				// get next row
				if (this.index != null)
						set = this.index.NextRow();
				else 
						if (this.cursor + 1 <= this.GetCount()) {
								// Without an index every cached row is returned in insertion
								// order, one per call.
								set = this.ItemAt(this.cursor++);
						}
						else 
								set = null;
				return set;
		}

		/// <summary>
		/// Adds a row to the cache.
		/// </summary>
		/// <param name="row">the row to add</param>
		/// <returns>true if more rows may be added before the limit is
		///         reached</returns>
		public bool TryAdd(IExpressionCollection row) {

				bool more;

				if (row == null)
						more = false;
				else if (this.index != null) {
						this.index.AddRow(row);
						// Counts rows, not distinct keys, so several rows sharing one key still
						// use up the limit. With the default limit of 1 the first row already
						// returns false.
						more = this.index.GetRowCount() < this.maxRows;
				}
				else {
						this.Add(row);
						more = this.GetCount() < this.maxRows;
				}
				return more;
		}

		/// <summary>
		/// Sets the number of rows to be cached.
		/// </summary>
		/// <param name="maxRows"> the number of rows, ignored if not positive</param>
		public void SetMaxRows(int maxRows) {

				// Zero or negative values keep the previous limit, which starts at 1.
				if (maxRows > 0) {
						this.maxRows = maxRows;
				}
		}

		/// <summary>
		/// Returns actual numbers of cached rows
		/// </summary>
		/// <returns>number of rows</returns>
		public new int ToArray() {

				// With an index this is the number of rows added, not the number of distinct keys.
				return this.index != null ? this.index.GetRowCount() : this.GetCount();
		}
		/// <summary>
		/// Clears all cached rows
		/// </summary>
		public override void Clear() {

				if (this.index != null)
						this.index.ClearAll();

				// Both the index and the base list are emptied, so the count starts again at zero
				// in either mode.
				base.Clear();
		}
		private sealed class CursorRowList: RowBase, IExpressionList, IExpressionCollection, IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, System.Collections.IEnumerable {private int cursor;

				private ItemCollection<IExpressionCollection> rows = new ItemCollection<IExpressionCollection>();


				public CursorRowList(int size): base(size) {
				}

				/// <summary>
				/// Resets cursor to be used to iterate over rows
				/// </summary>
				public void Reset() {

						// Starts at -1 because NextRow increments before reading, so the first
						// call returns row 0.
						this.cursor = -1;
				}

				/// <summary>
				/// Gets next row in an iteration over rows
				/// </summary>
				/// <returns>the row or null</returns>
				public IExpressionCollection NextRow() {

						// Repeated calls past the end keep returning null and keep incrementing
						// the cursor.
						this.cursor++;
						IExpressionCollection ret;

						if (this.cursor < this.rows.GetCount())
								ret = this.rows.ItemAt(this.cursor);
						else 
								ret = null;
						return ret;
				}

				/// <summary>
				/// Adds a row to the set.
				/// </summary>
				/// <param name="row">the row</param>
				public void AddRow(IExpressionCollection row) {

						this.rows.Add(row);
				}


				/// <summary>
				/// Adds a key value.
				/// </summary>
				/// <param name="value">the key value</param>
				public void AddValue(IValueNode value) {

						// Key values are stored in the row base, while the rows themselves live in
						// a separate list; the hash used for grouping comes from the base.
						this.lE(value);
				}

				public override int GetHashCode() {

						return base.GetHashCode();
				}

				public override bool Equals(object obj) {

						// Two keys match only when they hold equal values at every position, so
						// keys whose hashes collide stay apart.
						IExpressionList other = obj as IExpressionList;
						bool equal = other != null && other.oX() == this.oX();

						for (int i = 0; equal && i < this.oX(); i++)
								equal = object.Equals(this.@is(i).GetValue(), other.@is(i).GetValue());
						return equal;
				}
		}

		private sealed class DetailJoinIndex: KeyedMap<IExpressionList, IExpressionList>, INodeList {private ItemCollection<MasterKey> keys;private KeyedSet conditions;private IExpressionList current;private int[] keyOrders;private int[] keySentinels;private int[] matchOrders;private int[] matchSentinels;private int rowCount = 0;

					   /// <summary>
					   /// Constructor.
					   /// </summary>
					   /// <param name="conditions">join conditions by master key</param>
					   /// <param name="detailKeyCols">keys columns</param>
					   /// <param name="formulaCols">matched columns</param>
					   public DetailJoinIndex(KeyedSet conditions, ColumnInfo[] detailKeyCols, ColumnInfo[] formulaCols) {

							   ItemCollection<MasterKey> keyList = new ItemCollection<MasterKey>();

							   foreach (MasterKey key in conditions.Keys) {
									   keyList.Add(key);
							   }

							   this.keys = keyList;
							   this.conditions = conditions;
							   this.InitConversions(detailKeyCols, formulaCols);
				}

				/// <summary>
				/// Reads the value types of both key sides so that each side can be
				/// converted to the type of the other.
				/// </summary>
				/// <param name="detailKeyCols">key columns</param>
				/// <param name="formulaCols">matched columns</param>
				private void InitConversions(ColumnInfo[] detailKeyCols, ColumnInfo[] formulaCols) {

						// The empty rows are built only to read the value types of each key
						// position from the join conditions.
						IExpressionCollection matchRow = this.CreateRow(formulaCols);
						IExpressionCollection keyRow = this.CreateRow(detailKeyCols);
						IExpressionList matchKey = this.BuildMatchKey(matchRow);
						IExpressionList masterKey = this.BuildKey(keyRow);

						// Both key sides must have the same number of positions, since position i
						// of one side is converted to the type of position i of the other.
						Assertions.Assert(matchKey.Count == masterKey.Count);

						int size = matchKey.Count;

						this.keyOrders = new int[size];
						this.keySentinels = new int[size];
						this.matchOrders = new int[size];
						this.matchSentinels = new int[size];

						for (int i = 0; i < size; i++) {
								IValueNode match = matchKey.@is(i);
								// The match side's sort order and sentinel are stored so that
								// master keys can be converted to them.
								this.matchOrders[i] = match.GetSortOrder();
								this.matchSentinels[i] = match.GetSentinel();

								IValueNode key = masterKey.@is(i);
								this.keyOrders[i] = key.GetSortOrder();
								this.keySentinels[i] = key.GetSentinel();
						}
				}

				/// <summary>
				/// Creates an empty row for the given columns.
				/// </summary>
				/// <param name="columns">the columns</param>
				/// <returns>the row</returns>
				private IExpressionCollection CreateRow(ColumnInfo[] columns) {

						IExpressionCollection row = new RowBase(0);

						foreach (ColumnInfo col in columns) {
								IValueNode minfo = ConfigRoot.P(col.GetDataType(), this.conditions.L());

								row.lE(minfo);
						}

						return row;
				}

				/// <summary>
				/// Builds the key of a row from the join conditions.
				/// </summary>
				/// <param name="row">the row</param>
				/// <returns>the key values</returns>
				private IExpressionList BuildMatchKey(IExpressionCollection row) {

						JoinRowCache.CursorRowList key = new JoinRowCache.CursorRowList(0);

						int pos = 0;

						using (ItemEnumerator<MasterKey> keyEnum = this.keys.GetItemEnumerator()) {
								while (keyEnum.MoveNext()) {
										ConditionTree tree = this.conditions.NN(keyEnum.Current);

										using (ItemEnumerator<TermGroup> groups = tree.GetItemEnumerator()) {
												if (groups.MoveNext()) {
														using (ItemEnumerator<KeyMatch> terms = groups.Current.GetItemEnumerator()) {
																if (terms.MoveNext()) {
																		IJoinCondition cond = terms.Current.m().K();

																		// Only the first term of the first group of each
																		// key's condition tree is used.
																		Assertions.Assert(cond != null && (cond.MD() || cond.Ew() >= 0), "Incorrect boundaries");

																		IValueNode value = cond.lw(row);

																		// During InitConversions these arrays are still
																		// null, so the first call returns unconverted
																		// values; later calls convert to the match side's
																		// type.
																		if (this.matchOrders != null) {
																				value = ConfigRoot.H(value, this.matchOrders[pos], this.matchSentinels[pos], this.conditions.L());
																				pos++;
																		}

																		key.AddValue(value);
																}
														}
												}
										}
								}
						}

						return key;
				}

				/// <summary>
				/// Builds the key of a row from the master keys.
				/// </summary>
				/// <param name="row">the row</param>
				/// <returns>the key values</returns>
				private IExpressionList BuildKey(IExpressionCollection row) {

						JoinRowCache.CursorRowList key = new JoinRowCache.CursorRowList(0);

						int pos = 0;

						using (ItemEnumerator<MasterKey> keyEnum = this.keys.GetItemEnumerator()) {
								while (keyEnum.MoveNext()) {
										MasterKey masterKey = keyEnum.Current;
										IJoinCondition cond = masterKey.K();

										Assertions.Assert(cond != null && cond.Ew() >= 0, "Incorrect keys");

										IValueNode value = masterKey.K().lw(row);

										// Master keys are converted to the match side's type so
										// that equal values from both sides give the same hash.
										if (this.matchOrders != null) {
												value = ConfigRoot.H(value, this.matchOrders[pos], this.matchSentinels[pos], this.conditions.L());
												pos++;
										}

										key.AddValue(value);
								}
						}

						return key;
				}


				/// <summary>
				/// Adds a master row to the set of rows with the same key.
				/// </summary>
				/// <param name="record">row</param>
				public void AddRow(IExpressionCollection record) {

						IExpressionList Cd = this.BuildKey(record);

						// Rows are grouped by their key values; keys with equal hashes but other
						// values get groups of their own.
						IExpressionList hCF = Cd;

						if (!this.ContainsKey(hCF)) {
								base.v(hCF, Cd);
						}
						else {
								// The first key list stored for a key is kept, and the new row is
								// added to it.
								Cd = this.v(hCF);
						}

						Cd.AddRow(record);
						this.rowCount++;
				}

				/// <summary>
				/// Selects the rows whose key matches the given row.
				/// </summary>
				/// <param name="record">row</param>
				public void LoadRows(IExpressionCollection record) {

						// With no cached rows the previous selection is kept as it is.
						if (this.GetRowCount() != 0) {
								IExpressionList key = this.BuildMatchKey(record);

								IExpressionList hCF = key;

								if (this.ContainsKey(hCF)) {
										this.current = this.v(hCF);
										this.current.Reset();
								}
								else {
										// A key with no cached rows clears the selection, so
										// NextRow returns null.
										this.current = null;
								}
						}
				}

				/// <summary>
				/// Gets the next selected row.
				/// </summary>
				/// <returns>the row or null</returns>
				public IExpressionCollection NextRow() {

						IExpressionCollection ret;

						if (this.current == null)
								ret = null;
						else 
								ret = this.current.NextRow();
						return ret;
				}

				/// <summary>
				/// Clears all row sets and the row count.
				/// </summary>
				public void ClearAll() {

						foreach (IExpressionList set in this.Values) {
								set.Clear();
						}
						this.Clear();
						this.rowCount = 0;
				}

				public int GetRowCount() {

						return this.rowCount;
				}


				/// <summary>
				/// Gets the filter expression for the detail query.
				/// </summary>
				/// <param name="p">the function filter</param>
				/// <param name="em">logger used to report a skipped filter</param>
				/// <returns>the filter or null if there are too many master rows</returns>
				public string BuildJoinCriteria(FunctionFilter p, IStatementLogger em) {

						string result;

						// A negative maxDetails means no limit. For example, with 120 distinct
						// keys and maxDetails 100 the filter is skipped and null is returned.
						if (p.GetMaxDetails() >= 0 && this.S() > p.GetMaxDetails()) {
								em.LogOperation("Detailed joining filter cannot be built since the number of master table's rows [" + this.S() + "] exceeded the value of maxDetails or LIMIT [" + p.GetMaxDetails() + "]", LogLevel.Info);

								result = null;
						}
						else {
								ItemCollection<SqlExpression> columns = new ItemCollection<SqlExpression>();

								int[] orders = new int[this.keys.GetCount()];

								int pos = 0;

								using (ItemEnumerator<MasterKey> keyEnum = this.keys.GetItemEnumerator()) {
										while (keyEnum.MoveNext()) {
												ConditionTree tree = this.conditions.NN(keyEnum.Current);

												// -1 marks a key position that is left out of the
												// filter, such as one whose condition has MD set.
												orders[pos] = -1;

												using (ItemEnumerator<TermGroup> groups = tree.GetItemEnumerator()) {
														if (groups.MoveNext()) {
																using (ItemEnumerator<KeyMatch> terms = groups.Current.GetItemEnumerator()) {
																		if (terms.MoveNext()) {
																				IJoinCondition cond = terms.Current.m().K();

																				Assertions.Assert(cond != null && (cond.MD() || cond.Ew() >= 0), "Incorrect boundaries");

																				if (!cond.MD()) {
																						columns.Add(cond.Eb());
																						orders[pos] = this.matchOrders[pos];
																				}
																		}
																}
														}
												}

												pos++;
										}
								}

								SqlExpression[] fNamef = columns.ToArrayOf(typeof(SqlExpression));

								ItemCollection<ItemCollection<SqlExpression>> list = new ItemCollection<ItemCollection<SqlExpression>>();

								foreach (IExpressionList key in this.Values) {
										ItemCollection<SqlExpression> set = new ItemCollection<SqlExpression>();

										// Positions marked -1 are skipped, so every value list
										// keeps the same column order as the columns built above.
										for (int count = 0; count < key.oX(); count++) {
												if (orders[count] < 0)
														continue;

												IValueNode value = key.@is(count);

												if (this.matchOrders != null)
														value = ConfigRoot.H(value, this.matchOrders[count], this.matchSentinels[count], this.conditions.L());

												// Each key value is written out as a string literal,
												// whatever its column type.
												string text = this.conditions.L().GetCache(false).ConvertToString(value.GetValue());

												SqlExpression formulaName = new SqlValueExpression(new SqlValue(SqlValueType.STRING, text));

												// The function is applied to the literal only for
												// positions whose sort order equals
												// ConfigRoot.Hf.D.Xh().
												SqlExpression item = p.HasFunction() && orders[count] == ConfigRoot.Hf.D.Xh() ? p.ToFilterExpression(formulaName) : formulaName;

												set.Add(item);
										}

										list.Add(set);
								}

								SqlExpressionList[] oCc = new SqlExpressionList[list.GetCount()];
								for (int index = 0; index < list.GetCount(); index++) {
										ItemCollection<SqlExpression> set0 = list.ItemAt(index);
										SqlExpression[] exprArr = set0.ToArrayOf(typeof(SqlExpression));

										oCc[index] = new SqlExpressionList(exprArr);
								}

								if (p.HasFunction()) {
										SqlCollection<SqlExpression> parms = new SqlCollection<SqlExpression>();

										// fNamef holds only the included columns, so a separate
										// index follows it while orders positions are walked.
										int f = 0;
										for (int o = 0; o < orders.Length; o++) {
												if (orders[o] < 0)
														continue;
												if (orders[o] == ConfigRoot.Hf.D.Xh()) {
														parms = new SqlCollection<SqlExpression>();
														parms.Add(fNamef[f]);

														SqlFormulaColumn formula = new SqlFormulaColumn(p.GetFunctionName(), parms);

														fNamef[f] = formula;
												}
												f++;

										}

								}

								SqlCriteria crit ;

								// One column and one distinct key gives col = value; anything else
								// gives (cols) IN ((v1, v2), ...).
								if (fNamef.Length == 1 && oCc.Length == 1) {
										crit = new SqlCriteria(fNamef[0], ComparisonType.EQUAL, oCc[0]);
								}
								else {
										SqlExpressionList keyList = new SqlExpressionList(oCc);
										SqlExpressionList fn = new SqlExpressionList(fNamef);

										crit = new SqlCriteria(fn, ComparisonType.IN, keyList);
								}

								result = "(" + SqlBuilder.CreateBuilder().BuildCriteria(crit) + ")";

						}

						return result;
				}

		}
}
}
