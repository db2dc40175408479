/*
 * Serves rows held in an in-memory collection of property bags through the CursorResultSet cursor
 * by working out in advance where each projected column's value sits in a row. BuildMappings runs
 * after base initialization because it reads the SqlColumnMeta stored on each column, and runs
 * again whenever ReplaceSource swaps in a new set of rows. A mapping gives either an ordinal into
 * a row's result list, found through the first row's ordinal map, or a JSON path looked up in the
 * row's context. SaveState and RestoreState keep rows and mappings together.
 */
using System.Collections;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class MappedResultSet : CursorResultSet
	{
		private ColumnMapping[] _mappings;
		private ItemCollection<IPropertyBag> _results;
		/// <summary>
		/// Compared by reference in ReadColumnValue, so only that exact object reads as null.
		/// </summary>
		private object _nullMarker;
		/// <summary>
		/// These three flags are read only by BuildMappings, so they take effect at the next
		/// Initialize or ReplaceSource.
		/// </summary>
		private bool _tableQualified;
		private bool _useAlias;
		private bool _qualifyNames;

		public MappedResultSet(ConnectionBase parent, SqlStatement query, ItemCollection<IPropertyBag> rs) : base(parent, query)
		{
			this._results = rs;
			_tableQualified = false;
			_useAlias = true;
			_qualifyNames = false;
		}

		public override void Initialize(KeyedMap<string, ColumnCollection> tableMap)
		{
			base.Initialize(tableMap);
			BuildMappings();
		}

		/// <summary>
		/// Mappings are rebuilt because the ordinal map comes from the new rows' first item;
		/// Absolute(-1) then rewinds to before the first row.
		/// </summary>
		internal override void ReplaceSource(object resultSetSource)
		{
			_results = (ItemCollection<IPropertyBag>) resultSetSource;
			_mappings = null;
			BuildMappings();
			Absolute(-1);
		}

		public void SetNullMarker(object nullMarker)
		{
			_nullMarker = nullMarker;
		}

		public void SetQualifyNames(bool qualifyNames)
		{
			_qualifyNames = qualifyNames;
		}

		public void SetTableQualified(bool tableQualified)
		{
			_tableQualified = tableQualified;
		}

		public void SetUseAlias(bool useAlias)
		{
			_useAlias = useAlias;
		}

		public override int GetRowCount()
		{
			return _results == null ? 0 : _results.GetCount();
		}

		public override object SaveState()
		{
			MappedRowState state = new MappedRowState();
			state.Mappings = _mappings;
			state.Rows = _results;
			return state;
		}

		/// <summary>
		/// The mappings saved with the rows are restored instead of being rebuilt.
		/// </summary>
		public override void RestoreState(object resultSetSource)
		{
			MappedRowState state = (MappedRowState) resultSetSource;
			_mappings = state.Mappings;
			_results = state.Rows;
			base.RestoreState(resultSetSource);
		}

		public override bool Previous()
		{
			bool retval;
			if (_results == null)
			{
				retval = false;
			}
			else
			{
				retval = base.Previous();
			}
			return retval;
		}

		public override bool Next()
		{
			bool retval;
			if (_results == null)
			{
				retval = false;
			}
			else
			{
				retval = base.Next();
			}
			return retval;
		}

		public override void Close()
		{
			if (!_closed)
			{
				_mappings = null;
				_results = null;
				base.Close();
			}
		}

		/// <summary>
		/// An ordinal past the end of the row's list gives null, and rows that are objects have no
		/// path lookup, so path-mapped columns also give null for them.
		/// </summary>
		protected internal override object ReadColumnValue(int columnIndex)
		{
			ColumnMapping mapping = _mappings[columnIndex];
			int arrayIndex = mapping.Ordinal;
			string stringValue = null;
			IPropertyBag item = _results.ItemAt(CursorIndex);
			if (item == null)
			{
				return null;
			}
			if (arrayIndex > -1)
			{
				ArrayList resultData = ((IResultSetMeta) item).GetResult();
				if (resultData.Count > arrayIndex)
				{
					stringValue = (string) resultData[arrayIndex];
				}
			}
			else
			{
				if (!item.IsObject())
				{
					stringValue = ((IResultSetMeta) item).GetContext().GetString(mapping.Key, true);
				}
			}
			if (_nullMarker != null && ReferenceEquals(_nullMarker, stringValue))
			{
				return null;
			}
			return stringValue;
		}

		/// <summary>
		/// The ordinal map is taken only from the first row, and only when it is an object; every
		/// other row is assumed to share its layout.
		/// </summary>
		private void BuildMappings()
		{
			Hashtable ordinalMap = null;
			if (_results != null && _results.GetCount() > 0 && ((IResultSetMeta) _results.ItemAt(0)).IsObject())
			{
				ordinalMap = ((IResultSetMeta) _results.ItemAt(0)).GetOrdinalMap();
			}
			if (Columns == null)
			{
				_mappings = new ColumnMapping[0];
			}
			else
			{
				_mappings = new ColumnMapping[Columns.Size()];
				for (int i = 0; i < Columns.Size(); i++)
				{
					ColumnMapping mapping = new ColumnMapping();
					SqlColumnMeta columnMeta = Columns.Get(i).GetMetadata();
					if (!StringHelper.IsNullOrEmpty(columnMeta.ExtensionType))
					{
						// Extension-typed columns are parsed from OriginalName directly and are
						// always read by path.
						mapping.Ordinal = -2;
						mapping.Key = JsonPathParser.Parse(columnMeta.OriginalName);
					}
					else if (ordinalMap != null && columnMeta.OriginalName != null)
					{
						string key;
						// With _qualifyNames on and _tableQualified off, alias c and name "name"
						// give the lookup key for "c.name"; if that key is missing, the bare
						// OriginalName is tried, and failing both the column falls back to ordinal
						// -1.
						if (!_tableQualified && _qualifyNames)
						{
							string tableName = _useAlias ? columnMeta.GetInfo().GetTableAlias() : columnMeta.GetInfo().GetTableName();
							if (StringHelper.IsNullOrEmpty(tableName))
							{
								key = StringHelper.ToLookupKey(columnMeta.OriginalName);
							}
							else
							{
								key = StringHelper.ToLookupKey(tableName + "." + columnMeta.OriginalName);
							}
						}
						else
						{
							key = StringHelper.ToLookupKey(columnMeta.OriginalName);
						}
						object ordinal = null;
						if (ordinalMap.ContainsKey(key))
						{
							ordinal = ordinalMap[key];
						}
						else if (ordinalMap.ContainsKey(columnMeta.OriginalName))
						{
							ordinal = ordinalMap[columnMeta.OriginalName];
						}
						if (ordinal != null)
						{
							mapping.Ordinal = (int) ordinal;
						}
						else
						{
							mapping.Ordinal = -1;
						}
					}
					else
					{
						mapping.Ordinal = -1;
						string path;
						if (_qualifyNames)
						{
							string tableName = columnMeta.GetInfo().GetTableName();
							if (tableName == null && Table != null)
							{
								tableName = Table.GetName();
							}
							path = tableName + "." + columnMeta.OriginalName;
						}
						else
						{
							path = columnMeta.OriginalName;
						}
						if (path != null)
						{
							path = StringHelper.EscapePath(path, true);
							// If the escaped path does not parse, quotes are stripped from
							// OriginalName, which also changes the stored metadata, and the bare
							// name is parsed instead.
							if (columnMeta != null && (mapping.Key = JsonPathParser.Parse(path)) == null)
							{
								columnMeta.OriginalName = StringHelper.StripQuotes(columnMeta.OriginalName);
								mapping.Key = JsonPathParser.Parse(columnMeta.OriginalName);
							}
						}
					}
					_mappings[i] = mapping;
				}
			}
		}

		/// <summary>
		/// Ordinal -2 marks extension columns, -1 a path lookup through Key, and any value of 0 or
		/// more an index into the row's result list.
		/// </summary>
		internal sealed class ColumnMapping
		{
			public int Ordinal;
			public JsonPath Key;
		}

		internal sealed class MappedRowState
		{
			public ItemCollection<IPropertyBag> Rows;
			public ColumnMapping[] Mappings;
		}
	}
}
