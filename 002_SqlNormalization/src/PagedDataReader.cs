/*
 * Reads a paged query one batch at a time through a PagedQueryReader and its PageDownloader. The
 * first ReadNext starts the worker, and each call waits up to the timeout for the next page, adds
 * its rows to the running total and logs it. A null page ends reading and rethrows any error held
 * by the reader. Pages, schema and errors come straight from the wrapped reader, and GetAllPages
 * always throws.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal class PagedDataReader : ReaderBase, IPageReader {
		private PagedQueryReader reader;
		private PageDownloader downloader;
		private IRowSource currentBatch;
		private DataConnection connection;
		private SQLQuery query;
		private int timeoutMillis;
		private long startTicks;
		private long totalRows;

		public PagedDataReader(BaseDataAccess2 dataAccess, DataConnection connection, IDocumentStore services, PropertyBag parameters, IDataStatement statement, SQLQuery sqlQuery, object owner, int pageSize) {
			this.connection = connection;
			reader = new PagedQueryReader(dataAccess, connection, services, parameters, statement, sqlQuery, owner, pageSize);
			downloader = reader.GetPageBuffer();
			query = sqlQuery;
			// The Timeout property is read in seconds and turned into milliseconds; a missing or
			// non-positive value becomes -1. For example, "30" gives 30000, while "0" or a missing
			// value gives -1.
			timeoutMillis = StringHelper.ToInt(connection.GetConnectionProperty("Timeout"), -1) * 1000;
			timeoutMillis = timeoutMillis <= 0 ? -1 : timeoutMillis;
		}

		/// <summary>
		/// Resets the downloader before releasing the reader.
		/// </summary>
		public void Close() {
			downloader.Reset();
			reader.Release();
		}

		public IRowSource CurrentBatch() {
			return this.currentBatch;
		}

		public bool ReadNext() {
			long now = Clock.GetTicks();
			string queryText;
			Exception error;
			bool hasBatch;
			// A zero startTicks marks the first call, so the worker is started only once.
			if (startTicks == 0L) {
				startTicks = now;
				reader.StartWorker();
			}
			currentBatch = downloader.WaitForPage(timeoutMillis);
			if (currentBatch != null) {
				queryText = reader.GetQueryText();
				totalRows += currentBatch.GetRowCount();
				LogPage(queryText, currentBatch.GetRowCount(), now);
			} else {
				// An error is checked only when no batch arrived, so a failure ends reading by
				// being thrown.
				error = reader.GetError2();
				if (error != null) {
					throw error;
				}
			}
			hasBatch = !(currentBatch == null);
			return hasBatch;
		}

		public string GetQueryText() {
			return reader.GetQueryText();
		}

		public ItemCollection<IPropertyBag> GetAllPages() {
			throw DriverErrors.CreateFromRecord(ExceptionMessageBuilder.Format("Feature is not supported.", new object[0]).BuildDefaults());
		}

		public ItemCollection<IPropertyBag> GetPages() {
			return reader.GetPages();
		}

		public ColumnCollection GetResultSchema() {
			return reader.GetResultSchema();
		}

		public Exception GetError() {
			return reader.GetError();
		}

		private void LogPage(string queryText, int rowCount, long ticks) {
			ConnectionHelpers.LogPageResult(connection, queryText, (long)rowCount, ticks);
		}
	}
}
