/*
 * Reads query results page by page for a SQL driver and filters and chains those pages.
 * PagedQueryReader runs a background thread that executes the statement once per continuation
 * token, copies each page into a PageDownloader as strings, and queues the token found on the
 * page's last row. DuplicateFilteringReader sits over two PageProviderBase sources, sends each
 * call to one of them depending on keepMaxRows, generates "CLIENTPAGE=" tokens, and drops rows
 * whose key columns repeat keys from the previous page. StatementChainReader runs an array of
 * query chunks in order, replacing its child reader when one is exhausted. BufferedPageReader
 * drives a ClientPagedSource until its own PageDownloader has a page ready, InterruptRegistry
 * interrupts registered items under a lock, and PagingMode combines flag bits for a statement.
 */
using EvdeFen.Sql;
using System;
using System.Threading;

namespace SqlNormalization {
    /// <summary>
    /// Produces pages on a worker thread rather than through ReadNext() or ReadPages(), which both
    /// throw. pendingKeys is the token queue filled by ReadNext(string) and by retrieve, and
    /// drained by retrieve.
    /// </summary>
    internal sealed class PagedQueryReader : PageProviderBase {
        /// <summary>
        /// Stays true until the first retrieve finishes, so run makes one request even when no
        /// token is queued.
        /// </summary>
        private bool isFirstPage;
        /// <summary>
        /// Milliseconds, or -1 when the Timeout property gives a value that is not positive.
        /// </summary>
        private int timeout;
        /// <summary>
        /// Last token accepted by ReadNext(string), used to drop an immediate repeat; after each
        /// retrieve it holds the head of the queue, or null.
        /// </summary>
        private string prevName;
        /// <summary>
        /// Column order used when copying rows into the buffer; set only by initialize when the
        /// PageSize property is present and parsing succeeds.
        /// </summary>
        private string[] columnNames;
        private PageDownloader pageBuffer;
        private DataConnection connectionService;
        private SQLQuery sqlQuery;
        /// <summary>
        /// Worker error that is not a tolerated key-not-found error; read through GetError2.
        /// </summary>
        private Exception retrieverException;
        /// <summary>
        /// Token sent with the most recent request; GetQueryText returns it instead of SQL text.
        /// </summary>
        private string nextToken = null;
        /// <summary>
        /// Created at most once, by StartWorker.
        /// </summary>
        private Thread retrieverThread = null;

        public PagedQueryReader(BaseDataAccess2 connection, DataConnection connectionService, IDocumentStore document, PropertyBag context, IDataStatement statement, SQLQuery sqlQuery, object schemaState, int statementIndex)
            : base(connection, connectionService, document, context, statement, sqlQuery, schemaState, statementIndex) {
            this.sqlQuery = sqlQuery;
            this.connectionService = connectionService;
            // Buffer capacity comes from the PageBufferMaxPages option, falling back to 5.
            this.pageBuffer = new PageDownloader(connectionService.GetDbOptionInt(DbOptions.PageBufferMaxPages, 5), connectionService);
            // Timeout is given in seconds: "30" becomes 30000 ms. If the parse yields its fallback
            // of -1, the product is -1000.
            this.timeout = StringHelper.ParseInt(connectionService.GetConnectionProperty("Timeout"), -1) * 1000;
            // Folds zero and negative results into -1, so "0" and the -1000 fallback both end up
            // as -1.
            this.timeout = this.timeout <= 0 ? -1 : this.timeout;
            this.isFirstPage = true;
            // Runs last because initialize reads sqlQuery and connectionService, which are
            // assigned just above.
            initialize();
        }

        public override bool ReadNext() {
            throw DriverErrors.CreateFromRecord(ExceptionMessageBuilder.W("Feature is not supported.", new object[0]).BuildDefaults());
        }

        /// <summary>
        /// Consumers read from this buffer the pages that populatePBuffer hands back with
        /// ReturnPage.
        /// </summary>
        public PageDownloader GetPageBuffer() {
            return this.pageBuffer;
        }

        public override string GetQueryText() {
            return this.nextToken;
        }

        /// <summary>
        /// Empty names are ignored, and a name equal to the previous accepted one is skipped. Only
        /// the last name is compared: "A","A","B" queues A,B, while "A","B","A" queues A,B,A.
        /// </summary>
        public override void ReadNext(string name) {
            if (!StringHelper.IsNullOrEmpty(name)) {
                if (StringHelper.IsNullOrEmpty(this.prevName) || !this.prevName.Equals(name)) {
                    pendingKeys.Enqueue(name);
                    this.prevName = name;
                }
            }
        }

        /// <summary>
        /// Interrupting the worker raises ThreadInterruptedException in it if it is blocked in a
        /// wait, sleep or join. The finally block makes sure base.Release runs even if Interrupt
        /// throws.
        /// </summary>
        public override void Release() {
            try {
                if (this.retrieverThread != null) {
                    this.retrieverThread.Interrupt();
                }
            } finally {
                base.Release();
            }
        }

        /// <summary>
        /// A second call does nothing while retrieverThread is set. A background thread does not
        /// keep the process alive on exit.
        /// </summary>
        public void StartWorker() {
            if (this.retrieverThread == null) {
                this.retrieverThread = new Thread(new ThreadStart(this.run));
                this.retrieverThread.IsBackground = true;
                this.retrieverThread.Start();
            }
        }

