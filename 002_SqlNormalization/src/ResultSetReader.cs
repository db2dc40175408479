/*
 * Adapts a query's result set and statement, as handed over by OpenReader, to the reader
 * interface. Column names are read from the result set metadata once, in the constructor, while
 * GetOrdinal reads the metadata again on each call. Failures while moving or reading values are
 * rethrown as BULK driver exceptions. Close closes the result set and then the statement, ignoring
 * errors from either.
 */
using System;
using EvdeFen.Sql;
using System.Data;

namespace SqlNormalization
{
	internal sealed class ResultSetReader : DataReaderBase
	{
		private IResultSet resultSet;
		private IDataStatement statement;
		private string[] columnNames;
		public ResultSetReader(IDataStatement statement, IResultSet resultSet)
		{
			this.statement = statement;
			this.resultSet = resultSet;
			EvdeFen.Sql.ColumnInfo[] array = null;
			int num = 0;
			// If the metadata cannot be read, including when it comes back null and the Length
			// access throws, no column names are kept.
			try
			{
				array = this.resultSet.GetMetadata();
				num = array.Length;
			}
			catch (System.Exception)
			{
			}
			this.columnNames = new string[num];
			for (int i = 0; i < num; i++)
			{
				this.columnNames[i] = array[i].GetColumnName();
			}
		}
		/// <summary>
		/// Compares the name case-insensitively against freshly read metadata and returns the first
		/// matching position. Returns -1 when nothing matches, the metadata cannot be read, or
		/// there is no result set.
		/// </summary>
		public override int GetOrdinal(string name)
		{
			int result;
			if (this.resultSet == null)
			{
				result = -1;
			}
			else
			{
				try
				{
					EvdeFen.Sql.ColumnInfo[] metadata = this.resultSet.GetMetadata();
					int num = (metadata == null) ? 0 : metadata.Length;
					for (int i = 0; i < num; i++)
					{
						EvdeFen.Sql.ColumnInfo columnInfo = metadata[i];
						if (StringSlicer.EqualsIgnoreCase(name, columnInfo.GetColumnName()))
						{
							result = i;
							return result;
						}
					}
				}
				catch (System.Exception)
				{
				}
				result = -1;
			}
			return result;
		}
		public override bool MoveNext()
		{
			bool result;
			if (this.resultSet != null)
			{
				try
				{
					// Any failure while advancing is passed on to the caller.
					result = this.resultSet.Next();
					return result;
				}
				catch (System.Exception ex)
				{
					throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.BULK);
				}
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
			return null;
		}
		public override int FieldCount()
		{
			throw ExceptionMessageBuilder.Create("NotImplemented", "This feature is not yet implemented.", new object[0]);
		}
		/// <summary>
		/// With no result set this reports false, whereas CachedRowReader reports true when it has
		/// no current row.
		/// </summary>
		public override bool IsNull(int index)
		{
			bool result;
			if (this.resultSet != null)
			{
				try
				{
					// A read that throws is passed on; otherwise a null value reports true.
					result = this.resultSet.GetValue(index) == null;
					return result;
				}
				catch (System.Exception ex)
				{
					throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.BULK);
				}
			}
			result = false;
			return result;
		}
		public override string GetString(int index)
		{
			string result;
			if (this.resultSet != null)
			{
				try
				{
					result = (string)this.resultSet.GetValue(index, 16);
					return result;
				}
				catch (System.Exception ex)
				{
					throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.BULK);
				}
			}
			// Without a result set this returns null instead of throwing.
			result = null;
			return result;
		}
		public override int GetBytes(int index, byte[] buffer, int offset, int length)
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.BULK, "Not Implemented.", new object[0]);
		}
		/// <summary>
		/// Each close is attempted separately, so a failing result-set close still lets the
		/// statement close.
		/// </summary>
		public override void Close()
		{
			try
			{
				this.resultSet.Close();
			}
			catch (System.Exception)
			{
			}
			try
			{
				this.statement.Close();
			}
			catch (System.Exception)
			{
			}
		}
	}
}
