/*
 * Forward-only reader over the rows of an in-memory BatchTable. The constructor takes the table's
 * column indexes, rows, row count, column types and names once. MoveNext then walks those rows in
 * order, and the value methods read from the current row by index. A null table gives a reader
 * with no rows, no columns and -1 from GetOrdinal, and Close drops the row and index references.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class CachedRowReader : DataReaderBase
	{
		private ItemCollection<IPropertyBag> rows;
		private PropertyBag columnIndexes;
		/// <summary>
		/// Starts before the first row so the first MoveNext lands on row 0.
		/// </summary>
		private int position = -1;
		private IPropertyBag current;
		private int rowCount = 0;
		private string[] columnNames;
		/// <summary>
		/// Stays null when the table reports no column types.
		/// </summary>
		private string[] columnTypes;
		public CachedRowReader(BatchTable table)
		{
			if (table != null)
			{
				this.columnIndexes = table.GetColumnIndexes();
				this.rows = table.GetRows();
				this.rowCount = this.rows.GetCount();
				ItemCollection<string> types = table.GetColumnTypes();
				if (types != null && types.GetCount() > 0)
				{
					this.columnTypes = types.ToArray();
				}
				EvdeFen.Sql.ColumnInfo[] columns = table.GetColumnInfos();
				int length = columns.Length;
				this.columnNames = new string[length];
				for (int j = 0; j < length; j++)
				{
					this.columnNames[j] = columns[j].GetColumnName();
				}
			}
		}
		/// <summary>
		/// Tries the name as given, then its lowercase form ('OrderId', then 'orderid'). Returns -1
		/// when neither is found or there is no table.
		/// </summary>
		public override int GetOrdinal(string name)
		{
			int result;
			if (this.columnIndexes == null)
			{
				result = -1;
			}
			else
			{
				if (this.columnIndexes.ContainsKey(name))
				{
					result = (int)this.columnIndexes.Get(name);
				}
				else
				{
					name = name.ToLower();
					if (this.columnIndexes.ContainsKey(name))
					{
						result = (int)this.columnIndexes.Get(name);
					}
					else
					{
						result = -1;
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Past the end, the position keeps growing and the current row stays at the last one read.
		/// </summary>
		public override bool MoveNext()
		{
			this.position++;
			bool result;
			if (this.position < this.rowCount)
			{
				this.current = this.rows.ItemAt(this.position);
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}
		public override string[] GetColumnNames()
		{
			return this.columnNames;
		}
		public override string[] GetColumnTypes()
		{
			return this.columnTypes;
		}
		public override int FieldCount()
		{
			return this.columnNames == null ? 0 : this.columnNames.Length;
		}
		/// <summary>
		/// Before the first MoveNext there is no current row, so every column reports null.
		/// </summary>
		public override bool IsNull(int index)
		{
			bool result;
			if (this.current != null)
			{
				object obj = this.current.GetValue(index);
				// Both the NullMarkers.Null sentinel and a plain null count as null; any other
				// value does not.
				if (NullMarkers.Null == obj)
				{
					result = true;
				}
				else
				{
					if (obj == null)
					{
						result = true;
					}
					else
					{
						result = false;
					}
				}
			}
			else
			{
				result = true;
			}
			return result;
		}
		public override string GetString(int index)
		{
			string result;
			if (this.current != null)
			{
				object obj = this.current.GetValue(index);
				if (NullMarkers.Null == obj)
				{
					result = null;
				}
				else
				{
					result = (string)obj;
				}
			}
			else
			{
				result = null;
			}
			return result;
		}
		/// <summary>
		/// Returns -1 when there is no current row, the value is the null marker, or the value is
		/// not a ByteStream. Otherwise it returns the count read from the stream, with I/O errors
		/// rethrown as BULK exceptions. When column indexes are present, the value comes from the
		/// current row's record values rather than from the row itself.
		/// </summary>
		public override int GetBytes(int index, byte[] buffer, int offset, int length)
		{
			int result;
			if (this.current != null)
			{
				object obj;
				if (this.columnIndexes != null)
				{
					obj = ((IResultSetMeta)this.current).GetRecord().GetValues().GetValue(index);
				}
				else
				{
					obj = this.current.GetValue(index);
				}
				if (NullMarkers.Null == obj)
				{
					result = -1;
				}
				else
				{
					if (obj is ByteStream)
					{
						try
						{
							result = ((ByteStream)obj).Read(buffer, offset, length);
						}
						catch (System.IO.IOException ex)
						{
							throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.BULK);
						}
					}
					else
					{
						result = -1;
					}
				}
			}
			else
			{
				result = -1;
			}
			return result;
		}
		public override void Close()
		{
			this.columnIndexes = null;
			this.rows = null;
		}
	}
}