        public Exception GetError2() {
            return this.retrieverException;
        }

        protected internal override ItemCollection<IPropertyBag> ReadPages() {
            throw DriverErrors.CreateFromRecord(ExceptionMessageBuilder.W("Feature is not supported.", new object[0]).BuildDefaults());
        }

        /// <summary>
        /// True exactly when at least one token is queued; run uses it to decide whether to stop
        /// after the first page.
        /// </summary>
        private bool hasMoreToken() {
            bool res;
            if (pendingKeys.Count > 0) {
                res = true;
            } else {
                res = false;
            }
            return res;
        }

        /// <summary>
        /// Fetches one page: takes the next token, runs the cursor, copies the rows into
        /// pageBuffer, queues any new token and logs timing. An exception from the query leaves
        /// this method before the progress and timing updates at the end.
        /// </summary>
        private void retrieve() {
            IPropertyBag row;
            string token = null;
            ItemCollection<IPropertyBag> page;
            MetadataScope scope;
            IResultCursor cursor;
            PropertyBag ctx;
            TokenList tokenList;
            string[] tokens;
            int i;
            // With an empty queue, token stays null and the request uses base.parameters
            // unchanged, which is how the first page is requested.
            if (pendingKeys.Count > 0) {
                token = pendingKeys.Dequeue();
            }
            if (!StringHelper.IsNullOrEmpty(token)) {
                // The token goes under "rows@next" in the bag returned by CloneParameters, not
                // into base.parameters itself.
                ctx = PageProviderBase.CloneParameters(base.parameters);
                ctx.H("rows@next", token);
                this.nextToken = token;
            } else {
                ctx = base.parameters;
            }
            // A zero startTicks means timing has not started, so the clock and the row counter
            // pageIndex both start here.
            if (this.startTicks == 0L) {
                this.startTicks = Clock.K();
                base.pageIndex = 0;
            }
            page = null;
            // The scope name is ProductInfo.S plus ".paging.nextpage"; the finally block below
            // disposes the scope even when the query fails.
            scope = MetadataScopeFactory.v.m(ProductInfo.S + ".paging.nextpage");
            try {
                scope.c();
                cursor = ExecutionFactory.Dq(this.services, this.owner, ctx);
                // Keys are validated against the cursor before the query runs.
                PageProviderBase.ValidateKeys(this.connectionService, cursor);
                page = cursor.ExecuteQuery();
                // pageIndex adds up rows over all pages, not a page number: pages of 100 and 40
                // rows give 140, recorded as "page.size".
                base.pageIndex += page.GetCount();
                scope.f("page.size", "" + base.pageIndex);
                if (page.GetCount() > 0) {
                    populatePBuffer(this.pageBuffer, page);
                    // The last row of a page carries the continuation token under "rows@next".
                    row = page.ItemAt(page.GetCount() - 1);
                    token = row.jl("rows@next");
                    // A token equal to the one just used is not queued again. If the request sent
                    // "t2" and the last row also says "t2", nothing is queued, so the loop in run
                    // cannot repeat the same page forever.
                    if (!StringHelper.IsNullOrEmpty(token) && (StringHelper.IsNullOrEmpty(this.nextToken) || !this.nextToken.Equals(token))) {
                        pendingKeys.Enqueue(token);
                    }
                }
            } finally {
                if (scope != null) {
                    ((IDisposable)scope).Dispose();
                }
            }
            // Every retrieve also appends each token from the "tokenlist" entry of the
            // "statestore" service, after any server token.
            if (this.services.jo("statestore") != null) {
                IHandlerRegistry sessionState = (IHandlerRegistry)this.services.jo("statestore");
                tokenList = (TokenList)sessionState.Get("tokenlist");
                if (tokenList != null) {
                    tokens = tokenList.G();
                    for (i = 0; i < tokens.Length; i++) {
                        pendingKeys.Enqueue(tokens[i]);
                    }
                }
            }
            // prevName follows the head of the queue, so a ReadNext(name) call with that same
            // value is skipped.
            if (pendingKeys.Count > 0) {
                this.prevName = pendingKeys.Peek();
            } else {
                this.prevName = null;
            }
            // page is not null here, because a failed query leaves the method through the
            // exception. The logged duration runs from the end of the previous page, since
            // startTicks is reset just below.
            reportProgress(this.prevName, page.GetCount());
            this.startTicks = Clock.K();
            this.isFirstPage = false;
        }

        /// <summary>
        /// Runs only when the PageSize connection property exists. Any exception, such as a
        /// non-numeric PageSize, is caught and ignored, which leaves columnNames unset and
        /// pageBuffer uninitialized.
        /// </summary>
        private void initialize() {
            string pageSize = this.connectionService.GetConnectionProperty("PageSize");
            int count;
            if (pageSize != null) {
                try {
                    count = int.Parse(pageSize);
                    // SELECT statements copy their parsed columns; any other statement type uses
                    // the single AffectRows column.
                    if (this.sqlQuery.GetQuery().GetStatementType() == StatementType.SELECT) {
                        this.columnNames = getColumnNames();
                    } else {
                        this.columnNames = new string[] { COLUMN_AFFECT_ROWS };
                    }
                    // Buffer size is rows times columns: PageSize "50" with 3 columns gives 150.
                    this.pageBuffer.Initialize(count * this.columnNames.Length, this.columnNames);
                } catch (Exception) {
                }
            }
        }

