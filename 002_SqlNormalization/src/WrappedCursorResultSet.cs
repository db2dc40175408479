/*
 * Cursor over an IRowSource that gives row counts and cell values by row and column; with no
 * source it acts as an empty result.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class WrappedCursorResultSet : CursorResultSet
	{
		private IRowSource _runtimeDataReader;

		public WrappedCursorResultSet(ConnectionBase parent, SqlStatement query, IRowSource runtimeDataReader) : base(parent, query)
		{
			_runtimeDataReader = runtimeDataReader;
		}

		public override void Initialize(KeyedMap<string, ColumnCollection> tableMap)
		{
			base.Initialize(tableMap);
		}

		public override int GetRowCount()
		{
			int retval;

			if (_runtimeDataReader != null)
			{
				retval = _runtimeDataReader.GetRowCount();
			}
			else
			{
				retval = 0;//Basically this is a ResultSet that cannot have any data
			}
			return retval;
		}

		protected internal override object ReadColumnValue(int columnIndex)
		{
			object retval;
			if (_runtimeDataReader != null)
			{
				// The current CursorIndex is passed as the row, so the cursor must already be on a
				// row.
				retval = _runtimeDataReader.GetValue(CursorIndex, columnIndex);
			}
			else
			{
				retval = null;
			}
			return retval;
		}

		internal override void ReplaceSource(object resultSetSource)
		{
			// The old reader is submitted unless KeepSource is set, as it is when paging caches
			// pages; the cursor then goes back to before the first row.
			if (_runtimeDataReader != null && !KeepSource)
			{
				_runtimeDataReader.Submit();
			}
			_runtimeDataReader = (IRowSource) resultSetSource;
			Absolute(-1);
		}
	}
}
