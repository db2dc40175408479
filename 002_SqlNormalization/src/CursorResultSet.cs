/*
 * Shared cursor and value-reading logic for result sets whose rows come from a subclass, which
 * supplies the row count, a way to swap its row source, and the raw value of a column at the
 * current row. Initialize resolves each projected column through a ColumnResolver and stores a
 * SqlColumnMeta on the column, which later decides where its value is looked up. GetValue reads
 * the raw value, may turn string-encoded binary values into byte arrays through a per-row cache,
 * and converts the result to the requested data type. CursorIndex must first be moved off -1 with
 * Next or Absolute.
 */
using System;
using System.IO;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal abstract class CursorResultSet : CursorBase
	{
		protected internal SqlStatement Statement;
		protected internal SqlTable Table;
		protected internal SqlCollection<SqlColumn> Columns;
		/// <summary>
		/// Names of the columns to read from the row property bag, one slot per projected column;
		/// only columns with an extension type get a name, and the others stay null.
		/// </summary>
		protected internal string[] ColumnNames;

		protected internal ColumnResolver MetadataProvider;
		/// <summary>
		/// Zero-based row position within the current row source; -1 means before the first row.
		/// </summary>
		protected internal int CursorIndex;
		protected internal bool KeepSource;

		/// <summary>
		/// Stays -1 until SetRowsAffected is called.
		/// </summary>
		private int _affectedRows = -1;
		private IColumnBinder _columnBinder;
		private ByteStream _byteStream;
		/// <summary>
		/// Together with the next two fields this is a one-row cache for binary values: _cachedRow
		/// holds the values for row _cacheRecordIndex, and DBNull.Value marks a value already
		/// looked up as null.
		/// </summary>
		private int _cacheColumnIndex = -1;
		private int _cacheRecordIndex = -1;
		private object[] _cachedRow;
		/// <summary>
		/// Property bag that extension-typed columns are read from by name instead of through
		/// ReadColumnValue.
		/// </summary>
		private IPropertyBag _resultSetSource;

		public abstract override int GetRowCount();

		internal abstract void ReplaceSource(object resultSetSource);

		/// <summary>
		/// Returns the unconverted value of the column at the current CursorIndex; GetValue
		/// converts it afterwards.
		/// </summary>
		protected internal abstract object ReadColumnValue(int columnIndex);

		protected internal CursorResultSet(ConnectionBase parent, SqlStatement query) : base(parent, null)
		{
			this.Statement = query;

			if (query != null)
			{
				this.Table = query.GetTable();
				this.Columns = query.GetColumns();
			}
			else
			{
				this.Table = null;
				this.Columns = null;
			}

			this._affectedRows = -1;
			CursorIndex = -1;
			_cacheColumnIndex = -1;
			_cacheRecordIndex = -1;
			ColumnNames = null;
		}

		/// <summary>
		/// BuildColumnInfo calls FindColumnInfo on MetadataProvider, so the provider is created
		/// here only when none was set earlier with SetMetadataProvider.
		/// </summary>
		public virtual void Initialize(KeyedMap<string, ColumnCollection> tableMap)
		{
			if (MetadataProvider == null)
			{
				MetadataProvider = new ColumnMetadataResolver(this.DatabaseConnection, Statement, tableMap, DatabaseConnection.GetDbOptionBool(DbOptions.FlexibleSchema, false));
			}
			BuildColumnInfo(Columns);
			InitCache();
		}

		public void SetKeepSource(bool keepSource)
		{
			this.KeepSource = keepSource;
		}

		public void SetRowsAffected(int affectedRow)
		{
			this._affectedRows = affectedRow;
		}

		public void SetMetadataProvider(ColumnResolver metaDP)
		{
			MetadataProvider = metaDP;
		}

		/// <summary>
		/// Column names are built on the first call only, and they read the metadata that
		/// BuildColumnInfo stored, so Initialize must run before this; later calls only swap the
		/// bag.
		/// </summary>
		public void SetRowData(IPropertyBag resultSetSource)
		{
			_resultSetSource = resultSetSource;
			if (ColumnNames == null)
			{
				InitColumnNames();
			}
		}

		public virtual object SaveState()
		{
			return null;
		}

		/// <summary>
		/// The argument is ignored here; the cursor is rewound and the binary cache dropped so
		/// values from the previous source are not served for the restored one.
		/// </summary>
		public virtual void RestoreState(object resultSetSource)
		{
			CursorIndex = -1;
			_byteStream = null;
			_cacheRecordIndex = -1;
			_cacheColumnIndex = -1;
			_cachedRow = null;
		}

		/// <summary>
		/// Stops at row 0: from index 0 it returns false and the cursor does not move back to -1.
		/// </summary>
		public override bool Previous()
		{
			bool retval;
			if (CursorIndex > 0)
			{
				CursorIndex--;
				retval = true;
			}
			else
			{
				retval = false;
			}
			return retval;
		}

		/// <summary>
		/// With a row count of 3 the index goes -1, 0, 1, 2 and the fourth call returns false with
		/// the index left at 2; with no rows the first call returns false.
		/// </summary>
		public override bool Next()
		{
			int r = GetRowCount();
			if (Logger != null)
			{
				Logger.Log(6, LogModule.SqlResultSet, "QueryRS.Cursor: {0} of {1}", CursorIndex + 1, r);
			}
			bool retval;
			if (CursorIndex < r - 1)
			{
				CursorIndex += 1;
				retval = true;
			}
			else
			{
				retval = false;
			}
			return retval;
		}

		/// <summary>
		/// Accepts -1 (before the first row) through rowCount - 1; for 5 rows, -1 to 4 are valid
		/// and anything else throws.
		/// </summary>
		public override bool Absolute(int index)
		{
			int r = GetRowCount();
			bool retval;
			if(index >= -1 && index < r)
			{
				CursorIndex = index;
				retval = true;
			}
			else
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.DATA, "Index out of range: The index must be between 1 and {0}.", 0, r);
			}
			return retval;
		}
		public override void Close()
		{
			this.Statement = null;
			this.Table = null;
			this.Columns = null;
			this._affectedRows = -1;
			CursorIndex = -1;
			_resultSetSource = null;
			MetadataProvider = null;
			ClearCache();
			base.Close();
		}

		/// <summary>
		/// -99 asks for the column's own data type, and a scale of -1 asks for the column's own
		/// scale.
		/// </summary>
		public override object GetValue(int columnIndex)
		{
			return GetValue(columnIndex, -99, -1);
		}
		public override object GetValue(int columnIndex, int returnDataType)
		{
			return GetValue(columnIndex, returnDataType, -1);
		}

		public override int GetRowsAffected()
		{
			return _affectedRows;
		}

		public override int GetRow()
		{
			return CursorIndex;
		}

		/// <summary>
		/// Reads the metadata BuildColumnInfo stored on each column; the array length matches
		/// Columns so GetValue can index it by column position.
		/// </summary>
		private void InitColumnNames()
		{
			int queryColumnSize = Columns.Size();
			ColumnNames = new string[queryColumnSize];
			for (int i = 0; i < Columns.Size(); i++)
			{
				SqlColumnMeta columnMeta = Columns.Get(i).GetMetadata();

				if (!StringHelper.IsNullOrEmpty(columnMeta.ExtensionType))
				{
					ColumnNames[i] = columnMeta.GetInfo().GetColumnName();
				}
			}
		}

		/// <summary>
		/// <para>Given the defined projection specification get the associated metadata on the provider </para>
		/// </summary>
		public void BuildColumnInfo(SqlCollection<SqlColumn> projection)
		{
			// A null projection yields an empty metadata array.
			int pCount = (projection == null) ? 0 : projection.Size();
			this._columnsMetaData = new ColumnInfo[pCount];
			for (int i = 0; i < pCount; i++)
			{
				SqlColumn col = projection.Get(i);
				ColumnInfo colInfo = MetadataProvider.FindColumnInfo(Table, col);

				if (colInfo == null)
				{
					// The error names the column by its alias when it has one.
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.DATA, "The column '{0}' was not found.", col.HasAlias() ? col.GetAlias() : col.GetColumnName());
				}

				string tableName = colInfo.GetTableName();
				String tableAlias;

				// An empty table name leaves both the table name and alias null in the column
				// info.
				if (StringHelper.IsNullOrEmpty(tableName))
				{
					tableName = null;
					tableAlias = null;
				}
				else
				{
					SqlTable table = col.GetTable();
					if (table == null)
					{//If the columns table is not explicitly declared, get the default table (The only one in the query)
						// Falls back to the table name when neither the column nor the statement
						// gives a table.
						table = Statement.GetTable();
					}
					tableAlias = (table == null) ? tableName : table.GetAlias();
				}

				_columnsMetaData[i] = MetaInfo.CreateFrom(i, tableName, tableAlias, colInfo.GetColumnName(), col.GetAlias(), colInfo);
				// The stored metadata is what InitColumnNames and MappedResultSet use to locate
				// the column's value.
				col.SetMetadata(BuildColumnMetaData(col, _columnsMetaData[i]));
			}
		}

		/// <summary>
		/// Decides the name a row source is searched by, in steps where later ones override earlier
		/// ones: the resolved column name, then the internal name when UseInternalName is on and
		/// the table is not a pseudo table, then the lowercased alias for columns that are not
		/// SqlGeneralColumn, then the alias again when the source resolves aliases and the column
		/// has one. For SELECT email_address AS emailaddress on a non-general column, OriginalName
		/// ends as emailaddress.
		/// </summary>
		private SqlColumnMeta BuildColumnMetaData(SqlColumn col, ColumnInfo info)
		{
			SqlColumnMeta columnMetaData = new SqlColumnMeta(info);

			//If the data is text data (ie. value does not have "internal name") - it is key to initialize to original column name
			//This is being used in result set level to decide the data output of column value
			//ie. a SELECT email_address as emailaddress FROM tableName
			//This query will output textual data of the 'email_address' using input as 'emailaddress'
			//So for now, the resultset level will base the column 'emailaddress' determination on the original value
			//This code sets the original column name as canonical and none canonical way as provided as input
			columnMetaData.OriginalName = columnMetaData.GetInfo().GetColumnName();
			string alias = col.GetAlias();
			if (StringHelper.IsNullOrEmpty(columnMetaData.OriginalName))
			{
				columnMetaData.OriginalName = "";
			}
			if (StringHelper.IsNullOrEmpty(alias))
			{
				alias = "";
			}

			// Lowercased, so an alias EmailAddress becomes emailaddress wherever it replaces
			// OriginalName.
			alias = alias.ToLower();

			string extensionType = columnMetaData.GetInfo().GetExtraInfo("extension");

			if (!StringHelper.IsNullOrEmpty(extensionType))
			{
				columnMetaData.ExtensionType = extensionType;
			}

			string tableName = columnMetaData.GetInfo().GetTableName();

			// When the column info has no table name, the query's own table is used for the
			// internal-name check.
			if (StringHelper.IsNullOrEmpty(tableName) && Table != null)
			{
				tableName = Table.GetName();
			}

			if (DatabaseConnection != null && !StringHelper.IsNullOrEmpty(tableName) && DatabaseConnection.GetDbOptionBool(DbOptions.UseInternalName, false))
			{
				if (!ColumnFactory.IsPseudoTable(tableName))
				{
					string internalName = info.GetExtraInfo("internalcolumnname");

					if (!StringHelper.IsNullOrEmpty(internalName))
					{
						columnMetaData.OriginalName = internalName;
					}
				}
			}
			if (!(col is SqlGeneralColumn))
			{//when the original col is a textual column (which has no internal name), and when it contains alias: override with the alias (default source will expect textual alias, or it will use int value as key)
				columnMetaData.OriginalName = alias;
			}

			//if original source can resolve aliases, don't overwrite ordinal column with alias
			if (DatabaseConnection.GetDbOptionBool(DbOptions.SourceResolvesAliases, false))
			{
				if (Table != null && !ColumnFactory.IsPseudoTable(Table.GetName()))
				{
					if (col.HasAlias())
					{
						columnMetaData.OriginalName = alias; // original name is used for source resolution of aliases
					}
				}
			}
			return columnMetaData;
		}

		/// <summary>
		/// Order matters: the cursor check first, then defaults for type and scale, then the
		/// extension-name path that returns the raw bag value without conversion, then the binary
		/// path, and finally conversion through the column's converter.
		/// </summary>
		private object GetValue(int tableColumnIndex, int returnDataType, int returnScale)
		{
			if (CursorIndex == -1)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "You must iterate through the result set and check for the next row before reading from it.");
			}

			ColumnInfo colInfo = _columnsMetaData[tableColumnIndex];

			if (returnDataType == -99)
			{
				returnDataType = colInfo.GetDataType();
			}

			int columnDataType = colInfo.GetDataType();
			// For columns of data type 7 a scale of -1 is replaced by the column's own scale.
			if (columnDataType == 7)
			{
				if(returnScale == -1)
				{
					returnScale = colInfo.GetScale();
				}
			}

			// Extension-typed columns are read by name from the row bag and skip type conversion
			// entirely.
			if (ColumnNames != null && !StringHelper.IsNullOrEmpty(ColumnNames[tableColumnIndex]))
			{
				string parentColumnName = ColumnNames[tableColumnIndex];
				return _resultSetSource.GetValueByKey(parentColumnName);
			}

			object columnValue = ReadColumnValue(tableColumnIndex);

			// Only when both the requested and the column type are 1, the binary data type is 3, a
			// binder is configured and the raw value is a string.
			if(returnDataType == 1 && colInfo.GetDataType() == 1 && colInfo.GetBinaryDataType() == 3)
			{
				IColumnBinder nativeBinarySupport = GetBinaryDataOperation();
				if (nativeBinarySupport != null && columnValue is string)
				{
					return GetBinaryDataFromValue(nativeBinarySupport, colInfo, tableColumnIndex, (string) columnValue);
				}
			}

			try
			{
				// For unsigned columns the target becomes the unsigned variant when the caller
				// asked for the column's own type or when PrefersSecond ranks the unsigned type
				// ahead of the requested one.
				bool isUnsigned = StringHelper.ToBoolean(colInfo.GetExtraInfo("IsUnsigned"), false);
				if(isUnsigned)
				{
					int unsignedStrongType = UnsignedDataTypes.ConvertToUnsignedDataType(colInfo.GetDataType());
					if(returnDataType == colInfo.GetDataType() || ValueOrderChecker.PrefersSecond(returnDataType, unsignedStrongType))
					{
						returnDataType = unsignedStrongType;
					}
				}
				return ValueConverters[tableColumnIndex].ToDataType(columnValue, returnDataType, returnScale);
			}
			catch (System.Exception se)
			{
				SqlTextBuilder sb = new SqlTextBuilder();
				// With HideSensitiveData set, the raw value and the inner exception message are
				// left out of the text.
				if (HideSensitiveData)
				{
					sb.Append("Error obtaining value for column '" + colInfo.GetColumnName() + "'. ");
				}
				else
				{
					sb.Append("Error obtaining value '" + columnValue + "' for column '" + colInfo.GetColumnName() + "'. ");
				}
				sb.Append("Failed to convert  to datatype: '" + ColumnFactory.GetDataTypeName(returnDataType) + "'. The original datatype of the column is: '" + ColumnFactory.GetDataTypeName(colInfo.GetDataType()) + "'.");

				if (!HideSensitiveData)
				{
					sb.Append(" Original Exception: " + StringHelper.GetMessage(se));
				}

				// For these target types the failure is logged at level 0 and the value reads as
				// null instead of throwing.
				if (ReturnNullOnConversionError(returnDataType))
				{
					if (Logger != null)
					{
						Logger.Log(0, LogModule.SqlTransaction, sb.ToString());
					}
					return null;
				}

				if (HideSensitiveData)
				{
					// The original exception is not attached here, so its message does not travel
					// with the error.
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, sb.ToString());
				}
				throw DriverExceptionFactory.WrapDriverException(ErrorSource.CORE, se, sb.ToString());
			}
		}

		/// <summary>
		/// Values are cached per row: moving to another row starts a fresh array, while a second
		/// read of the same row and column returns the cached byte array, or null for a DBNull
		/// marker, without calling the binder again.
		/// </summary>
		private object GetBinaryDataFromValue(IColumnBinder nativeBinarySupport, ColumnInfo colInfo, int tableColumnIndex, string value)
		{
			object retval = null;

			if (_cachedRow == null || _cacheRecordIndex != GetRow())
			{
				_cachedRow = new object[GetColumnCount()];
			}
			else
			{
				retval = _cachedRow[tableColumnIndex];
				if (retval is byte[])
				{
					return retval;
				}
				else if (retval == DBNull.Value)
				{
					return null;
				}
			}

			IPropertyBag connectionMap = BulkCopyRequestFactory.Create();
			connectionMap.Set("Value", value);

			// The binder is only called for DataConnection connections; otherwise the value stays
			// null and is cached as DBNull.
			if (DatabaseConnection is DataConnection)
			{
				retval = nativeBinarySupport.MapColumn((DataConnection) DatabaseConnection, colInfo, connectionMap);
			}
			_cacheRecordIndex = GetRow();
			_cacheColumnIndex = tableColumnIndex;

			if (retval != null)
			{//because the Stream must be converted to a byte array
				MemoryStream memoryStream = new MemoryStream();
				// The binder's result is expected to be a ByteStream; it is copied in 1024-byte
				// chunks and closed, so callers get a byte array.
				ByteStream objStream = (ByteStream) retval;

				byte[] temporaryBuffer = new byte[1024];
				while (true)
				{
					int readBytes = objStream.Read(temporaryBuffer, 0, 1024);
					if (readBytes > 0)
					{
						memoryStream.Write(temporaryBuffer, 0, readBytes);
					}
					else
					{
						break;
					}
				}
				objStream.Close();
				retval = memoryStream.ToArray();
			}

			_cachedRow[tableColumnIndex] = retval == null ? DBNull.Value : retval;

			return retval;
		}

		/// <summary>
		/// Errors while closing the stream are swallowed, and the field is cleared in finally
		/// either way.
		/// </summary>
		private void ClearCache()
		{
			if (_byteStream != null)
			{
				try
				{
					_byteStream.Close();
				}
				catch (System.Exception)
				{
					// just try to close the stream - no other errors should be collected/thrown
				}
				finally
				{
					_byteStream = null;
				}
			}
			_cacheRecordIndex = -1;
			_cacheColumnIndex = -1;
			_cachedRow = null;
		}

		/// <summary>
		/// The binder type comes from the BinaryDataOperation option and is created once with
		/// Activator; if the option is unset, null is returned and the lookup is retried on the
		/// next call.
		/// </summary>
		private IColumnBinder GetBinaryDataOperation()
		{
			if (_columnBinder == null)
			{
				object type = DatabaseConnection.GetDbOption(DbOptions.BinaryDataOperation);
				if (type != null)
				{
					_columnBinder = (IColumnBinder) Activator.CreateInstance((System.Type) type);
				}
			}
			return _columnBinder;
		}
	}
}
