/*
 * Answers SELECT ... FROM LAST queries from rows that a cache session kept from earlier
 * statements. NormalizeStatement loads those rows. If a selected column has no value in the first
 * row, it rebuilds the query as a normal SELECT filtered by that row's key values and sets
 * returnGeneratedKeys, so OpenResultSet runs that query against the data source. Otherwise
 * OpenResultSet wraps the cached rows in a MappedResultSet, expanding * first. When
 * SupportLastResultQuery is on, NormalizeStatement does nothing and OpenResultSet delegates to a
 * PassThroughSelectCommand.
 */
using System;
using System.Data;
using System.Globalization;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class LastResultSelectCommand : SelectCommand
	{
		/// <summary>
		/// Set only by NormalizeStatement; it decides whether OpenResultSet queries the data source
		/// or reads the cached rows.
		/// </summary>
		private bool returnGeneratedKeys = false;

		public override void NormalizeStatement()
		{
			if (Connection.GetBoolOption(DbOptions.SupportLastResultQuery, false))
			{
				return;
			}

			base.NormalizeStatement();

			GetDependencies();

			ColumnCollection newColumns = null;
			String tableName = (TargetTable == null) ? null : TargetTable.GetName();
			if (DependencyMap != null && tableName != null)
			{
				// Dependency map keys are looked up in lower case, so a table named Categories
				// matches the entry categories.
				String tn = tableName.ToLower();
				if (DependencyMap.ContainsKey(tn))
				{
					newColumns = DependencyMap.Get(tn);
				}
			}

			SqlQueryStatement select = Parser.GetSelect();
			if (select == null || !select.GetFromLast())
			{
				return;
			}

			ItemCollection<IPropertyBag> result = LoadLastResults();
			if (result == null || result.GetCount() <= 0)
			{
				return;
			}

			IPropertyBag mr = result.ItemAt(0);

			// If no dependency columns were found, or the SELECT lists no columns, a driver
			// exception reports the table as missing from the metadata.
			if (newColumns != null && (Parser.GetSelect().GetColumns().Size() > 0))
			{
				foreach (SqlColumn c in Parser.GetSelect().GetColumns())
				{
					// A single selected column with no value in the first cached row is enough to
					// switch to the key query.
					if (mr.GetValue(c.GetColumnName()) == null)
					{
						returnGeneratedKeys = true;
						break;
					}
				}

				if (returnGeneratedKeys)
				{
					SqlParser keyQuery = BuildKeyQuery(tableName, newColumns, mr);
					SqlBuilder sb = SqlBuilder.CreateBuilder();
					// FROM LAST is cleared before the select is reused, so the rebuilt statement
					// reads the table itself with the key criteria.
					select.SetFromLast(false);
					sb.SetStatement(select);
					sb.SetCriteria(keyQuery.GetSelect().GetCriteria());
					ReplaceParser(SqlParser.Parse(sb.Build()));
				}
			}
			else
			{
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "The table '{0}' was not found in the metadata database.", tableName);
			}
		}

		public override IResultSet OpenResultSet()
		{
			if (Connection.GetBoolOption(DbOptions.SupportLastResultQuery, false))
			{
				PassThroughSelectCommand pt = new PassThroughSelectCommand();
				pt.SetParser(Parser);
				pt.SetConnection(Connection);
				pt.SetAttempt(GetAttempt());
				pt.ResolveTable();

				return pt.OpenResultSet();
			}

			if (returnGeneratedKeys)
			{
				return base.OpenResultSet();
			}

			ItemCollection<IPropertyBag> result = null;
			CacheSession mc = Connection.GetCacheSession();
			if (mc != null)
			{
				result = LoadLastResults();
			}
			else
			{
				result = new ItemCollection<IPropertyBag>();
			}

			SqlParser normalized = Parser;
			if(Parser.GetSelect() != null && Parser.GetSelect().IsAsteriskQuery())
			{
				normalized = WildcardExpander.ExpandForMetadataSource(Parser, this);
			}

			MappedResultSet rs = new MappedResultSet(Connection, normalized.GetStatement(), result);
			rs.Initialize(DependencyMap);
			return rs;
		}

		private ItemCollection<IPropertyBag> LoadLastResults()
		{
			// Rows for the named table come first, otherwise the session's last rows. If that
			// lookup gives null, the latest rows are used. With no cache session the result is
			// null.
			String tableName = (TargetTable == null) ? null : TargetTable.GetName();
			CacheSession msc = Connection.GetCacheSession();
			ItemCollection<IPropertyBag> result = null;
			if (msc != null)
			{
				if ((TargetTable != null) && !StringHelper.IsNullOrEmpty(tableName))
				{
					result = msc.GetRows(tableName);
				}
				else
				{
					result = msc.GetLastRows();
				}
			}

			if (result == null && msc != null)
			{
				result = msc.GetLatestRows();
			}
			return result;
		}

		// SELECT * FROM [Categories] WHERE [RenameMe] = '7'
		private static SqlParser BuildKeyQuery(String tableName, ColumnCollection newColumns, IPropertyBag latestResult)
		{
			SqlTextBuilder query = new SqlTextBuilder();

			query.Append("SELECT * FROM [").Append(tableName).Append("] WHERE ");
			bool first = true;
			for (int i = 0; i < newColumns.GetCount(); i++)
			{
				// Only key columns become conditions, joined with AND, in column order.
				if (newColumns.IsKeyAt(i))
				{
					if (!first)
					{
						query.Append(" AND ");
					}
					String cn = newColumns.ColumnNameAt(i);
					query.Append("[").Append(cn).Append("] = ");
					bool needQuoted = false;
					switch (newColumns.AddItem(i))
					{
						case 3:
						case 7:
						case 8:
						case 10:
						case 11:
						case 12:
						case 14:
						case 15:
							needQuoted = false;
							break;
						default:
							needQuoted = true;
							break;
					}

					String s = latestResult.GetValue(cn);
					// An empty or missing key value stops the rebuild with a driver exception.
					if (StringHelper.IsNullOrEmpty(s))
					{
						throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.STMT, "Unable to retrieve the inserted key '{0}', the data source does not support this functionality.", new Object[] { });
					}
					double number;
					// A value is written bare only for the listed type codes and only if it parses
					// as an invariant-culture number, so 7 stays 7. Otherwise it is quoted with
					// single quotes doubled, so it's becomes 'it''s'.
					if (!needQuoted && double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
					{
						query.Append(s);
					}
					else
					{
						query.Append("'").Append(s.Replace("'", "''")).Append("'");
					}

					first = false;
				}
			}

			return SqlParser.Parse(query.ToString());
		}
	}
}
