/*
 * Limits how many row reads run at once for each connection and query, then reads the rows. Each
 * iterator takes a slot from a semaphore shared by its connection and query id, takes a key from a
 * gate shared by its connection, reads every row from a page reader in one call, and then gives
 * the slot and key back. StartReading must run before ReadRows, and it blocks until a slot frees
 * up or two minutes pass. Both ReadRows and Interrupt release, and the _released flag lets only
 * the first of them do so. Static maps, each locked on itself, hold the semaphores under
 * "connection:query" and the gates under the connection id.
 */
namespace SqlNormalization {
	using System;
	using EvdeFen.Sql;

	#region QueryIterator

	internal sealed class QueryIterator : IteratorBase {
		private IRequestHandler _provider;
		private PageReader _pageReader;
		private string _queryId;
		private int _iteratorKey;
		/// <summary>
		/// 0 while the key and slot are held and 1 once they are given back; it is an int so that
		/// Interlocked.Exchange can swap it atomically.
		/// </summary>
		private int _released;

		public QueryIterator(CacheStore _db, IDocumentStore _nSchema, object _obj, PropertyBag _paging, SQLQuery _query, IRequestHandler _provider) :
			base(_db, _nSchema, _obj, _paging) {
			this._provider = _provider;

			if (_query != null) {
				_queryId = _query.GetQueryId();
			}
			else {
				// A null query makes every such iterator on a connection share one semaphore,
				// stored under "connection:".
				_queryId = "";
			}
		}

		public override void StartReading() {
			_iteratorKey = AcquireIterator(l, _queryId);
			// This resets the flag after the acquire, so an iterator that is started again can
			// release its new key.
			System.Threading.Interlocked.Exchange(ref _released, 0);

			ObjectDescriptor schema = null;

			PropertyBag parameters = null;

			if (P is string)
				schema = ReaderFactory.A((string)P);

			// Parameters are built only when a reader will be created, and only then do they carry
			// the key as the string "iterator@key".
			if ((schema != null || P is AuthRequest)) {
				parameters = Q;

				if (parameters == null) {
					parameters = new PropertyBag();
				}

				parameters.H("iterator@key", "" + _iteratorKey);
			}

			if (P is AuthRequest) {
				_pageReader = ReaderFactory.H(p, (AuthRequest)P, parameters, _provider);
			} else if (schema != null) {
				_pageReader = ReaderFactory.e(p, schema, parameters, _provider);
			}

			if (_pageReader != null) {
				// The queue size comes from DbOptions and falls back to 5000 when the option is
				// unset.
				_pageReader.B(L().DF(DbOptions.ParallelPageProviderQueueSize, 5000));
				_pageReader.f(1);
				_pageReader.n(-1);

				if (_provider is IPageSetter) {
					_pageReader.G((IPageSetter)_provider);
				}
			}
		}

		public override ItemCollection<IPropertyBag> ReadRows() {
			try {
				ItemCollection<IPropertyBag> records = new ItemCollection<IPropertyBag>();

				// When no reader was created, the result is an empty collection, and the finally
				// block still releases the key.
				if (_pageReader == null)
					return records;

				while (!_pageReader.G() && _pageReader.L(-1)) {
					records.Add(_pageReader.H());
				}

				return records;
			} finally {
				// Runs even when reading throws. Interrupt also releases; only the first of the
				// two releases the key.
				ReleaseOnce();
			}
		}

		private void ReleaseOnce() {
			// Exchange returns the old value, so only the caller that sees 0 releases; a second
			// call sees 1 and does nothing.
			if (System.Threading.Interlocked.Exchange(ref _released, 1) == 0) {
				ReleaseIterator(l, _queryId, _iteratorKey);
			}
		}

		public override void Interrupt() {
			try {
				if (_pageReader != null && !_pageReader.G()) {
					// Only a reader that has not already finished is signalled. A CodedException
					// thrown here is swallowed.
					_pageReader.W(new InterruptSignal(null));
				}

				ReleaseOnce();
			} catch (CodedException) {

			}
		}

		#region QueryIterator.other

		static private KeyedMap<string, ConnectionGate> _gates = new KeyedMap<string, ConnectionGate>();

		static private KeyedMap<string, System.Threading.Semaphore> _semaphores = new KeyedMap<string, System.Threading.Semaphore>();

		static public ItemCollection<string> GetActiveKeys(IDataConnection connection) {
			string connectionStateId = connection.GetConnectionProperty("_userconnection");

			if (StringHelper.IsNullOrEmpty(connectionStateId)) {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Unknown connection: _userconnection is not defined");
			}

			lock (_gates) {
				if (_gates.ContainsKey(connectionStateId)) {
					return _gates.v(connectionStateId).S();
				}
			}

			return new ItemCollection<string>();
		}

