/*
 * Runs a bounded producer/consumer pipeline of fixed-size result pages. A producer gets an empty
 * page from AcquirePage, fills rows through ResultPage, and hands it to ReturnPage, which blocks
 * while the ready queue is at its limit. A consumer polls WaitForPage, reads the page, and calls
 * Submit so the page goes back to the free queue for reuse. Separate locks guard the free and
 * ready queues, waits are Monitor.Wait calls with 20 ms timeouts that re-check in a loop, and
 * Cancel ends both kinds of wait. Initialize must run before any other call because it builds the
 * queues and the row-offset table that all pages share.
 */
using System;
using System.Collections;
using System.Threading;

namespace SqlNormalization
{

    class PageDownloader : ISessionPool
    {
        /// <summary>
        /// Pages that consumers have finished with; AcquirePage resets and reuses them before it
        /// builds new ones.
        /// </summary>
        private Queue freePages;
        /// <summary>
        /// Filled pages waiting for a consumer; WaitForCapacity keeps producers from pushing this
        /// past maxReadyPages.
        /// </summary>
        private Queue readyPages;
        private readonly int maxReadyPages;
        private readonly DataConnection connection;
        private int rowsPerPage;
        private string[] columnNames;
        private KeyedMap<string, int> columnIndexes;
        private readonly object freeLock = new object();
        private readonly object readyLock = new object();
        private bool cancelled = false;
        /// <summary>
        /// Shared by every page: entry i is the start of row i in a page's flat value array.
        /// </summary>
        private int[] rowOffsets = null;
        public PageDownloader(int maxPages, DataConnection dataConnection)
        {
            // A zero or negative limit falls back to 500 ready pages.
            maxReadyPages = maxPages > 0 ? maxPages : 500;
            connection = dataConnection;
        }
        public void Initialize(
            int cellsPerPage, string[] names)
        {
            freePages = new Queue();
            columnNames = names;
            int columnCount = columnNames.Length;
            columnIndexes = new KeyedMap<string, int>();
            for (int i = 0; i < columnCount; i++) 
            {
                // Keys are lowercased so that ResultPage.SetValue(string) matches column names
                // without regard to case.
                columnIndexes.v(columnNames[i].ToLower(), i);
            }

            if (columnCount > 0)
            {
                // Integer division drops leftover cells: 1000 cells over 3 columns gives 333 rows
                // with offsets 0, 3, ..., 996, and the last cell is never used.
                this.rowsPerPage = cellsPerPage / columnCount;
                rowOffsets = new int[this.rowsPerPage];
                for (int i = 0; i < this.rowsPerPage; i++)
                {
                    rowOffsets[i] = i * columnCount;
                }
            }
            else
            {
                // With no columns, pages hold zero rows and rowOffsets stays null.
                this.rowsPerPage = 0;
            }

            // The argument is only the starting capacity; the limit itself is enforced in
            // WaitForCapacity.
            readyPages = new Queue(maxReadyPages);
        }
        public void Cancel()
        {
            cancelled = true;
        }
        /// <summary>
        /// The free queue is empty at first, so early calls build new pages; the number in
        /// circulation is limited only indirectly, by the ready-queue limit.
        /// </summary>
        public IRowBuffer AcquirePage()
        {

            lock (freeLock)
            {
                if (freePages.Count == 0)
                {
                    return new ResultPage(this, columnNames, columnIndexes, this.rowsPerPage, rowOffsets);
                }
                else
                {
                    var page = (IRowBuffer)freePages.Dequeue();
                    // Clears the row count and old values so a recycled page starts empty.
                    page.Reset();
                    return page;
                }
            }
        }
        /// <summary>
        /// The capacity wait happens before readyLock is taken, so a blocked producer does not hold
        /// the lock that consumers need.
        /// </summary>
        public void ReturnPage(IRowBuffer page)
        {
            this.WaitForCapacity();
            lock (readyLock)
            {
                EnqueueReady(page);
            }
        }
        /// <summary>
        /// A timeout of 0 checks once, a negative timeout waits until a page arrives or Cancel is
        /// called, and a positive one gives up once Clock.K() passes the start value plus timeout.
        /// </summary>
        public IRowSource WaitForPage(
            int timeout)
        {
            long deadline = Clock.K() + timeout;
            while (true)
            {
                IRowSource page = TakeReadyPage();
                // After Cancel this can return null even when no timeout was set, so callers must
                // handle null.
                if (page != null || cancelled)
                {
                    return page;
                }
                if (timeout == 0)
                {
                    return null;
                }
                if (timeout > 0 && Clock.K() > deadline)
                {
                    return null;
                }
                lock (readyLock)
                {
                    // Monitor.Wait must be called while holding the lock; it releases readyLock
                    // during the 20 ms wait and takes it back before returning.
                    WaitOn(readyLock, 20);
                }
            }
        }
        public bool HasReadyPages()
        {
            lock (readyLock)
            {
                // The null check lets this be called safely before Initialize.
                return readyPages != null && readyPages.Count > 0;
            }
        }
        /// <summary>
        /// Called from ResultPage.Submit once a consumer is done; the page goes to the free pool,
        /// not back to the ready queue.
        /// </summary>
        public void SubmitPage(IRowBuffer page)
        {
            lock (freeLock)
            {
                freePages.Enqueue((object)page);
            }
        }
        /// <summary>
        /// Pages still in either queue are dropped, and later AcquirePage calls build fresh ones.
        /// </summary>
        public void Reset()
        {
            lock (freeLock)
            {
                if (freePages != null)
                {
                    freePages.Clear();
                }
            }
            lock (readyLock)
            {
                if (readyPages != null) readyPages.Clear();
            }
        }
        /// <summary>
        /// Non-blocking: returns null right away when no page is ready.
        /// </summary>
        private IRowSource TakeReadyPage()
        {
            lock (readyLock)
            {
                if (readyPages.Count == 0)
                {
                    return null;
                }
                else
                {
                    return (IRowSource)readyPages.Dequeue();
                }
            }
        }
        /// <summary>
        /// The caller must already hold readyLock.
        /// </summary>
        private void EnqueueReady(IRowBuffer page)
        {
            readyPages.Enqueue((object)page);
        }
        /// <summary>
        /// Loops until the ready count drops below the limit or Cancel is called. It logs a suspend
        /// line once, when it first has to wait, and a resume line on exit only if it waited.
        /// Example: with a limit of 500 and 500 ready pages, it logs "500/500" as suspended and
        /// waits; after a consumer takes one, it sees 499, logs the resume line and returns.
        /// </summary>
        private void WaitForCapacity()
        {
            SqlTextBuilder message = new SqlTextBuilder();
            bool suspended = false;
            while (true)
            {
                if (cancelled)
                {
                    return;
                }
                if (readyPages.Count < maxReadyPages)
                {
                    if (suspended)
                    {
                        message.W(0);
                        message.Append("[Download resume] ").Append((object)readyPages.Count).Append("/").Append((object)maxReadyPages).Append("(pages)");
                        connection.GetLogger().Log(5, (EvdeFen.Sql.ILogModule)LogModule.ExecPage, message.ToString(), new object[0]);
                    }
                    return;
                }
                lock (readyLock)
                {
                    WaitOn(readyLock, 20);
                }
                if (!suspended)
                {
                    message.W(0);
                    message.Append("[Download suspend] ").Append((object)readyPages.Count).Append("/").Append((object)maxReadyPages).Append("(pages)");
                    connection.GetLogger().Log(5, (EvdeFen.Sql.ILogModule)LogModule.ExecPage, message.ToString(), new object[0]);
                }
                suspended = true;
            }
        }

