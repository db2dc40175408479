/*
 * Runs set operations over two queries, plus related helpers. UnionQueryExecutor executes the top
 * (left) and bottom (right) queries and merges their column metadata into widened types. It then
 * streams top rows followed by converted bottom rows, skipping repeats for UNION. For named unions
 * whose IsAll() is true, fetched rows are queued into a RecursionLimitResultSet registered under
 * the union alias, and the bottom query runs against that queue under a recursion cap.
 * DistinctUnionQuery and ExceptUnionQuery buffer both sides and return the top rows that are
 * present, or absent, in the bottom. Builders adapt rewriting and paging to union statements, and
 * unpivot, string, counting and lag helpers follow.
 */
using System;
using System.Collections.Generic;

using EvdeFen.Sql;

namespace SqlNormalization {
	/*
	 * Emulate the combination of two queries.
	 */
	internal class UnionQueryExecutor : JoinPushdownResultSet, IPagedQuery, IResultWriter {

		/// <summary>
		/// Option value under which a part is executed for schema only, as the trace text in
		/// ExecutePart marks it; BuildResult switches the bottom query to it when the bottom is not
		/// to be fully run yet.
		/// </summary>
		private const int SchemaOnlyOption = 2;

		/// <summary>
		/// Passes the left query's table to the base and creates a DistinctRowSet only for
		/// UnionType.UNION, so that ReadRow drops repeated rows. It also records the alias and
		/// recursion flag from a NamedUnionStatement and takes the value converter used by
		/// ConvertValue from pager.GetCache(false).
		/// </summary>
		internal UnionQueryExecutor(
				ChainedDataAccess statement,
				IDataAccessor mgr,
				EvdeFen.Sql.SqlSelectUnionStatement union,
				EvdeFen.Sql.JoinType joiningType,
				SourceAliases queryUtils,
                            bool joined, IQueryContext pager)
				 : base(statement,
						mgr,
						union.GetLeft().GetTable(),
						joiningType,
						queryUtils,
						joined,
                            pager) {

                    EvdeFen.Sql.UnionType type = union.GetUnionType();
			if (EvdeFen.Sql.UnionType.UNION == type) {
				this.distinctRows = new DistinctRowSet(pager);
			}

			// to extract query information
			if (union is NamedUnionStatement) {
				unionAlias = ((NamedUnionStatement) union).GetAlias();
                                // IsAll() decides the recursive path in BuildResult; an unnamed
                                // union never takes it, since isRecursive is set nowhere else.
                                isRecursive = ((NamedUnionStatement) union).IsAll();
			}

			// for wrapping and executing
			left = union.GetLeft();
			right = union.GetRight();

			// for converting types
			evalutor = pager.GetCache(false);
		}

		/// <summary>
		/// Also closes the bottom result, which in the recursive case stays null until the deferred
		/// bottom run in FetchUnionRow.
		/// </summary>
		protected override void CloseResult(EvdeFen.Sql.IResultSet rs) {
			base.CloseResult(rs);

			if (null != this.bottomResult)
				this.bottomResult.Close();
		}

		private bool HasRecursion() {
			return null != recursionWriter;
		}

		/// <summary>
		/// Executes one side of the union under the statement tracer. When both a writer and a
		/// union alias are present, the writer is first set as the source for that alias, so the
		/// query being run reads the alias from the writer. BuildResult always passes null here;
		/// only the deferred run in FetchUnionRow passes recursionWriter.
		/// </summary>
		private EvdeFen.Sql.IResultSet ExecutePart(IResultSetWriter processor, EvdeFen.Sql.SqlQueryStatement query,
				IQueryPlanner queryManager, IExpressionCollection qp, int explicitOption,
				string step) {
			// before executing a query, notify resolved union table
			if (null != processor && null != unionAlias) {
				EvdeFen.Sql.IDataStatement s = queryManager.GetContext().GetStatementSource();
				if (s is IStatementContext) {
					((IStatementContext) s).SetSource(unionAlias, processor);
				}
			}

			// The exception is captured and rethrown so that EndOperation in finally receives
			// either the failure or, on success, null together with the result.
			Exception exc = null;
			EvdeFen.Sql.IResultSet wrapper = null;
			IStatementLogger qe = ExecModel.GetTracer(queryManager.GetContext().GetStatementSource());
			try {
				qe.BeginQuery((EvdeFen.Sql.SqlStatement) query, "*** Executing " + step	+ " union query "+ (explicitOption == SchemaOnlyOption ? "(Schema only) " : "")	+ "*** ");
				wrapper = ExecuteStatement(query, qp, explicitOption, queryManager);
			} catch (Exception e) {
				exc = e;
				throw;
			} finally {
				qe.EndOperation(exc, wrapper);
			}
			return wrapper;
		}

		/// <summary>
		/// Runs the top query, then decides how the bottom is run. The parameters and planner are
		/// kept because the bottom may be executed later, in FetchUnionRow. Only the top result
		/// goes back to the base; the bottom is held in bottomResult and read after the top is
		/// exhausted.
		/// </summary>
		protected override EvdeFen.Sql.IResultSet BuildResult(IQueryPlanner queryManager, EvdeFen.Sql.SqlTable leftTable, EvdeFen.Sql.ColumnInfo[] metadata, IExpressionCollection param, int explicitOption) {

			// for recursive
			savedParam = param;
			// for recursive
			savedPlanner = queryManager;

			this.topResult = ExecutePart(null, left, queryManager, param, explicitOption,"top");
			// With option eight set and both sides on the same table name (ignoring case), the
			// bottom runs schema-only. Otherwise, without option two and when the select options'
			// K() is true, the bottom runs schema-only now, and deferBottom makes FetchUnionRow
			// run it fully later with the context's effective limit.
			if (OptionFlags.HasOptionEight(explicitOption)) {
				// if top and bottom are the same table, execute only schema fetching
				EvdeFen.Sql.SqlTable tableTop = left.GetTable();
				EvdeFen.Sql.SqlTable tableBottom = this.right.GetTable();

				if (StringComparisons.EqualsIgnoreCase(tableTop.GetName(), tableBottom.GetName())) {
					explicitOption = SchemaOnlyOption;
				}
			}else if (!OptionFlags.HasOptionTwo(explicitOption) && queryManager.GetContext().GetSelectOptions().K()) {
				deferBottom = true;
				explicitOption = SchemaOnlyOption;
			}

			// from here, make statement for recursive query
			if (isRecursive) {
				deferBottom = true;
				// Reads MaximumRecursion from the connection, defaulting to 100.
				int limit = savedPlanner.GetContext().GetConnection().DU("MaximumRecursion", 100);// driver config
				this.SetRecursionLimit(new RecursionLimitResultSet(limit));
			} else { // the usual case
				// execute the bottom
				this.bottomResult = ExecutePart(null, right, queryManager, param, explicitOption, "bottom");
			}

			return this.topResult;
		}