		static private int GetMaxThreads(IDataConnection connection) {
			int maxThreads = 5;

			string maxThreadsProperty = connection.GetConnectionProperty("MaxThreads");

			try {
				// A value below 1 is raised to 1, so "0" gives one slot; a CodedException falls
				// back to 5.
				maxThreads = Math.Max(StringHelper.ParseInt(maxThreadsProperty, 5), 1);
			} catch (CodedException) {
				maxThreads = 5;
			}

			return maxThreads;
		}

		static private int AcquireIterator(IDataConnection connection, string executeId) {
			int ITERATOR_KEY = 0;

			System.Threading.Semaphore sem = null;

			string connectionStateId = connection.GetConnectionProperty("_userconnection");

			if (StringHelper.IsNullOrEmpty(connectionStateId)) {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Unknown connection: _userconnection is not defined");
			}

			string semKey = connectionStateId + ":" + executeId;

			// The map locks are held only while the entries are looked up, and the wait below runs
			// outside them so that other connections are not blocked.
			lock (_semaphores) {
				if (!_semaphores.ContainsKey(semKey)) {
					int maxThreads = GetMaxThreads(connection);

					// The initial count equals the maximum, so up to maxThreads iterators per
					// connection and query can hold a slot at once.
					sem = new System.Threading.Semaphore(maxThreads, maxThreads);

					_semaphores.v(semKey, sem);
				}
				else {
					sem = _semaphores.v(semKey);
				}
			}

			ConnectionGate list = null;

			lock (_gates) {
				if (!_gates.ContainsKey(connectionStateId)) {
					list = new ConnectionGate();
					_gates.v(connectionStateId, list);
				}
				else {
					list = _gates.v(connectionStateId);
				}
			}

			try {
				// The wait lasts 120000 ms. The timeout exception is thrown inside the try, so the
				// catch below wraps it as well.
				if (!sem.WaitOne(120000))
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Timeout when acquiring iterator semaphore.");
			} catch (Exception ex) {
				throw DriverExceptionFactory.WrapDriverException(ErrorSource.RSB, ex, "Failed to acquire iterator semaphore.");
			}

			// The key is taken only after a slot has been acquired.
			ITERATOR_KEY = list.H();

			return ITERATOR_KEY;
		}

		static private void ReleaseIterator(IDataConnection connection, string executeId, int iteratorKey) {
			System.Threading.Semaphore sem = null;

			string connectionStateId = connection.GetConnectionProperty("_userconnection");

			string semKey = connectionStateId + ":" + executeId;

			lock (_semaphores) {
				if (_semaphores.ContainsKey(semKey)) {
					sem = _semaphores.v(semKey);
				}
			}

			lock (_gates) {
				if (_gates.ContainsKey(connectionStateId)) {
					ConnectionGate list = _gates.v(connectionStateId);
					list.f(iteratorKey);
				}
			}

			// When RemoveIteratorKey or ClearConnection has already dropped the semaphore, no slot
			// is released.
			if (sem != null) {
				sem.Release(1);
			}
		}

		static public void ClearConnection(IDataConnection connection) {
			string connectionStateId = connection.GetConnectionProperty("_userconnection");

			lock (_semaphores) {
				IValueHolder iter = _semaphores.f();

				while (iter.pr()) {
					string key = (string)iter.pE();

					// The trailing colon matches only this connection's "connection:query" keys.
					if (key.StartsWith(connectionStateId + ":")) {
						_semaphores.u(key);
					}
				}
			}

			lock (_gates) {
				IValueHolder iter = _gates.f();

				while (iter.pr()) {
					string key = (string)iter.pE();

					if (key.StartsWith(connectionStateId + ":")) {
						ConnectionGate list = _gates.v(key);
						list.n();
					}
				}
			}
		}

		static public void RemoveIteratorKey(IDataConnection connection, string executeId) {
			string connectionStateId = connection.GetConnectionProperty("_userconnection");
			string semKey = connectionStateId + ":" + executeId;

			lock (_semaphores) {
				if (_semaphores.ContainsKey(semKey)) {
					// The next AcquireIterator for this query builds a new semaphore from the
					// current MaxThreads value.
					_semaphores.u(semKey);
				}
			}

			lock (_gates) {
				if (_gates.ContainsKey(connectionStateId)) {
					ConnectionGate list = _gates.v(connectionStateId);
					list.W();
				}
			}
		}
		#endregion
	}
	#endregion
}
