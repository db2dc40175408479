/*
 * Executes a parsed cache statement by pulling rows from a live query and bulk-writing them into a
 * destination table, or by running the cache-side transaction, rename and deleted-row commands.
 * ResolveTable builds CacheOptions from the connection string and the statement's options.
 * ApplyPassThrough validates the statement against those options. NormalizeStatement picks the
 * destination connection: one held in the process-wide transactions map, or a private connection.
 * OpenResultSet then dispatches on the statement kind. TransferCache chains result-set wrappers
 * before TransferRows, and every data command answers with a single summary row built by
 * CreateResultSet.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using EvdeFen.Sql;

namespace SqlNormalization
{
	//通 過 快 取 的 方 式 進 行 傳 輸 。
	internal class CacheQueryHandler : StatementBase
	{

		/// <summary>
		/// Built by BuildCacheOptions during ResolveTable and set back to null by SetParser, so
		/// each new parser gets freshly derived options; ApplyPassThrough, TransferCache and
		/// GetParameterMasker all read it and fail if it was never built.
		/// </summary>
		public LoadOptions CacheOptions;

		/// <summary>
		/// Destination connection; it comes from SetDataAccess or from the shared transactions map
		/// in NormalizeStatement, and this handler never disconnects it.
		/// </summary>
		private IDataAccess dataAccess;

		private IDataAccess sourceAccess;

		/// <summary>
		/// Private destination connection that NormalizeStatement creates only when no other
		/// destination is set; this handler owns it, and CloseStatement disconnects it and clears
		/// it.
		/// </summary>
		private DataAccessBase bulkTransfer;

		// 事 件 處 理 器 。

		private ITransformEvents transformEvents;

		// 來 源 端 的 欄 位 型 態 資 訊 。

		private SqlCollection<SqlColumnDefinition> columnDefinitions;

		/// <summary>
		/// The parameterless form enables pass-through, so ApplyPassThrough adds the "CACHE"
		/// option.
		/// </summary>
		public CacheQueryHandler() : this(true)
		{
		}

		/// <summary>
		/// Per-instance column metadata keyed by the table key from TransferCache, so repeated
		/// executions against the same table ask the source for columns only once.
		/// </summary>
		private KeyedMap<string, ColumnCollection> columnCache = new KeyedMap<string, ColumnCollection>();

		private bool keepNulls = false;

		/// <summary>
		/// Once Prepare has run, the cache entry registered in OpenResultSet stays alive across
		/// executions and is released in CloseStatement instead of after each run.
		/// </summary>
		private bool prepared = false;

		public CacheQueryHandler(bool allowPassThrough) : base()
		{
			this.AllowPassThrough = allowPassThrough;
		}

		public void SetDataAccess(IDataAccess dataAccess)
		{
			this.dataAccess = dataAccess;
		}

		public void SetTransformEvents(ITransformEvents events)
		{
			this.transformEvents = events;
		}

		public void SetColumnDefinitions(SqlCollection<SqlColumnDefinition> definitions)
		{
			this.columnDefinitions = definitions;
		}

		/// <summary>
		/// A new parser invalidates the options built from the old one; the next ResolveTable
		/// rebuilds them, because BuildCacheOptions returns early while CacheOptions is non-null.
		/// </summary>
		public override void SetParser(SqlParser parser)
		{
			base.SetParser(parser);
			this.CacheOptions = null;
		}

		/// <summary>
		/// The base resolution runs first, so BuildCacheOptions can rely on the connection and
		/// parser that it prepares.
		/// </summary>
		public override void ResolveTable()
		{
			base.ResolveTable();
			this.BuildCacheOptions();
		}

		// 結 束 作 業
		public override void CloseStatement()
		{
			// Only the privately created connection is disconnected here; a transaction or
			// injected connection held in dataAccess is left open for its owner.
			if (this.bulkTransfer is IDataAccess)
			{
				((IDataAccess) this.bulkTransfer).Disconnect();
			}
			this.bulkTransfer = null;
			// Prepared statements kept their cache entry across executions, so it is released here
			// using the id recorded in CacheOptions.v.
			if (this.prepared)
			{
				this.ReleaseCacheEntry(CacheOptions.v);
			}
			base.CloseStatement();
		}

		/// <summary>
		/// Sets the flag before base preparation, so every later OpenResultSet keeps its cache
		/// entry rather than releasing it.
		/// </summary>
		public override IDataStatement Prepare()
		{
			this.prepared = true;
			return base.Prepare();
		}

		public override void ApplyPassThrough()
		{
			// Besides validating, this adds the "CACHE" option when pass-through is allowed; it
			// needs CacheOptions to have been built already by ResolveTable.
			base.ApplyPassThrough();
			if (this.AllowPassThrough)
			{
				base.SetOption(ConnectionPermissions.r, "CACHE");
			}
			if (Parser == null)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Invalid query [{0}].", "<NULL>");
			}
			if (Parser.GetCache() == null)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Invalid query [{0}].", Parser.GetOriginal());
			}
			SqlCacheStatement cache = Parser.GetCache();
			SqlStatement statement = cache.GetCacheStatement();
			// Rename and transaction commands carry no inner statement, so they pass validation
			// with nothing more to check; any other statement without one is rejected.
			if (statement == null)
			{
				if(!(cache.IsRenameStatement() || cache.IsTransactionStatement()))
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Invalid query [{0}].", Parser.GetOriginal());
				}
				return;
			}
			// Data-moving statements must have E of at least 1; a is checked only when D is set,
			// which BuildCacheOptions does when the statement names no transaction, and -1 is the
			// lowest value accepted.
			if (statement is SqlGetDeletedStatement || statement is SqlQueryStatement)
			{
				if (this.CacheOptions.E < 1)
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Invalid batch size: [{0}]", this.CacheOptions.E);
				}
				if (this.CacheOptions.D && this.CacheOptions.a < -1)
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Invalid transaction size: [{0}]", this.CacheOptions.a);
				}
				return;
			}
			else if (!(cache.GetCacheStatement() is SqlPassThroughStatement))
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unsupported cache query: {0}", StatementBase.CreateSqlBuilder().Build(statement));
			}
		}

		// 為 交 易 配 對 連 線 。
		public override void NormalizeStatement()
		{
			// Chooses the destination connection before execution. Transaction commands manage
			// their own connections, so they return before any connection is picked here.
			SqlCacheStatement cache = Parser.GetCache();
			String transactionId = cache.GetTransactionId();
			if (cache.IsTransactionStatement())
				return;
			if (StringHelper.IsNullOrEmpty(transactionId))
			{
				// Without a transaction id, an existing destination is reused; otherwise a new
				// cache access is created, kept as bulkTransfer for CloseStatement to release, and
				// connected.
				if (this.dataAccess == null && this.bulkTransfer == null)
				{
					IDataAccess access = base.Connection.CreateCacheAccess(true);
					this.bulkTransfer = (DataAccessBase)access;
					access.Connect();
				}
			}
			else
			{
				// Statements inside a named transaction must write through that transaction's
				// connection, which OpenTransaction must already have registered; otherwise this
				// step throws.
				this.dataAccess = this.FindTransaction(transactionId);
				if (this.dataAccess == null)
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The transaction [{0}] does not exist.", transactionId);
				}
			}
		}

		public override IResultSet OpenResultSet()
		{
			// The modifiers run first; the same cache instance is returned, so everything below
			// reads it after Modify has run.
			SqlCacheStatement cache = this.ApplyCacheModifiers(Parser.GetCache());
			SqlStatement statement = cache.GetCacheStatement();
			String transactionId = cache.GetTransactionId();
			// A cache entry is registered before any branch runs; it is null when CacheOptions.v
			// already holds an entry from an earlier execution, which makes the release in the
			// finally block do nothing.
			String entry = this.RegisterCacheEntry();
			DataAccessLog.Log("Execute Cache", Parser.GetOriginal());
			try
			{
				// The branches are tested in order and the first match wins: transaction open,
				// commit and rollback, then rename, then data transfer, then deleted-row handling.
				if (cache.IsOpenTransaction())
				{
					return this.OpenTransaction(transactionId);
				}
				if (cache.IsCommitTransaction())
				{
					return this.CommitTransaction(transactionId);
				}
				if (cache.IsRollbackTransaction())
				{
					return this.RollbackTransaction(transactionId);
				}
				if (cache.IsRenameStatement())
				{
					return this.RenameTable(cache.GetTable(), cache.GetNewTableName());
				}

				// Both queries and raw pass-through SQL take the same transfer pipeline;
				// TransferCache tells them apart again by statement type.
				if (statement is SqlQueryStatement || cache.GetCacheStatement() is SqlPassThroughStatement)
				{
					return this.TransferCache();
				}
				if (statement is SqlGetDeletedStatement)
				{
					return this.GetParameterMasker();
				}

				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unsupported cache query: {0}", StatementBase.CreateSqlBuilder().Build(cache.GetCacheStatement()));
			}
			finally
			{
				// Unprepared runs drop their entry right away; prepared runs keep it until
				// CloseStatement.
				if (!this.prepared)
				{
					this.ReleaseCacheEntry(entry);
				}
			}
		}

		// 快 取 指 令 支 援 ( 如 檢 索 與 刪 除 增 量 資 料 )。
		protected internal override IResultSet ProcessResultSet(IResultSet resultSet)
		{
			// The row count is read before base processing, so the log reports the count exactly
			// as the incoming result set gave it.
			long rows = resultSet.GetRowsAffected();
			if (Parser.GetCache() != null)
			{
				int code = 1; LogModule hdr = LogModule.SqlCache; String msg = "Cache: {0} rows inserted or updated."; Object[] arg = new Object[] { rows };
				base.Connection.LogMessage(code, hdr, MessageFormatter.L(msg, arg));
			}
			resultSet = base.ProcessResultSet(resultSet);
			CacheSession session = base.Connection.GetCacheSession();
			// The table, the parser and the processed result set are passed on to the connection's
			// cache session after base processing has run.
			session.e(this.GetTable3(), Parser, resultSet);
			return resultSet;
		}

		public override void CancelExecution()
		{
			if (this.Logger != null)
			{
				this.Logger.Log(4, LogModule.ExecOrigin.WithConnId(base.Connection.GetConnectionId()), "Cancel SQL: '{0}'.", Parser.GetOriginal());
			}
			// With no source access, cancellation goes through the base statement; otherwise the
			// current source statement is cancelled directly and marked cancelled, and nothing
			// happens when no statement is running yet.
			if (this.sourceAccess == null)
			{
				base.CancelExecution();
			}
			else
			{
				if (this.CurrentStatement != null)
				{
					this.IsCancelled = true;
					this.sourceAccess.CancelQuery(this.CurrentStatement);
				}
			}
		}

		private void BuildCacheOptions()
		{
			// Runs at most once per parser and does nothing without a connection, which leaves
			// CacheOptions null.
			if (CacheOptions != null || base.Connection == null)
			{
				return;
			}
			DataConnection connection = base.Connection;
			QueryOptions options = null;
			try
			{
				// Options come from the full connection string together with the statement's own
				// options, whose names ToOptionMap lowercases; any parse failure is rethrown as a
				// statement-sourced driver error.
				options = QueryOptions.H(connection.GetFullConnectionString(), ToOptionMap(Parser.GetCache().GetOptions()), null);
			}
			catch (System.Exception ex)
			{
				throw DriverErrors.ToSystemException(DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.STMT));
			}
			if (StringHelper.IsNullOrEmpty(options.cup))
			{
				// With no value given, cup becomes "evdefen_c_temp", which is later copied to
				// CacheOptions.n.
				options.cup = "evdefen_c_temp";
			}
			// A statement without a cache part is replaced by an empty cache statement, so the
			// checks below run against defaults instead of null.
			SqlCacheStatement cache = Parser.GetCache();
			cache = cache == null ? new SqlCacheStatement(null) : cache;
			SqlStatement statement = cache.GetCacheStatement();
			// Mode w: schema-only statements get 1; otherwise queries and pass-through get 3,
			// get-deleted gets 4 and anything else gets 0. TransferCache treats w of 1 or less
			// specially.
			this.CacheOptions = new LoadOptions();
			// 模 式 設 定 。
			if (!cache.IsSchemaOnly())
			{
				if (statement is SqlQueryStatement || statement is SqlPassThroughStatement)
				{
					this.CacheOptions.w = 3;
				}
				else if (statement is SqlGetDeletedStatement)
				{
					this.CacheOptions.w = 4;
				}
				else
				{
					this.CacheOptions.w = 0;
				}
			}
			else
			{
				this.CacheOptions.w = 1;
			}

			// u starts at 58 or 0, then drop-existing ORs in bit 1; for example, keep-schema plus
			// drop-existing gives 58 | 1 = 59.
			if (cache.IsKeepSchema() || !options.O)
			{
				this.CacheOptions.u = 58;
			}
			else
			{
				this.CacheOptions.u = 0;
			}
			if (cache.IsDropExisting() || options.j)
			{
				this.CacheOptions.u |= 1;
			}

			// Q is rebuilt from zero, with each option adding a distinct bit; truncate together
			// with cue gives 1 | 4 = 5.
			CacheOptions.Q = 0;
			if(cache.IsTruncate() || options.cum)
			{
				CacheOptions.Q |= 1;
			}

			if (options.ctw)
			{
				CacheOptions.Q |= 2;
			}

			if (options.cue)
			{
				CacheOptions.Q |= 4;
			}

			if (options.cty)
			{
				CacheOptions.Q |= 8;
			}

			// p is 1 when cui is set, even if cuj is also set; it is 2 only when cuj alone is set,
			// and 0 otherwise.
			if (options.cui)
			{
				CacheOptions.p = 1;
			}
			else if (options.cuj)
			{
				CacheOptions.p = 2;
			}
			else
			{
				CacheOptions.p = 0;
			}

			CacheOptions.I = false;

			//批 次 大 小 。
			CacheOptions.E = options.p;

			//交 易 大 小 。
			CacheOptions.a = options.cuk;

			CacheOptions.x = options.cua;

			CacheOptions.v = null;

			CacheOptions.bqz = !options.W;

			CacheOptions.brc = options.cud;

			//以 交 易 方 式 同 步 資 料 。
			CacheOptions.D = StringHelper.IsNullOrEmpty(cache.GetTransactionId());
			// i is inverted from options.x: 0 when x is set, 1 when it is not.
			CacheOptions.i = options.x ? 0 : 1;

			CacheOptions.brd = options.T;

			CacheOptions.S = options.cuo;

			CacheOptions.c = options.Y;

			this.CacheOptions.P = true;

			CacheOptions.n = options.cup;

			CacheOptions.bre = options.Q;

			CacheOptions.brf = options.cut;

			CacheOptions.g = options.v;

			CacheOptions.b = options.cun;

			CacheOptions.brm = options.cuv;

			CacheOptions.bru = options.cul;

			CacheOptions.s = options.mm;
			CacheOptions.j = options.fA;
			CacheOptions.bse = options.u;
			try
			{
				// Each value is 0 when its option is empty, 1 when StringHelper.Qc returns true
				// for the text and 2 otherwise; a failure here is swallowed, so V and r keep their
				// earlier values, and r does too when V throws.
				CacheOptions.V = StringHelper.IsNullOrEmpty(options.ff) ? 0 : StringHelper.Qc(options.ff, false) ? 1 : 2;
				CacheOptions.r = StringHelper.IsNullOrEmpty(options.fC) ? 0 : StringHelper.Qc(options.fC, false) ? 1 : 2;
			}
			catch (System.Exception)
			{
			}
		}

		private static String[] ResolveAliases(ColumnInfo[] columns, String[] names)
		{
			// Rewrites the names array in place and returns the same array; a null array gives
			// null.
			if (names == null)
			{
				return null;
			}
			// Each name is matched by a linear scan over the columns, taking the first key match.
			// For example, if names[0] matches columns[2]'s name, it becomes columns[2]'s alias;
			// names with no match stay as they are.
			for (int i = 0; i < names.Length; i++)
			{
				int j = 0;
				while (j < columns.Length)
				{
					if (StringHelper.IsKeyMatch(names[i], columns[j].GetColumnName()))
						break;
					j++;
				}
				if (j < columns.Length)
				{
					names[i] = columns[j].GetColumnAlias();
				}
			}
			return names;
		}

		private SqlCacheStatement ApplyCacheModifiers(SqlCacheStatement cache)
		{
			// The catalog and schema come from the connection's cache settings, together with the
			// fixed value 7 passed to A.
			CacheSyncOptions modifier = new CacheSyncOptions();
			modifier.f(base.Connection.GetCacheCatalog());
			modifier.P(base.Connection.GetCacheSchema());
			modifier.A(7);
			// A throwaway parser wraps the cache statement only so Modify can be applied; the
			// method returns the cache instance it received, not anything read back from the
			// parser.
			SqlParser parser = new SqlParser(null, cache, StatementType.CACHE);
			modifier.Modify(parser);
			return cache;
		}


		// 交 易 開 始 時 : 會 開 啟 交 易 連 線 。  
		private IResultSet OpenTransaction(String transactionId)
		{
			if (StringHelper.IsNullOrEmpty(transactionId))
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Transaction Id was missing.");
			}
			// The map is shared by every handler, so the duplicate check and the insert run under
			// one lock; two opens of the same id cannot both succeed.
			lock (CacheQueryHandler.transactions)
			{
				String key = StringHelper.fc(transactionId);
				if (transactions.ContainsKey(key))
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Transaction [{0}] is already open.", transactionId);
				}
				else
				{
					// The connection is created, connected and put into a transaction before it is
					// handed to the shared map, so a later statement in this transaction finds it
					// ready to use.
					IDataAccess access = base.Connection.CreateCacheAccess(true);
					access.Connect();
					access.BeginTransaction();
					CacheQueryHandler.transactions.v(key, access);
				}
			}

			// Opening, committing and rolling back all return an empty result with a row count of
			// 0.
			if (Logger != null)
			{
				Logger.Log(3, LogModule.SqlTransaction.WithConnId(base.Connection.GetConnectionId()), "The transaction '{0}' is opened.", transactionId);
			}

			return new ResultSetBuilder(base.Connection, null).WithRowCount(0).GetResultSet();
		}

		// 交 易 提 交 時 ： 提 交 並 關 閉 交 易 連 線 。
		private IResultSet CommitTransaction(String transactionId)
		{
			if (StringHelper.IsNullOrEmpty(transactionId))
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Transaction Id was missing.");
			}
			IDataAccess access;
			lock (CacheQueryHandler.transactions)
			{
				String key = StringHelper.fc(transactionId);
				// The key is derived with StringHelper.fc exactly as in OpenTransaction and
				// FindTransaction, so the same id reaches the same entry.
				if (transactions.ContainsKey(key))
				{
					access = CacheQueryHandler.transactions.v(key);
				}
				else
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The transaction [{0}] does not exist.", transactionId);
				}
				// Commit, disconnect and removal all happen inside the lock. If the commit throws,
				// the entry stays in the map.
				access.CommitTransaction();
				access.Disconnect();
				CacheQueryHandler.transactions.u(key);
			}

			if (Logger != null)
			{
				Logger.Log(3, LogModule.SqlTransaction.WithConnId(base.Connection.GetConnectionId()), "The transaction '{0}' is committed.", transactionId);
			}

			return new ResultSetBuilder(base.Connection, null).WithRowCount(0).GetResultSet();
		}

		// 交 易 回 復 時 ： 回 復 並 關 閉 交 易 連 線 。
		private IResultSet RollbackTransaction(String transactionId)
		{
			if (StringHelper.IsNullOrEmpty(transactionId))
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Transaction Id was missing.");
			}
			IDataAccess access;
			lock (CacheQueryHandler.transactions)
			{
				String key = StringHelper.fc(transactionId);
				if (transactions.ContainsKey(key))
				{
					access = CacheQueryHandler.transactions.v(key);
				}
				else
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The transaction [{0}] does not exist.", transactionId);
				}
				access.RollbackTransaction();
				access.Disconnect();
				CacheQueryHandler.transactions.u(key);
			}

			if (Logger != null)
			{
				Logger.Log(3, LogModule.SqlTransaction.WithConnId(base.Connection.GetConnectionId()), "The transaction '{0}' is rollbacked.", transactionId);
			}

			return new ResultSetBuilder(base.Connection, null).WithRowCount(0).GetResultSet();
		}

		// 更 名 資 料 表 。
		private IResultSet RenameTable(SqlTable source, String newName)
		{
			// A missing table, table name or new name is rejected before any SQL is built.
			if (source == null || StringHelper.IsNullOrEmpty(source.GetName()) || StringHelper.IsNullOrEmpty(newName))
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Cannot rename table without original name and new name");
			}
			SqlTable table = SqlTable.CreateBuilder(newName).Build();
			AlterTableAction atact = new ReNameTableAction(table);
			SqlAlterTableStatement stmt = new SqlAlterTableStatement(null);
			stmt.SetAlterTableAction(atact);
			stmt.SetTable(source);
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetStatement(stmt);
			// The ALTER TABLE statement is rendered to text and parsed again into a query, then
			// run on the destination connection chosen by GetDestinationAccess.
			SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1, null, null);
			if (Logger != null)
			{
				Logger.Log(4, LogModule.ExecOrigin.WithConnId(base.Connection.GetConnectionId()), "Executing SQL: '{0}'.", query.GetQuery().GetOriginal());
			}

			try
			{
				// CurrentStatement is set so CancelExecution can reach it; errors are logged and
				// then rethrown unchanged.
				CurrentStatement = GetDestinationAccess().CreateStatement(query);
				IResultSet result = GetDestinationAccess().ExecuteQuery(CurrentStatement, new QueryParameterCollection(), 0);
				if (Logger != null)
				{
					Logger.Log(3, LogModule.ExecOrigin.WithConnId(base.Connection.GetConnectionId()), "Executed SQL: '{0}'.", query.GetQuery().GetOriginal());
				}

				return result;
			}
			catch (System.Exception ex)
			{
				if (Logger != null)
				{
					Logger.Log(1, LogModule.SqlTransaction.WithConnId(base.Connection.GetConnectionId()), "Error: " + StringHelper.GetMessage(ex));
				}

				throw;
			}
		}

		// @param passThrough 是 否 向 後 端 資 料 庫 直 接 提 交 。
		private IResultSet ExecuteLiveQuery(String sql, QueryParameterCollection parameters, int flags, bool passThrough)
		{
			// Without a source access, the SQL runs as a fresh command on this connection; with
			// one, it runs directly on the source, and that statement becomes CurrentStatement so
			// it can be cancelled.
			if (sourceAccess == null)
			{
				StatementBase command;

				// Pass-through SQL is kept unparsed and run as a pass-through select; other SQL
				// goes through DefaultOptions().DT, and an AutoCacheQuery result gets cache mode
				// 1.
				if (passThrough)
				{
					command = new PassThroughSelectCommand();
					command.SetConnection(base.Connection);
					command.SetParser(new SqlParser(sql, null, StatementType.UNPARSED));
					command.SetAttempt(1);
					command.ResolveTable();
				}
				else
				{
					command = new DefaultOptions().DT(base.Connection, 1, sql);
					if (command is AutoCacheQuery)
					{
						((AutoCacheQuery) command).SetCacheMode(1);
					}
				}

				// Both paths use the timeout taken from CacheOptions.x together with the caller's
				// flags.
				command.SetTimeout(this.CacheOptions.x);
				command.SetExecutionFlags(flags);

				return command.Execute(parameters);

			}
			else
			{
				// On the source path, pass-through SQL is likewise wrapped unparsed, while other
				// SQL is parsed first.
				if (passThrough)
				{
					CurrentStatement = sourceAccess.CreateStatement(new SQLQuery(new SqlParser(sql, null, StatementType.UNPARSED), 1));
				}
				else
				{
					CurrentStatement = sourceAccess.CreateStatement(new SQLQuery(SqlParser.Parse(sql), 1));
				}

				CurrentStatement.SetTimeout(CacheOptions.x);
				return sourceAccess.ExecuteQuery(CurrentStatement, parameters, flags);
			}
		}

		// 轉 換 所 有 的 快 取 串 流 。
		private IResultSet TransferCache()
		{
			// Timestamps taken at start, after retrieval, after transformation and at the end feed
			// the three elapsed-time log lines.
			long startTime = Clock.K();
			DataAccessBase transfer = this.GetBulkTransfer();
			SqlCacheStatement cache = Parser.GetCache();
			String sql;
			int flags = base.ExecutionFlags;
			ColumnCollection columns = null;
			bool passThrough = false;
			SqlStatement statement = cache.GetCacheStatement();

			// Stays true unless the statement is a plain single-table select; pass-through SQL
			// always counts as multi-table.
			bool multiTable = true;
			SqlTable table = statement.GetTable();
			System.String tableKey = table == null ? null : StringHelper.fb(table.GetFullName());
			if (statement is SqlQueryStatement)
			{
				// With w of 1 or less (schema-only, or an unrecognised kind), the caller's
				// execution flags are replaced by 2.
				if (CacheOptions.w <= 1)
				{
					flags = 2;
				}
				// Only a select over exactly one table that is not SELECT INTO gets the table's
				// columns passed on for metadata adjustment.
				if (statement is SqlSelectStatement && ((SqlSelectStatement) statement).GetTables().Size() == 1 && !(statement is SqlSelectIntoStatement))
				{
					multiTable = false;
				}

				// Columns come from the source access when one is set, otherwise from the
				// connection, and are fetched once per table key.
				if (!columnCache.ContainsKey(tableKey))
				{
					if (sourceAccess == null)
					{
						columnCache.v(tableKey, new ColumnCollection(base.Connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName())));
					}
					else
					{
						columnCache.v(tableKey, new ColumnCollection(sourceAccess.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName(), null)));
					}
				}

				if (!multiTable)
				{
					columns = columnCache.v(tableKey);
				}

				SqlBuilder builder = SqlBuilder.CreateBuilder();
				builder.SetBuildOptions(base.Connection.GetRebuildOptions());
				builder.SetStatement(statement);
				sql = builder.Build();

			}
			else
			{
				SqlPassThroughStatement passThroughStatement = (SqlPassThroughStatement) statement;
				sql = passThroughStatement.GetSqlText();
				passThrough = true;
			}

			// Queries are rebuilt into SQL with the connection's rebuild options; pass-through
			// text runs as written.
			IResultSet resultSet = this.ExecuteLiveQuery(sql, Parameters, flags, passThrough);
			long retrievedTime = Clock.K();
			if (Logger != null)
			{
				Logger.Log(2, LogModule.SqlCache.WithConnId(base.Connection.GetConnectionId()), "Retrieving the live ResultSet is finished. Elapsed time: {0}ms", retrievedTime - startTime);
			}

			// The live rows pass through a chain of wrappers in this order: non-finite values,
			// metadata adjustment, optional column mapping, sync or soft-delete columns, column
			// filtering, an optional timeout, then the uii wrapper that TransferRows reads.
			resultSet = new NonFiniteValueResultSet(resultSet);

			// When both brv and brx are set, metadata adjustment runs without the table's columns
			// even for a single-table select.
			ColumnCollection targetColumns = columns;
			if (CacheOptions.brv && CacheOptions.brx)
			{
				targetColumns = null;
			}

			resultSet = new MetadataAdjustingResultSet(resultSet, targetColumns, columnDefinitions, CacheOptions, multiTable);
			// Column mapping applies only when BuildTransformEvents returns handlers. After
			// mapping, the bsc names are rewritten to the matching column aliases, so later stages
			// look them up by the names the mapped result set reports.
			ITransformEvents events = BuildTransformEvents(transfer);
			if (events != null)
			{
				SqlParser parser = new SqlParser(sql, statement, StatementType.SELECT);
				resultSet = new ColumnMappedResultSet2(events, parser, resultSet);
				CacheOptions.bsc = ResolveAliases(resultSet.GetMetadata(), CacheOptions.bsc);
			}

			// bsd takes precedence; the soft-delete wrapper applies only when bsd is off and brm
			// matches "SoftDelete".
			if (CacheOptions.bsd)
			{
				resultSet = new SyncColumnResultSet(resultSet, CacheOptions.y, CacheOptions.bqy, CacheOptions.I, true, CacheOptions.R);
			}
			else if (StringHelper.IsKeyMatch(CacheOptions.brm, "SoftDelete"))
			{
				resultSet = new DeletedFlagResultSet(resultSet);
			}

			long transformedTime = Clock.K();
			if (Logger != null)
			{
				Logger.Log(2, LogModule.SqlCache.WithConnId(base.Connection.GetConnectionId()), "Transforming ResultSet is finished. Elapsed time: {0}ms", transformedTime - retrievedTime);
			}

			// Filtering needs cached columns for the table; it is skipped when there is no table
			// key or nothing was cached under it.
			if (tableKey != null && columnCache.v(tableKey) != null)
			{
				resultSet = new ColumnFilterResultSet(resultSet, columnCache.v(tableKey), CacheOptions.bsc, Logger);
			}

			try
			{
				// The TrialValueResultSet wrapper is added only for a positive command timeout on
				// the connection.
				if (base.Connection.CommandTimeout > 0)
				{
					resultSet = new TrialValueResultSet(resultSet, base.Connection.CommandTimeout);
				}
				resultSet = new uii(resultSet, CacheOptions);
				// The summary row reports the buffer's counts and failure, with the value from
				// uii's I() as its first column.
				ResultBuffer buffer = transfer.TransferRows(resultSet, cache.GetTable(), CacheOptions);
				return CreateResultSet(buffer, base.Connection, ((uii) resultSet).I(), null);
			}
			catch (System.Exception ex)
			{
				if (Logger != null)
				{
					Logger.Log(0, LogModule.SqlCache.WithConnId(base.Connection.GetConnectionId()), "Cache failed: " + StringHelper.GetMessage(ex));
				}

				throw;
			}
			finally
			{
				try
				{
					// Closing the outermost wrapper happens even on failure, and a failure during
					// close is ignored so it cannot hide the original exception.
					if (resultSet != null)
					{
						resultSet.Close();
					}
				}
				catch (System.Exception)
				{
				}
				long finishedTime = Clock.K();
				if (Logger != null)
				{
					Logger.Log(2, LogModule.SqlCache.WithConnId(base.Connection.GetConnectionId()), "Caching is finished. Elapsed time: {0}ms", finishedTime - startTime);
				}
			}
		}

		public IResultSet GetParameterMasker()
		{
			SqlCacheStatement cache = Parser.GetCache();
			ColumnInfo[] columns;
			try
			{
				SqlTable table = cache.GetTable();
				// Any error while reading the destination columns is treated the same as a missing
				// table.
				columns = GetDestinationAccess().GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName(), null);
			}
			catch (System.Exception)
			{
				columns = null;
			}

			// 目 的 表 不 存 在 時 要 求 刪 除 性 資 料 ： 不 執 行 目 的 端 的 寫 入 。
			if (columns == null || columns.Length == 0)
			{
				if (Logger != null)
				{
					Logger.Log(2, LogModule.SqlCache.WithConnId(base.Connection.GetConnectionId()), "Skipping GetDeleted: The Destination table does not exist.");
				}

				return CreateResultSet(new ResultBuffer(), base.Connection, null, null);
			}

			// The destination exists, so the get-deleted SQL is rebuilt and run live, and its rows
			// are transferred through the uii wrapper.
			DataAccessBase transfer = this.GetBulkTransfer();
			SqlGetDeletedStatement statement = (SqlGetDeletedStatement) cache.GetCacheStatement();
			SqlBuilder builder = SqlBuilder.CreateBuilder();
			builder.SetBuildOptions(base.Connection.GetRebuildOptions());
			builder.SetStatement(statement);
			String sql = builder.Build();
			IResultSet resultSet = ExecuteLiveQuery(sql, Parameters, base.ExecutionFlags, false);
			try
			{
				resultSet = new uii(resultSet, CacheOptions);
				int previousFlags = CacheOptions.F;
				// Toggles bit 1 of F only for this transfer so the rows are applied as deletions;
				// the previous value is restored even if TransferRows throws.
				CacheOptions.F ^= 1;
				ResultBuffer buffer;
				try
				{
					buffer = transfer.TransferRows(resultSet, cache.GetTable(), CacheOptions);
				}
				finally
				{
					CacheOptions.F = previousFlags;
				}
				return CreateResultSet(buffer, base.Connection, ((uii) resultSet).I(), null);
			}
			catch (System.Exception ex)
			{
				if (Logger != null)
				{
					Logger.Log(0, LogModule.SqlCache.WithConnId(base.Connection.GetConnectionId()), "Delete from Cache failed: " + StringHelper.GetMessage(ex));
				}

				throw;
			}
			finally
			{
				try
				{
					if (resultSet != null)
					{
						resultSet.Close();
					}
				}
				catch (System.Exception)
				{
				}
			}
		}

		private String RegisterCacheEntry()
		{
			// An entry is created only when none is recorded yet; its id is stored in
			// CacheOptions.v, where CloseStatement finds it. A second call before release returns
			// null.
			if (StringHelper.IsNullOrEmpty(CacheOptions.v))
			{
				String entry = ResultCache2.GetOrAdd(this, DateValue.u());
				ResultCache2.SetFlag(entry, true);
				CacheOptions.v = entry;
				return entry;
			}
			return null;
		}

		private void ReleaseCacheEntry(String entry)
		{
			// Null or empty ids are ignored, which lets OpenResultSet call this with whatever
			// RegisterCacheEntry returned.
			if (!StringHelper.IsNullOrEmpty(entry))
			{
				ResultCache2.Remove(entry);
			}
		}

		private DataAccessBase GetBulkTransfer()
		{
			// A transaction or injected connection takes precedence, but it must also be a
			// DataAccessBase; otherwise the private connection from NormalizeStatement is used.
			// Having neither means NormalizeStatement never created one, and the call throws.
			if (dataAccess != null)
			{
				if (dataAccess is DataAccessBase)
				{
					return (DataAccessBase) dataAccess;
				}
				else
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unable to cast the DataContext to IBulkTransfer");
				}
			}
			else
			{
				if (bulkTransfer == null)
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unable to cast the DataContext to IBulkTransfer");
				}
		
				return bulkTransfer;
			}
		}

		// @return the IDataAccess type destination
		private IDataAccess GetDestinationAccess()
		{
			// Same precedence as GetBulkTransfer, but the private connection must be usable as an
			// IDataAccess.
			if (dataAccess != null)
			{
				return dataAccess;
			}
		
			if (!(this.bulkTransfer is IDataAccess))
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unable to cast the Transfer to IDataAccess");
			}
		
			return (IDataAccess) this.bulkTransfer;
		}

		// 取 得 交 易 指 定 的 連 線 。
		private IDataAccess FindTransaction(String transactionId)
		{
			// An empty id or an unknown key both give null; the caller decides whether that is an
			// error.
			if (StringHelper.IsNullOrEmpty(transactionId))
			{
				return null;
			}
		
			String key = StringHelper.fc(transactionId);
			lock (CacheQueryHandler.transactions)
			{
				if (transactions.ContainsKey(key))
				{
					return transactions.v(key);
				}
			}
			return null;
		}

		private ITransformEvents BuildTransformEvents(DataAccessBase transfer)
		{
			ITransformEvents events = this.transformEvents;
			// Renaming applies when brc is positive or bqz is set; the identifier pattern is read
			// only when the destination is a BaseDataAccess.
			bool renameColumns = this.CacheOptions.brc > 0 || this.CacheOptions.bqz;
			bool isBaseAccess = transfer is BaseDataAccess;

			// When neither condition holds, the injected handlers are returned unchanged, which
			// may be null.
			if (renameColumns || isBaseAccess)
			{
				AliasTransformEvents aliasEvents = new AliasTransformEvents();
				if (renameColumns)
				{
					aliasEvents.SetRenameDepth(this.CacheOptions.brc);
					aliasEvents.SetPreserveNames(this.CacheOptions.bqz);
				}
				if (isBaseAccess)
				{
					System.String pattern = null;
					// The pattern is read from the destination's SYS_SQLINFO table; when no row
					// comes back or the query fails, no prefix is set and transfer goes on.
					System.String sqlText = "SELECT [VALUE] FROM [SYS_SQLINFO] WHERE [NAME] = 'IDENTIFIER_PATTERN'";
					SQLQuery query = new SQLQuery(SqlParser.Parse(sqlText), 1, null, null);
					IDataStatement statement = null;
					IResultSet result = null;
					try
					{
						statement = ((BaseDataAccess) transfer).CreateStatement(query);
						result = ((BaseDataAccess) transfer).ExecuteQuery(statement, null, 0);
						// Only the first row is read, and only its first column is taken, as a
						// string.
						if (result.Next())
						{
							pattern = ((System.String) result.GetValue(0, 16));
						}
					}
					catch (System.Exception ex)
					{
						if (Logger != null)
						{
							Logger.Log(3, LogModule.SqlCache.WithConnId(base.Connection.GetConnectionId()), " Unable to get the identifier pattern to normalize the column name, error: {0}", StringHelper.GetMessage(ex));
						}

					}
					finally
					{
						try
						{
							if (result != null)
							{
								result.Close();
							}
						}
						catch (System.Exception)
						{
						}
						try
						{
							if (statement != null)
							{
								statement.Close();
							}
						}
						catch (System.Exception)
						{
						}
					}

					if (!StringHelper.IsNullOrEmpty(pattern))
					{
						aliasEvents.SetPrefix(pattern);
					}
				}

				// Handlers are combined in a fixed order: injected handlers first, then the alias
				// handler, then any handlers the destination provides.
				events = events != null ? (ITransformEvents) new CompositeTransformEvents(events, aliasEvents) : aliasEvents;
				if (((RealDbDataAccess) transfer).GetTransformEvents() != null)
				{
					events = new CompositeTransformEvents(events, ((RealDbDataAccess) transfer).GetTransformEvents());
				}
			}

			return events;
		}

		private static IResultSet CreateResultSet(ResultBuffer buffer, DataConnection connection, object lastValue, System.String lastKey)
		{
			// Builds the one-row summary returned by every data command. The columns are the last
			// value, the valid row count and the last key, then two error columns that are null
			// unless the buffer recorded a failure, in which case the second holds its message.
			DataTypeList row = new DataTypeList();
			row.Add(lastValue);
			row.Add(buffer.ValidCount);
			row.Add(lastKey);
			if (buffer.Failure != null)
			{
				row.Add("");
				row.Add(StringHelper.GetMessage(buffer.Failure));
			}
			else
			{
				row.Add(null);
				row.Add(null);
			}
			// The five column definitions follow the same positions as the values added to the row
			// above.
			ColumnInfo[] columns = new ColumnInfo[5];

			var index = 0;
			columns[index++] = CreateColumn(0, "LAST_RECORD_MAX_TIME", 6, 0);
			columns[index++] = CreateColumn(1, "AFFECTED_ROWS", 11, 0);
			columns[index++] = CreateColumn(2, "LAST_PRIMARY_KEY", 16, 2000);
			columns[index++] = CreateColumn(3, "LAST_ERROR_CODE", 16, 50);
			columns[index++] = CreateColumn(4, "LAST_ERROR_MESSAGE", 16, 2000);

			ItemList2<DataTypeList> rows = new ItemList2<DataTypeList>();
			rows.Add(row);
			uPX result = new uPX(connection, columns, rows);
			result.L(buffer.ValidCount);
			result.L();
			return result;
		}

		// 依 照 輸 入 的 索 引 初 值 、 欄 位 名 稱 、 資 料 型 態 及 大 小 ， 來 設 定 並 傳 回 資 料 行 資 訊 。 
		private static MetaInfo CreateColumn(int index, String name, int dataType, int size)
		{
			// The name is passed twice, and the size comes from the caller: 2000 for the key and
			// message columns, 50 for the code column.
			return new MetaInfo(index, "", "", "", "", name, name, dataType, 0, size, 0, 0, false, false, false, true, true, false, false, null, null, null);
		}

		private static KeyedMap<System.String, System.String> ToOptionMap(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCacheOption> options)
		{
			// Gives null, not an empty map, when there are no options. Names are lowercased, and
			// values are evaluated to strings, with "" as the fallback.
			if (options != null && options.Size() > 0)
			{
				KeyedMap<System.String, System.String> map = new KeyedMap<System.String, System.String>();
				foreach (SqlCacheOption option in options)
				{
					map.v(option.GetOpName().ToLower(), option.GetOpValue().Evaluate().GetValueAsString(""));
				}
				return map;
			}
			return null;
		}

		/// <summary>
		/// Shared by every handler in the process and locked on itself whenever it is used;
		/// OpenTransaction adds entries, CommitTransaction and RollbackTransaction remove them, and
		/// NormalizeStatement reads them.
		/// </summary>
		public static KeyedMap<System.String, IDataAccess> transactions = new KeyedMap<System.String, IDataAccess>();

	}

}