        /// <summary>
        /// Copies the parsed statement's column names into an array, keeping their order.
        /// </summary>
        private string[] getColumnNames() {
            SqlParser parser = this.sqlQuery.GetQuery();
            SqlCollection<string> columns = parser.GetStatement().GetColumnNames();
            string[] columnNames = new string[columns.Size()];
            int i = 0;
            while (i < columns.Size()) {
                columnNames[i] = columns.Get(i);
                i++;
            }
            return columnNames;
        }

        /// <summary>
        /// Fills one buffer page with all rows of a result page. Each row gets one value per entry
        /// of columnNames, in the same positions.
        /// </summary>
        private void populatePBuffer(PageDownloader pBuffer, ItemCollection<IPropertyBag> page) {
            IRowBuffer row = pBuffer.AcquirePage();
            IPropertyBag rowObj;
            int j;
            object val;
            ItemEnumerator<IPropertyBag> enumerator = page.GetItemEnumerator();
            try {
                while (enumerator.MoveNext()) {
                    rowObj = enumerator.Current;
                    row.AddRow();
                    for (j = 0; j < this.columnNames.Length; j++) {
                        val = rowObj.jl(this.columnNames[j]);
                        // Non-null values are stored as their ToString text; null stays null.
                        row.SetValue(j, (object)(val == null ? null : val.ToString()));
                    }
                }
            } finally {
                if (enumerator != null) {
                    ((IDisposable)enumerator).Dispose();
                }
            }
            // The page is handed back only after every row is copied and the enumerator is
            // disposed.
            pBuffer.ReturnPage(row);
        }

        private void reportProgress(string token, int count) {
            ConnectionHelpers.LogPageResult(this.connectionService, token, (long)count, this.startTicks);
        }

        /// <summary>
        /// Worker body: keeps calling retrieve until, after the first page, no token is queued.
        /// Errors end the loop. A key-not-found error goes to base.lastError unless the
        /// ThrowsKeyNotFound property is true; any other error goes to retrieverException.
        /// </summary>
        private void run() {
            NoOpScope scope = NoOpScope.Create();
            bool isKeyNotFound;
            try {
                try {
                    try {
                        while (!scope.IsOpen()) {
                            // The isFirstPage check makes the first pass call retrieve even with
                            // an empty queue.
                            if (!this.isFirstPage && !this.hasMoreToken()) {
                                break;
                            }
                            this.retrieve();
                        }
                    } catch (Exception ex) {
                        isKeyNotFound = DriverErrors.AsKeyNotFoundException(ex) != null;
                        if (isKeyNotFound && !this.connectionService.GetBoolProperty("ThrowsKeyNotFound", false)) {
                            base.lastError = ex;
                        } else {
                            this.retrieverException = ex;
                        }
                    }
                } finally {
                    // pageBuffer.Cancel runs on every exit from the loop, whether it ended
                    // normally or with an error.
                    this.pageBuffer.Cancel();
                }
            } finally {
                if (scope != null) {
                    ((IDisposable)scope).Dispose();
                }
            }
        }

        private static readonly string COLUMN_AFFECT_ROWS = "AffectRows";
    }
    /// <summary>
    /// Holds items that can be interrupted. Register, Unregister and InterruptAll all lock on
    /// syncRoot, so they never run at the same time.
    /// </summary>
    internal class InterruptRegistry {
        public InterruptRegistry() {
            this.servables = new ItemCollection<ISupportInterrupt>();
        }

        public void Register(ISupportInterrupt servable) {
            bool lockTaken = false;
            object thisLock = null;
            try {
                // Enter with ref lockTaken, so the finally block calls Exit only when the lock was
                // actually acquired.
                Monitor.Enter(thisLock = this.syncRoot, ref lockTaken);
                this.servables.Add(servable);
            } finally {
                if (lockTaken) {
                    Monitor.Exit(thisLock);
                }
            }
        }

        public void Unregister(ISupportInterrupt servable) {
            bool lockTaken = false;
            object thisLock = null;
            try {
                Monitor.Enter(thisLock = this.syncRoot, ref lockTaken);
                // Removes the given item from the list; see ItemCollection.Remove for an item that
                // was never registered.
                this.servables.Remove(servable);
            } finally {
                if (lockTaken) {
                    Monitor.Exit(thisLock);
                }
            }
        }

        /// <summary>
        /// Empties the registry from the last item to the first, removing each one before calling
        /// its Interrupt, so items are interrupted in the reverse of registration order. The lock
        /// is held during each Interrupt call; Monitor is reentrant, so an Interrupt that calls
        /// Register or Unregister on the same thread does not block.
        /// </summary>
        public void InterruptAll() {
            object thisLock = null;
            int index;
            ISupportInterrupt servable;
            bool lockTaken = false;
            try {
                Monitor.Enter(thisLock = this.syncRoot, ref lockTaken);
                // An early return still passes through the finally block, which releases the lock.
                if (this.servables.IsEmpty()) {
                    return;
                }
                while (!this.servables.IsEmpty()) {
                    index = this.servables.GetCount() - 1;
                    servable = this.servables.ItemAt(index);
                    this.servables.RemoveAtPosition(index);
                    servable.Interrupt();
                }
            } finally {
                if (lockTaken) {
                    Monitor.Exit(thisLock);
                }
            }
        }