		/// <summary>
		/// Must follow BuildResult, which sets topResult and bottomResult. In the recursive case
		/// there is no bottom result yet, so the top metadata stands in for both sides. It is also
		/// given to the recursion writer, whose GetColumnCount depends on it.
		/// </summary>
		protected override EvdeFen.Sql.ColumnInfo[] ReadMetadata(EvdeFen.Sql.IResultSet resultSet, IQueryPlanner queryManager) {
			leftMetadata = topResult.GetMetadata();
			rightMetadata = HasRecursion()? leftMetadata : bottomResult.GetMetadata();

			// for merging
			metadata = createUnionMetadata();

			if (HasRecursion()) {
				recursionWriter.SetMetadata(leftMetadata);
			}
			return metadata;
		}

		/// <summary>
		/// Builds one ColumnInfo per position and fills aliasMergedColumns, which PropagateColumns
		/// later hands to ApplyTableJoins. Throws a syntax error when the two sides differ in
		/// column count or when Hs.c rejects a pair of types.
		/// </summary>
		private EvdeFen.Sql.ColumnInfo[] createUnionMetadata() {
			if (this.leftMetadata.Length != this.rightMetadata.Length) {
				String msg = "Queries combined using a UNION must have an equal number" +
						     " of items in their target lists. Top query items: {0}. Bottom query items: {1}";
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, String.Format(msg, leftMetadata.Length, rightMetadata.Length)));
			}

			KeyedMap<string, ItemCollection<EvdeFen.Sql.ColumnInfo>> sharedMergedBottomColumn = new KeyedMap<string, ItemCollection<EvdeFen.Sql.ColumnInfo>>();