        /// <summary>
        /// Monitor.Wait returns when the timeout expires even without a pulse, which is what keeps
        /// the polling loops moving.
        /// </summary>
        private void WaitOn(object syncObject, int milliseconds)
        {
            System.Threading.Monitor.Wait(syncObject, milliseconds);
        }
    }
    /// <summary>
    /// Stores rows in one flat array, where a cell sits at rowOffsets[row] + column; the producer
    /// writes it as an IRowBuffer and the consumer reads it as an IRowSource.
    /// </summary>
    sealed class ResultPage : IRowBuffer, IRowSource
    {
        private readonly ISessionPool pool;
        private readonly object[] values;
        private int rowCount = 0;
        private readonly int capacity;
        private readonly string[] columnNames;
        private readonly KeyedMap<string, int> columnIndexes;
        private readonly int[] rowOffsets;
        
        public ResultPage(
            ISessionPool owner, string[] names, KeyedMap<string, int> indexes, int maxRows, int[] offsets)
        {
            this.pool = owner;
            columnNames = names;
            capacity = maxRows;
            // GetColumnCount reads columnNames, so that field has to be assigned above this line;
            // 333 rows of 3 columns gives 999 slots.
            this.values = new object[maxRows * GetColumnCount()];
            columnIndexes = indexes;
            rowOffsets = offsets;
        }
        /// <summary>
        /// Rows are appended one at a time, and SetValue(column, value) then writes into the newest
        /// row.
        /// </summary>
        public void AddRow()
        {
            if (rowCount >= capacity)
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Too many rows added to the page.", new object[0]);
            }
            rowCount++;
        }
        public void SetValue(
            int column, object value)
        {
            if (column < 0 || column >= GetColumnCount())
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Invalid column index", new object[0]);
            }
            if (rowCount <= 0)
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Invalid row.", new object[0]);
            }
            // The row being filled is always the last one added.
            int row = rowCount - 1;
            values[rowOffsets[row] + column] = value;
        }
        public void SetValueAt(
            int row, int column, object value)
        {
            if (column < 0 || column >= GetColumnCount())
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Invalid column index", new object[0]);
            }
            if (rowCount <= 0 || row < 0 || row >= rowCount)
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Invalid row.", new object[0]);
            }
            values[rowOffsets[row] + column] = value;
        }
        /// <summary>
        /// Column names not in the map are ignored without an error; the lowercase key matches how
        /// Initialize built the map.
        /// </summary>
        public void SetValue(
            string column, object value)
        {
            var key = column.ToLower();
            if (columnIndexes.ContainsKey(key))
            {
                SetValue(columnIndexes.v(key), value);
            }
        }
        public bool IsFull()
        {
            // A page with zero capacity counts as full from the start.
            return rowCount == capacity;
        }
        public void Reset()
        {
            rowCount = 0;
            // Nulling the slots keeps a reused page from returning a previous result's values.
            Array.Clear(values, 0, values.Length);
        }
        public string[] GetColumnNames()
        {
            return columnNames;
        }

        public int GetColumnCount()
        {
            return columnNames.Length;
        }
        public int GetRowCount()
        {
            return rowCount;
        }
        public object GetValue(
            int row, int column)
        {
            if (row < 0 || row >= rowCount)
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Invalid row index", new object[0]);
            }
            if (column < 0 || column >= GetColumnCount())
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Invalid column index", new object[0]);
            }
            return this.values[rowOffsets[row] + column];
        }
        /// <summary>
        /// Hands the page back to its owner's free queue; the page should not be read after this.
        /// </summary>
        public void Submit()
        {
            this.pool.SubmitPage(this);
        }
    }
}
