/*
 * Gathers fields into rows: AddField appends to a current row that is created on demand, and
 * EndRow moves that row into the list returned by GetRows. GetRows is null until the first EndRow.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class RowCollector : ITextSink
	{
		public ItemList2<DataTypeList> GetRows()
		{
			return _data;
		}

		public void AddField(string text)
		{
			if (_currentLine == null)
			{
				_currentLine = new DataTypeList();
			}
			_currentLine.Add(text);
		}

		public void EndRow()
		{
			if (_data == null)
			{
				_data = new ItemList2<DataTypeList>();
			}
			_data.Add(_currentLine);
			_currentLine = null;
		}

		private ItemList2<DataTypeList> _data;

		private DataTypeList _currentLine;
	}
}
