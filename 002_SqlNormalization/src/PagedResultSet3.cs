/*
 * Turns a CursorResultSet holding one page of rows into a single forward cursor over many pages
 * fetched from an IPageReader. When the inner cursor runs past its page, MoveToPage either
 * restores a page saved in the PageBuffer or asks the reader for the next source, notifies the
 * registered watchers, and passes the source to the inner set through ReplaceSource. _startOffset
 * counts the rows of pages already passed, so an absolute row is the offset plus the inner index.
 * Pages are kept only after StartPaging has created the buffer.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class PagedResultSet3 : CursorBase
	{
		private IPageReader _runtimeConnection;
		private ItemCollection<INextPageWatcher> _nextPageWatchers;
		private int _pageIndex = 0;
		private int _startOffset = 0;
		private PageBuffer _cache = null;

		public PagedResultSet3(ConnectionBase parent, IPageReader connection, CursorResultSet innerRS) : base(parent, innerRS)
		{
			_runtimeConnection = connection;
			this._pageIndex = 0;
			this._startOffset = 0;
			_nextPageWatchers = new ItemCollection<INextPageWatcher>();
		}

		/// <summary>
		/// A size of 0 or less leaves no buffer; otherwise the state of the first page is saved so
		/// it can be restored later.
		/// </summary>
		public void StartPaging(int size)
		{
			if (size > 0)
			{
				((CursorResultSet)_innerRS).SetKeepSource(true);
				 _cache = new PageBuffer(size);
				 _cache.AddPage(((CursorResultSet)_innerRS).SaveState());
			}
		}
		public override bool Next()
		{
			bool retval;
			if (!_innerRS.Next())
			{
				retval = NextPage();
			}
			else
			{
				retval = true;
			}
			return retval;
		}

		/// <summary>
		/// Rewinding goes through the buffer when one exists; without one it only works while still
		/// on page 0, because earlier pages cannot be fetched again. Other indexes are made
		/// relative to the page, so with _startOffset 100 index 105 becomes inner row 5.
		/// </summary>
		public override bool Absolute(int index)
		{
			int idx;
			bool retval;
			if (index == -1)
			{
				if (_cache != null && _cache.GetPageCount() > 0)
				{
					retval = MoveToFirstPage();
				}
				else
				{
					if (_pageIndex > 0)
					{
						retval = false;
					}
					else
					{
						_startOffset = 0;
						retval = _innerRS.Absolute(-1);
					}
				}
			}
			else if (index < _startOffset)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.DATA, "Index out of range: The index must be between {0} and {1}.", _startOffset, _startOffset + ((CursorBase)_innerRS).GetRowCount() - 1);
			}
			else
			{
				 idx = index - _startOffset;
				 retval = _innerRS.Absolute(idx);
			}
			return retval;
		}

		public override void AddNextPageWatcher(INextPageWatcher watcher)
		{
			if (watcher != null && !_nextPageWatchers.Contains(watcher))
			{
				_nextPageWatchers.Add(watcher);
			}
		}

		/// <summary>
		/// A failure closing the page reader is logged and does not stop the rest of Close.
		/// </summary>
		public override void Close()
		{
			if (!_closed)
			{
				if (_cache != null)
				{
					_cache.ClearPages();
				}
				_nextPageWatchers.Clear();
				_pageIndex = 0;
				_startOffset = 0;
				if (_runtimeConnection != null)
				{
					try
					{
						_runtimeConnection.Close();
					}
					catch (System.Exception e)
					{
						// progress with close - this error is not an issue so just log it and continue
						Logger.Log(1, LogModule.ExecPage.WithCode("Warning"), StringHelper.GetMessage(e));
					}
				}
				base.Close();
			}
		}

		public override int GetColumnCount()
		{
			return _innerRS.GetColumnCount();
		}

		public override ColumnInfo[] GetMetadata()
		{
			return _innerRS.GetMetadata();
		}

		public override int GetRow()
		{
			return _startOffset + ((CursorResultSet) _innerRS).GetRow();
		}

		/// <summary>
		/// Unlike Absolute, an index outside -1 to the page's row count returns false instead of
		/// throwing.
		/// </summary>
		public override bool SetIndexWithinPage(int relativeIndex)
		{
			bool retval;
			if (relativeIndex >= -1 && relativeIndex < GetRowsInPage())
			{
				_innerRS.Absolute(relativeIndex);
				retval = true;
			}
			else
			{
				retval = false;
			}
			return retval;
		}

		public override int GetRowsInPage()
		{
			return ((CursorResultSet) _innerRS).GetRowCount();
		}

		public override void SetCacheSize(int size)
		{
			if (_cache != null)
			{
				_cache.SetPageSize(size);
			}
		}

		public override int GetCacheSize()
		{
			int retval;
			if (_cache != null)
			{
				retval = _cache.GetPageSize();
			}
			else
			{
				retval = 0;
			}
			return retval;
		}

		/// <summary>
		/// Succeeds only while the buffer's loaded count is still zero, meaning it has never held
		/// more pages than its size.
		/// </summary>
		public override bool MoveToFirstPage()
		{
			object source;
			bool retval;
			if (_cache != null && _cache.GetLoadedCount() == 0)
			{
				source = _cache.GetPage(0);
				((CursorResultSet) _innerRS).RestoreState(source);
				_pageIndex = 0;
				_startOffset = 0;
				retval = true;
			}
			else
			{
				retval = false;
			}
			return retval;
		}

		public override bool NextPage()
		{
			return MoveToPage();
		}

		public override bool IsPagingSupport()
		{
			return true;
		}

		public IPageReader GetPageSource()
		{
			return _runtimeConnection;
		}

		/// <summary>
		/// _pageIndex is raised before anything else, and the offset is increased by the rows of
		/// the page being left before that page is replaced. A fetched page with no rows is skipped
		/// by recursing, and only pages that yielded a row are saved to the buffer.
		/// </summary>
		private bool MoveToPage()
		{
			_pageIndex += 1;
			CursorResultSet qrs = (CursorResultSet) _innerRS;
			object resultSetSource;
			bool retval;
			if (_cache != null && _pageIndex < _cache.GetPageCount())
			{
				resultSetSource = _cache.GetPage(_pageIndex);
				_startOffset += qrs.GetRowCount();
				qrs.RestoreState(resultSetSource);
				retval = _innerRS.Next();
			}
			else
			{
				object nextSource = GetNext();
				if (nextSource == null)
				{
					retval = false;
				}
				else
				{
					_startOffset += qrs.GetRowCount();
					qrs.ReplaceSource(nextSource);
					bool next = qrs.Next();
					if (!next)
					{
						retval = MoveToPage();
					}
					else
					{
						if (_cache != null)
						{
							_cache.AddPage(((CursorResultSet) _innerRS).SaveState());
						}
						retval = true;
					}
				}
			}
			return retval;
		}

		/// <summary>
		/// Watchers are notified after the reader reports another page and before its data is read;
		/// any failure is logged and rethrown as a converted exception.
		/// </summary>
		private object GetNext()
		{
			object retval;

			if (_runtimeConnection == null)
			{
				retval = null;
			}
			else
			{
				try
				{
					bool continueForNextPages = _runtimeConnection.Next();
					if (!continueForNextPages)
					{
						retval = null;
					}
					else
					{
						int watcherCount = 0;
						while(watcherCount < _nextPageWatchers.GetCount())
						{
							_nextPageWatchers.ItemAt(watcherCount).OnNextPage(this);
							watcherCount++;
						}

						if(_runtimeConnection is ReaderBase)
						{
							retval = ((ReaderBase) _runtimeConnection).GetRuntimeData();
						}
						else
						{
							retval = _runtimeConnection.Get();
						}
					}
				}
				catch (System.Exception e)
				{
					if (Logger != null)
					{
						Logger.Log(0, LogModule.SqlResultSet, e);
					}
					throw DriverErrors.ToOmException(e);
				}
			}
			return retval;
		}

		/// <summary>
		/// Keeps the saved page states in order and never drops them; _offset only counts how many
		/// pages lie beyond the size limit.
		/// </summary>
		internal sealed class PageBuffer
		{
			private ItemCollection<object> _cacheSource;
			private int _size;
			private int _offset;

			public PageBuffer(int size)
			{
				_size = size;
				_cacheSource = new ItemCollection<object>();
				_offset = 0;
			}

			public int GetLoadedCount()
			{
				return _offset;
			}

			public void SetPageSize(int size)
			{
				_size = size;
				CheckSize();
			}

			public int GetPageSize()
			{
				return _size;
			}

			public void AddPage(object datasource)
			{
				_cacheSource.Add(datasource);
				CheckSize();
			}

			public object GetPage(int index)
			{
				return _cacheSource.ItemAt(index);
			}

			public int GetPageCount()
			{
				return _cacheSource.GetCount();
			}

			/// <summary>
			/// With size 2 and 3 pages added, _offset rises to 1; it only grows and is reset by
			/// ClearPages.
			/// </summary>
			private void CheckSize()
			{
				if (_size > 0)
				{
					int i = _offset;
					while (i < GetPageCount() - _size)
					{
						_offset = i + 1;
						i = i + 1;
					}
				}
			}

			public void ClearPages()
			{
				_cacheSource.Clear();
				_offset = 0;
			}
		}
	}
}
