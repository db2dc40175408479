/*
 * Rewrites a select whose list holds items the analyzer tags as having no table, splitting that
 * list between a cloned inner query and an outer select wrapped around it under a fresh alias.
 * Tagged items stay in the outer list, and clones of the rest move to the inner one. If the inner
 * list ends up empty, it is filled by expanding the asterisk of the first source table found among
 * the inner query's tables, and the outer list is rebuilt from the tagged items.
 * FindFirstSourceTable and FindSourceTable carry out that table search.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class EmptySelectListRewriter : StatementRewriter
	{
		public EmptySelectListRewriter(SqlQueryAnalyzer analyzer)
			: base(analyzer)
		{
		}

		/// <summary>
		/// Returns null, meaning no rewrite, when there are no tagged items or the statement is a
		/// union.
		/// </summary>
		protected override SqlQueryStatement CreateStatement(SqlQueryAnalyzer analyzer, IStatementContext context)
		{
			ItemCollection<object> noTableItems = analyzer.GetElements(OperationRank.NoTableSelectListItem);
			if (noTableItems == null || noTableItems.IsEmpty())
			{
				return null;
			}
			if (analyzer.GetStatement2() is SqlSelectUnionStatement)
			{
				return null;
			}
			SqlCollection<SqlColumn> columns = analyzer.GetStatement2().GetColumns();
			SqlCollection<SqlColumn> innerColumns = new SqlCollection<SqlColumn>();
			SqlSelectStatement sqlSelectStatement = new AliasedSelectStatement((SqlSelectStatement)analyzer.GetStatement2().Clone(), true, AliasedSelectStatement.SelectMode.opt_WhereClause);
			// innerColumns is handed over while still empty; the split loop or the asterisk
			// expansion fills it afterwards through the same reference.
			sqlSelectStatement.SetColumns(innerColumns);
			string alias = StatementRewriter.NextAlias("NESTED_QUERY_mq1234567890");
			SqlSelectStatement sqlSelectStatement2 = StatementRewriter.WrapInNestedSelect(sqlSelectStatement, alias, null);
			SqlCollection<SqlColumn> columns2 = sqlSelectStatement2.GetColumns();
			using (SqlCollectionEnum<SqlColumn> enumerator = columns.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlColumn column = enumerator.Current;
					// Example: for a select list (x, a, z) with x and z tagged, the outer list
					// gets x and z and the inner list gets a clone of a.
					if (noTableItems.Contains(column))
					{
						columns2.Add(column);
					}
					else
					{
						innerColumns.Add((SqlColumn)column.Clone());
					}
				}
			}
			if (innerColumns.IsEmpty())
			{
				IStatementLogger logger = ExecModel.GetTracer(context);
				logger.LogOperation("Mocking with nested query having an empty SELECT list.", LogLevel.LOGLEVEL_DEBUG);
				// The outer list is rebuilt from the tagged items alone, in the analyzer's order
				// rather than the original select order.
				columns2.Clear();
				SqlTable sourceTable = EmptySelectListRewriter.FindFirstSourceTable(sqlSelectStatement.GetTables());
				if (sourceTable != null)
				{
					SqlCollection<SqlColumn> expandedColumns = QueryPlanner.ExpandAsterisk(analyzer.GetOptions(), sourceTable);
					innerColumns.AddAll(expandedColumns);
					// The column dump is built only when the logger is not a NullTraceWriter and
					// the expansion returned at least one column.
					if (!(logger is NullTraceWriter) && expandedColumns != null && !expandedColumns.IsEmpty())
					{
						SqlBuilder builder = SqlBuilder.CreateBuilder();
						SqlTextBuilder message = new SqlTextBuilder("Empty SELECT list is expanded implicitly with:\"\n");
						using (SqlCollectionEnum<SqlColumn> enumerator = expandedColumns.GetEnumerator())
						{
							while (enumerator.MoveNext())
							{
								SqlColumn column = enumerator.Current;
								message.Append("\t\tSqlColumn: ").Append(builder.BuildExpr(column));
								message.Append("\n");
							}
						}
						logger.LogOperation(message.ToString(), LogLevel.LOGLEVEL_DEBUG);
					}
				}
				// The set stops a column that is tagged more than once from being added twice;
				// tagged items that are not columns are skipped.
				HashSet<object> hashSet = new HashSet<object>();
				using (ItemEnumerator<object> enumerator = noTableItems.GetItemEnumerator())
				{
					while (enumerator.MoveNext())
					{
						object current = enumerator.Current;
						if (current is SqlColumn && !hashSet.Contains(current))
						{
							columns2.Add((SqlColumn)current);
							hashSet.Add(current);
						}
					}
				}
			}
			return new AliasedSelectStatement(sqlSelectStatement2, false, AliasedSelectStatement.SelectMode.opt_All);
		}

		/// <summary>
		/// Returns null for null, function-valued and pseudo tables. A source table is returned as
		/// is, and so is a joined table that is not a nested query. Otherwise the search goes into
		/// the join's table and then into the nested join. For example, a nested query joined to
		/// source table T yields T.
		/// </summary>
		private static SqlTable FindSourceTable(SqlTable table)
		{
			if (table == null || table.IsFunctionValueTable() || table.IsPseudoTable())
			{
				return null;
			}
			if (table.IsSourceTable())
			{
				return table;
			}
			if (table.HasJoin())
			{
				if (!table.IsNestedQueryTable())
				{
					return table;
				}
				SqlTable joinedTable = EmptySelectListRewriter.FindSourceTable(table.GetJoin().GetTable());
				if (joinedTable != null)
				{
					return joinedTable;
				}
			}
			if (table.IsNestedJoinTable())
			{
				SqlTable nestedTable = EmptySelectListRewriter.FindSourceTable(table.GetNestedJoin());
				if (nestedTable != null)
				{
					return nestedTable;
				}
			}
			return null;
		}

		/// <summary>
		/// Returns the first non-null match in list order, or null when the list is null, empty or
		/// has no match.
		/// </summary>
		private static SqlTable FindFirstSourceTable(SqlCollection<SqlTable> tables)
		{
			if (tables != null)
			{
				using (SqlCollectionEnum<SqlTable> enumerator = tables.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						SqlTable table = enumerator.Current;
						SqlTable sourceTable = EmptySelectListRewriter.FindSourceTable(table);
						if (sourceTable != null)
						{
							return sourceTable;
						}
					}
				}
			}
			return null;
		}
	}
}
