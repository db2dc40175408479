/*
 * Builds the result set handed to callers by wrapping or replacing a current IResultSet one step
 * at a time, each With method returning the builder for chaining and GetResultSet returning the
 * last layer. The wrapping steps need a current result set and throw otherwise, while the constant
 * steps replace it outright. CreateFromParser and CreateFromTable instead build a MappedResultSet
 * over in-memory rows and return it without changing the builder's current result.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class ResultSetBuilder
	{
		private ConnectionBase _parent = null;
		private IResultSet _currentResultSet;
		public ResultSetBuilder(ConnectionBase parent, IResultSet resultSet)
		{
			_parent = parent;
			_currentResultSet = resultSet;
		}

		/// <summary>
		/// Only a CursorResultSet can be paged; a cacheSize of 0 or less pages without keeping
		/// earlier pages.
		/// </summary>
		public ResultSetBuilder WithPaging(IPageReader pageReader, int cacheSize)
		{
			if (_currentResultSet == null)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Result set is not ready.");
			}
			if (_currentResultSet is CursorResultSet)
			{
				 PagedResultSet3 paging = new PagedResultSet3(_parent, pageReader, (CursorResultSet)_currentResultSet);
				 paging.StartPaging(cacheSize);
				 _currentResultSet = paging;
			}
			else
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The paging is not supported for this type of ResultSet.");
			}
			return this;
		}

		/// <summary>
		/// The resolver is built from the current result's metadata, and its fallback follows
		/// useAliases; Initialize runs last, after all setters.
		/// </summary>
		public ResultSetBuilder WithCachedCursor(ExpressionBuilder expressionBuilder, SqlStatement query, bool useAliases)
		{
			if (_currentResultSet == null)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Result set is not ready.");
			}
			ColumnResolver3 resolver = new ColumnResolver3(_currentResultSet.GetMetadata());
			resolver.SetFallback(useAliases);
			FormulaResultSet rs = new FormulaResultSet(_parent, query, _currentResultSet);
			rs.SetColumnMapper(expressionBuilder);
			rs.SetColumnInfoResolver(resolver);
			rs.SetUseAliases(useAliases);
			rs.Initialize();
			_currentResultSet = rs;
			return this;
		}

		/// <summary>
		/// Same setup as WithCachedCursor except that the wrapper is a ColumnMappedResultSet.
		/// </summary>
		public ResultSetBuilder WithStreamingCursor(ExpressionBuilder expressionBuilder, SqlStatement query, bool useAliases)
		{
			if (_currentResultSet == null)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Result set is not ready.");
			}
			ColumnResolver3 resolver = new ColumnResolver3(_currentResultSet.GetMetadata());
			resolver.SetFallback(useAliases);
			ColumnMappedResultSet rs = new ColumnMappedResultSet(_parent, query, _currentResultSet);
			rs.SetColumnMapper(expressionBuilder);
			rs.SetColumnInfoResolver(resolver);
			rs.SetUseAliases(useAliases);
			rs.Initialize();
			_currentResultSet = rs;
			return this;
		}

		/// <summary>
		/// Like WithCachedCursor, but the caller supplies the column resolver.
		/// </summary>
		public ResultSetBuilder WithCursorWrapper(ExpressionBuilder expressionBuilder, ColumnResolver metaDataProvider, SqlStatement query, bool useAliases)
		{
			if (_currentResultSet == null)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Result set is not ready.");
			}
			FormulaResultSet rs = new FormulaResultSet(_parent, query, _currentResultSet);
			rs.SetColumnMapper(expressionBuilder);
			rs.SetColumnInfoResolver(metaDataProvider);
			rs.SetUseAliases(useAliases);
			rs.Initialize();
			_currentResultSet = rs;
			return this;
		}

		public ResultSetBuilder WithEmptyRows()
		{
			ConstantResultSet rs = new ConstantResultSet(_parent, -2);
			rs.Prepare();
			_currentResultSet = rs;
			return this;
		}

		public ResultSetBuilder WithRowCount(int n)
		{
			ConstantResultSet rs = new ConstantResultSet(_parent, n);
			rs.Prepare();
			_currentResultSet = rs;
			return this;
		}

		public ResultSetBuilder WithColumns(ColumnInfo[] columns, ItemList2<DataTypeList> rows)
		{
			ConstantResultSet rs = new ConstantResultSet(_parent, columns, rows);
			rs.Prepare();
			_currentResultSet = rs;
			return this;
		}

		/// <summary>
		/// Wraps the single row in a list so the same constructor as WithColumns can be used.
		/// </summary>
		public ResultSetBuilder WithColumn(ColumnInfo[] columns, DataTypeList row)
		{
			ItemList2<DataTypeList> rows = new ItemList2<DataTypeList>();
			rows.Add(row);
			ConstantResultSet rs = new ConstantResultSet(_parent, columns, rows);
			rs.Prepare();
			_currentResultSet = rs;
			return this;
		}

		public IResultSet CreateFromParser(SqlParser parser, ColumnCollection columns, ItemCollection<IPropertyBag> rows, SqlTable table)
		{
			SqlStatement statement = parser.GetStatement();
			SqlStatement query = ColumnResolver3.BuildQuery(columns.GetColumnInfos(), table, false, statement);
			MappedResultSet rs = new MappedResultSet(_parent, query, rows);
			// Setting the provider before Initialize(null) means the base class keeps it and does
			// not need a table map.
			rs.SetMetadataProvider(new ColumnInfoResolver(query.GetColumns(), columns.GetColumnInfos()));
			rs.Initialize(null);
			return rs;
		}

		public IResultSet CreateFromTable(ColumnCollection columns, ItemCollection<IPropertyBag> rows, SqlTable table)
		{
			KeyedMap<string, ColumnCollection> tableMap = new KeyedMap<string, ColumnCollection>();
			// The map key is the lowercased table name.
			tableMap.Set(table.GetName().ToLower(), columns);
			SqlQueryStatement query = ColumnResolver3.CreateParser(columns, table.GetName(), false).GetSelect();
			ColumnResolver metaDataProvider = new ColumnMetadataResolver(_parent, query, tableMap, false);
			MappedResultSet rs = new MappedResultSet(_parent, query, rows);
			rs.SetMetadataProvider(metaDataProvider);
			rs.Initialize(tableMap);
			return rs;
		}

		public IResultSet GetResultSet()
		{
			return _currentResultSet;
		}
	}
}
