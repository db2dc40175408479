/*
 * Wraps query result sets in decorators that rename, sanitize, filter, add or rewrite columns and
 * values, and routes cache and memory statements through the cache data access. The
 * schema-transform handlers write TransformedColumns into a TransformEventArgs.
 * ColumnMappedResultSet2 fires them the first time its metadata is requested, then maps each
 * exposed ordinal back to an inner ordinal by column name. The other result-set wrappers each keep
 * an ordinal map or a substitution rule and forward cursor movement, closing and row counts to the
 * wrapped set. The statement classes open their result sets through the connection's cache access,
 * and the converter factory picks a per-value converter from two type codes.
 */
using System;
using System.Data;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Exposes the wrapped result set under the schema chosen by the transform handlers and reads
	/// each value from the inner column that the exposed column was matched to.
	/// </summary>
	internal sealed class ColumnMappedResultSet2 : IResultSet
	{
		private readonly SqlParser parser;
		private ITransformEvents transformEvents;
		private IResultSet inner;
		private ColumnInfo[] columns;
		private TransformEventArgs eventArgs;
		/// <summary>
		/// Indexed by exposed ordinal and holding the inner ordinal; sized from the original column
		/// count and filled only inside GetMetadata.
		/// </summary>
		private int[] ordinalMap;
		
		public ColumnMappedResultSet2(ITransformEvents transformEvents, SqlParser parser, IResultSet resultSet)
		{
			this.parser = parser;
			this.transformEvents = transformEvents;
			inner = resultSet;
			// The event args are built from the inner metadata here, but the handlers are not
			// fired until GetMetadata is first called.
			eventArgs = new TransformEventArgs(this.parser, inner.GetMetadata());
			ordinalMap = new int[eventArgs.Columns.Length];
		}
		
		/// <summary>
		/// Only forward movement is supported: Previous and Absolute return false without touching
		/// the inner cursor.
		/// </summary>
		public bool Previous()
		{
			return false;
		}
		
		public bool Next()
		{
			return inner.Next();
		}
		
		public bool Absolute(int row)
		{
			return false;
		}
		
		public void Close()
		{
			inner.Close();
		}
		
		public ColumnInfo[] GetMetadata()
		{
			if (columns == null)
			{
				// The handlers run only once, because the built columns are cached in the columns
				// field and later calls return that array directly.
				transformEvents.FireTransformSchema(eventArgs);
				if (eventArgs.TransformedColumns == null)
				{
					columns = inner.GetMetadata();
					// With no transform, the exposed columns are the inner ones and every ordinal
					// maps to itself.
					for (int metaIndex = 0; metaIndex < eventArgs.Columns.Length; metaIndex++)
					{
						ordinalMap[metaIndex] = metaIndex;
					}
				}
				else
				{
					columns = eventArgs.TransformedColumns;
					// Transformed columns are matched back to the originals by name. A match at the
					// same position is preferred; otherwise the first case-insensitive key match
					// wins. For example, if the transformed column 0 is
					// named "ID" and the original "id" sits at index 2, then ordinalMap[0] is 2.
					for (int i = 0; i < eventArgs.TransformedColumns.Length; i++)
					{
						string name = eventArgs.TransformedColumns[i].GetColumnName();
						if (i < eventArgs.Columns.Length && StringHelper.IsKeyMatch(name, eventArgs.Columns[i].GetColumnName()))
						{
							ordinalMap[i] = i;
							continue;
						}
						for (int j = 0; j < eventArgs.Columns.Length; j++)
						{
							if (StringHelper.IsKeyMatch(name, eventArgs.Columns[j].GetColumnName()))
							{
								ordinalMap[i] = j;
								break;
							}
						}
					}
				}
			}
			return columns;
		}
		
		public object GetValue(int ordinal)
		{
			// GetMetadata must run before reading values; until then ordinalMap is all zeros and
			// every ordinal reads inner column 0.
			return inner.GetValue(ordinalMap[ordinal]);
		}
		
		public object GetValue(int ordinal, int type)
		{
			return inner.GetValue(ordinalMap[ordinal], type);
		}
		
		public int GetColumnCount()
		{
			try
			{
				// Any exception while building the metadata, including one thrown by a handler, is
				// reported as zero columns.
				return GetMetadata().Length;
			}
			catch (Exception)
			{
				return 0;
			}
		}
		
		public int GetRowsAffected()
		{
			return inner.GetRowsAffected();
		}
		
		public void AddNextPageWatcher(INextPageWatcher npw)
		{
		}
	}
	/// <summary>
	/// Chains two schema handlers so that the second one sees the first one's output as its input
	/// columns.
	/// </summary>
	internal sealed class CompositeTransformEvents : ITransformEvents
	{
		private ItemCollection<ITransformEvents> handlers;
		
		public CompositeTransformEvents(ITransformEvents first, ITransformEvents second)
		{
			handlers = new ItemCollection<ITransformEvents>();
			handlers.Add(first);
			handlers.Add(second);
		}
		
		public void FireTransformSchema(TransformEventArgs eventArgs)
		{
			if (handlers == null)
			{
				return;
			}
			ColumnInfo[] columnInfoArray = null;
			// Each handler gets fresh event args, so one handler's leftover TransformedColumns is
			// never seen as input by the next.
			TransformEventArgs eventArgs2 = new TransformEventArgs(eventArgs.Query, eventArgs.Columns);
			using (ItemEnumerator<ITransformEvents> enumerator = handlers.GetItemEnumerator())
			{
				while (enumerator.MoveNext())
				{
					ITransformEvents current = enumerator.get_Current();
					current.FireTransformSchema(eventArgs2);
					// When a handler produces columns, they become both the running result and the
					// next handler's input; otherwise the next handler sees the same columns as
					// before.
					if (eventArgs2.TransformedColumns != null)
					{
						columnInfoArray = eventArgs2.TransformedColumns;
						eventArgs2 = new TransformEventArgs(eventArgs.Query, columnInfoArray);
					}
					else
					{
						eventArgs2 = new TransformEventArgs(eventArgs.Query, eventArgs2.Columns);
					}
				}
			}
			// The caller gets the last non-null output from the chain, or null when neither
			// handler set any columns.
			eventArgs.TransformedColumns = columnInfoArray;
		}
	}
	/// <summary>
	/// Renames and/or sanitizes column labels, depending on its settings, and leaves the original
	/// column name in place while replacing the label.
	/// </summary>
	internal sealed class AliasTransformEvents : ITransformEvents
	{
		private int renameDepth;
		private bool preserveNames;
		private string pattern;
		
		public AliasTransformEvents()
		{
			renameDepth = 0;
			preserveNames = false;
			pattern = null;
		}
		
		public void SetRenameDepth(int depth)
		{
			renameDepth = depth;
		}
		
		public void SetPreserveNames(bool preserve)
		{
			preserveNames = preserve;
		}
		
		public void SetPrefix(string pattern)
		{
			this.pattern = pattern;
		}
		
		public void FireTransformSchema(TransformEventArgs eventArgs)
		{
			// Renaming is on when a positive depth or preserveNames is set; sanitizing is on when
			// a non-empty pattern is set. Both may apply, with renaming done first.
			bool rename = renameDepth > 0 || preserveNames;
			bool sanitize = !StringHelper.IsNullOrEmpty(pattern);
			if (rename || sanitize)
			{
				int count = eventArgs.Columns.Length;
				eventArgs.TransformedColumns = new ColumnInfo[count];
				CharClassPattern charPattern = null;
				KeyedMap<string, string> names = null;
				EvdeFen.Sql.SqlTable table = null;
				for (int i = 0; i < count; i++)
				{
					ColumnInfo columnInfo = eventArgs.Columns[i];
					// The alias, when present, is the starting label; otherwise the column name is
					// used.
					string text = ((columnInfo.GetColumnAlias() == null) ? columnInfo.GetColumnName() : columnInfo.GetColumnAlias());
					if (rename)
					{
						// The names map and the table are created lazily and shared by all columns
						// in one call, so each column's rename is given the entries recorded for
						// earlier columns.
						if (names == null)
						{
							names = new KeyedMap<string, string>();
						}
						if (table == null)
						{
							table = SqlTable.CreateBuilder("").Build();
						}
						text = RowLimitModifier.H(names, table, text, renameDepth, preserveNames);
						names.v(table.GetFullName() + "[" + StringHelper.fb(text) + "]", text);
					}
					if (sanitize)
					{
						if (charPattern == null)
						{
							charPattern = new CharClassPattern(pattern);
						}
						// The pattern is parsed once per call and then applied to every column's
						// label.
						text = charPattern.Sanitize(text);
					}
					// The new column keeps the original ordinal, table, table alias and column
					// name; only the label is replaced by the computed text.
					eventArgs.TransformedColumns[i] = MetaInfo.CreateFrom(columnInfo.GetOrdinal(), columnInfo.GetTableName(), columnInfo.GetTableAlias(), columnInfo.GetColumnName(), text, columnInfo);
				}
			}
			else
			{
				// Passing the input columns through untouched still leaves TransformedColumns
				// non-null, so ColumnMappedResultSet2 takes its name-matching path.
				eventArgs.TransformedColumns = eventArgs.Columns;
			}
		}
	}
	/// <summary>
	/// Parses a bracket character class with an optional {min,max} suffix and uses it to strip or
	/// replace disallowed characters in a label.
	/// </summary>
	internal sealed class CharClassPattern
	{
		internal sealed class CharRange
		{
			public char low;
			public char high;
			
			public CharRange()
			{
				low = '\0';
				high = '\0';
			}
			
			/// <summary>
			/// A high bound of '\0' means the range is the single character low; otherwise the test
			/// is inclusive on both ends.
			/// </summary>
			public bool Covers(char ch)
			{
				if (high == '\0')
				{
					return ch == low;
				}
				if (ch >= low)
				{
					return ch <= high;
				}
				return false;
			}
		}
		private int minLength;
		private int maxLength;
		private ItemCollection<CharRange> allowed;
		private ItemCollection<CharRange> excluded;
		
		public CharClassPattern(string pattern)
		{
			// A value of -1 for either bound means that bound was not given.
			minLength = -1;
			maxLength = -1;
			for (int i = 0; i < pattern.Length; i++)
			{
				char ch = pattern[i];
				if ('[' == ch)
				{
					i++;
					ch = pattern[i];
					bool not = false;
					// A leading '^' applies to the whole bracket: every range inside it goes to
					// the excluded list instead of the allowed one.
					if (ch == '^')
					{
						not = true;
						i++;
					}
					CharRange range = null;
					bool flag = false;
					while (i < pattern.Length)
					{
						ch = pattern[i];
						// Breaking here leaves i on the ']' so that the outer loop's increment
						// steps past it.
						if (ch == ']')
						{
							break;
						}
						// A '-' marks that the next character closes the range just opened. For
						// "a-z", 'a' opens a range, '-' sets the flag, and 'z' becomes the high
						// bound of that range.
						if (ch == '-')
						{
							flag = true;
						}
						else
						{
							if (flag)
							{
								if (range != null)
								{
									range.high = ch;
									// Clearing the range after it is closed means a second '-'
									// such as "a-z-9" does not extend the same range.
									range = null;
								}
							}
							else
							{
								range = CreateRange(not);
								range.low = ch;
							}
							flag = false;
						}
						i++;
					}
				}
				else if ('{' == ch)
				{
					int num = pattern.IndexOf('}', i + 1);
					// Without a closing brace IndexOf returns -1, and the brace is skipped as
					// plain text.
					if (num <= i)
					{
						continue;
					}
					string[] array = StringHelper.IsKeyMatch(StringSlicer.n(pattern, i + 1, num), false, ',');
					// One piece, as in "{8}", sets both bounds to the same value; two pieces, as
					// in "{2,8}" or "{,8}", set them separately, and an empty piece leaves that
					// bound at -1. ParseInt is given -1 as its fallback.
					if (array.Length == 1)
					{
						if (!StringHelper.IsNullOrEmpty(array[0]))
						{
							minLength = StringHelper.ParseInt(array[0], -1);
							maxLength = minLength;
						}
					}
					else if (array.Length == 2)
					{
						if (!StringHelper.IsNullOrEmpty(array[0]))
						{
							minLength = StringHelper.ParseInt(array[0], -1);
						}
						if (!StringHelper.IsNullOrEmpty(array[1]))
						{
							maxLength = StringHelper.ParseInt(array[1], -1);
						}
					}
				}
			}
		}
		
		/// <summary>
		/// Keeps each allowed character in order; a disallowed character is replaced by '_' if '_'
		/// is itself allowed and is dropped otherwise. For "[a-z_]", the text "Order-ID" becomes
		/// "_rder___".
		/// </summary>
		public string Sanitize(string text)
		{
			SqlTextBuilder builder = new SqlTextBuilder();
			char replacement = '\0';
			if (IsAllowed('_'))
			{
				replacement = '_';
			}
			int length = text.Length;
			for (int i = 0; i < length; i++)
			{
				char ch = text[i];
				if (IsAllowed(ch))
				{
					builder.Append(ch);
				}
				else if (replacement != 0)
				{
					builder.Append(replacement);
				}
				// When a maximum is set, the loop stops as soon as the builder's P() reaches it,
				// so the rest of the text is not examined.
				if (maxLength >= 0 && builder.P() >= maxLength)
				{
					break;
				}
			}
			return builder.ToString();
		}
		
		/// <summary>
		/// Exclusion wins over inclusion. With no allowed ranges every non-excluded character
		/// passes; with any allowed range a character must fall in one of them.
		/// </summary>
		private bool IsAllowed(char ch)
		{
			bool result;
			if (allowed == null)
			{
				result = true;
			}
			else
			{
				result = false;
			}
			if (excluded != null)
			{
				using (ItemEnumerator<CharRange> enumerator = excluded.GetItemEnumerator())
				{
					while (enumerator.MoveNext())
					{
						CharRange current = enumerator.get_Current();
						if (current.Covers(ch))
						{
							return false;
						}
					}
				}
			}
			if (allowed != null)
			{
				using (ItemEnumerator<CharRange> enumerator2 = allowed.GetItemEnumerator())
				{
					while (enumerator2.MoveNext())
					{
						CharRange current2 = enumerator2.get_Current();
						if (current2.Covers(ch))
						{
							return true;
						}
					}
				}
			}
			return result;
		}
		
		/// <summary>
		/// Registers a new range in the excluded or allowed list and returns it so that the parser
		/// can fill in its low and high bounds.
		/// </summary>
		private CharRange CreateRange(bool not)
		{
			CharRange range = new CharRange();
			if (not)
			{
				if (excluded == null)
				{
					excluded = new ItemCollection<CharRange>();
				}
				excluded.Add(range);
			}
			else
			{
				if (allowed == null)
				{
					allowed = new ItemCollection<CharRange>();
				}
				allowed.Add(range);
			}
			return range;
		}
	}
	/// <summary>
	/// Counts rows down from the limit and, once the count reaches zero, replaces string values of
	/// non-key columns with a fixed marker text.
	/// </summary>
	internal sealed class TrialValueResultSet : ResultSetBase
	{
		private int remainingRows;
		
		public TrialValueResultSet(IResultSet rs, int limit) : base(rs)
		{
			remainingRows = limit;
		}
		
		public override bool Next()
		{
			// The counter stops at zero and is never decremented below it. With a limit of 3, the
			// third row and every later row are masked; with a limit of 0 every row is masked;
			// with a negative limit no row is.
			if (remainingRows > 0)
			{
				remainingRows--;
			}
			return base.Next();
		}
		
		public override object GetValue(int ordinal)
		{
			object value = base.GetValue(ordinal);
			// Values that are not strings, including null, pass through unchanged even after the
			// count reaches zero.
			if (remainingRows == 0 && value is string)
			{
				ColumnInfo[] metadata = base.GetMetadata();
				if (metadata != null && ordinal < metadata.Length)
				{
					ColumnInfo columnInfo = metadata[ordinal];
					if (!columnInfo.GetIsKey())
					{
						value = "N/A-Trial Version";
						// The marker is cut to the column size, so a column of size 5 gets
						// "N/A-T".
						if (columnInfo.GetColumnSize() < "N/A-Trial Version".Length)
						{
							value = "N/A-Trial Version".Substring(0, columnInfo.GetColumnSize());
						}
					}
				}
			}
			return value;
		}
	}
	/// <summary>
	/// Appends synchronization columns after the inner columns and supplies their values, while the
	/// original columns read through to the wrapped set.
	/// </summary>
	internal sealed class SyncColumnResultSet : IResultSet
	{
		private IResultSet inner;
		private ColumnInfo[] columns;
		private int[] ordinalMap;
		private int activeOrdinal;
		private int startOrdinal;
		private int endOrdinal;
		private int operationOrdinal;
		private int versionOrdinal;
		private int keyOrdinal;
		private bool trackChanges;
		private bool noCache;
		private string version;
		private bool synchronizeUpdate = false;
		
		public SyncColumnResultSet(IResultSet resultSet, bool trackChanges, string synchronizeDeletedKeyName, bool caseSensitive, bool synchronizeUpdate, bool noCache)
		{
			inner = resultSet;
			activeOrdinal = -1;
			startOrdinal = -1;
			endOrdinal = -1;
			operationOrdinal = -1;
			versionOrdinal = -1;
			keyOrdinal = -1;
			this.trackChanges = trackChanges;
			this.synchronizeUpdate = synchronizeUpdate;
			this.noCache = noCache;
			// The key column is looked up once at construction, using aliases ahead of names; -1
			// means no column matched.
			keyOrdinal = FindColumnIndex(inner.GetMetadata(), synchronizeDeletedKeyName, caseSensitive);
		}
		
		public bool Previous()
		{
			return inner.Previous();
		}
		
		public bool Next()
		{
			return inner.Next();
		}
		
		public bool Absolute(int row)
		{
			return inner.Absolute(row);
		}
		
		public void Close()
		{
			inner.Close();
			columns = null;
		}
		
		public ColumnInfo[] GetMetadata()
		{
			if (columns == null)
			{
				ColumnInfo[] metadata = inner.GetMetadata();
				int columnCount;
				int mapCount;
				// Three extra columns are added in every case except when changes are tracked
				// without synchronizeUpdate and without noCache, which adds five. For example, 4
				// inner columns give 9 columns in that case: active, start and end at 4 to 6, then
				// operation and version at 7 and 8.
				if (noCache)
				{
					columnCount = metadata.Length + 3;
					mapCount = metadata.Length + 3;
				}
				else if (trackChanges && !synchronizeUpdate)
				{
					columnCount = metadata.Length + 5;
					mapCount = metadata.Length + 5;
				}
				else
				{
					columnCount = metadata.Length + 3;
					mapCount = metadata.Length + 3;
				}
				ColumnInfo[] array = new ColumnInfo[columnCount];
				ordinalMap = new int[mapCount];
				int position = 0;
				for (int i = 0; i < metadata.Length; i++)
				{
					if (metadata[i].GetIsKey())
					{
						// Key columns are rebuilt with blank catalog, schema and table, their
						// name, type, size, precision and scale copied, and every boolean argument
						// false.
						array[i] = new MetaInfo(position, "", "", "", "", metadata[i].GetColumnName(), metadata[i].GetColumnName(), metadata[i].GetDataType(), metadata[i].GetBinaryDataType(), metadata[i].GetColumnSize(), metadata[i].GetPrecision(), metadata[i].GetScale(), false, false, false, false, false, false, false, null, null, null);
						ordinalMap[i] = position;
						position++;
					}
					else
					{
						array[position] = metadata[position];
						ordinalMap[i] = position;
						position++;
					}
				}
				// The active/start/end trio is added unless noCache is set without
				// synchronizeUpdate; in that case operation, version and start are added at the
				// same positions instead.
				if (!noCache || synchronizeUpdate)
				{
					ColumnInfo columnInfo = new MetaInfo(position, "", "", "", "", "_cdatasync_active", "_cdatasync_active", 3, 0, 2, 0, 0, false, false, false, true, false, false, false, null, null, null);
					ColumnInfo columnInfo2 = new MetaInfo(position + 1, "", "", "", "", "_cdatasync_start", "_cdatasync_start", 6, 0, 20, 0, 0, false, false, false, true, false, false, false, null, null, null);
					ColumnInfo columnInfo3 = new MetaInfo(position + 2, "", "", "", "", "_cdatasync_end", "_cdatasync_end", 6, 0, 20, 0, 0, false, false, false, true, false, false, false, null, null, null);
					array[position] = columnInfo;
					activeOrdinal = position;
					ordinalMap[activeOrdinal] = position;
					array[position + 1] = columnInfo2;
					startOrdinal = position + 1;
					ordinalMap[startOrdinal] = position + 1;
					array[position + 2] = columnInfo3;
					endOrdinal = position + 2;
					ordinalMap[endOrdinal] = position + 2;
					columns = array;
				}
				else if (noCache && !synchronizeUpdate)
				{
					ColumnInfo columnInfo4 = new MetaInfo(position, "", "", "", "", "_cdatasync_operation", "_cdatasync_operation", 16, 0, 100, 0, 0, false, false, false, true, false, false, false, null, null, null);
					ColumnInfo columnInfo5 = new MetaInfo(position + 1, "", "", "", "", "_cdatasync_version", "_cdatasync_version", 16, 0, 100, 0, 0, false, false, false, true, false, false, false, null, null, null);
					ColumnInfo columnInfo6 = new MetaInfo(position + 2, "", "", "", "", "_cdatasync_start", "_cdatasync_start", 6, 0, 20, 0, 0, false, false, false, true, false, false, false, null, null, null);
					array[position] = columnInfo4;
					operationOrdinal = position;
					ordinalMap[operationOrdinal] = position;
					array[position + 1] = columnInfo5;
					versionOrdinal = position + 1;
					ordinalMap[versionOrdinal] = position + 1;
					array[position + 2] = columnInfo6;
					startOrdinal = position + 2;
					ordinalMap[startOrdinal] = position + 2;
					columns = array;
				}
				// The five-column case places operation and version after the trio, so their
				// ordinals are position+3 and position+4.
				if (trackChanges && !synchronizeUpdate && !noCache)
				{
					ColumnInfo columnInfo7 = new MetaInfo(position + 3, "", "", "", "", "_cdatasync_operation", "_cdatasync_operation", 16, 0, 100, 0, 0, false, false, false, true, false, false, false, null, null, null);
					ColumnInfo columnInfo8 = new MetaInfo(position + 4, "", "", "", "", "_cdatasync_version", "_cdatasync_version", 16, 0, 100, 0, 0, false, false, false, true, false, false, false, null, null, null);
					array[position + 3] = columnInfo7;
					operationOrdinal = position + 3;
					ordinalMap[operationOrdinal] = position + 3;
					array[position + 4] = columnInfo8;
					versionOrdinal = position + 4;
					ordinalMap[versionOrdinal] = position + 4;
					columns = array;
				}
			}
			return columns;
		}
		
		public object GetValue(int ordinal)
		{
			// All ordinals, including the first one past the wrapped columns, go through the
			// typed overload using the exposed column's type.
			return GetValue(ordinal, columns[ordinal].GetDataType());
		}
		
		public object GetValue(int ordinal, int type)
		{
			// In synchronizeUpdate mode the start column returns the inner key column's value,
			// read with the requested type, and no operation or version value is produced.
			if (synchronizeUpdate)
			{
				if (ordinal == activeOrdinal)
				{
					return true;
				}
				if (ordinal == startOrdinal)
				{
					return inner.GetValue(keyOrdinal, type);
				}
				if (ordinal == endOrdinal)
				{
					return null;
				}
				return inner.GetValue(ordinalMap[ordinal], type);
			}
			// Ordinals that are still -1 never equal a real ordinal, so the checks below only
			// catch the extra columns that were actually added.
			if (ordinal == activeOrdinal)
			{
				return true;
			}
			if (ordinal == startOrdinal)
			{
				return DateValue.u();
			}
			if (ordinal == endOrdinal)
			{
				return null;
			}
			if (ordinal == operationOrdinal)
			{
				// Every row is reported with the same operation marker "I".
				return "I";
			}
			if (ordinal == versionOrdinal)
			{
				return version;
			}
			return inner.GetValue(ordinalMap[ordinal], type);
		}
		
		/// <summary>
		/// Reports zero until GetMetadata has built the columns, and the real count after that
		/// until Close clears them.
		/// </summary>
		public int GetColumnCount()
		{
			int result;
			if (columns != null)
			{
				result = columns.Length;
			}
			else
			{
				result = 0;
			}
			return result;
		}
		
		public int GetRowsAffected()
		{
			return inner.GetRowsAffected();
		}
		
		public void AddNextPageWatcher(INextPageWatcher npw)
		{
			inner.AddNextPageWatcher(npw);
		}
		
		public static bool NamesMatch(string str, string str2, bool caseSensitive)
		{
			bool result;
			if (caseSensitive)
			{
				// Case-sensitive comparison is ordinal string equality, and two nulls count as
				// equal.
				result = str == null ? str2 == null : str.Equals(str2);
			}
			else
			{
				result = StringHelper.IsKeyMatch(str, str2);
			}
			return result;
		}
		
		/// <summary>
		/// Returns the index of the first column whose alias, or whose name when it has no alias,
		/// matches; -1 if none matches.
		/// </summary>
		public static int FindColumnIndex(ColumnInfo[] columns, string keyName, bool caseSensitive)
		{
			int num = 0;
			ColumnInfo[] array = columns;
			for (int i = 0; i < array.Length; i++)
			{
				ColumnInfo columnInfo = array[i];
				// A column that has an alias is compared only by that alias, so its underlying
				// name is never matched.
				if (columnInfo.GetColumnAlias() != null)
				{
					if (NamesMatch(keyName, columnInfo.GetColumnAlias(), caseSensitive))
					{
						return num;
					}
				}
				else if (NamesMatch(keyName, columnInfo.GetColumnName(), caseSensitive))
				{
					return num;
				}
				num++;
			}
			return -1;
		}
	}
	internal sealed class ValueConverterFactory
	{
		/// <summary>
		/// A single shared instance is handed out for every combination of codes that needs no
		/// conversion.
		/// </summary>
		public static ValueConverter identityConverter = new IdentityValueConverter();
		
		public static ValueConverter Create(int jdbcType, int type, ValueConverter2 ps)
		{
			// Only jdbcType 1 combined with type 16 gets the hex converter; every other pair gets
			// the identity converter.
			switch (jdbcType)
			{
			case 1:
				if (type == 16)
				{
					return new BinaryToHexConverter(ps);
				}
				return identityConverter;
			default:
				return identityConverter;
			}
		}
	}
	/// <summary>
	/// Passes every call to the wrapped set, except that values are checked for non-finite
	/// floating-point numbers.
	/// </summary>
	internal sealed class NonFiniteValueResultSet : IResultSet
	{
		private IResultSet inner;
		
		public NonFiniteValueResultSet(IResultSet resultSet)
		{
			inner = resultSet;
		}
		
		public bool Previous()
		{
			return inner.Previous();
		}
		
		public bool Next()
		{
			return inner.Next();
		}
		
		public bool Absolute(int row)
		{
			return inner.Absolute(row);
		}
		
		public void Close()
		{
			inner.Close();
		}
		
		public ColumnInfo[] GetMetadata()
		{
			return inner.GetMetadata();
		}
		
		public object GetValue(int ordinal)
		{
			object value = inner.GetValue(ordinal);
			return ReplaceNonFinite(value);
		}
		
		public object GetValue(int ordinal, int type)
		{
			object value = inner.GetValue(ordinal, type);
			return ReplaceNonFinite(value);
		}
		
		public int GetColumnCount()
		{
			return inner.GetColumnCount();
		}
		
		public int GetRowsAffected()
		{
			return inner.GetRowsAffected();
		}
		
		public void AddNextPageWatcher(INextPageWatcher npw)
		{
			inner.AddNextPageWatcher(npw);
		}
		
		private object ReplaceNonFinite(object value)
		{
			// Boxed double or float NaN, positive infinity and negative infinity all become null;
			// values of any other type are returned unchanged.
			if (value is double)
			{
				double num = (double)value;
				if (double.IsInfinity(num) || double.IsNaN(num))
				{
					return null;
				}
			}
			else if (value is float)
			{
				float num2 = (float)value;
				if (float.IsInfinity(num2) || float.IsNaN(num2))
				{
					return null;
				}
			}
			return value;
		}
	}
	/// <summary>
	/// Hides pseudo columns that the table definition marks as such and exposes read-only columns
	/// with that flag cleared, mapping each kept column back to its inner ordinal.
	/// </summary>
	internal sealed class ColumnFilterResultSet : IResultSet
	{
		private readonly IResultSet inner;
		private readonly ColumnCollection tableColumns;
		private ColumnInfo[] columns;
		private int[] ordinalMap;
		private readonly string[] pseudoColumns;
		private ILogger logger;
		
		public ColumnFilterResultSet(IResultSet resultSet, ColumnCollection tableColumns, string[] dataSourcePseudoColumns, ILogger logger)
		{
			inner = resultSet;
			this.tableColumns = tableColumns;
			pseudoColumns = dataSourcePseudoColumns;
			this.logger = logger;
		}
		
		public bool Previous()
		{
			return inner.Previous();
		}
		
		public bool Next()
		{
			return inner.Next();
		}
		
		public bool Absolute(int row)
		{
			return inner.Absolute(row);
		}
		
		public void Close()
		{
			inner.Close();
		}
		
		public ColumnInfo[] GetMetadata()
		{
			// The filtered metadata and the ordinal map are built once and cached; GetValue needs
			// this to have run first.
			if (columns != null)
			{
				return columns;
			}
			ColumnInfo[] metadata = inner.GetMetadata();
			ItemCollection<ColumnInfo> kept = new ItemCollection<ColumnInfo>();
			ItemCollection<int> keptOrdinals = new ItemCollection<int>();
			int i = 0;
			while (i < metadata.Length)
			{
				ColumnInfo columnInfo = metadata[i];
				// Non-key columns that are not in the data source's pseudo-column list are kept as
				// they are; key or listed columns are checked against the table definition.
				if (!columnInfo.GetIsKey() && !StringHelper.QB(pseudoColumns, columnInfo.GetColumnName()))
				{
					kept.Add(columnInfo);
					keptOrdinals.Add(i);
				}
				else
				{
					bool flag = false;
					try
					{
						ColumnInfo columnInfo2 = tableColumns.ColumnByName(columnInfo.GetColumnName());
						flag = StringHelper.Qc(columnInfo2.GetExtraInfo("IsPseudoColumn"), false);
					}
					catch (CodedException)
					{
					}
					if (flag)
					{
						if (logger != null)
						{
							logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.MetaCache, "Discard the pseudo column: " + columnInfo.GetColumnName(), new object[0]);
						}
					}
					else if (columnInfo.GetIsReadonly())
					{
						// The copy changes only the argument between nullability and key, which is
						// set to false, and it gets a clone of the extra info.
						kept.Add(new MetaInfo(columnInfo.GetOrdinal(), columnInfo.GetCatalogName(), columnInfo.GetSchemaName(), columnInfo.GetTableName(), columnInfo.GetTableAlias(), columnInfo.GetColumnName(), columnInfo.GetColumnAlias(), columnInfo.GetDataType(), columnInfo.GetBinaryDataType(), columnInfo.GetColumnSize(), columnInfo.GetPrecision(), columnInfo.GetScale(), columnInfo.GetIsDbGenerated(), columnInfo.GetIsOwnedByDB(), columnInfo.GetIsHidden(), columnInfo.GetIsNullable(), false, columnInfo.GetIsKey(), columnInfo.GetIsAutoIncrement(), columnInfo.GetDescription(), columnInfo.GetReference(), InfoUtilities.CloneExtraInfo(columnInfo)));
						keptOrdinals.Add(i);
					}
					else
					{
						kept.Add(columnInfo);
						keptOrdinals.Add(i);
					}
				}
				i++;
			}
			// Kept columns stay in their original order, so ordinalMap[j] is the inner ordinal of
			// the j-th kept column.
			columns = kept.ToArrayOf(typeof(ColumnInfo));
			ordinalMap = new int[keptOrdinals.GetCount()];
			for (int j = 0; j < keptOrdinals.GetCount(); j++)
			{
				ordinalMap[j] = keptOrdinals.ItemAt(j);
			}
			return columns;
		}
		
		public object GetValue(int ordinal)
		{
			int ordinal2 = ordinalMap[ordinal];
			return inner.GetValue(ordinal2);
		}
		
		public object GetValue(int ordinal, int type)
		{
			int ordinal2 = ordinalMap[ordinal];
			return inner.GetValue(ordinal2, type);
		}
		
		public int GetColumnCount()
		{
			int result;
			if (columns != null)
			{
				result = columns.Length;
			}
			else
			{
				result = 0;
			}
			return result;
		}
		
		public int GetRowsAffected()
		{
			return inner.GetRowsAffected();
		}
		
		public void AddNextPageWatcher(INextPageWatcher npw)
		{
			inner.AddNextPageWatcher(npw);
		}
	}
	/// <summary>
	/// A flat table of converters with SlotCount entries per row, indexed by row and by a slot
	/// derived from the type code.
	/// </summary>
	internal sealed class TypeSlotMatrix
	{
		private static int SlotCount = 20;
		private ValueConverter[] slots;
		
		public TypeSlotMatrix(int rows)
		{
			slots = new ValueConverter[rows * SlotCount];
		}
		
		public ValueConverter Get(int row, int type)
		{
			// The index is row * 20 + slot; for example, row 2 and type 3 give 2 * 20 + 4 = 44.
			return slots[row * SlotCount + SlotOf(type)];
		}
		
		public void Set(int row, int type, ValueConverter converter)
		{
			slots[row * SlotCount + SlotOf(type)] = converter;
		}
		
		private int SlotOf(int type)
		{
			int result;
			switch (type)
			{
			case -99:
				result = 19;
				break;
			case 1:
				result = 0;
				break;
			case 3:
				result = 4;
				break;
			case 5:
				result = 5;
				break;
			case 6:
				result = 6;
				break;
			case 7:
				result = 7;
				break;
			case 8:
				result = 8;
				break;
			case 14:
				result = 9;
				break;
			case 10:
				result = 10;
				break;
			case 11:
				result = 11;
				break;
			case 12:
				result = 12;
				break;
			case 15:
				result = 13;
				break;
			case 16:
				result = 14;
				break;
			case 17:
				result = 15;
				break;
			case 13:
				result = 16;
				break;
			case 21:
				result = 17;
				break;
			case 9:
				result = 18;
				break;
			default:
				// Type codes without a case share slot 0 with type 1, so they read and overwrite
				// the same entry.
				result = 0;
				break;
			}
			return result;
		}
	}
	internal sealed class LoadMemoryCacheStatement : StatementBase
	{
		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			// The option is set only after the base method has run and only when pass-through is
			// allowed.
			if (AllowPassThrough)
			{
				SetOption(ConnectionPermissions.r, "LOADMEMORY");
			}
		}
		
		public override IResultSet OpenResultSet()
		{
			if (Connection.IsFeatureEnabled())
			{
				// With the feature enabled, an empty result set with no columns is returned and no
				// query is run.
				return new ResultSetBuilder(Connection, null).WithColumns(new ColumnInfo[0], new ItemList2<DataTypeList>()).GetResultSet();
			}
			SqlLoadMemoryQueryStatement loadMemoryQuery = Parser.GetLoadMemoryQuery();
			// The load query is parsed, wrapped in a cache statement that targets the parsed
			// statement's table, and handed to a handler configured for cache access.
			SqlStatement statement = SqlParser.Parse(loadMemoryQuery.GetQuery()).GetStatement();
			SqlCacheStatement sqlCacheStatement = new SqlCacheStatement((Dialect)null);
			string tableName = statement.GetTableName();
			sqlCacheStatement.SetTable(SqlTable.CreateBuilder(tableName).Build());
			sqlCacheStatement.SetCacheStatement(statement);
			CacheQueryHandler handler = new CacheQueryHandler(false);
			handler.SetDataAccess(Connection.CreateCacheAccess(false));
			handler.SetConnection(Connection);
			handler.SetParser(new SqlParser(sqlCacheStatement));
			handler.SetAttempt(1);
			// The table is resolved before Execute, which runs with this statement's parameters.
			handler.ResolveTable();
			return handler.Execute(Parameters);
		}
	}
	internal sealed class MemoryQueryStatement : StatementBase
	{
		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough)
			{
				SetOption(ConnectionPermissions.r, "MEMORYQUERY");
			}
		}
		
		public override IResultSet OpenResultSet()
		{
			IDataAccess dataAccess = Connection.CreateCacheAccess(false);
			// The memory query text is parsed as a SELECT and run against the cache access with
			// flags 0.
			CurrentStatement = dataAccess.CreateStatement(new SQLQuery(new SqlParser(Parser.GetMemoryQuery().GetQuery(), null, StatementType.SELECT), 1));
			return dataAccess.ExecuteQuery(CurrentStatement, Parameters, 0);
		}
	}
	internal class CacheQueryStatement : StatementBase
	{
		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough)
			{
				SetOption(ConnectionPermissions.r, "CACHE");
			}
		}
		
		public override void NormalizeStatement()
		{
			// The modifier is always given a parameter collection, so a null one is replaced with
			// an empty one first.
			if (Parameters == null)
			{
				Parameters = new QueryParameterCollection();
			}
			CacheStatementModifier modifier = new CacheStatementModifier(Connection, Parameters);
			// When the modifier changes the parse tree, the SQL is rendered again with the
			// "Sqlite" builder and parsed again, so the parser's text matches the changed tree.
			if (modifier.Modify(Parser))
			{
				SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder("Sqlite");
				Parser = SqlParser.Parse(sqlBuilder.Build(Parser.GetStatement()));
			}
			// The target table is set before the base normalization runs.
			TargetTable = GetTable3();
			base.NormalizeStatement();
		}
		
		public override IResultSet OpenResultSet()
		{
			IDataAccess dataAccess = Connection.CreateCacheAccess(false);
			if (Parser.GetInsert() != null)
			{
				// For inserts the cache table's schema is refreshed before the insert runs.
				AlterTable(dataAccess, TargetTable);
			}
			IResultSet result;
			try
			{
				CurrentStatement = dataAccess.CreateStatement(new SQLQuery(Parser, Attempt, null, null));
				result = dataAccess.ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			}
			catch (Exception ex)
			{
				// On failure the original query and the error message are logged before the
				// exception is rethrown unchanged.
				Connection.LogMessage(0, LogModule.ExecOrigin, "Executed query: {0}. ", new object[] { Parser.GetOriginal() });
				Connection.LogMessage(0, LogModule.SqlCache, "Cache failed: {0}.", new object[] { StringHelper.GetMessage(ex) });
				throw;
			}
			return result;
		}
		
		private void AlterTable(IDataAccess dataAccess, SqlTable targetTable)
		{
			// Nothing is done unless the factory check returns true.
			if (!ColumnDefinitionFactory.S(dataAccess, targetTable))
			{
				return;
			}
			// Any ']' in the table name is doubled to keep the bracketed identifier intact, so
			// "a]b" becomes "[a]]b]"; a null name gives "[]".
			string query = "CACHE SCHEMA ONLY SELECT * FROM [" + (targetTable.GetName() ?? "").Replace("]", "]]") + "]";
			IResultSet iResultSet = null;
			StatementBase statement = new DefaultOptions().DT(Connection, 1, query);
			try
			{
				iResultSet = statement.Execute(null);
				iResultSet.Close();
			}
			finally
			{
				iResultSet?.Close();
				statement?.CloseStatement();
			}
		}
	}
	/// <summary>
	/// Returns the value unchanged whatever the options are.
	/// </summary>
	internal sealed class IdentityValueConverter : ValueConverter
	{
		public object Convert(object value, LoadOptions options)
		{
			return value;
		}
	}
	/// <summary>
	/// Renders byte arrays as text with a "0x" prefix by way of the supplied converter.
	/// </summary>
	internal sealed class BinaryToHexConverter : ValueConverter
	{
		private readonly ValueConverter2 converter;
		
		public BinaryToHexConverter(ValueConverter2 ps)
		{
			converter = ps;
		}
		
		public object Convert(object value, LoadOptions options)
		{
			if (value == null)
			{
				// Null becomes DBNull.Value rather than an empty string.
				return DBNull.Value;
			}
			if (!(value is byte[]))
			{
				// Any value that is not a byte array is rejected with a driver exception naming
				// its runtime type.
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Could not cast the value to string with \"" + value.GetType().Name + "\".", new object[0]);
			}
			try
			{
				return "0x" + converter.ConvertToString(value);
			}
			catch (Exception ex)
			{
				// Errors from the inner converter are rewrapped as statement-source driver
				// exceptions.
				throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.STMT);
			}
		}
	}
}