        private readonly ItemCollection<ISupportInterrupt> servables;
        private readonly object syncRoot = new object();
    }
    /// <summary>
    /// Sends every call to pageBuffer when keepMaxRows is true and to schemaPageBuffer otherwise.
    /// It also creates client page tokens and removes rows whose key value already appeared near
    /// the edges of the previous page.
    /// </summary>
    internal sealed class DuplicateFilteringReader : IPageReader, IPagingHost, IHostDisposable {
        /// <summary>
        /// Row offset written into the next "CLIENTPAGE=" token.
        /// </summary>
        private int dataPageTotalCount;
        /// <summary>
        /// Rows requested per client token; -1 when there is no paging strategy, which makes
        /// generateDataToken produce nothing.
        /// </summary>
        private int dupCheckCount;
        /// <summary>
        /// Set when doSchemaPlugins had no free slot; ReadPage then tries again after handing out a
        /// page.
        /// </summary>
        private bool serverPageCalled;
        private PageProviderBase pageBuffer;
        private PageProviderBase schemaPageBuffer;
        /// <summary>
        /// Size of the duplicate check window from DUPLICATECHECKCOUNT, falling back to 100; half
        /// of it applies to each end of a page.
        /// </summary>
        private int dupCheckMemoryCount;
        private Exception schemaPageException;
        /// <summary>
        /// Key columns whose combined values identify a row; null turns filtering off.
        /// </summary>
        private ItemCollection<string> ignoredKeyColumns;
        private DataConnection connectionService;
        /// <summary>
        /// Keys recorded from the previous filtered page; only consecutive pages are compared.
        /// </summary>
        private KeyedMap<string, string> dupCheck;
        private KeyedMap<string, ColumnCollection> dataStatementInfo;
        /// <summary>
        /// Total rows the strategy allows; -1 means no cap on client tokens.
        /// </summary>
        private int dataRowTotalCount = -1;
        /// <summary>
        /// Rows requested so far through client tokens.
        /// </summary>
        private int pageCalledNum = 0;
        private bool keepMaxRows = false;
        private bool isHybridMode = false;

        public DuplicateFilteringReader(DataConnection conn, PageProviderBase pb, PageProviderBase psb) {
            this.dataPageTotalCount = 0;
            this.dupCheckCount = -1;
            this.pageBuffer = pb;
            // Registers this reader under "pageprovider" in both sources' services.
            this.pageBuffer.services.Xj("pageprovider", this);
            this.schemaPageBuffer = psb;
            this.schemaPageBuffer.services.Xj("pageprovider", this);
            this.connectionService = conn;
            this.dupCheck = new KeyedMap<string, string>();
            this.dupCheckMemoryCount = StringHelper.ParseInt(this.connectionService.GetConnectionProperty("DUPLICATECHECKCOUNT"), DEFAULT_DUPLICATECHECKCOUNT);
            // With a paging strategy, the starting counts come from the strategy and hybrid mode
            // is switched on; when its L() returns true, the first client tokens are generated
            // immediately.
            if (psb.pagingStrategy != null) {
                this.dupCheckCount = psb.pagingStrategy.e();
                this.dataPageTotalCount = psb.pagingStrategy.c();
                this.dataRowTotalCount = psb.pagingStrategy.Q();
                this.isHybridMode = true;
                if (psb.pagingStrategy.L()) {
                    doSchemaPlugins(this.schemaPageBuffer);
                }
            }
        }

        /// <summary>
        /// "CUSTOM:abc" goes to the schema source as "abc" when hybrid mode is on and the
        /// strategy's d() returns true. Otherwise, with keepMaxRows the name goes to pageBuffer;
        /// without it the name is not forwarded, and new client tokens are generated for the schema
        /// source instead.
        /// </summary>
        public void EnqueueToken(string name) {
            bool useSchemaBuffer;
            if (!StringHelper.IsNullOrEmpty(name)) {
                try {
                    useSchemaBuffer = this.isHybridMode && this.schemaPageBuffer.pagingStrategy.d();
                } catch (CodedException r) {
                    throw DriverErrors.ToSystemException(r);
                }
                if (useSchemaBuffer && StringHelper.StartsWithPrefix(name, CustomPrefix, true)) {
                    this.schemaPageBuffer.ReadNext(StringSlicer.n(name, CustomPrefix.Length));
                } else if (this.keepMaxRows) {
                    this.pageBuffer.ReadNext(name);
                } else {
                    this.doSchemaPlugins(this.schemaPageBuffer);
                }
            }
        }

        /// <summary>
        /// The page source is disabled and released first, then the schema source is released.
        /// </summary>
        public void Close() {
            this.pageBuffer.Disable();
            this.pageBuffer.Release();
            this.schemaPageBuffer.Release();
        }

        public bool Advance() {
            return this.keepMaxRows ? this.pageBuffer.ReadNext() : this.schemaPageBuffer.ReadNext();
        }

