/*
 * Presents a horizontally sliced query as one forward-only result set by chaining SlicedResultSet
 * objects, one for each batch of slice queries. The constructor composes batches until one yields
 * column metadata, and that metadata is kept for the object's whole life. Next drains the current
 * batch. When the batch ends, Next asks the planner context for more pending slices under the
 * table's alias, composes them and reattaches the page watcher. Close gives the alias slot back.
 */
using System;
using System.Linq;
using EvdeFen.Sql;

namespace SqlNormalization {
	sealed class PagedResultSet2 : EvdeFen.Sql.IResultSet, EvdeFen.Sql.IPageResult {

		private EvdeFen.Sql.IResultSet current;

		private IQueryPlanner planner;
		private bool batchMode;

		private SqlTable table;

		private ChainedDataAccess queryStarter;
		private IDataAccessor connection;
		private int pageNumber;
		private bool immediateAfter;

		private EvdeFen.Sql.ColumnInfo[] metadata;

		private EvdeFen.Sql.INextPageWatcher pageWatcher;
		
		private DistinctRowSet rowSet;
		private int maxActivePages;


		public PagedResultSet2(IQueryPlanner builder, EvdeFen.Sql.SqlParser[] parsers, EvdeFen.Sql.SqlTable table, bool batch, ChainedDataAccess queryStarter, IDataAccessor conn, int pnum, bool bImmediateAfter)
		{
			this.planner = builder;
			this.batchMode = batch;
			this.table = table;
			this.queryStarter = queryStarter;
			this.connection = conn;
			this.pageNumber = pnum;
			this.immediateAfter = bImmediateAfter;
			this.rowSet = new DistinctRowSet(builder.GetContext());

			this.maxActivePages = builder.GetContext().GetSelectOptions().GetMinSampleSize();

			// The first batch must yield metadata. A batch that cannot is closed and the next
			// pending batch is tried, and a null parser array ends the loop with current left
			// null.
			while (parsers != null && !ComposeSlices(parsers, true)){
				parsers = this.FetchPendingSlices();
				// try request more data from the external source
			}

			metadata = current == null ? null : current.GetMetadata();
		}


		private bool ComposeSlices(EvdeFen.Sql.SqlParser[] parsers, bool forceFirstImmediate)
		{
			CompositeQueryStatement stQ = new UnionQueryStatement();

			IStatementLogger lgt = ExecModel.GetTracer(planner.GetContext().GetStatementSource());
			
			lgt.LogOperation("Executing h-sliced query! Composing united result set with slices", LogLevel.Verbose);

			for (int i = 0; i < parsers.Length; ++i) {
				EvdeFen.Sql.SqlParser parser = parsers[i];

				stQ.AddChild(parser.GetSelect());

				lgt.LogOperation(i, parser.GetStatement().ToString());
			}

			SlicedResultSet slices = new SlicedResultSet(stQ.GetChildren(), queryStarter, connection, pageNumber, planner, immediateAfter, this.rowSet, forceFirstImmediate, this.maxActivePages);

			// With forceFirstImmediate, a batch whose first slice produced no metadata is
			// discarded; without it, the batch is always accepted.
			current = forceFirstImmediate && slices.GetMetadata() == null ? null : slices;
			if (current == null)
				slices.Close();

			return current != null;
		}

		
		private EvdeFen.Sql.SqlParser[] FetchPendingSlices()
		{
			IStatementLogger lgt = ExecModel.GetTracer(planner.GetContext().GetStatementSource()); 

			// Pending slices exist only if the context grants this alias. Otherwise, or when the
			// planner returns no parsers, null tells the caller that no more batches follow.
			if (!planner.GetContext().TryAcquireSubQuery(this.table.GetAlias())) {
				lgt.LogOperation("There are no pending slices", LogLevel.Info);
				return null;
			}

			lgt.LogOperation("Continue with pending slices", LogLevel.Info);

			IParserSet result = planner.BuildTableQuery(batchMode, true, this.table);

			EvdeFen.Sql.SqlParser[] res = result.GetParsers();
			return res == null || res.Length == 0 ? null : res;
		
		}

		public bool Previous()
		{
			return false;
		}

		public bool Next()
		{
			while (current != null)
			{
				if (current.Next()) {
					return true;
				}

				// The finished batch is closed before more are looked for, so at most one
				// SlicedResultSet is open at a time.
				current.Close();
				current = null;

				Exception exc = null;

				bool abbIsPageRes = false;

				IStatementLogger lgt = ExecModel.GetTracer(planner.GetContext().GetStatementSource());

				try
				{
                    lgt.BeginRawQuery("Look for pending slices.");
					var pending = FetchPendingSlices();

					abbIsPageRes = pending != null && ComposeSlices(pending, false) && current != null;
				}
				catch (Exception ex) {

					exc = ex;
					throw;
				}
				finally {

					lgt.EndOperation(exc, null);

				}

				if (abbIsPageRes)
				{
					// A newly composed batch has no current chain until it is positioned, so
					// Absolute(-1) moves it to its first non-empty slice before the loop calls
					// Next on it.
					current.Absolute(-1);
					current.AddNextPageWatcher(pageWatcher);
				}
			}

			return false;
		}

		public bool Absolute(int row)
		{
			if (row == -1) {
				if (current == null || !current.Absolute(row))
					return Next() && current != null && current.Absolute(-2);

                  return true;
			}

			return false;
		}

		public void Close()
		{
			rowSet.Clear();
			if (current != null) {
				current.Close();
				current = null;
			}

			// Gives the sub-query slot for this alias back to the planner context, the counterpart
			// of TryAcquireSubQuery.
			planner.GetContext().ReleaseSubQuery(this.table.GetAlias());
		}

		public EvdeFen.Sql.ColumnInfo[] GetMetadata()
		{
			return metadata;
		}

		public object GetValue(int i)
		{
			return current == null ? null : current.GetValue(i);
		}

		public object GetValue(int i, int rowNum)
		{
			return current == null ? null : current.GetValue(i, rowNum);
		}

		public int GetColumnCount()
		{
			return metadata != null ? metadata.Length : 0;
		}

		public int GetRowsAffected()
		{
			return current != null ? current.GetRowsAffected() : 0;
		}

		public void AddNextPageWatcher(INextPageWatcher iwatch)
		{
			// Kept so that batches composed later in Next get the same watcher.
			this.pageWatcher = iwatch;
			if (current != null)
				current.AddNextPageWatcher(iwatch);
		}


		public bool SetIndexWithinPage(int Index)
		{
			return Index == -1;
		}

		public int GetRowsInPage()
		{
			return current == null ? 0 : current.GetRowsAffected();
		}

		public void SetCacheSize(int CacheSize)
		{
		}

		public int GetCacheSize()
		{
			return 1;
		}

		public bool MoveToFirstPage()
		{
			return current != null;
		}

		public bool NextPage()
		{
			return this.current != null;
		}

		public bool IsPagingSupport()
		{
			return true;
		}
	}
}