			ItemCollection<EvdeFen.Sql.ColumnInfo> mergedColumns = new ItemCollection<EvdeFen.Sql.ColumnInfo>();
			for (int index = 0; index < leftMetadata.Length; index++) {
				EvdeFen.Sql.ColumnInfo bottomColumn = leftMetadata[index];

				EvdeFen.Sql.ColumnInfo higherColumn;
				EvdeFen.Sql.ColumnInfo lowerColumn;

				// A positive result from Hs.e makes the right column the higher one; zero or
				// negative keeps the left column as higher.
				if (0 < ConfigRoot.Hs.e(leftMetadata[index].GetDataType(), rightMetadata[index].GetDataType())) {
					lowerColumn = leftMetadata[index];
					higherColumn = rightMetadata[index];
				} else {
					higherColumn = leftMetadata[index];
					lowerColumn = rightMetadata[index];
				}

				if (!ConfigRoot.Hs.c(higherColumn.GetDataType(), lowerColumn.GetDataType()))
					throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Incompatible data types in UNION query: " + 
						ColumnFactory.c(leftMetadata[index].GetDataType()) + " and " + ColumnFactory.c(rightMetadata[index].GetDataType())));

				int size = higherColumn.GetColumnSize();
				int precision = higherColumn.GetPrecision();
				int scale = higherColumn.GetScale();

				// Size, precision and scale are widened only when both data types are equal;
				// otherwise the higher column's values are taken as they are.
				if (higherColumn.GetDataType() == lowerColumn.GetDataType()) {
					size = chooseMax(size, lowerColumn.GetColumnSize());
					precision = chooseMax(precision, lowerColumn.GetPrecision());
					scale = chooseMax(scale, lowerColumn.GetScale());
				}

				// The merged column takes its ordinal, names and flags from bottomColumn, which
				// holds the left-side column. Only the type, size, precision and scale come from
				// the merge.
				EvdeFen.Sql.ColumnInfo bottomSideInfo = new EvdeFen.Sql.MetaInfo(
						bottomColumn.GetOrdinal(),
						bottomColumn.GetCatalogName(),
						bottomColumn.GetSchemaName(),
						bottomColumn.GetTableName(),
						bottomColumn.GetTableAlias(),
						bottomColumn.GetColumnName(),
						bottomColumn.GetColumnAlias(),
						higherColumn.GetDataType(),
						higherColumn.GetBinaryDataType(),
						size,
						precision,
						scale,
						bottomColumn.GetIsDbGenerated(),
						bottomColumn.GetIsOwnedByDB(),
						bottomColumn.GetIsHidden(),
						bottomColumn.GetIsNullable(),
						bottomColumn.GetIsReadonly(),
						bottomColumn.GetIsKey(),
						bottomColumn.GetIsAutoIncrement(),
						bottomColumn.GetDescription(),
						bottomColumn.GetReference(),
				EvdeFen.Sql.InfoUtilities.CloneExtraInfo(bottomColumn));

				String columnName = bottomSideInfo.GetColumnName();
				String columnAlias = bottomSideInfo.GetColumnAlias();

				// A null or empty alias falls back to the column name; both are lowercased so the
				// map keys ignore case.
				if (StringComparisons.IsBlank(columnAlias))
					columnAlias = columnName;

				columnAlias = columnAlias.ToLower();
				columnName = columnName.ToLower();

				// Each column is listed under its alias. Under its plain name it goes into a side
				// map only when the name differs from the alias, and only the first column for
				// that name is kept there.
				narrowingQueue(aliasMergedColumns, columnAlias, bottomSideInfo, true);
				if (!StringComparisons.EqualsIgnoreCase(columnName, columnAlias))
					narrowingQueue(sharedMergedBottomColumn, columnName, bottomSideInfo, false);
				mergedColumns.Add(bottomSideInfo);
			}

			// Plain names are added to aliasMergedColumns only where no alias already uses that
			// key, so an alias takes precedence over a column name spelled the same.
			using (System.Collections.Generic.IEnumerator<String> ec = sharedMergedBottomColumn.P().GetEnumerator()) {
				while (ec.MoveNext()) {
					String columnName = ec.Current;
					if (!aliasMergedColumns.ContainsKey(columnName))
						aliasMergedColumns.v(columnName, sharedMergedBottomColumn.v(columnName));
				}
			}
			
			return mergedColumns.ToArrayOf(typeof(EvdeFen.Sql.ColumnInfo));
		}

		/// <summary>
		/// Returns adaptable when intact is non-negative and adaptable is either larger or
		/// negative; otherwise returns intact. So (10, 20) gives 20, (20, 10) gives 20, (-1, 5)
		/// gives -1 and (5, -1) gives -1. A negative value on either side wins, and when both are
		/// negative, intact is kept.
		/// </summary>
		private int chooseMax(int intact, int adaptable) {
			int resoponse;
			if (0 <= intact && (intact < adaptable || adaptable < 0))
				resoponse = adaptable;
			else
				resoponse = intact;

			return resoponse;
		}

		/// <summary>
		/// Appends columnInfo to the list under nameKey, creating the list on first use. With
		/// distinctBasis false, an existing key is left untouched. With it true, the column is
		/// added unless a listed one has the same name and alias, compared ignoring case.
		/// </summary>
		private void narrowingQueue(KeyedMap<string, ItemCollection<EvdeFen.Sql.ColumnInfo>> queryMap, 
				string nameKey, EvdeFen.Sql.ColumnInfo columnInfo, bool distinctBasis) {

			ItemCollection<EvdeFen.Sql.ColumnInfo> currents;
			if (queryMap.ContainsKey(nameKey)) {
				if (!distinctBasis)
					return;
				currents = queryMap.v(nameKey);
				using (ItemEnumerator<EvdeFen.Sql.ColumnInfo> e = currents.GetItemEnumerator()) {
					while (e.MoveNext()) {
						EvdeFen.Sql.ColumnInfo existed = e.get_Current();
						if (StringComparisons.EqualsIgnoreCase(existed.GetColumnName(), columnInfo.GetColumnName()) 
								&& StringComparisons.EqualsIgnoreCase(existed.GetColumnAlias(), columnInfo.GetColumnAlias()))
							return;
					}
				}
			} else {
				currents = new ItemCollection<EvdeFen.Sql.ColumnInfo>();
				queryMap.v(nameKey, currents);
			}
			currents.Add(columnInfo);
		}

		/// <summary>
		/// Uses the alias map filled by createUnionMetadata; until that has run, the map is empty.
		/// </summary>
		protected override void PropagateColumns(EvdeFen.Sql.SqlTable table, IQueryPlanner queryManager, EvdeFen.Sql.ColumnInfo[] columnInfo) {
			ItemCollection<EvdeFen.Sql.SqlTable> list = new ItemCollection<EvdeFen.Sql.SqlTable>();
			list.Add(table);
			queryManager.ApplyTableJoins(table, list, this.aliasMergedColumns, columnInfo, 0);
		}

		// for recursive
		private void RewindBottom() {
			// Puts the bottom before its first row and marks it open. Since bottomOpen starts
			// false, bottom rows are read only after this has run, either from ResetToStart or
			// from the deferred run in FetchUnionRow.
			bottomResult.Absolute(JoinResultSet.BeforeFirst);
			this.bottomOpen = true;
		}

		protected override void ResetToStart(EvdeFen.Sql.IResultSet rs) {
			base.ResetToStart(rs);

			// A deferred bottom has no full result to rewind yet; it is rewound right after it is
			// executed.
			if (!deferBottom) {
				RewindBottom();
			}

			// Clearing the seen-row set lets a rescan return the same distinct rows again.
			if (null != this.distinctRows)
				this.distinctRows.Clear();
		}

		/// <summary>
		/// Returns the next combined row in param, or null at the end. Top rows come first through
		/// the base reader, each value converted from the top metadata to the merged one. Once the
		/// top returns null, bottom rows are read and their converted values are passed to
		/// param.lE. In the recursive case, the end of the top sets topFinished and asks the writer
		/// to restart its level count.
		/// </summary>
		private IExpressionCollection FetchUnionRow(EvdeFen.Sql.IResultSet resultSet, IExpressionCollection param) {
			IExpressionCollection row;
			int index;

			// for recursive
			if (!topFinished) {
				row = base.ReadRow(resultSet, param);
				if (row != null) {
					for (index = 0; index < resultSet.GetColumnCount(); index++) {
						Object value = resultSet.GetValue(index);
						Object converted = this.ConvertValue(this.leftMetadata[index],	this.metadata[index], value);
						// The wrapper replaces the slot only when conversion produced a different
						// object.
						if (value != converted)
							((IList<IValueNode>) param)[index] = new DataValueWrapper(converted, metadata[index].GetDataType(), IsRsbTimeEnabled());
					}
					return row;
				} else {
					// Only a recursive union marks the top finished; otherwise the top reader is
					// asked again on later calls.
					if (HasRecursion()) {
						this.topFinished = true;
						this.recursionWriter.RequestRestart();
					}
				}
			}

			// for recursive
			if (!bottomOpen) {
				// A closed bottom that is not deferred has been exhausted or not yet rewound, so
				// the union has ended. A deferred bottom is executed now, once, with the context's
				// effective limit, and ExecutePart registers the writer as the union alias source.
				if (!deferBottom) {
					return null;
				} else {
					int recursiveExplicitOption = this.savedPlanner.GetContext().GetEffectiveLimit();
					this.bottomResult = ExecutePart(this.recursionWriter, this.right, this.savedPlanner, this.savedParam, recursiveExplicitOption,
							HasRecursion() ? "recursive" : "bottom");
					RewindBottom();
					this.deferBottom = false;
				}
			}

			PrepareBottomPass();

			// Exhausting the bottom closes it, so later calls return null until it is rewound.
			if (!bottomResult.Next()) {
				this.bottomOpen = false;
				return null;
			} else {
				int columnCount = this.bottomResult.GetColumnCount();
				for (index = 0; index < columnCount; index++) {
					Object value = bottomResult.GetValue(index);
					Object converted = this.ConvertValue(rightMetadata[index],	this.metadata[index], value);
					param.lE(new DataValueWrapper(converted, metadata[index].GetDataType(), IsRsbTimeEnabled()));
				}
				return param;
			}
		}

		/// <summary>
		/// Called before every bottom read attempt, even after the bottom is exhausted. The base
		/// does nothing; DistinctUnionQuery uses it to switch its collecting buffer to the bottom
		/// set.
		/// </summary>
		protected virtual void PrepareBottomPass() {
		}

		/// <summary>
		/// Clears param before each fetch. It then keeps fetching while a DistinctRowSet exists and
		/// its Insert returns false for the row, so with UNION only rows that Insert accepts are
		/// returned. A null row ends the loop at once.
		/// </summary>
		protected override IExpressionCollection ReadRow(EvdeFen.Sql.IResultSet resultSet, IExpressionCollection param) {
			IExpressionCollection result;
			do {
				param.Clear();
				result = FetchUnionRow(resultSet, param);
			} while (null != result
					&& null != this.distinctRows
					&& !this.distinctRows.Insert(result));
			return result;
		}

		/// <summary>
		/// Identical info objects pass the value through. Otherwise the value is turned into a
		/// string and parsed back as the destination type with its scale, using the converter from
		/// the constructor.
		/// </summary>
		private object ConvertValue(EvdeFen.Sql.ColumnInfo source, EvdeFen.Sql.ColumnInfo dest, object value) {
			object result;
			if (source == dest)
				return value;

			result = this.evalutor.ConvertToObject(this.evalutor.ConvertToString(value), dest.GetDataType(), dest.GetScale());
			return result;
		}

		/// <summary>
		/// Setting a writer is what turns recursion on: HasRecursion, IsNonRecursive,
		/// ShouldContinueFetch and ReadMetadata all test it.
		/// </summary>
		public void SetRecursionLimit(IResultSetWriter processor) {
			this.recursionWriter = processor;
		}
		
		/// <summary>
		/// Watchers are attached to both sides, so paging notifications also reach the bottom
		/// result when one exists.
		/// </summary>
		protected override void RegisterNextPageWatcher(EvdeFen.Sql.IResultSet resultSet, EvdeFen.Sql.INextPageWatcher watcher) {
			resultSet.AddNextPageWatcher(watcher);
			if (null != this.bottomResult)
				bottomResult.AddNextPageWatcher(watcher);
		}

		/// <summary>
		/// Without recursion, fetching always continues. With recursion, each fetched batch is
		/// queued into the writer for the bottom query to consume, and fetching goes on while the
		/// batch had rows, K() is true, or the queue is empty.
		/// </summary>
		protected override bool ShouldContinueFetch(ItemCollection<IExpressionCollection> resultSetWrapper) {
			if (!HasRecursion() || null == resultSetWrapper) {
				return true;
			}

			this.recursionWriter.EnqueueRows(resultSetWrapper);
			return resultSetWrapper.GetCount() > 0 || this.K()
					|| this.recursionWriter.IsQueueEmpty();
		}

		protected override bool IsNonRecursive() {
			return !HasRecursion();
		}

		// for recursive
		private bool deferBottom;
		private IExpressionCollection savedParam;
		private IQueryPlanner savedPlanner;
		/// <summary>
		/// topResult is what BuildResult returns to the base; bottomResult is null until the bottom
		/// is executed.
		/// </summary>
		private EvdeFen.Sql.IResultSet topResult;
		private EvdeFen.Sql.IResultSet bottomResult;
		private EvdeFen.Sql.SqlQueryStatement left;
		private EvdeFen.Sql.SqlQueryStatement right;

		private DistinctRowSet distinctRows;
		/// <summary>
		/// Per-side metadata plus the merged list; in the recursive case rightMetadata is the same
		/// array as leftMetadata.
		/// </summary>
		private EvdeFen.Sql.ColumnInfo[] leftMetadata;
		private EvdeFen.Sql.ColumnInfo[] rightMetadata;
		private EvdeFen.Sql.ColumnInfo[] metadata;

		/// <summary>
		/// bottomOpen is true from a rewind until the bottom's end. topFinished is set only in the
		/// recursive case, after which the top is not read again.
		/// </summary>
		private bool bottomOpen;
		private bool topFinished;
		private IResultSetWriter recursionWriter;
		private ValueConverter2 evalutor;
		private string unionAlias;
		private bool isRecursive;
		private KeyedMap<string, ItemCollection<EvdeFen.Sql.ColumnInfo>> aliasMergedColumns = new KeyedMap<string, ItemCollection<EvdeFen.Sql.ColumnInfo>>();

		/// <summary>
		/// Queue-backed result set that serves the rows fed in by ShouldContinueFetch to the
		/// recursive bottom query. It counts recursion levels as rows are dequeued and throws once
		/// the count reaches the configured limit.
		/// </summary>
		private sealed class RecursionLimitResultSet : IResultSetWriter, EvdeFen.Sql.IResultSet {

			private PendingRowQueue pending = new PendingRowQueue();
			private IExpressionCollection current;
			private EvdeFen.Sql.ColumnInfo[] meta;
			/// <summary>
			/// enqueuedCount counts the rows queued since the current level began;
			/// needRecursiveCount is how many dequeues remain before that level counts as finished.
			/// </summary>
			private int enqueuedCount;
			private int needRecursiveCount;
			private bool restartRequested;
			private int recursionLimit;
			private int recursionCount = 0;
			internal RecursionLimitResultSet(int confLimit) {

				this.recursionLimit = confLimit;
			}

			/// <summary>
			/// After RequestRestart, the first dequeue makes the rows queued so far the current
			/// level. Later dequeues count it down; at zero a level is counted, and the rows queued
			/// meanwhile become the next level. For example, with three rows queued before the
			/// restart, the first dequeue sets the count to 3 and the next three bring it to 0, so
			/// recursionCount becomes 1. With the default limit of 100, the error is thrown when it
			/// reaches 100.
			/// </summary>
			private void CountRecursion() {
				if (this.restartRequested) {
					this.needRecursiveCount = this.enqueuedCount;
					this.enqueuedCount = 0;
					this.restartRequested = false;
				} else {
					this.needRecursiveCount--;
					if (needRecursiveCount <= 0) {
						recursionCount++;
						if (recursionCount >= this.recursionLimit)
							throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("The maximum recursion " + 
									this.recursionLimit + " has been exhausted before statement completion."));

						this.needRecursiveCount = this.enqueuedCount;
						this.enqueuedCount = 0;
					}
				}
			}

			public void SetMetadata(EvdeFen.Sql.ColumnInfo[] meta) {
				this.meta = meta;
			}

			/// <summary>
			/// Adds rows in order and raises enqueuedCount by the batch size, which CountRecursion
			/// later takes as the size of a level.
			/// </summary>
			public void EnqueueRows(ItemCollection<IExpressionCollection> objects) {
				IExpressionCollection a;
				using (ItemEnumerator<IExpressionCollection> ec = objects.GetItemEnumerator()) {
					while (ec.MoveNext()) {
						a = ec.get_Current();
						pending.Enqueue(a);
					}
				}
				this.enqueuedCount += objects.GetCount();
			}

			public void RequestRestart() {
				this.restartRequested = true;
			}

			public bool IsQueueEmpty() {
				return pending.GetCount() == 0;
			}

			public bool Previous() {
				return false;
			}

			/// <summary>
			/// Dequeues one row as current and updates the level count. An empty queue gives false
			/// with current null, so Dequeue is only called when rows are queued.
			/// </summary>
			public bool Next() {
				this.current = null;
				if (this.pending.GetCount() > 0) {
					this.current = this.pending.Dequeue();
					CountRecursion();
				}
				return null != this.current;
			}

			/// <summary>
			/// Does not reposition; it only drops the current row and reports whether queued rows
			/// remain.
			/// </summary>
			public bool Absolute(int row) {
				this.current = null;
				return this.pending.GetCount() > 0;
			}

			public void Close() {
			}

			public EvdeFen.Sql.ColumnInfo[] GetMetadata() {
				return this.meta;
			}

			public Object GetValue(int colIndex) {
				return null == this.current ? null : this.current.@is(colIndex).GetValue();
			}

			/// <summary>
			/// The row argument is ignored; only the current row is readable.
			/// </summary>
			public Object GetValue(int row, int colIndex) {
				return GetValue(colIndex);
			}

			public int GetColumnCount() {
				return this.meta.Length;
			}

			/// <summary>
			/// Reports the number of rows still queued.
			/// </summary>
			public int GetRowsAffected() {
				return this.pending.GetCount();
			}

			public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher) {
			}

			/// <summary>
			/// First-in, first-out store, so rows are served in the order they were fetched.
			/// </summary>
			private sealed class PendingRowQueue {

				public int GetCount() {
					return items.Count;
				}

				public void Enqueue(IExpressionCollection x) {
					items.Enqueue(x);
				}

				public IExpressionCollection Dequeue() {
					return items.Dequeue();
				}
				private System.Collections.Generic.Queue<IExpressionCollection> items = new System.Collections.Generic.Queue<IExpressionCollection>();

				public PendingRowQueue() {
				}
			}
		}
	}

	/*
	 * The implementation loads all rows into memory and is not adequate for
	 * large table.
	 */
	internal class DistinctUnionQuery : UnionQueryExecutor {

		/// <summary>
		/// currentRows points at topRows while the top side is read, and at bottomRows once
		/// PrepareBottomPass has run.
		/// </summary>
		private DistinctRowSet currentRows;
		private DistinctRowSet topRows;
		private DistinctRowSet bottomRows;
		private bool loaded;

		internal DistinctUnionQuery(ChainedDataAccess statement, IDataAccessor mgr,
				EvdeFen.Sql.SqlSelectUnionStatement union, EvdeFen.Sql.JoinType joiningType, SourceAliases queryUtils,
                            bool joined, IQueryContext pager)
				 : base(statement,
						mgr,
						union,
						joiningType,
						queryUtils,
						joined,
						pager) {
			topRows = new DistinctRowSet(pager);
			bottomRows = new DistinctRowSet(pager);

			currentRows = topRows;

			loaded = false;
		}
		
		/*
		 * Returns true if the bottom buffer already has an equal value.
		 */
		protected virtual bool IsRowInBottom(IExpressionCollection current) {
			// ExceptUnionQuery negates this test.
			return bottomRows.Contains(current);
		}

		/// <summary>
		/// Called before each bottom read, so from the first bottom row on, rows go into the bottom
		/// buffer.
		/// </summary>
		protected override void PrepareBottomPass() {
			currentRows = bottomRows;
		}

		/// <summary>
		/// Clears both buffers and the loaded flag, so a rescan reloads every row from the reset
		/// base result.
		/// </summary>
		protected override void ResetToStart(EvdeFen.Sql.IResultSet rs) {
			base.ResetToStart(rs);
			this.topRows.Clear();
			this.bottomRows.Clear();
			this.currentRows = topRows;
			this.loaded = false;
		}

		/// <summary>
		/// On the first call it drains the base reader, storing all top rows but only those bottom
		/// rows already in the top buffer. It then pops top rows in whatever order PopAny yields
		/// and returns those that IsRowInBottom accepts, here the rows the bottom also produced.
		/// Each popped row is removed, so rejected rows are gone, and the call returns null once
		/// topRows is empty.
		/// </summary>
		protected override IExpressionCollection ReadRow(EvdeFen.Sql.IResultSet resultSet, IExpressionCollection param) {

			if (!loaded) {
				IExpressionCollection row = base.ReadRow(resultSet, param);

				while (null != row) {
					// while the bottom query is going on, keep only rows the top query produced
					if (currentRows != this.bottomRows || topRows.ContainsRow(row))
						currentRows.Insert(row);
					row = base.ReadRow(resultSet, param);
				}
				loaded = true;
			}

			IExpressionCollection result;
			while (topRows.Count > 0) {
				result = topRows.PopAny();
				if (IsRowInBottom(result)) {
					return result;
				}
			}

			return null;
		}
	}

	/*
	 * Returns the rows of the top query that the bottom query does not produce.
	 */
	internal sealed class ExceptUnionQuery : DistinctUnionQuery {

		internal ExceptUnionQuery(ChainedDataAccess statement, IDataAccessor mgr, EvdeFen.Sql.SqlSelectUnionStatement union,
				EvdeFen.Sql.JoinType joiningType,
				SourceAliases queryUtils, bool joined, IQueryContext pager)
				 : base(statement, mgr, union, joiningType, queryUtils, joined, pager) {

		}

		/// <summary>
		/// Because the bottom buffer only holds rows also seen in the top, a miss here means the
		/// bottom never produced the row.
		/// </summary>
		protected override bool IsRowInBottom(IExpressionCollection current) {
			return !base.IsRowInBottom(current);
		}
	}

	/// <summary>
	/// Adapts select rewriting to a union statement. The select list becomes one wildcard over the
	/// first outer table, grouping and HAVING are dropped, and ORDER BY, limit and offset come from
	/// the union itself.
	/// </summary>
	internal class UnionSelectBuilder : SelectRewriter {

		internal UnionSelectBuilder(IQueryContext undefinedParameterHandler, IDataAccessor mgr, EvdeFen.Sql.SqlStatement mainQuery,
				StatementNode<IQueryContext> nestLevel)
				: base(undefinedParameterHandler, mgr, mainQuery, nestLevel) {
		}

		private EvdeFen.Sql.SqlColumn wildcardAlternative;

		protected override void ResolveSelectColumns(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns, ItemCollection<EvdeFen.Sql.SqlTable> outerTables) {
			EvdeFen.Sql.SqlSelectUnionStatement union = (EvdeFen.Sql.SqlSelectUnionStatement) this.v();
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> sl = union.GetLeft().GetColumns();// wildcard can be
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> sr = union.GetRight().GetColumns();// wildcard can be

			// Counts are compared only when both sides have column lists; createUnionMetadata
			// compares the result widths again at run time.
			if (sl != null && sr != null && sl.Size() != sr.Size())
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
						"Queries combined using a UNION operator must have an equal number of expressions in their target lists"));

			EvdeFen.Sql.SqlTable leftTable = outerTables.ItemAt(0);
			// The wildcard is stored so that GetStatementColumns returns this same column; each
			// column produced by the expansion is then resolved against the outer tables.
			EvdeFen.Sql.SqlColumn newWc = new EvdeFen.Sql.SqlWildcardColumn(leftTable);
			this.wildcardAlternative = newWc;
			IOperand function = new SelectRewriter.ExpandedColumn(0, newWc.GetColumnName(), leftTable);
			ItemCollection<IJoinCondition> expanded = this.ExpandSelectColumns((IExpressionBase) function, null, null,false, outerTables);
			using (ItemEnumerator<IJoinCondition> e = expanded.GetItemEnumerator()) {
				while (e.MoveNext()) {
					IJoinCondition p =  e.get_Current();
					ResolveColumnTable(p, outerTables);
				}
			}
		}
		/// <summary>
		/// Falls back to the right side's table when the base finds none.
		/// </summary>
		protected override EvdeFen.Sql.SqlTable GetStatementTable(EvdeFen.Sql.SqlStatement query) {

			EvdeFen.Sql.SqlTable joinedTable = base.GetStatementTable(query);
			if (null == joinedTable)
				joinedTable = ((EvdeFen.Sql.SqlSelectUnionStatement) query).GetRight().GetTable();
			return joinedTable;
		}

		protected override EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> GetGroupByExpressions(EvdeFen.Sql.SqlStatement query) {
			return null;
		}

		protected override EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> GetOrderByItems(EvdeFen.Sql.SqlStatement query) {
			return ((EvdeFen.Sql.SqlSelectUnionStatement) query).GetOrderBy();
		}

		protected override void ApplyHavingFilter(EvdeFen.Sql.SqlStatement query, ItemCollection<EvdeFen.Sql.SqlTable> scope) {
		}

		/// <summary>
		/// The select list is always a single wildcard. If ResolveSelectColumns has not run yet, a
		/// bare wildcard is created and then reused.
		/// </summary>
		protected override EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> GetStatementColumns(EvdeFen.Sql.SqlStatement query) {
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> result = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
			if (null == this.wildcardAlternative)
				this.wildcardAlternative = new EvdeFen.Sql.SqlWildcardColumn();
			result.Add(wildcardAlternative);
			return result;
		}

		protected override EvdeFen.Sql.SqlTable ResolveSourceTable(EvdeFen.Sql.SqlStatement query, EvdeFen.Sql.SqlTable joined) {
			return joined;
		}

		protected override void ResolveJoinChain(ItemCollection<EvdeFen.Sql.SqlTable> outerTables) {
		}

		/// <summary>
		/// The union's limit is handed to SetSequenceNumber and its offset to SetDepthLevel.
		/// </summary>
		protected override void ApplyLimitAndOffset(EvdeFen.Sql.SqlStatement query, IQueryPlanner queryContext) {
			EvdeFen.Sql.SqlSelectUnionStatement union = (EvdeFen.Sql.SqlSelectUnionStatement) query;
			queryContext.SetSequenceNumber(union.GetLimit());
			queryContext.SetDepthLevel(union.GetOffset());
		}
	}
	
	/// <summary>
	/// Paging reads limit and offset from the node's statement, which must be a
	/// SqlSelectUnionStatement or the cast throws.
	/// </summary>
	internal class UnionPagingBuilder : JoinResultDispatcher {

		public UnionPagingBuilder(IQueryContext pager, IDataAccessor mgr, IQueryPlanner query) : base(pager, mgr, query) {
		}

		protected override int GetLimit(StatementNode<IQueryContext> mgr) {
			EvdeFen.Sql.SqlSelectUnionStatement sqlSelect = (EvdeFen.Sql.SqlSelectUnionStatement) mgr.GetStatement();
			return sqlSelect.GetLimit();
		}

		protected override int GetOffset(StatementNode<IQueryContext> mgr) {
			EvdeFen.Sql.SqlSelectUnionStatement sqlSelect = (EvdeFen.Sql.SqlSelectUnionStatement) mgr.GetStatement();
			return sqlSelect.GetOffset();
		}
	}

	/// <summary>
	/// Treats a formula column's parameters as an unpivot. The first two parameters name the value
	/// and label output columns; the rest are source columns whose names become label values.
	/// </summary>
	internal sealed class UnpivotFormulaColumn : TableValueRowSource {

		ItemCollection<String> sources;
		ItemCollection<String> labels;
		int maxLabelColumn = 0;

		public UnpivotFormulaColumn(EvdeFen.Sql.SqlFormulaColumn unpivotColumn, IExpressionBase left) : base(unpivotColumn.GetAlias(), left){
			LoadParameters(unpivotColumn);
		}

		private void LoadParameters(
				EvdeFen.Sql.SqlFormulaColumn unpivotColumn) {
			this.sources = new ItemCollection<String>();
			this.labels = new ItemCollection<String>();

			EvdeFen.Sql.SqlExpression param;
			String label;
			using (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlExpression> parameters = unpivotColumn.GetParameters().GetEnumerator()) {
				while (parameters.MoveNext()) {
					param = parameters.Current;
					// Every parameter is read as a SqlColumn. For example, parameters v, k, qty,
					// price give labels v and k, sources qty and price, and a maxLabelColumn of 5,
					// the length of the longest source name.
					if (labels.GetCount() < 2) {
						this.labels.Add(((EvdeFen.Sql.SqlColumn) param).GetColumnName());
					} else {
						label = ((EvdeFen.Sql.SqlColumn) param).GetColumnName();
						if (label.Length > maxLabelColumn)
							maxLabelColumn = label.Length;

						sources.Add(label);
					}
				}
			}
		}

		/// <summary>
		/// Skips the base binding when the name from process.XZ() matches either output label,
		/// ignoring case; a null process, or any other name, is bound by the base.
		/// </summary>
		public override void BindArguments(IOperand left, IOperand process) {
			if (null != process 
					&& (StringComparisons.EqualsIgnoreCase(process.XZ(), labels.ItemAt(0))
							|| StringComparisons.EqualsIgnoreCase(process.XZ(), labels.ItemAt(1)))) {
			} else {
				base.BindArguments(left, process);
			}
		}

		protected override void InitializeQuery(IQueryContext pager) {
		}

		/// <summary>
		/// Builds the two output columns from the first inner key found. The value column is typed
		/// like that key; the label column gets type 16 and is sized to the longest source name.
		/// Every later key must have the same data type, or a syntax error is thrown; an error is
		/// also thrown when there are no row children.
		/// </summary>
		protected override EvdeFen.Sql.MetaInfo[] LoadColumnMetas() {
			IExpressionBase[] sourceColumn = GetRowChildren();
			if (null == sourceColumn || sourceColumn.Length == 0)
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Unpivot columns should be specified."));

			EvdeFen.Sql.MetaInfo[] list = null;

			int type = int.MaxValue;
			IExpressionBase theColumn;
			IExpressionBase iterator;
			int position;
			IExpressionBase[] innerKeys;
			int column;
			EvdeFen.Sql.MetaInfo newInfo;
			EvdeFen.Sql.MetaInfo[] result;

			for (column = 0; column < sourceColumn.Length; column++) {
				iterator = sourceColumn[column];

				position = 0;
				innerKeys = iterator.GetInnerKeys();
				for (int keyIndex = 0; keyIndex < innerKeys.Length; keyIndex++) {
					theColumn = innerKeys[keyIndex];
					// position counts keys within one child and restarts at 0 for each child.
					newInfo = theColumn.GetMetaInfo(theColumn.GetMaxRank(), position);

					if (null == list) {
						type = newInfo.GetDataType();
						list = new EvdeFen.Sql.MetaInfo[2];

						list[0] = new EvdeFen.Sql.MetaInfo(GetMinRank(), newInfo.GetCatalogName(), newInfo.GetSchemaName(),
								(String) XZ(), (String) XZ(),
								labels.ItemAt(0), labels.ItemAt(0), newInfo.GetDataType(), newInfo.GetBinaryDataType(), newInfo.GetColumnSize(),
								newInfo.GetPrecision(), newInfo.GetScale(), newInfo.GetIsDbGenerated(), newInfo.GetIsOwnedByDB(),
								newInfo.GetIsHidden(), newInfo.GetIsNullable(), newInfo.GetIsReadonly(), newInfo.GetIsKey(), newInfo.GetIsAutoIncrement(), null, null, null);
						list[1] = new EvdeFen.Sql.MetaInfo(GetMinRank(),
								"", "", (String) XZ(),
								(String) XZ(),
								labels.ItemAt(1), labels.ItemAt(1), 16, 
								0, this.maxLabelColumn, 0, 0, false, false, false, true, true, false, false, null, null, null);
					} else {
						if (newInfo.GetDataType() != type)
							throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Incomparable type of unpivot columns."));
					}
					position++;
				}
			}
			result = list;
			return result;
		}

		/// <summary>
		/// The fetched values are paired by index with the source names inside UnpivotResultSet.
		/// </summary>
		protected override EvdeFen.Sql.IResultSet OpenResultSet(IExpressionCollection processing) {
			return new UnpivotResultSet(this.sources, this.FetchRow(processing), this.GetColumnInfos());
		}
		
		protected override IValueNode CreateRow(EvdeFen.Sql.IResultSet processing, int seq) {
			return (IValueNode) processing.GetValue(seq);
		}
	}

	/*
	 * A simple buffered unpivot implementation.
	 */
	internal sealed class UnpivotResultSet : EvdeFen.Sql.IResultSet {

		private ItemCollection<String> labels;
		private ItemCollection<IValueNode> data;
		private EvdeFen.Sql.ColumnInfo[] meta;
		/// <summary>
		/// Starts before the first row; Next moves the cursor up to the last index of data and no
		/// further.
		/// </summary>
		private int cursor = -1;
		public UnpivotResultSet(ItemCollection<String> labels, ItemCollection<IValueNode> converted,
				EvdeFen.Sql.ColumnInfo[] meta) {
			this.labels = labels;
			this.data = converted;
			this.meta = meta;
		}

		public bool Previous() {
			return false;
		}

		public bool Next() {
			bool result;
			if (cursor + 1 >= data.GetCount())
				result = false;
			else {
				cursor++;
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Only rewinding to -1 is supported; any other row returns false and leaves the cursor
		/// where it is.
		/// </summary>
		public bool Absolute(int row) {
			bool result;
			if (row == -1) {
				cursor = -1;
				result = true;
			} else {
				result = false;
			}
			return result;
		}

		public void Close() {
			this.labels = null;
			this.data = null;
		}

		public EvdeFen.Sql.ColumnInfo[] GetMetadata() {
			return meta;
		}

		/// <summary>
		/// Column 0 gives the data value at the cursor; any other column gives the source name at
		/// the same index, wrapped with type 16. Outside the rows both give null. labels must hold
		/// at least as many items as data.
		/// </summary>
		public Object GetValue(int colIndex) {
			Object result;
			if (cursor < 0 || cursor >= data.GetCount()) {
				result = null;
			} else {
				result = colIndex == 0 ? data.ItemAt(cursor) : new DataValueWrapper(labels.ItemAt(cursor), 16, false);
			}
			return result;
		}

		public Object GetValue(int row, int colIndex) {
			return GetValue(colIndex);
		}

		public int GetColumnCount() {
			return meta.Length;
		}

		public int GetRowsAffected() {
			return 0;
		}

		public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher) {
		}
	}
	
	/// <summary>
	/// String helpers built on String.Compare, which orders null before any string and treats two
	/// nulls as equal, so EqualsIgnoreCase(null, null) is true.
	/// </summary>
	internal class StringComparisons {

		public static int CompareIgnoreCase(String a, String b) {
			// Uses the current culture's rules.
			return String.Compare(a, b, true);
		}
		public static int CompareCaseSensitive(String a, String b) {
			return String.Compare(a, b, false);
		}

		public static bool EqualsIgnoreCase(String value1, String value2) {
			return 0 == CompareIgnoreCase(value1, value2);
		}

		/// <summary>
		/// Only null and empty count as blank; whitespace does not.
		/// </summary>
		public static bool IsBlank(String test) {
			return (null == test || 0 == test.Length);
		}

		public static bool IsPlainTable(EvdeFen.Sql.SqlTable table) {
			return !table.IsNestedQueryTable() && !table.IsNestedJoinTable();
		}

		/**
		 * Returns whether the string is contained in the array, ignoring case.
		 * @param array an array to be checked.
		 * @param string a string.
		 * @return true if the string is contained.
		 */
		public static bool ContainsIgnoreCase(String [] array, String value) {
			return ContainsName(array, value, true);
		}

		/// <summary>
		/// Returns false for a null array or value. With ignoreCase, elements are matched by
		/// EqualsIgnoreCase; without it, null elements are skipped and Equals is used. Stops at the
		/// first match.
		/// </summary>
		public static bool ContainsName(String [] array, String value, bool ignoreCase) {
			bool result;
			if(array==null || value==null){
				result = false;
			}else{
				String comparable;
				bool prog;
				result = false;
				for(int index=0; index<array.Length; index++){
					comparable = array[index];
					prog = ignoreCase && EqualsIgnoreCase(comparable, value) || !ignoreCase && comparable != null && comparable.Equals(value);
					if(prog){
						result= true;
						break;
					}
				}
			}
			return result;
		}
	}

	/// <summary>
	/// Accumulator starting from a long 0 whose value is read through e(). EmitValue ignores its
	/// argument, so only the W calls made in ApplyStep act on it.
	/// </summary>
	internal class CountingAccumulator : AccumulatorBase {

		private int pendingCount = 0;

		public CountingAccumulator()
				: base((long) 0) {
		}

		/// <summary>
		/// The clone keeps pendingCount, so deferred zero steps carry over.
		/// </summary>
		protected override AccumulatorBase CloneState() {
			CountingAccumulator result = new CountingAccumulator();
			result.pendingCount = this.pendingCount;
			return result;
		}

		protected override void ResetState() {
			this.pendingCount = 0;
		}

		/// <summary>
		/// Defers zero steps. Each zero adds to pendingCount, and the next non-zero step calls W
		/// once for itself plus once per pending zero. For example, steps 0, 0, 5 make three W
		/// calls at the 5, while 0, 0 followed by 5 with keepCount true makes one, because
		/// keepCount drops the pending zeros first.
		/// </summary>
		public virtual void ApplyStep(int newValue, bool keepCount, IQueryContext ep) {
			if (keepCount)
				this.pendingCount = 0;

			if (newValue != 0) {
				W();
				while (pendingCount > 0) {
					W();
					pendingCount--;
				}
			} else {
				pendingCount++;
			}
		}
		
		public override void EmitValue(Object value) {
		}

		public override Object GetCurrentValue() {
			return e();
		}
	}

	/// <summary>
	/// Variant with no deferral: W is called once per non-zero step, zero steps are ignored, and
	/// keepCount has no effect.
	/// </summary>
	internal class ResettingCounter : CountingAccumulator {

		protected override AccumulatorBase CloneState() {
			ResettingCounter result = new ResettingCounter();
			return result;
		}

		protected override void ResetState() {
		}

		public override void ApplyStep(int newValue, bool keepCount, IQueryContext ep) {
			if (newValue != 0) {
				W();
			}
		}
	}

	internal sealed class SimpleCounter : ResettingCounter {

		protected override AccumulatorBase CloneState() {
			return new SimpleCounter();
		}

		/// <summary>
		/// Calls W on every step, whatever the value.
		/// </summary>
		public override void ApplyStep(int newValue, bool keepCount, IQueryContext ep) {
			W();
		}
	}
	
	/*
	 * Take previous or later in appearance of its argument.
	 */
	internal sealed class LagLeadWindow : AccumulatorBase {

		/// <summary>
		/// lagQueue holds up to the last aheadOf values for ApplyLag; history keeps every value
		/// passed to ApplyLookback.
		/// </summary>
		private System.Collections.Generic.Queue<Object> lagQueue = new System.Collections.Generic.Queue<Object>();
		private ItemCollection<Object> history = new ItemCollection<Object>();

		public LagLeadWindow(Object dataValue)
				: base(dataValue) {
		}

		/// <summary>
		/// Emits the value seen aheadOf calls earlier, or defaultValue until that many are queued;
		/// zero emits the current value and queues nothing. For example, with aheadOf 2, inputs a,
		/// b, c, d emit default, default, a, b.
		/// </summary>
		public void ApplyLag(Object value, int aheadOf, Object defaultValue) {
			if (aheadOf == 0) {
				this.EmitValue(value);
				return;
			}
			if (lagQueue.Count == aheadOf) {
				this.EmitValue(lagQueue.Dequeue());
			} else {
				this.EmitValue(defaultValue);
			}
			lagQueue.Enqueue(value);
		}

		/// <summary>
		/// Indexes the full history. With aheadOf 1, inputs a, b, c emit default, a, b; zero or a
		/// negative offset falls outside the history and emits defaultValue.
		/// </summary>
		public void ApplyLookback(Object value, int aheadOf, Object defaultValue) {
			int pos = history.GetCount() - aheadOf;
			if (pos >= 0 && pos < history.GetCount()) {
				this.EmitValue(history.ItemAt(pos));
			} else {
				this.EmitValue(defaultValue);
			}
			history.Add(value);
		}

		/// <summary>
		/// The clone is given this window's lagQueue instance and history rather than new ones, so
		/// values queued or cleared through either object affect both.
		/// </summary>
		protected override AccumulatorBase CloneState() {
			LagLeadWindow result = new LagLeadWindow(this.GetCurrentValue());
			result.lagQueue = lagQueue;
			result.history = history;
			return result;
		}

		protected override void ResetState() {
			lagQueue.Clear();
			history.Clear();
		}
	}
}