        public string CurrentToken() {
            return this.keepMaxRows ? this.pageBuffer.GetQueryText() : this.schemaPageBuffer.GetQueryText();
        }

        /// <summary>
        /// On a key-not-found error, unless ThrowsKeyNotFound is true, this moves to the next page
        /// and reads again by recursion. When there is no next page, it returns an empty page and
        /// keeps the error for GetError. Any other error is rethrown.
        /// </summary>
        public ItemCollection<IPropertyBag> ReadPage() {
            ItemCollection<IPropertyBag> page;
            bool flag2;
            try {
                page = this.keepMaxRows ? this.pageBuffer.GetAllPages() : this.schemaPageBuffer.GetAllPages();
            } catch (CodedException ex) {
                bool flag = DriverErrors.AsKeyNotFoundException(ex) != null;
                flag2 = !flag || this.connectionService.GetBoolProperty("ThrowsKeyNotFound", false);
                if (!flag2) {
                    flag2 = !Advance();
                    if (!flag2) {
                        page = ReadPage();
                    } else {
                        page = new ItemCollection<IPropertyBag>();
                        this.schemaPageException = ex;
                    }
                } else {
                    throw;
                }
            }
            // Key information is extracted once, and only when reading from the schema source;
            // while dataStatementInfo stays null, later calls try again.
            flag2 = this.dataStatementInfo != null || this.keepMaxRows;
            if (!flag2) {
                extractDataStatementInfo();
            }
            // If an earlier doSchemaPlugins found no free slot, tokens are generated now that a
            // page has been handed out.
            flag2 = !this.serverPageCalled;
            if (!flag2) {
                this.doSchemaPlugins(this.keepMaxRows ? this.pageBuffer : this.schemaPageBuffer);
                this.serverPageCalled = false;
            }
            this.applyCustomFiltering(page);
            return page;
        }

        public ItemCollection<IPropertyBag> PeekPage() {
            return this.keepMaxRows ? this.pageBuffer.GetPages() : this.schemaPageBuffer.GetPages();
        }

        public ColumnCollection GetColumnSet() {
            return this.keepMaxRows ? this.pageBuffer.GetResultSchema() : this.schemaPageBuffer.GetResultSchema();
        }

        public Exception GetError() {
            return this.schemaPageException;
        }

        /// <summary>
        /// With a ServerPagedSource schema source, the lock on it is held while tokens are
        /// generated, one per slot given by v minus cmq.Count. For example, v of 4 with 1 queued
        /// gives 3 tokens. Zero or fewer free slots sets serverPageCalled instead. Any other source
        /// gets exactly one token.
        /// </summary>
        private void doSchemaPlugins(PageProviderBase targetBuf) {
            ServerPagedSource serverSource;
            bool lockTaken = false;
            int cnt;
            int i;
            bool flag = !(this.schemaPageBuffer is ServerPagedSource);
            if (!flag) {
                serverSource = (ServerPagedSource)targetBuf;
                try {
                    Monitor.Enter(serverSource, ref lockTaken);
                    cnt = serverSource.v - serverSource.cmq.Count;
                    flag = cnt > 0;
                    if (!flag) {
                        this.serverPageCalled = true;
                    } else {
                        for (i = 0; i < cnt; i++) {
                            generateDataToken(targetBuf);
                        }
                    }
                } finally {
                    if (lockTaken) {
                        Monitor.Exit(serverSource);
                    }
                }
            } else {
                generateDataToken(targetBuf);
            }
        }

        /// <summary>
        /// A token asks for dupCheckCount rows, capped by the rows left when a total is known. With
        /// dupCheckCount 100, a total of 250 and 200 rows already requested from offset 200, the
        /// token is "CLIENTPAGE=200:50" and both counters move to 250. The next call computes 0 and
        /// sends nothing.
        /// </summary>
        private void generateDataToken(PageProviderBase targetBuf) {
            int num = this.dataRowTotalCount > 0 ? Math.Min(this.dupCheckCount, this.dataRowTotalCount - this.pageCalledNum) : this.dupCheckCount;
            string clientToken;
            if (num > 0) {
                string arg1 = CLIENT_PAGE_PREFIX + "{0}:{1}";
                string[] arg2 = new string[] { "" + this.dataPageTotalCount, "" + num };
                clientToken = StringHelper.FormatString(arg1, arg2);
                targetBuf.ReadNext(clientToken);
                this.dataPageTotalCount += num;
                this.pageCalledNum += num;
            }
        }

