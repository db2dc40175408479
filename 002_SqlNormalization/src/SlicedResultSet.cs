/*
 * Runs a list of slice queries and streams their combined rows, optionally keeping only one row
 * per key value. The constructor packs the queries into a linked list of SliceChain nodes, each
 * holding at most maxActivePages statements. Reading walks that list. Each node executes its
 * statements on first load, either one after another or with one thread per statement, and copies
 * their rows in batches into its own buffer through the shared DistinctRowSet. Moving to the next
 * node closes the previous one's result sets and hands on the metadata and key mask, so key
 * grouping is decided once, from the first result set registered.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
#pragma warning disable 1591

namespace SqlNormalization {
	sealed class SlicedResultSet : EvdeFen.Sql.IResultSet {

		// fields

		public static bool useDirectExecute = false;

		/// <summary>
		/// Multiplier in milliseconds for each wait between checks for finished slice threads; with
		/// 1000, each wait lasts one second.
		/// </summary>
		public static int PollIntervalMs = 1000;

		// internal state
		private SliceChain firstChain, currentChain;
		private EvdeFen.Sql.ColumnInfo[] metadata;

		private DistinctRowSet rowSet;


		public SlicedResultSet(ItemCollection<EvdeFen.Sql.SqlQueryStatement> queries, ChainedDataAccess queryStarter, IDataAccessor conn, int pnum, IQueryPlanner builder, bool bImmediateAfter, DistinctRowSet cell, bool bForceFirstImmediate, int maxActivePages) {

			rowSet = cell;

			firstChain = null;

			ExecutionOptions dt = builder.GetContext().GetSelectOptions(); bool bAsync = dt.IsWildcardEnabled();

			// In async mode with forced metadata, the first chain runs with page number 2 instead
			// of pnum, and pnum is restored for the chains after it.
			int row = 0; int pnum_local = bForceFirstImmediate && bAsync ? 2 : pnum;
			SliceChain curr_expr_local = new SliceChain(queryStarter, conn, pnum_local, builder, row, bImmediateAfter, true, maxActivePages);
			SliceChain prev_expr_local = curr_expr_local;

			// Example with maxActivePages 3 and five queries, without forced metadata: the first
			// chain takes queries 0 to 2, a second chain with offset 3 takes 3 and 4, and the
			// first becomes firstChain. With forced metadata, query 0 runs at once; if it yields
			// columns, its chain becomes firstChain holding only that query, and later queries go
			// into new chains.
			for (int i = 0; i < queries.GetCount(); ++i) {
				EvdeFen.Sql.SqlQueryStatement mq = queries.ItemAt(i);

				if (curr_expr_local != firstChain && curr_expr_local.AddStatement(mq)) {
					if (firstChain == null) { // for the first one

						// if it is the only res set and async, we must prepare columns immediate
						if (bForceFirstImmediate) {

							metadata = curr_expr_local.InitializeMetadata();

							if (metadata != null) {
								firstChain = curr_expr_local;
								pnum_local = pnum;

								// Stepping i back makes the already executed query also the first
								// statement of the next chain, which runs under the restored page
								// number.
								if (bAsync) --i;
							}
							else {
								// A query without metadata is dropped together with its chain,
								// which is never linked into the list. The next query is then
								// tried in a new chain whose offset counts the dropped one.
								row += curr_expr_local.GetSliceCount(); curr_expr_local = new SliceChain(queryStarter, conn, pnum_local, builder, row, bImmediateAfter, false, maxActivePages);
								prev_expr_local = curr_expr_local;
							}
						}
					}
				}
				else {
					row += curr_expr_local.GetSliceCount();
					curr_expr_local = curr_expr_local.SetNext(new SliceChain(queryStarter, conn, pnum_local, builder, row, bImmediateAfter, false, maxActivePages));
					curr_expr_local.AddStatement(mq);
				}
			}

			// Without forced metadata the first chain created is the head. With forced metadata
			// and no query yielding columns, firstChain stays null and no rows can be read.
			if (firstChain == null && !bForceFirstImmediate)
				firstChain = prev_expr_local;
		}




		public bool Previous()
		{
			return false;
		}

		/// <summary>
		/// Returns false until Absolute(-1) or MoveToFirstSlice has set currentChain. At the end of
		/// a chain it moves on and recurses, and it ends when no chain is left.
		/// </summary>
		public bool Next()
		{
			while (currentChain != null)
			{
  				if (currentChain.MoveNextRow(rowSet)) {
					return true;
				}

				if (MoveToNextSlice() && Next())
					return true;
			}

			return false;
		}

		public bool Absolute(int row)
		{
			// -1 positions at the first chain holding at least one buffered row, loading chains
			// along the way. -2 only rewinds the current chain's cursor to before its first
			// buffered row.
			if  (row ==			-1) {

				if (!this.MoveToFirstSlice())
					return false;

				while (true) {
					if (currentChain != null && currentChain.GetRowCount() > 0)
						break;
					if (!MoveToNextSlice())
						return false;
				}
				return true;
			}
			else if (row == -2) {
				if (currentChain == null)
					return false;
				return currentChain.ResetCursor();
			}

			return false;
		}

		public void Close()
		{
			SliceChain expr = firstChain;
			while (expr != null) {
				expr.CloseAll();
				expr = expr.GetNext();
			}
		}

		public EvdeFen.Sql.ColumnInfo[] GetMetadata()
		{
			return metadata;
		}

		public object GetValue(int i)
		{
			return currentChain.GetColumnValue(i);
		}
		public object GetValue(int rowNum, int colNum)
		{
			return currentChain.GetValueFromSlice(rowNum, colNum);
		}

		public int GetColumnCount()
		{
			return metadata == null ? 0 : metadata.Length;
		}

		public int GetRowsAffected()
		{
			return currentChain == null ? 0 : currentChain.GetRowCount();
		}

		public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher) {

			SliceChain expr = firstChain;
			while (expr != null) {
				expr.SetPageWatcher(watcher);
				expr = expr.GetNext();
			}
		}

		public bool MoveToFirstSlice()
		{
			currentChain = firstChain;
			return firstChain != null && firstChain.LoadAndReset(rowSet);
		}

		/// <summary>
		/// The node being left is closed first, and PropagateToNext passes its metadata and key
		/// mask to the next node.
		/// </summary>
		public bool MoveToNextSlice()
		{
			if (currentChain != null) {
				currentChain.CloseAll();
				currentChain = currentChain.PropagateToNext();
			}
	
			return currentChain != null && currentChain.LoadAndReset(rowSet);
		}

		/// <summary>
		/// One node of the list: a group of slice statements executed together, their open result
		/// sets, and the current batch of rows read from them, with a cursor into that batch.
		/// </summary>
		sealed class SliceChain
		{

			private ItemCollection<EvdeFen.Sql.SqlQueryStatement> statements = new ItemCollection<EvdeFen.Sql.SqlQueryStatement>();
			private ItemCollection<IExpressionCollection> rows = new ItemCollection<IExpressionCollection>();
			private ItemCollection<EvdeFen.Sql.IResultSet> resultSets = new ItemCollection<EvdeFen.Sql.IResultSet>();

			bool exhausted = false;


			// internal state
			EvdeFen.Sql.IResultSet firstResult;
			IDataAccessor connection;	// connection
			ChainedDataAccess queryStarter;	// queryStarter
			int pageNumber;	// pnum
			IQueryPlanner planner;		// queryBuilder
			EvdeFen.Sql.ColumnInfo[] metadata;

			/// <summary>
			/// For each column, 1 marks a key column; null means rows are not grouped by key.
			/// </summary>
			int[] keyMask = null;
			bool checkKeys = false;

			int cursor = -1;

			/// <summary>
			/// Stays at Int32.MaxValue until the first row is read, after which UpdateRowLimit
			/// fixes the batch size for this node.
			/// </summary>
			int maxRows = Int32.MaxValue;	// maximum rows
			int maxActivePages = 10; // maximum active pages

			SliceChain next;
			EvdeFen.Sql.INextPageWatcher pageWatcher;
			bool executeImmediate;

			// flags
			bool throwsKeyNotFound, isAsync;


			int rowOffset;



			public SliceChain(ChainedDataAccess starter, IDataAccessor conn, int pnum, IQueryPlanner builder, int offset, bool immediate, bool keys, int maxPages)
			{
				this.connection = conn;
				this.queryStarter = starter;
				this.pageNumber = pnum;
				this.planner = builder;
				this.executeImmediate = immediate;
				this.checkKeys = keys;

				this.rowOffset = offset;

				// max
				this.maxActivePages = maxPages;


				ExecutionOptions dt = this.connection.GetSettings();

				if (dt != null) {
					this.isAsync = dt.IsWildcardEnabled();
				}

				this.throwsKeyNotFound = connection.GetDataConnection().Dj("ThrowsKeyNotFound", false);

				this.next = null;
			
			}

			/// <summary>
			/// Runs once, and only on a node created with checkKeys set, which the outer
			/// constructor does only for its first node. Grouping is kept only when the result's
			/// key column count equals the key columns counted in the join chain's tables that have
			/// no further join. For example, two key columns in the result against three counted
			/// gives a null mask.
			/// </summary>
			private void DetectKeyGrouping(EvdeFen.Sql.SqlQueryStatement statement, EvdeFen.Sql.ColumnInfo[] metaCols)
			{
				if (!this.checkKeys)
					return;

				keyMask = new int[metaCols.Length];
				int nKeyCerts = 0;
				for (int i = 0; i < metaCols.Length; ++i) {
					if (metaCols[i].GetIsKey()) {
						keyMask[i] = 1;
						nKeyCerts++;
					}
				}

				if (nKeyCerts > 0) {

					int nKeys = 0;


					EvdeFen.Sql.SqlTable curTable = statement.GetTable();
					ConnectionBase meta = connection.GetDataConnection();

					while (curTable != null) {

						if (!curTable.HasJoin()) {

							EvdeFen.Sql.ColumnInfo[] tableCols = meta.GetColumns(curTable.GetCatalog(), curTable.GetSchema(), curTable.GetName());

							foreach (EvdeFen.Sql.ColumnInfo ci in tableCols) {
								if (ci.GetIsKey()) nKeys++;
							}
						}

						curTable = curTable.HasJoin() ? curTable.GetJoin().GetTable() : null;
					}

					// not group by key
					if(nKeyCerts != nKeys)
						keyMask = null;

				}
				else
					keyMask = null;


				this.checkKeys = false;

					

			}

			/// <summary>
			/// When not immediate, the slice uses the connection's paged ExecuteQuery. When
			/// immediate, it uses ExecuteRecursive if useDirectExecute is set, and otherwise
			/// ExecuteDirect through queryStarter. The logged index adds rowOffset, so slice 2 of a
			/// node with offset 10 appears as 12.
			/// </summary>
			private EvdeFen.Sql.IResultSet ExecuteSlice(EvdeFen.Sql.SqlQueryStatement statement, int nIndex)
			{

				bool iss = true;

				IStatementContext s = connection.CreateWrappedStatement(this.planner.GetContext().GetStatementSource(), new EvdeFen.Sql.SqlParser(statement), null, this.planner.GetContext().GetMapping());

				s.GetStateStore().Put("is_slice", iss);

				EvdeFen.Sql.IResultSet set = null;

				Exception ex = null;
				IStatementLogger lgt = ExecModel.GetTracer(s);

				try {

					lgt.BeginIndexedStatement(s, "Slice execution", nIndex + this.rowOffset);

					if (!executeImmediate) {
						set = connection.ExecuteQuery(s, s.GetQueryParameters(), this.pageNumber);
					}
					else {

						if (SqlNormalization.SlicedResultSet.useDirectExecute) {
							set = connection.ExecuteRecursive(s, this.pageNumber, false);
						}
						else {
							set = ExecuteDirect(s);
						}
					}
				}
				catch (CodedException e) {

					// A key-not-found failure gives a null result, which callers skip or treat as
					// no metadata, unless the connection's ThrowsKeyNotFound option is set.
					bool isNKE = DriverErrors.AsKeyNotFoundException(e) != null;
					if (isNKE && !throwsKeyNotFound) return null;
					ex = e;
					throw;
				}
				catch (Exception e) {
					ex = e;
					throw;
				}
				finally {
					lgt.EndOperation(ex, set);
				}

				return set;
			}

			// sets up watchers from IResultSet to QueryBuilder for chained result sets
			private void RegisterResultSet(EvdeFen.Sql.SqlQueryStatement statement, EvdeFen.Sql.IResultSet set)
			{
				if (set == null) return;
	
				set.AddNextPageWatcher(this.pageWatcher);

				// currently IMPORTANT to always get metadata of core results 
				if (metadata == null) {
					metadata = set.GetMetadata();

					DetectKeyGrouping(statement, metadata);


					IStatementLogger ly = ExecModel.GetTracer(this.planner.GetContext().GetStatementSource());

					if (!(ly is NullTraceWriter)) {
						if (keyMask != null) {							

							SqlTextBuilder kglobal = new SqlTextBuilder();

							for (int i = 0; i < metadata.Length; i++) {
								if (metadata[i].GetIsKey()) {
									if (kglobal.P() > 0) kglobal.Append("|");

									kglobal.Append(metadata[i].GetColumnName());
								}
							}

							ly.LogOperation("Sliced result set will be grouped by key value: " + kglobal, LogLevel.Info);
						}					
						else
							ly.LogOperation("Sliced result set will be fully united [unknown key value to group by]", LogLevel.Debug);
					}
				}

			}



			/// <summary>
			/// Called in the FillRows loop condition for its side effect; it always returns true.
			/// On first use the limit becomes the counted rows of the result set, or the
			/// connection's batch size when that count is zero or below.
			/// </summary>
			private bool UpdateRowLimit(EvdeFen.Sql.IResultSet validatingSet)
			{
				if (maxRows == int.MaxValue) {
					int r = SubQueryCursor.CountRows(validatingSet);
					
					maxRows = r > 0 ? r : connection.GetSettings().GetBatchSize();
				}

				return true;
			}


			/// <summary>
			/// Returns true when the batch reaches maxRows, leaving the result set open for the
			/// next batch, and false when the set runs out. With a key mask, rows for which
			/// AddReadRow returns null are not added.
			/// </summary>
			private bool FillRows(EvdeFen.Sql.IResultSet set, DistinctRowSet cell)
			{
				while (set.Next() && UpdateRowLimit(set)) {
					
					IExpressionCollection ln;
					if (this.keyMask != null) {
						ln = cell.AddReadRow(set, this.keyMask);
						if (ln == null) continue;
					}
					else {
						ln = cell.ReadRowUnmasked(set);
					}
					
					this.rows.Add(ln);
					if (rows.GetCount() >= maxRows) return true;
				}

				return false;
			}

			/// <summary>
			/// Drains result sets in order into a fresh batch, closing and dropping each one that
			/// ends and ignoring close errors. Returns true if the batch filled up or any rows were
			/// collected.
			/// </summary>
			private bool LoadNextBatch(DistinctRowSet cell)
			{
				this.rows.Clear();
				cursor = -1;
				
				while (	resultSets.GetCount() > 0) {
					
					EvdeFen.Sql.IResultSet rs = resultSets.ItemAt(0);
					if (this.FillRows(rs, cell)) return true;
					
					try { rs.Close(); } 
					catch (Exception) { }

					resultSets.RemoveAt(0);
				}

				return rows.GetCount() > 0;

			}

			private void ExecuteSynchronously()
			{
				for (int i = 0; i < statements.GetCount(); ++i) {

					EvdeFen.Sql.SqlQueryStatement statement = statements.ItemAt(i);

					EvdeFen.Sql.IResultSet set = ExecuteSlice(statement, i);
					
					if (set != null) {

						RegisterResultSet(statement, set);
						resultSets.Add(set);
					}
				}

			}



			/// <summary>
			/// Starts one thread per statement and registers results in completion order, so slices
			/// are read in the order their threads finish. Failures are collected while every
			/// worker is still drained, then thrown together as one error with one message per
			/// line.
			/// </summary>
			private void ExecuteAsynchronously()
			{
				SliceWorkQueue kg = new SliceWorkQueue();

				for (int i = 0; i < statements.GetCount(); ++i)
					kg.StartWorker(new SliceWorker(i, statements.ItemAt(i), this));

				ItemCollection<Exception> le = null;

				while (true) {

					SliceWorker kv;
					EvdeFen.Sql.IResultSet o;
					Exception ex;

					try {
						kv = kg.DequeueWorker();
						if(kv == null) break;
						
						if (kv.GetError() != null)
							throw kv.GetError();

						o = kv.GetResult();

						if (o != null) {
							RegisterResultSet(kv.GetStatement(), o);
							resultSets.Add(o);
						}
					}
					catch (Exception e) {
						ex = e;
						
						if(le == null)
							le = new ItemCollection<Exception>();

						le.Add(ex);
					}
				}


				if (le != null) {
					SqlTextBuilder sbbExcMsg = new SqlTextBuilder();

					using (ItemEnumerator<Exception> exEnum = le.GetItemEnumerator()) {
						while (exEnum.MoveNext()) {
							Exception kN = exEnum.Current;
							string mex = kN.Message;
							sbbExcMsg.Append(mex == null ? kN.ToString() : mex).Append("\n");
						}
					}

					throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(sbbExcMsg.ToString()));
				}
			}



			/// <summary>
			/// Executes the node's statements only while nothing is buffered and the node is not
			/// exhausted. If InitializeMetadata already ran the first statement, that result alone
			/// is used.
			/// </summary>
			private void EnsureLoaded(DistinctRowSet cell)
			{
				if (this.rows.GetCount() > 0 || this.exhausted)
					return;

				Exception exc = null;
                IStatementLogger lgt = ExecModel.GetTracer(this.planner.GetContext().GetStatementSource());

				try
				{                

					lgt.BeginRawQuery("Slicing a bunch of queries " + (this.isAsync ? "asynchronously" : "synchronously"));

					// first only will be added here by constructor
					if (this.firstResult != null) {
						RegisterResultSet(statements.ItemAt(0), this.firstResult);
						resultSets.Add(this.firstResult);
					}
					else if (this.isAsync) {

						try {
							// The timer is reset before the parallel run, and the duration is
							// recorded with the statement count afterwards, even when execution
							// fails.
							this.planner.GetContext().ResetTimer();
							this.ExecuteAsynchronously();
						}
						finally {
							this.planner.GetContext().RecordDuration(statements.GetCount());
						}
					}
					else {
						this.ExecuteSynchronously();
					}

				}
				catch (Exception ex) {
					exc = ex;
					throw;
				}
				finally {
					lgt.EndOperation(exc, null);
				}

				// exhausted becomes true when nothing was read, so later calls do not execute the
				// statements again.
				this.exhausted = !this.LoadNextBatch(cell);
			}

			private EvdeFen.Sql.IResultSet ExecuteDirect(IStatementContext s)
			{
				IStatementLogger lgt = ExecModel.GetTracer(this.planner.GetContext().GetStatementSource()); lgt.LogOperation("Pushing slice query to the driver", LogLevel.Verbose);
				lgt.LogParameters(s);

				return queryStarter.ExecuteQuery(s, s.GetQueryParameters(), this.pageNumber);
			}

			public EvdeFen.Sql.ColumnInfo[] InitializeMetadata()
			{
				IStatementLogger lgt = ExecModel.GetTracer(this.planner.GetContext().GetStatementSource()); lgt.LogOperation("Initializing metadata for the slices", LogLevel.Verbose);

				firstResult = this.ExecuteSlice(statements.ItemAt(0), 0);

				return firstResult == null ? null : firstResult.GetMetadata();
			}

			public SliceChain SetNext(SliceChain kR)
			{
				next = kR;
				
				return next;
			}

			public SliceChain GetNext()
			{
				return next;
			}

			public int GetSliceCount()
			{
				return statements.GetCount();
			}

			/// <summary>
			/// Refuses a statement once the node holds maxActivePages of them, which makes the
			/// outer constructor start a new node; zero or less means no limit.
			/// </summary>
			public bool AddStatement(EvdeFen.Sql.SqlQueryStatement stQ)
			{
				if (maxActivePages > 0 && statements.GetCount() >= maxActivePages)
					return false;

				statements.Add(stQ);
				return true;
			}

			public bool ResetCursor()
			{
				cursor = -1;
				return true;
			}

			/// <summary>
			/// Always returns true; callers check GetRowCount to see whether rows exist.
			/// </summary>
			public bool LoadAndReset(DistinctRowSet cell)
			{
				this.EnsureLoaded(cell);
				cursor = -1;
				
				return true;
			}
		
			/// <summary>
			/// Moves within the buffered batch and, at its end, loads the next batch and retries;
			/// returns false once no result set yields more rows.
			/// </summary>
			public bool MoveNextRow(DistinctRowSet cell)
			{
				int index = cursor + 1;

				if (index < rows.GetCount())
				{
					cursor++;
					return true;
				}

				return this.LoadNextBatch(cell) && MoveNextRow(cell);
			}

			public void CloseAll()
			{
				using (ItemEnumerator<EvdeFen.Sql.IResultSet> kW = resultSets.GetItemEnumerator())
				{
					while (kW.MoveNext())
					{
						EvdeFen.Sql.IResultSet s = kW.Current;
						try { if (s != null) s.Close(); }
						catch (Exception) { }
					}
				}

				rows.Clear();
			}

			public void SetPageWatcher(EvdeFen.Sql.INextPageWatcher watch)
			{
				this.pageWatcher = watch;
			}

			public object GetColumnValue(int opIndex)
			{
				return cursor < rows.GetCount() ? rows.ItemAt(cursor).ItemAt(opIndex).GetValue() : null;
			}

			public object GetValueFromSlice(int un, int ref2)
			{
				return this.GetColumnValue(un);
			}

			public int GetRowCount()
			{
				return rows.GetCount();
			}

			public SliceChain PropagateToNext()
			{
				if (next != null) {

					next.keyMask = keyMask;
					next.metadata = metadata;
				}

				return next;
			}





			sealed class SliceWorker
			{
				private int index;
				private EvdeFen.Sql.SqlQueryStatement statement;
				private SliceChain owner;
				private SliceWorkQueue queue;

				public SliceWorker(int sliceIndex, EvdeFen.Sql.SqlQueryStatement sliceStatement, SliceChain chain)
				{
					this.index = sliceIndex;
					this.statement = sliceStatement;
					this.owner = chain;
				}


				EvdeFen.Sql.IResultSet result = null;
				Exception error = null;

				/// <summary>
				/// Runs on its own thread. An exception is stored rather than thrown, so the worker
				/// always reaches the queue and pending can fall to zero. SetQueue must be called
				/// first, which StartWorker does.
				/// </summary>
				public void Run() {

					try
					{   
						this.result = this.owner.ExecuteSlice(this.statement, this.index);
					}
					catch (Exception ex) {
						this.error = ex;
					}

					queue.EnqueueWorker(this);

				}


				public Exception GetError()
				{
					return this.error;
				}

				public EvdeFen.Sql.SqlQueryStatement GetStatement()
				{
					return this.statement;
				}


				public EvdeFen.Sql.IResultSet GetResult()
				{
					return this.result;
				}

				public void SetQueue(SliceWorkQueue rk)
				{
					this.queue = rk;
				}
			} // end of task descriptor

			/// <summary>
			/// Hand-off between slice threads and the consuming thread: pending counts started
			/// workers not yet dequeued, and completed holds the finished ones.
			/// </summary>
			sealed class SliceWorkQueue {

				private object syncRoot = new object();

				private int pending = 0;
				Queue<SliceWorker> completed = new Queue<SliceWorker>();

				public void StartWorker(SliceWorker worker)
				{
					worker.SetQueue(this);

					Thread thread = new Thread(worker.Run);

					lock (syncRoot) {
						// Counted before the thread starts, so the worker is already included when
						// it finishes.
						this.pending++;
					}
					thread.Start();
				}

				private static void WaitOn(object lockObject, int lockTimeout)
				{
					Monitor.Wait(lockObject, lockTimeout * SqlNormalization.SlicedResultSet.PollIntervalMs);
				}

				private static void PulseOn(object lockObject)
				{
					Monitor.Pulse(lockObject);
				}

				/// <summary>
				/// Returns null once every started worker has been taken. Monitor.Wait releases
				/// syncRoot while waiting, which lets EnqueueWorker add to the queue, and each wait
				/// times out after PollIntervalMs before the queue is checked again.
				/// </summary>
				public SliceWorker DequeueWorker()
				{
					lock (syncRoot) {
						if (this.pending <= 0)
							return null;
						try {
							while (completed.Count == 0) WaitOn(syncRoot, 1);
							return completed.Dequeue();
						}
						finally {
							this.pending--;
						}
					}
				}

				public void EnqueueWorker(SliceWorker worker)
				{
					lock (syncRoot) {
						this.completed.Enqueue(worker);
						// Wakes the consumer waiting in DequeueWorker.
						PulseOn(syncRoot);
					}
				}
			} //// end of wait and got task group


		} // end of object Chunk
	}
}
