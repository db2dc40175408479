/*
 * Drops redundant DISTINCT and GROUP BY from SELECT statements that read one source table. It
 * carries the same check into nested queries, joined tables, common table expressions and EXISTS
 * or IN subqueries, each with a fresh visitor. Key-based removal needs at least one key column
 * from the metadata provider. DISTINCT can also go, even without metadata, when every GROUP BY
 * entry is matched in the select list. Failures in nested visits and metadata lookups are
 * swallowed.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Walks a parsed SQL statement and removes DISTINCT or GROUP BY clauses that are made
	/// redundant by the key columns of the source table.
	/// </summary>
	internal sealed class QueryTraversalVisitor : ISqlQueryVisitor
	{
		IDataMetadata _metadataProvider;

		public QueryTraversalVisitor(IDataMetadata metadataProvider)
		{
			this._metadataProvider = metadataProvider;
		}

		public void Visit(SqlTable table)
		{
			// Exceptions from the nested query are ignored so one failing subquery does not stop
			// the outer walk.
			if (table.IsNestedQueryTable())
			{
				SqlQueryStatement query = table.GetQuery();
				try
				{
					query.Accept(new QueryTraversalVisitor(_metadataProvider));
				}
				catch (Exception)
				{
				}
			}
			if (table.IsNestedJoinTable())
			{
				SqlTable innerTable = table.GetNestedJoin();
				Visit(innerTable);
			}
			if (table.HasJoin())
			{
				SqlJoin join = table.GetJoin();
				Visit(join.GetTable());
			}
		}

		public void Visit(SqlStatement stmt)
		{
			if (!(stmt is SqlSelectStatement))
				return;

			SqlSelectStatement select = (SqlSelectStatement)stmt;

			if (!select.IsDistinct() && 0 == select.GetGroupBy().Size())
				return;

			if (SqlQueryAnalysis.HasNonAggregateColumn(select.GetColumns()))
				return;

			SqlTable table = stmt.GetTable();
			if (!table.IsSourceTable())
				return;
			// An empty array stands for no metadata: a null provider or a failed lookup yields no
			// keys, and each key-based removal below requires keys.GetCount() > 0.
			ColumnInfo[] cmis = new ColumnInfo[0];
			if (_metadataProvider != null)
			{
				try
				{
					cmis = _metadataProvider.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), table.GetName());
				}
				catch (Exception)
				{
				}
			}
			ItemCollection<ColumnInfo> keys = new ItemCollection<ColumnInfo>();
			foreach (ColumnInfo cm in cmis)
			{
				if (cm.GetIsKey())
					keys.Add(cm);
			}
			KeyColumnComparer<SqlColumn> keyComparator = new KeyColumnComparer<SqlColumn>(keys);
			SqlCollection<SqlColumn> distinctKeys = new SqlCollection<SqlColumn>();
			SqlUtilities.FetchElement(stmt.GetColumns(), distinctKeys, keyComparator);
			// Example: with two key columns, DISTINCT is dropped only when FetchElement picks two
			// select-list columns through the comparer, which accepts general columns naming a
			// key.
			if (distinctKeys.Size() == keys.GetCount() && keys.GetCount() > 0)
			{
				select.SetDistinct(false);
			}
			if (select.IsDistinct() && select.GetGroupBy().Size() > 0)
			{
				// Non-column GROUP BY expressions count as matched. The loop stops at the first
				// column whose alias is absent from the select list, so matchCount then falls
				// short and DISTINCT stays.
				int matchCount = 0;
				foreach (SqlExpression se in select.GetGroupBy())
				{
					if (!(se is SqlColumn))
					{
						matchCount++;
						continue;
					}
					bool foundMatch = false;
					SqlColumn g = (SqlColumn)se;
					foreach (SqlColumn s in select.GetColumns())
					{
						if (StringHelper.IsKeyMatch(g.GetAlias(), s.GetAlias()))
						{
							foundMatch = true;
							break;
						}
					}
					if (foundMatch)
					{
						matchCount++;
					}
					else
					{
						break;
					}
				}
				if (matchCount == select.GetGroupBy().Size())
				{
					select.SetDistinct(false);
				}
			}
			SqlCollection<SqlColumn> selectKeys = new SqlCollection<SqlColumn>();
			for (int i = 0; i < select.GetGroupBy().Size(); i++)
			{
				SqlExpression gse = select.GetGroupBy().Get(i);
				if (gse is SqlGeneralColumn)
				{
					SqlGeneralColumn gsc = (SqlGeneralColumn)gse;
					foreach (SqlColumn s in stmt.GetColumns())
					{
						if (s is SqlWildcardColumn)
						{
							continue;
						}
						if (!(s is SqlGeneralColumn))
						{
							continue;
						}
						if (StringHelper.IsKeyMatch(s.GetAlias(), gsc.GetAlias()))
						{
							// The select-list column with the same alias replaces the GROUP BY
							// entry, so its column name is what the comparer checks against the
							// keys.
							gsc = (SqlGeneralColumn)s;
							break;
						}
					}
					selectKeys.Add(gsc);
				}
			}
			distinctKeys.Clear();
			SqlUtilities.FetchElement(selectKeys, distinctKeys, keyComparator);
			// GROUP BY is cleared only when its columns yield as many key matches as the table has
			// keys and there is no HAVING clause.
			if (distinctKeys.Size() == keys.GetCount() && keys.GetCount() > 0 && select.GetHavingClause() == null)
			{
				select.GetGroupBy().Clear();
			}
		}

		public void Visit(SqlColumn column)
		{
		}

		public void Visit(SqlConditionNode condition)
		{
			SqlQueryStatement query = null;
			if (condition is SqlConditionExists)
			{
				SqlConditionExists exists = (SqlConditionExists)condition;
				query = exists.GetSubQuery();
			}
			if (condition is SqlConditionInSelect)
			{
				SqlConditionInSelect inSelect = (SqlConditionInSelect)condition;
				query = inSelect.GetRightQuery();
			}
			if (query == null)
				return;
			try
			{
				query.Accept(new QueryTraversalVisitor(_metadataProvider));
			}
			catch (Exception)
			{
			}
		}

		public void Visit(SqlCommonTableExpression cte)
		{
			// A CTE is checked as a nested-query table named after the CTE, reusing the table
			// path.
			this.Visit(SqlTable.CreateNestedQueryBuilder(cte.GetQuery()).SetAlias(cte.GetName()).Build());
		}

		internal sealed class KeyColumnComparer<T> : ISqlElementComparable<T> where T : SqlColumn
		{
			readonly ItemCollection<ColumnInfo> _keys;

			public KeyColumnComparer(ItemCollection<ColumnInfo> keys)
			{
				this._keys = keys;
			}

			/// <summary>
			/// Returns 0 only for a general column whose name matches a listed entry flagged as a
			/// key; everything else gives -1.
			/// </summary>
			public int CompareTo(T sc)
			{
				if (!(sc is SqlGeneralColumn))
				{
					return -1;
				}
				ColumnInfo key = FindKey(sc.GetColumnName());
				if (null == key)
				{
					return -1;
				}
				if (key.GetIsKey())
				{
					return 0;
				}
				return -1;
			}

			private ColumnInfo FindKey(string name)
			{
				ItemEnumerator<ColumnInfo> en;
				for (en = _keys.GetItemEnumerator(); en.MoveNext();)
				{
					ColumnInfo key = en.Current;
					if (StringHelper.IsKeyMatch(name, key.GetColumnName()))
					{
						return key;
					}
				}
				return null;
			}
		}
	}
}