        /// <summary>
        /// Builds ignoredKeyColumns from the cached key columns of a SELECT statement. It skips
        /// non-SELECT statements and does nothing when GetBoolSetting returns true.
        /// </summary>
        private void extractDataStatementInfo() {
            SqlStatement statement = this.schemaPageBuffer.query.GetQuery().GetStatement();
            IValueHolder keyEnumerator;
            bool flag;
            bool keepChecking;
            string key;
            ColumnCollection schemaCollection;
            ItemList2<string> keyIndex;
            int i, j;
            bool isFound;
            string testKey;
            SqlCollection<SqlColumn> columns;
            int k;
            SqlColumn column;
            flag = !(statement is SqlSelectStatement) || this.connectionService.GetBoolSetting() || statement == null;
            if (!flag) {
                dataStatementInfo = this.connectionService.ExecuteStatementCache(statement);
                keyEnumerator = dataStatementInfo.f();
                keepChecking = true;
                // Walks each cached entry; key columns found in every entry checked are added to
                // ignoredKeyColumns.
                while (keyEnumerator.pr() && keepChecking) {
                    key = (string)keyEnumerator.pE();
                    schemaCollection = dataStatementInfo.v(key);
                    keyIndex = new ItemList2<string>();
                    for (i = 0; i < schemaCollection.GetCount(); i++) {
                        flag = schemaCollection.IsKeyAt(i);
                        if (!flag) {
                            continue;
                        }
                        // The list is created only when at least one key column exists.
                        if (this.ignoredKeyColumns == null) {
                            this.ignoredKeyColumns = new ItemCollection<string>();
                        }
                        keyIndex.Add(schemaCollection.ColumnNameAt(i));
                    }
                    for (j = 0; j < keyIndex.K(); j++) {
                        isFound = false;
                        testKey = keyIndex.d(j);
                        columns = statement.GetColumns();
                        for (k = 0; k < columns.Size(); k++) {
                            column = columns.Get(k);
                            // A wildcard in the select list counts as a match, but the search
                            // keeps going, so a later named column can still supply the alias.
                            flag = !(column is SqlWildcardColumn);
                            if (!flag) {
                                isFound = true;
                            } else {
                                flag = !(column is SqlGeneralColumn) || !StringHelper.IsKeyMatch(testKey, column.GetColumnName());
                                if (!flag) {
                                    // When SourceResolvesAliases is set, the matching column's
                                    // alias is passed to keyIndex at position j before the key at
                                    // j is read back for ignoredKeyColumns.
                                    flag = !this.connectionService.GetDbOptionFlag(DbOptions.SourceResolvesAliases);
                                    if (!flag) {
                                        keyIndex.n(column.GetAlias(), j);
                                    }
                                    isFound = true;
                                    break;
                                }
                            }
                        }
                        flag = isFound;
                        // One key missing from the select list turns filtering off completely: the
                        // list becomes null and checking stops.
                        if (!flag) {
                            this.ignoredKeyColumns = null;
                            keepChecking = false;
                            break;
                        }
                        this.ignoredKeyColumns.Add(keyIndex.d(j));
                    }
                }
            }
        }

        /// <summary>
        /// Checks only the first and last dupCheckMemoryCount/2 rows. With a window of 100 and 300
        /// rows, it checks rows 0–49 and 250–299. With 80 rows it checks 0–49, then 30–79. With 30
        /// rows the second pass starts at 50 and does nothing. Afterwards dupCheck holds only this
        /// page's keys.
        /// </summary>
        private void applyCustomFiltering(ItemCollection<IPropertyBag> page) {
            int i;
            KeyedMap<string, string> indexBuf;
            bool flag = this.ignoredKeyColumns == null || page == null || this.dupCheckMemoryCount <= 0;
            if (!flag) {
                indexBuf = new KeyedMap<string, string>();
                for (i = 0; i < page.GetCount() && i < this.dupCheckMemoryCount / 2; i++) {
                    int before = page.GetCount();
                    filterRow(page, i, indexBuf);
                    if (page.GetCount() < before) {
                        // After a removal, stepping back keeps i on the row that moved into the
                        // removed slot.
                        i--;
                    }
                }
                i = this.dupCheckMemoryCount / 2;
                if (page.GetCount() >= i) {
                    i = page.GetCount() - i;
                }
                for (; i < page.GetCount(); i++) {
                    int before = page.GetCount();
                    filterRow(page, i, indexBuf);
                    if (page.GetCount() < before) {
                        i--;
                    }
                }
                this.dupCheck = indexBuf;
            }
        }

        private void filterRow(ItemCollection<IPropertyBag> page, int rowIndex, KeyedMap<string, string> buf) {
            IPropertyBag row = page.ItemAt(rowIndex);
            bool isFoundKey;
            SqlTextBuilder key;
            int j;
            string val;
            bool flag;
            flag = !StringHelper.Qc(row.jl("@isschema"), false);
            if (!flag) {
                return;
            }
            isFoundKey = false;
            key = new SqlTextBuilder();
            for (j = 0; j < this.ignoredKeyColumns.GetCount(); j++) {
                val = row.jl(this.ignoredKeyColumns.ItemAt(j));
                flag = StringHelper.IsNullOrEmpty(val);
                if (!flag) {
                    isFoundKey = true;
                    key.Append(val);
                }
            }
            flag = !isFoundKey;
            if (!flag) {
                val = key.ToString();
                // A key seen on the previous page removes the row; a new key is recorded for the
                // next page.
                flag = !this.dupCheck.ContainsKey(val);
                if (!flag) {
                    page.Remove(row);
                } else {
                    buf.v(val, val);
                }
            }
        }
        private static readonly string CLIENT_PAGE_PREFIX = "CLIENTPAGE=";
        public static readonly string CustomPrefix = "CUSTOM:";
        private static readonly int DEFAULT_DUPLICATECHECKCOUNT = 100;
    }
    /// <summary>
    /// Runs the query chunks one after another through a single child reader at a time. The
    /// constructor opens chunk 0, so chunks must hold at least one query.
    /// </summary>
    internal class StatementChainReader : IPageReader, IPagingHost, IHostDisposable {
        private int chunkPos;
        private IDataStatement parent;
        private SQLQuery[] chunks;
        private IPageReader child;
        private BaseDataAccess2 conn;
        private QueryParameterCollection parameters;
        private int chunkStrategy;
        private int chunkUnitCount;
        private string sourceToken;
        private PropertyBag context;

