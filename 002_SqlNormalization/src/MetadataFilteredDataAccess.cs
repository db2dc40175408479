/*
 * Answers column and table metadata lookups from a schema cache first and passes them to the next
 * data access only on a miss, or returns an empty array when there is none.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
internal class MetadataFilteredDataAccess : ProxyIDataAccess
{
	private ConnectionBase _agent;
	private ISchemaReader _cache;
	private bool _supportsExactMatch;

	public MetadataFilteredDataAccess(ConnectionBase agent, IDataAccess da, ISchemaReader cache) : base(agent, da)
	{
		_agent = agent;
		_cache = cache;
		// Read once at construction; it decides whether GetTables forwards the table name or sends
		// null instead.
		_supportsExactMatch = DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMetadataTableExactFilter, false);
	}

	public override ColumnInfo[] GetColumns(string catalog, string schema, string table, string column)
	{
		if (!StringHelper.IsNullOrEmpty(table))
		{
			// Only requests that name a table consult the cache; missing catalog and schema are
			// filled from the connection and also passed onward.
			catalog = StringHelper.NullToEmpty(catalog, _agent.GetCatalogName());
			schema = StringHelper.NullToEmpty(schema, _agent.GetSchemaName());
			ColumnInfo[] columns = _cache.G(catalog, schema, table);
			if (columns != null)
			{
				return columns;
			}
		}

		if (_next != null)
		{
			return _next.GetColumns(catalog, schema, table, column);
		}
		else
		{
			return new ColumnInfo[0];
		}
	}

	public override TableInfo[] GetTables(string catalog, string schema, string table, string[] tableType)
	{
		if (!StringHelper.IsNullOrEmpty(table))
		{
			catalog = StringHelper.NullToEmpty(catalog, _agent.GetCatalogName());
			schema = StringHelper.NullToEmpty(schema, _agent.GetSchemaName());
			TableInfo ti = _cache.b(catalog, schema, table);
			if (ti != null)
			{
				// A cached table is returned only when no type filter is given or its type is
				// listed in tableType; otherwise the request falls through.
				if (tableType == null || StringHelper.QB(tableType, ti.GetTableType()))
				{
					return new TableInfo[] { ti };
				}
			}
		}
		if (_next != null)
		{
			return _next.GetTables(catalog, schema, _supportsExactMatch ? table : null, tableType);
		}
		else
		{
			return new TableInfo[0];
		}
	}
}
}
