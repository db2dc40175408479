/*
 * Maps SQL column references to ColumnInfo metadata and builds SELECT statements from such
 * metadata. The instance groups the infos passed to its constructor by lower-cased table alias on
 * the first lookup. FindColumnInfo tries the group for the column's table and then the group for
 * columns recorded without a table alias. The static helpers read column metadata through an
 * RsbConnection. They also turn metadata into select statements that can reuse names resolved from
 * an original statement.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
internal class ColumnResolver3 : ColumnResolver
{
	/// <summary>
	/// Stays null until the first FindColumnInfo and is then built once from _infos; later changes
	/// to _infos are not seen.
	/// </summary>
	private KeyedMap<string, ColumnCollection> _map;
	private ColumnInfo[] _infos;

	public ColumnResolver3(ColumnInfo[] infos)
	{
		_infos = infos;
		_caseSensitiveSearch = false;
	}
	/// <summary>
	/// When true, GetInfo matches a SqlGeneralColumn by its non-empty alias, just as it always does
	/// for other column kinds.
	/// </summary>
	private bool _caseSensitiveSearch;
	public void SetFallback(bool b)
	{
		_caseSensitiveSearch = b;
	}

	public override ColumnInfo FindColumnInfo(SqlTable table, SqlColumn col)
	{
		if (_map == null)
		{
			_map = BuildMap(_infos);
		}
		
		string tableInUse = null;
		SqlTable tableInCol = col.GetTable();
		
		// A table on the column that has no alias is replaced by the caller's table, so an
		// unaliased qualifier never picks the group.
		if (tableInCol == null || StringHelper.IsNullOrEmpty(tableInCol.GetAlias()))
		{
			tableInCol = table;
		}
		
		if (tableInCol != null)
		{
			tableInUse = tableInCol.GetAlias();
			if (StringHelper.IsNullOrEmpty(tableInUse))
			{
				tableInUse = tableInCol.GetName();
			}
		}
		
		// Without any table name only the group of alias-less columns is searched. Example: for
		// "o.id" with table alias "o", group "o" is tried first, then the alias-less group.
		if (StringHelper.IsNullOrEmpty(tableInUse))
		{
			tableInUse = "__no_table_ref_#evdefen";
			return GetInfo(tableInUse, col);
		}
		ColumnInfo info = GetInfo(tableInUse, col);
		if (info == null)
		{
			info = GetInfo("__no_table_ref_#evdefen", col);
		}
		return info;
	}

	/// <summary>
	/// The table name comes from the first item of list. An empty list, or a missing or empty name,
	/// falls back to internalTableName.
	/// </summary>
	public static ColumnInfo[] ReadColumns(IDataConnection agent, string internalTableName, ItemCollection<IPropertyBag> list)
	{
		string tableName = null;
		for (int i = 0; i < list.GetCount(); i++)
		{
			if (tableName == null)
			{
				tableName = list.ItemAt(0).jl("TableName");
			}
			else
			{
				break;
			}
		}
		
		if (StringHelper.IsNullOrEmpty(tableName))
		{
			tableName = internalTableName;
		}
		
		RsbConnection da = new RsbConnection(agent, null);
		ColumnInfo[] columns = da.BuildColumns(tableName, list, false);
		ColumnInfo[] list2 = new ColumnInfo[columns.Length];
		for (int i = 0; i < columns.Length; i++)
		{
			ColumnInfo ci = columns[i];
			string tmp = ci.GetExtraInfo("BaseColumnName");
			// The base column name falls back to the column's own name when no BaseColumnName
			// extra info exists.
			string baseColumnName = tmp == null ? ci.GetColumnName() : tmp;
				
			list2[i] = MetaInfo.CreateFrom(i,
										   ci.GetTableName(),
										   ci.GetTableName(),
										   baseColumnName,
										   ci.GetColumnName(),
										   ci);
		}
		return list2;
	}

	/// <summary>
	/// Null or empty infos throw "Unable to get schema.". With keyOnly and no key columns, the
	/// select simply has no columns. The FROM table is a fresh table named after newTable's alias.
	/// </summary>
	public static SqlQueryStatement BuildQuery(ColumnInfo[] infos, SqlTable newTable, bool keyOnly, SqlStatement originalStmt)
	{
		if (infos != null && infos.Length > 0)
		{
		    SqlCollection<SqlColumn> cols = new SqlCollection<SqlColumn>();
			for (int i = 0; i < infos.Length; i++)
			{
				ColumnInfo info = infos[i];
				if (keyOnly && !info.GetIsKey())
				{
					continue;
				}
				SqlTable orgTable = null;
				SqlColumn orgColumn = null;
				string orgColumnName = info.GetColumnAlias();
				// With originalStmt, the qualifier becomes a table named after the resolved
				// table's alias. The column alias is also resolved against the same statement.
				if (originalStmt != null)
				{
					if (!StringHelper.IsNullOrEmpty(info.GetTableName()))
					{
						SqlTable resolvedTable = originalStmt.GetResolvedTable(info.GetTableName());
						if (resolvedTable != null)
						{
							string orgTableAlias = resolvedTable.GetAlias();
							orgTable = SqlTable.CreateBuilder(orgTableAlias).Build();
						}
					}
					if (!StringHelper.IsNullOrEmpty(orgColumnName))
					{
						orgColumn = originalStmt.GetResolvedColumn(info.GetTableName(), orgColumnName);
					}
				}
				// A resolved column keeps its resolved name plus the alias. Otherwise the plain
				// column name is used, qualified by orgTable or unqualified if that stayed null.
				if (orgColumn != null)
				{
					cols.Add(new SqlGeneralColumn(orgTable, orgColumn.GetColumnName(), orgColumnName));
				}
				else
				{
					cols.Add(new SqlGeneralColumn(orgTable, info.GetColumnName()));
				}
			}

			string aliasName = newTable.GetAlias();
			return new SqlSelectStatement(cols, null, null, null, null, false, SqlTable.CreateBuilder(aliasName).Build(), null, false, null, null, false, null);
		}
		else
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Unable to get schema.", new object[0]);
		}
	}

	/// <summary>
	/// With no original statement nothing is resolved, so every column is emitted unqualified under
	/// its collection name.
	/// </summary>
	public static SqlParser CreateParser(ColumnCollection arg, string name, bool keyOnly)
	{
		return CreateParserWithContext(arg, name, keyOnly, null);
	}

	public static SqlParser CreateParserWithContext(ColumnCollection arg, string name, bool keyOnly, SqlStatement originalStmt)
	{
		// Unlike BuildQuery, this selects from a table named by name and wraps the statement in a
		// SqlParser.
		if (arg.IsEmpty())
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Unable to get schema.", new object[0]);
		}
		SqlCollection<SqlColumn> cols = new SqlCollection<SqlColumn>();
		for (int i = 0; i < arg.GetCount(); i++)
		{
			if (keyOnly && !arg.IsKeyAt(i))
			{
				continue;
			}
			SqlTable orgTable = null;
			SqlColumn orgColumn = null;
			string orgColumnName = arg.RemoveItem(i);
			if (originalStmt != null)
			{
				if (!StringHelper.IsNullOrEmpty(arg.TableNameAt(i)))
				{
					SqlTable resolvedTable = originalStmt.GetResolvedTable(arg.TableNameAt(i));
					if (resolvedTable != null)
					{
						string orgTableAlias = resolvedTable.GetAlias();
						orgTable = SqlTable.CreateBuilder(orgTableAlias).Build();
					}
				}
				if (!StringHelper.IsNullOrEmpty(orgColumnName))
				{
					orgColumn = originalStmt.GetResolvedColumn(arg.TableNameAt(i), orgColumnName);
				}
			}
			if (orgColumn != null)
			{
				cols.Add(new SqlGeneralColumn(orgTable, orgColumn.GetColumnName(), orgColumnName));
			}
			else
			{
				cols.Add(new SqlGeneralColumn(orgTable, arg.ColumnNameAt(i)));
			}
		}
		SqlSelectStatement q = new SqlSelectStatement(cols, null, null, null, null, false, SqlTable.CreateBuilder(name).Build(), null, false, null, null, false, null);
		return new SqlParser(q);
	}

	private static KeyedMap<string, ColumnCollection> BuildMap(ColumnInfo[] ar)
	{
		KeyedMap<string, ColumnCollection> map = new KeyedMap<string, ColumnCollection>();
		// A null array gives an empty map, so every lookup returns null.
		if (ar == null)
		{
			return map;
		}
		for (int i = 0; i < ar.Length; i++)
		{
			ColumnInfo ci = ar[i];
			string name = ci.GetTableAlias();
			if (StringHelper.IsNullOrEmpty(name))
			{
				name = "__no_table_ref_#evdefen";
			}
			// Keys are lower-cased here and in GetInfo, so table matching ignores letter case.
			name = name.ToLower();
			ColumnCollection arg;
			if (map.ContainsKey(name))
			{
				arg = map.v(name);
			}
			else
			{
				arg = new ColumnCollection();
				map.v(name, arg);

				string val = ci.GetExtraInfo("InternalTableName");
				if (!StringHelper.IsNullOrEmpty(val))
				{
					string val2 = val.ToLower();
					map.v(val2, arg);
				}
			}
			arg.AddItem(ci);
		}
		return map;
	}

	/// <summary>
	/// Returns null when no group exists for the name or when IndexOfColumn gives -1. Columns of
	/// kinds other than SqlGeneralColumn that have an alias are matched by alias; everything else
	/// is matched by column name.
	/// </summary>
	private ColumnInfo GetInfo(string tableName, SqlColumn col)
	{
		tableName = tableName.ToLower();
		ColumnCollection arg = null;
		if (_map.ContainsKey(tableName))
		{
			arg = _map.v(tableName);
		}
		if (arg != null)
		{
			int index = -1;
			bool hasStructuredColumn = _caseSensitiveSearch;
			if ((!hasStructuredColumn) && !(col is SqlGeneralColumn))
			{
				hasStructuredColumn = true;
			}
			string alias = col.GetAlias();
			if (hasStructuredColumn && !StringHelper.IsNullOrEmpty(alias))
			{
				index = arg.IndexOfColumn(null, alias);
			}
			else
			{
				index = arg.IndexOfColumn(col.GetColumnName(), null);
			}
			if (index > -1)
			{
				return arg.GetItemAt(index);
			}
		}
		return null;
	}

}
}