        public StatementChainReader(BaseDataAccess2 conn, IDataStatement parent, SQLQuery[] chunks, QueryParameterCollection parameters, int chunkStrategy, int chunkUnitCount, string sourceToken, PropertyBag context) {
            this.chunkPos = 0;
            this.sourceToken = sourceToken;
            this.parent = parent;
            this.chunks = chunks;
            this.conn = conn;
            this.chunkStrategy = chunkStrategy;
            this.chunkUnitCount = chunkUnitCount;
            this.context = context;
            this.parameters = parameters;
            this.child = this.conn.CreatePagedResultSet(parent, this.chunks[this.chunkPos], this.parameters, this.chunkStrategy, this.chunkUnitCount, this.sourceToken, this.context);
        }

        /// <summary>
        /// Key-not-found errors are handled as in DuplicateFilteringReader.ReadPage, but without
        /// storing the error. Empty or null pages are then skipped by advancing, so an empty page
        /// comes back only when all chunks are exhausted.
        /// </summary>
        public ItemCollection<IPropertyBag> ReadPage() {
            ItemCollection<IPropertyBag> page;
            bool flag;
            try {
                page = this.child.ReadPage();
            } catch (CodedException ex) {
                flag = DriverErrors.AsKeyNotFoundException(ex) != null;
                bool flag2 = !flag || ((DataConnection)this.conn.GetConnection()).GetBoolProperty("ThrowsKeyNotFound", false);
                if (!flag2) {
                    flag2 = !Advance();
                    if (!flag2) {
                        page = ReadPage();
                    } else {
                        page = new ItemCollection<IPropertyBag>();
                    }
                } else {
                    throw;
                }
            }
            while ((page == null || page.GetCount() == 0) && Advance()) {
                page = this.child.ReadPage();
            }
            return page;
        }

        public string CurrentToken() {
            return this.child.CurrentToken();
        }

        public ItemCollection<IPropertyBag> PeekPage() {
            return this.child.PeekPage();
        }

        public ColumnCollection GetColumnSet() {
            return this.child.GetColumnSet();
        }

        /// <summary>
        /// Advances within the current child first. When the child is exhausted and more chunks
        /// remain, it closes the child, opens the next chunk and returns true without reading.
        /// After the last chunk it returns false and chunkPos stays on that chunk.
        /// </summary>
        public bool Advance() {
            SQLQuery query;
            bool flag = !this.child.Advance();
            bool res;
            if (!flag) {
                res = true;
            } else {
                flag = this.chunkPos + 1 >= this.chunks.Length;
                if (!flag) {
                    this.chunkPos++;
                    query = this.chunks[this.chunkPos];
                    this.child.Close();
                    this.child = this.conn.CreatePagedResultSet(this.parent, query, this.parameters, this.chunkStrategy, this.chunkUnitCount, this.sourceToken, this.context);
                    res = true;
                } else {
                    res = false;
                }
            }
            return res;
        }

        public void Close() {
            this.child.Close();
        }

        /// <summary>
        /// Tokens go to the child only when it is a PageProviderBase or a DuplicateFilteringReader;
        /// for other child types the token is not passed on.
        /// </summary>
        public void EnqueueToken(string name) {
            bool flag = !(this.child is PageProviderBase);
            if (!flag) {
                ((PageProviderBase)this.child).ReadNext(name);
            } else {
                flag = !(this.child is DuplicateFilteringReader);
                if (!flag) {
                    ((DuplicateFilteringReader)this.child).EnqueueToken(name);
                }
            }
        }

        public Exception GetError() {
            return this.child.GetError();
        }
    }
    /// <summary>
    /// Wraps a disabled ClientPagedSource and serves pages from its own PageDownloader. The
    /// downloader is registered in the document under "QueryPageBuffer", where other code can find
    /// and fill it.
    /// </summary>
    internal class BufferedPageReader : ReaderBase, IPageReader {
        private bool firstTime;
        private ISessionPool pageBuffer;
        private ClientPagedSource child;
        private int timeout;
        private IRowSource currentPage;
        private DataConnection connMgr;
        private SQLQuery sqlQuery;
        private long queryStartTime;
        private long queryTotalRowCount;

        public BufferedPageReader(BaseDataAccess2 conn, DataConnection connMgr, IDocumentStore doc, PropertyBag context, IDataStatement stmt, SQLQuery sqlQuery, object schemaState, int stmtid) {
            this.connMgr = connMgr;
            this.child = new ClientPagedSource(conn, connMgr, doc, context, stmt, sqlQuery, schemaState, stmtid);
            this.pageBuffer = new PageDownloader(connMgr.GetDbOptionInt(DbOptions.PageBufferMaxPages, 5), connMgr);
            this.firstTime = true;
            this.child.Disable();
            string timeoutValue;
            this.sqlQuery = sqlQuery;
            this.queryStartTime = Clock.K();
            timeoutValue = connMgr.GetConnectionProperty("Timeout");
            bool flag = StringHelper.IsNullOrEmpty(timeoutValue);
            if (!flag) {
                // Seconds to milliseconds, with results that are not positive mapped to -1. When
                // Timeout is empty, this block is skipped and the field keeps its default of 0.
                this.timeout = StringHelper.ParseInt(timeoutValue, -1) * 1000;
                flag = this.timeout > 0;
                if (!flag) {
                    this.timeout = -1;
                }
            }
            doc.Xj("QueryPageBuffer", this.pageBuffer);
        }

        public IRowSource GetCurrentPage() {
            return this.currentPage;
        }

        public void Close() {
            this.child.Release();
            this.pageBuffer.Reset();
        }

        /// <summary>
        /// Asks the child for more pages until the buffer reports a ready page. The first pass
        /// skips ReadNext; later passes stop with false when ReadNext returns false. It then waits
        /// up to timeout for a page, and a null page also returns false.
        /// </summary>
        public bool Advance() {
            long num = Clock.K();
            bool flag;
            while (!this.pageBuffer.HasReadyPages()) {
                flag = !this.firstTime && !this.child.ReadNext();
                if (flag) {
                    return false;
                }
                this.firstTime = false;
                this.child.GetAllPages();
            }
            this.currentPage = this.pageBuffer.WaitForPage(this.timeout);
            flag = this.currentPage == null;
            if (!flag) {
                this.queryTotalRowCount += this.currentPage.GetRowCount();
                // The logged duration starts when this Advance call began, so it includes the time
                // spent waiting for the buffer.
                this.reportQueryProgress(CurrentToken(), this.currentPage.GetRowCount(), num);
                return true;
            }
            return false;
        }

        public string CurrentToken() {
            return this.child.GetQueryText();
        }

        public ItemCollection<IPropertyBag> ReadPage() {
            return this.child.GetAllPages();
        }

        public ItemCollection<IPropertyBag> PeekPage() {
            return this.child.GetPages();
        }

        public ColumnCollection GetColumnSet() {
            return this.child.GetResultSchema();
        }

        public Exception GetError() {
            return this.child.GetError();
        }

        private void reportQueryProgress(string token, int count, long start) {
            ConnectionHelpers.LogPageResult(this.connMgr, token, (long)count, start);
        }
    }
    /// <summary>
    /// Computes paging flag bits for a statement, starting from the mode's constructor value.
    /// </summary>
    internal class PagingMode {
        private int defaultOption;
        private int outputOption;

        public PagingMode(int i) {
            this.outputOption = this.defaultOption = i;
        }
        protected internal PagingMode() : this(FlagNone) {
        }

        /// <summary>
        /// Sequential mode keeps its bit only when MaxThreads (default 5) is above 1, there is no
        /// HTTP test file, and the statement is SELECT or GETDELETED; otherwise the result is
        /// cleared to 0. Client paging adds 4 when the option is set and the select has no offset.
        /// For example, sequential mode with MaxThreads "1" and client paging on gives 4.
        /// </summary>
        public virtual int ResolveFlags(EvdeFen.Sql.IDataConnection conn, EvdeFen.Sql.IDataStatement stmt) {
            EvdeFen.Sql.SQLQuery query = stmt.GetQuery();
            EvdeFen.Sql.StatementType type = query.GetQuery().GetStatementType();
            int t = outputOption;
            bool flag = !(outputOption == FlagSequential);
            if (!flag) {
                flag = StringHelper.QK(conn.GetConnectionProperty("MaxThreads"), 5) > 1 && !ConnectionHelpers.HasHttpTestFile(conn) && (type == EvdeFen.Sql.StatementType.SELECT || type == EvdeFen.Sql.StatementType.GETDELETED);
                if (!flag) {
                    t &= FlagNone;
                }
            }
            flag = !(conn is DataConnection) || !((DataConnection)conn).GetDbOptionFlag(EvdeFen.Sql.DbOptions.ClientPagingMode);
            if (!flag) {
                EvdeFen.Sql.SqlQueryStatement ssqs = query.GetQuery().GetSelect();
                flag = ssqs == null || ssqs.GetOffset() > 0;
                if (!flag) {
                    t |= FlagClientPaging;
                }
            }
            // outputOption is reset to the constructor value before returning.
            outputOption = this.defaultOption;
            return t;
        }

        /// <summary>
        /// The base mode supplies no page source.
        /// </summary>
        protected internal virtual PagingStrategy CreatePageSource(EvdeFen.Sql.IDataConnection conn, EvdeFen.Sql.IDataStatement stmt) {
            return null;
        }

        /// <summary>
        /// Single-bit values, so modes can be combined with | and tested with &amp;.
        /// </summary>
        public static int FlagNone = 0;
        public static int FlagSequential = 1;
        public static int FlagPrefetch = 2;
        public static int FlagClientPaging = 4;
        public static int FlagBuffered = 8;

        public static PagingMode SequentialMode = new PagingMode(FlagSequential);
        public static PagingMode NoneMode = new PagingMode(FlagNone);
        public static PagingMode PrefetchMode = new PagingMode(FlagPrefetch);
        public static PagingMode BufferedMode = new PagingMode(PagingMode.FlagBuffered);

    }
}
