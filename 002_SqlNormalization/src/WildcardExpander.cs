/*
 * Rewrites parsed SQL queries so that wildcard columns (unqualified * and qualified t.*) become
 * explicit column lists. ApplyMetaQueryModifier runs WildcardRewriter over a clone of the tree.
 * For each wildcard, the rewriter has SqlColumnResolver report columns to a ColumnCollector, which
 * drops hidden columns, unmatched pseudo columns and columns rejected by the connection's filter.
 * ExpandWildcardsFromResultSet expands wildcards from the metadata of an executed result set.
 * RewriteParserWithMetadata and RewriteStatementWithFilter expand them from a table-to-columns
 * map, with ExpandTable walking the FROM clause to build per-alias column lists that RewriteQuery
 * then substitutes. ContainsWildcards guards these last two paths, so a query with no wildcard
 * anywhere is returned as the same instance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class WildcardExpander
	{
		
		
		/// <summary>
		/// This method try to update information about catalog, schema and table name to the
		/// objects of table type for query.
		/// </summary>
		/// <param name="ast">parsed query</param>
		/// <param name="spi">client information</param>
		public static SqlParser ExpandForMetadataSource(SqlParser ast, StatementBase spi)
		{
			// A null StatementBase becomes a null connection, which makes ApplyMetaQueryModifier
			// return ast itself.
			return ApplyMetaQueryModifier(ast, spi == null ? null : spi.GetConnection());
		}

		public static SqlParser ApplyMetaQueryModifier(SqlParser ast, DataConnection info)
		{
			// With no connection the input is returned as is, not as a clone, so callers cannot
			// rely on receiving a separate tree.
			if (info == null) return ast;
			
			// The resolver tracks the select statement of the given query.
			SqlColumnResolver sqlaction = new SqlColumnResolver(info, null);
            // Names are quoted only when the connection option SupportMetaQueryFilter is set; the
            // option defaults to false.
            if (info.GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false))
			    sqlaction.SetFlags(SqlColumnResolver.ResolveFlags.QuoteNames);
			WildcardRewriter who = new WildcardRewriter(sqlaction, info);
			// The rewriter works on a clone rather than on ast, and the clone is returned whether
			// or not Modify changed anything.
			SqlParser parser = (SqlParser) ast.Clone();
			who.Modify(parser);
			return parser;
		}
		
		/// <summary>
		/// This method correct the receiving result and return retuning query for SQL statement.
		/// </summary>
		/// <param name="statement">query to modify</param>
		/// <param name="result">result set if executing query</param>
		/// <returns>modified query</returns>
		public static SqlParser ExpandWildcardsFromResultSet(SqlParser statement, IResultSet result)
		{
			SqlQueryStatement qs = ExpandSelectFromResultSet(statement.GetSelect(), result);
			// ExpandSelectFromResultSet returns the very same instance when it has nothing to
			// expand, so a reference check tells whether to rebuild. A rebuilt parser keeps the
			// original text but is always typed SELECT.
			return qs == statement.GetSelect() ? statement : new SqlParser(statement.GetOriginal(), qs, StatementType.SELECT);
		}

		/// <summary>
		/// This method modify a select statement.
		/// </summary>
		/// <param name="query">query to modify</param>
		/// <param name="result">result set</param>
		/// <returns>modified query</returns>
		private static SqlQueryStatement ExpandSelectFromResultSet(SqlQueryStatement query, IResultSet result)
		{
		    SqlSelectStatement statement = null;

		    // ContainsWildcards is also true when the only wildcard sits in a FROM subquery or an
		    // EXISTS or IN subquery. In that case the loop below finds no top-level wildcard, yet
		    // a new statement is still built with the same columns.
		    if (query != null && ContainsWildcards(query))
		    {
		        if (query is SqlSelectStatement)
		            statement = (SqlSelectStatement) query;
		        else if (query is SqlSelectUnionStatement)
		        {
		            SqlSelectUnionStatement un = (SqlSelectUnionStatement) query;
		            // Each side of a union is expanded on its own against the same result set, and
		            // a new union node with the same union type is returned.
		            SqlSelectUnionStatement stat = new SqlSelectUnionStatement(
		                ExpandSelectFromResultSet(un.GetLeft(), result), un.GetDialectProcessor());
		            stat.SetUnionType(un.GetUnionType());
		            stat.SetRight(ExpandSelectFromResultSet(un.GetRight(), result));
		            return stat;
		        }

		        // The columns are copied into columnsNew because the loop below inserts and
		        // removes entries by position while it iterates.
		        IEnumerator<SqlColumn> iter = statement.GetColumns().GetEnumerator();

		        SqlCollection<SqlColumn> columnsNew = new SqlCollection<SqlColumn>();
		        while (iter.MoveNext())
		        {
		            SqlColumn column = iter.Current;
		            columnsNew.Add(column);
		        }

		        int colCount = columnsNew.Size();

		        // fields holds the explicit columns met so far. A result-set column whose name
		        // matches one of them is left out, and that field is removed so it suppresses only
		        // one match. For example, with SELECT id, t.* and metadata t.id, t.name, the
		        // explicit id cancels t.id, and the list becomes id, t.name.
		        ItemCollection<SqlColumn> fields = new ItemCollection<SqlColumn>();
		        for (int c = 0; c < colCount; c++)
		        {
		            SqlColumn column = columnsNew.Get(c);
		            if (!(column is SqlWildcardColumn))
		            {
		                fields.Add(column);
		                continue;
		            }

		            SqlTable tRef = column.GetTable();
		            // An unqualified * is replaced in place by one qualified wildcard per table.
		            // c-- makes the loop revisit position c, so each inserted wildcard is expanded
		            // in turn. FROM a, b gives a.*, b.*; if no tables are found, the * is simply
		            // removed.
		            if (tRef == null) // If all tables
		            {
		                SqlCollection<SqlTable> tableRefs =
		                    SqlUtilities.GetTables(statement, new TableMatcher());
		                columnsNew.RemoveAt(c);
		                // colCount mirrors the size of columnsNew after every insertion and
		                // removal, so the loop bound stays correct.
		                colCount--;

		                for (int t = 0; t < tableRefs.Size(); t++) // Table position of the number of more
		                {
		                    columnsNew.Add(
		                        c + t, new SqlWildcardColumn(tableRefs.Get(t)));
		                    colCount++;
		                }
		                c--;
		            }
		            else
		            {
		                SqlTable table = column.GetTable();
		                ItemCollection<ColumnInfo> targetCols = new ItemCollection<ColumnInfo>();
		                ColumnInfo[] cols = result.GetMetadata();

		                foreach (ColumnInfo target in cols)
		                {
		                    // A metadata column belongs to this wildcard when the wildcard table's
		                    // alias key-matches the column's table alias, or its table name when
		                    // it has no alias.
		                    string alias = table.GetAlias();
		                    string name = target.GetTableAlias() != null
		                                      ? target.GetTableAlias()
		                                      : target.GetTableName();
		                    if (!StringHelper.IsKeyMatch(alias, name))
		                        continue;

		                    bool contains = false;
		                    // The search runs backwards over the explicit columns and compares
		                    // each one's alias, or its name when it has no alias, with the
		                    // metadata column's alias or name.
		                    for (int i = fields.GetCount() - 1; i >= 0; i--)
		                    {
		                        SqlColumn existed = fields.ItemAt(i);
		                        string targetname = existed.GetAlias() != null
		                                                ? existed.GetAlias()
		                                                : existed.GetColumnName();
		                        if (StringHelper.IsKeyMatch(targetname,
		                                          target.GetColumnAlias() != null
		                                              ? target.GetColumnAlias()
		                                              : target.GetColumnName()))
		                        {
		                            fields.RemoveAtPosition(i);
		                            contains = true;
		                            break;
		                        }
		                    }
		                    // Columns already chosen for this wildcard are also checked by name,
		                    // so two metadata columns with the same name produce only one
		                    // generated column.
		                    if (!contains)
		                    {
		                        foreach (ColumnInfo ci in targetCols.GetItemEnumerator())
		                        {
		                            string targetname = ci.GetColumnAlias() != null ? ci.GetColumnAlias() : ci.GetColumnName();
		                            if (StringHelper.IsKeyMatch(targetname, target.GetColumnAlias() != null ? target.GetColumnAlias() : target.GetColumnName()))
		                            {
		                                contains = true;
		                                break;
		                            }
		                        }					
		                    }
		                    if (!contains)
		                    {
		                        targetCols.Add(target);
		                    }
		                }
		                // When no metadata column matches, the wildcard is left unchanged in the
		                // list and the loop moves on.
		                if (targetCols.GetCount() == 0)
		                    continue;

		                // The wildcard at c is replaced by generated columns in metadata order.
		                // Each is bound to the wildcard's table and named by the column alias or
		                // column name.
		                columnsNew.RemoveAt(c);
		                colCount--;

		                for (int t = 0; t < targetCols.GetCount(); t++) // Table position of the number of more
		                {
		                    ColumnInfo col = targetCols.ItemAt(t);
		                    SqlColumn target = new SqlGeneralColumn(
		                        table,
		                        col.GetColumnAlias() != null ? col.GetColumnAlias() : col.GetColumnName());
		                    columnsNew.Add(c + t, target);
		                    colCount++;
		                }
		                // c moves onto the last inserted column so the loop's c++ continues after
		                // them. For example, three columns inserted at c = 1 fill positions 1 to
		                // 3, and the next visit is position 4.
		                c += targetCols.GetCount() - 1;
		            }
		        }
		        // Every other clause of the original select is carried over unchanged; only the
		        // column list is new, and the statement option is copied afterwards.
		        statement = new SqlSelectStatement(columnsNew,
		                                              statement.GetHavingClause(),
		                                              statement.GetCriteria(),
		                                              statement.GetOrderBy(),
		                                              statement.GetGroupBy(),
		                                              statement.GetEachGroupBy(),
		                                              statement.GetTables(),
		                                              statement.GetParameterList(),
		                                              statement.GetFromLast(),
		                                              statement.GetLimitExpr(),
		                                              statement.GetOffsetExpr(),
		                                              statement.IsDistinct(),
		                                              statement.GetDialectProcessor());
		        ((SqlSelectStatement) statement).SetOption(
		            ((SqlSelectStatement) query).GetOption());
		        return statement;
		    }
            else
                return query;
		}
		
		/// <summary>
		/// This method corrects a passed query with rearranging passable by the present driver
		/// and correcting a reference to the non-existing field by the adjoining query.
		/// </summary>
		/// <param name="query">query to rewrite</param>
		/// <param name="tableinfos">all column info in all table</param>
		/// <param name="info">client information object</param>
		/// <returns>corrected query</returns>
		public static SqlParser RewriteParserWithMetadata(SqlParser query, KeyedMap<string, ColumnCollection> tableinfos, StatementBase info)
		{
			// A null PseudoColumnSet makes ExpandTable skip every column flagged as a pseudo
			// column.
			return RewriteStatementWithFilter(query, tableinfos, info, null);
		}
		
        public static SqlParser RewriteStatementWithFilter(SqlParser query, KeyedMap<string, ColumnCollection> tableinfos, StatementBase info, PseudoColumnSet code)
        {
            // Unlike the result-set path, this keeps the original statement type on the rebuilt
            // parser.
            return query.GetSelect() != null && ContainsWildcards(query.GetSelect()) ? 
                    new SqlParser(
                        query.GetOriginal(),
                        RewriteQuery(query.GetSelect(), tableinfos, info, code),
                        query.GetStatementType())
                    : query;
        }

		// checks if a query contains a subquery that contains wildcards
		private static bool ContainsWildcards(SqlQueryStatement query)
		{
			// Only select and union nodes are examined; any other query node reports no wildcards.
			if (query is SqlSelectStatement)
				return SelectContainsWildcards((SqlSelectStatement) query);

			if (query is SqlSelectUnionStatement) {
				return ContainsWildcards(((SqlSelectUnionStatement) query).GetLeft())
					|| ContainsWildcards(((SqlSelectUnionStatement) query).GetRight());
			}
			return false;
		}

		// checks if an individual select statement is a select *
		// or if it contains a correlated subquery that contains wildcards
		private static bool SelectContainsWildcards(SqlSelectStatement select)
		{
			// WHERE and HAVING are looked into only when the node itself is an EXISTS or IN
			// (SELECT) condition; conditions under any other node type report false.
			if (select.IsAsteriskQuery())
				return true;

			if (TableContainsWildcards(select.GetTable()))
				return true;
			
			if (ConditionContainsWildcards(select.GetCriteria()))
				return true;
			
			if (ConditionContainsWildcards(select.GetHavingClause()))
				return true;

			return false;
		}

		private static bool TableContainsWildcards(SqlTable FROM)
		{
			bool contains = false;

			// The subquery of the table from GetTable is checked first, then each joined table
			// down the join chain. Every right-hand table is checked recursively, which also
			// covers its own subquery.
			if (FROM != null) {
				// check if table is a subquery
				if (FROM.IsNestedQueryTable())
					contains = ContainsWildcards(FROM.GetQuery());
				
				while (!contains && FROM.HasJoin()) {
					SqlTable right = FROM.GetJoin().GetTable();
					contains = TableContainsWildcards(right);
					if (contains)
						break;
					FROM = right;
				}
			}

			return contains;
		}

		private static bool ConditionContainsWildcards(SqlConditionNode Where)
		{
			bool contains = false;

			if (Where is SqlConditionExists) {
				SqlConditionExists exists = (SqlConditionExists) Where;
				
				contains = ContainsWildcards(exists.GetSubQuery());
			} else if (Where is SqlConditionInSelect) {
				SqlConditionInSelect inselect = (SqlConditionInSelect) Where;
				
				contains = ContainsWildcards(inselect.GetRightQuery());
			}
			
			return contains;
		}
		
		/// <summary>
		/// Returns the table, rebuilt when it holds a subquery or a join. Column lists are
		/// registered in collInfo under the table's alias key, with tnames recording the keys in
		/// insertion order. RewriteQuery later looks wildcards up in these maps.
		/// </summary>
		private static SqlTable ExpandTable(SqlTable prefind, KeyedMap<string, ColumnCollection> tableinfos, StatementBase info, KeyedMap<string, SqlCollection<SqlColumn>> collInfo, ItemCollection<string> tnames, PseudoColumnSet code)
		{
			SqlTable table = prefind;
			
			if (prefind.IsNestedQueryTable()) 
			{
				// The subquery is rewritten first so that its output columns are already explicit.
				// Each becomes a column qualified by this table's alias and named by the subquery
				// column's alias or name.
				SqlQueryStatement qs = prefind.GetQuery();
				qs = RewriteQuery(qs, tableinfos, info, code);
				string tabName = StringHelper.fb(prefind.GetAlias());
				SqlCollection<SqlColumn> newSet = new
											SqlCollection<SqlColumn>();
				foreach (SqlColumn sc in qs.GetColumns()) {
					string tAlias = table.GetAlias();
					SqlTable subtable = SqlTable.CreateBuilder(
										tAlias).Build();
					// Each column is named by the subquery column's alias, or by its column name
					// when it has no alias.
					newSet.Add(new SqlGeneralColumn(
										subtable,sc.GetAlias() != null ? sc.GetAlias() : sc.GetColumnName()));
				}
				tnames.Add(tabName);
				collInfo.v(tabName, newSet);
				// The table is rebuilt around the rewritten subquery, and catalog and schema are
				// set to null; joins, apply, pivot and table-valued function settings are carried
				// over.
				table = SqlTable.CreateBuilder(null,
									 null, 
									 prefind.GetName())
						.SetAlias(prefind.GetAlias())
						.SetJoin(prefind.GetJoin())
                        .SetNestedJoin(prefind.GetNestedJoin())
						.SetQuery(qs)
                        .SetTableValueFunction(prefind.GetTableValueFunction())
						.SetCrossApply(prefind.GetCrossApply())
						.SetPivot(prefind.GetPivot())
						.Build();
			}
            else if (prefind.IsNestedJoinTable())
            {
                // A nested join registers its inner tables' columns into the same maps as this
                // table.
                ExpandTable(prefind.GetNestedJoin(), tableinfos, info, collInfo, tnames, code);
            }
            else {
				string tname = StringHelper.fb(prefind.GetName());
				// This falls back to the statement's dependencies only for this call; the caller's
				// argument is not changed.
				if ( tableinfos == null) {
					if (info != null) {
						tableinfos = info.GetDependencies();
					}
				}
				// A table missing from the map contributes no columns, so a wildcard that refers
				// to it expands to nothing in RewriteQuery.
				if (null != tableinfos && tableinfos.ContainsKey(tname)) {
					ColumnCollection tableinfo = tableinfos.v(tname);
					SqlCollection<SqlColumn> newSet = new
											SqlCollection<SqlColumn>();
					for(int i = 0; i < tableinfo.GetCount(); i++) {
						string refname = tableinfo.GetExtraInfoByIndex(i, "InternalTableName");

						// Pseudo columns are dropped when no PseudoColumnSet is given. Otherwise
						// one is kept only when the set matches this table name and column name.
						if (StringHelper.IsKeyMatch(tableinfo.GetExtraInfoByIndex(i, "IsPseudoColumn"), "true"))
						{
                            if (code == null)
                                continue;

							if (!code.Matches(prefind.GetName(), tableinfo.ColumnNameAt(i)))
								continue;
						}

						// The qualifier starts as the InternalTableName extra info or the column's
						// table name. If that does not key-match the looked-up name, the name as
						// written in the query is used instead, and an alias always wins. For
						// example, FROM orders o qualifies every column with o.
						if (StringHelper.IsNullOrEmpty(refname))
							refname = tableinfo.TableNameAt(i);
						
						if (!StringHelper.IsKeyMatch(refname, tname))
							refname = prefind.GetName();

						if (prefind.HasAlias())
							refname = prefind.GetAlias();
							
						SqlColumn lCol = new SqlGeneralColumn(
								 	SqlTable.CreateBuilder(
										refname
								 	).Build(), tableinfo.ColumnNameAt(i));
						newSet.Add(lCol);
					}
					tnames.Add(StringHelper.fb(prefind.GetAlias()));
					collInfo.v(StringHelper.fb(prefind.GetAlias()), newSet);
					// Columns from CROSS APPLY clauses attached to this table are registered after
					// the table's own columns.
					AddCrossApplyColumns(prefind, collInfo, tnames);
				}
			}
			if (prefind.HasJoin()) 
			{
				SqlJoin join = prefind.GetJoin();
				SqlTable right = join.GetTable();
				// The right side of a join is expanded into fresh maps so that its entries can be
				// merged below without touching the entries already collected.
				KeyedMap<string, SqlCollection<
										SqlColumn>> tcolinfo = new 
										KeyedMap<string, SqlCollection<
										SqlColumn>>();
				ItemCollection<string> names = new ItemCollection<string>();
				
				right = ExpandTable(right, tableinfos, info, tcolinfo, names, code);
				
				// The join is rebuilt around the expanded right table, with its type, condition,
				// EACH and OUTER settings kept.
				join = new SqlJoin(join.GetJoinType(), 
										right, 
										join.GetCondition(),
										join.IsEach(), 
										join.HasOuter());
				// This builds on table rather than prefind, so a table already rebuilt for a
				// subquery keeps its rewritten query here.
				table = SqlTable.CreateBuilder(
							table.GetCatalog(),
							table.GetSchema(),
							table.GetName())
						.SetAlias(table.GetAlias())
						.SetJoin(join)
						.SetNestedJoin(table.GetNestedJoin())
						.SetQuery(table.GetQuery())
						.SetTableValueFunction(table.GetTableValueFunction())
						.SetCrossApply(table.GetCrossApply())
						.SetPivot(table.GetPivot())
						.Build();
				
				//Added to handle the nested Join.
				if (tcolinfo.S() > 0)
				{
					// Right-side entries are merged only under keys not already present, so the
					// first table with a given alias key wins. tnames ends up listing the left
					// table before the joined ones.
					foreach (string tab in names.GetItemEnumerator())
					{
						SqlCollection<SqlColumn> value = 
						                tcolinfo.v(tab);
						if (!collInfo.ContainsKey(tab))
						{
							collInfo.v(tab, value);
							tnames.Add(tab);
						}
					}
				}
			}
			return table;
		}

		/// <summary>
		/// Add apply column on FROM clause to collection.
		/// </summary>
		/// <param name="table">SQL table</param>
		/// <param name="collInfo">target collection</param>
		/// <param name="tnames">name list</param>
		private static void AddCrossApplyColumns(SqlTable table, KeyedMap<string, SqlCollection<SqlColumn>> collInfo, ItemCollection<string> tnames)
		{
			// CROSS APPLY clauses form a chain through GetCrossApply, and each clause's columns
			// are added until the chain ends in null.
			for (SqlCrossApply apply = table.GetCrossApply(); apply != null; apply = apply.GetCrossApply())
				AddApplyColumns(apply, collInfo, tnames);
		}

		/// <summary>
		/// Add CROSS APPLY column on FROM clause to collection.
		/// </summary>
		/// <param name="apply">CROSS APPLY clause</param>
		/// <param name="collInfo">target collection</param>
		/// <param name="tnames">name list</param>
		private static void AddApplyColumns(SqlCrossApply apply, KeyedMap<string, SqlCollection<SqlColumn>> collInfo, ItemCollection<string> tnames)
		{
			// Each column definition of the apply becomes a column qualified by the apply's pseudo
			// table. The list is registered under the apply alias key.
			SqlTable tablealias = apply.GetPseudoTable();
			SqlCollection<SqlColumn> newSet = new SqlCollection<SqlColumn>();
			foreach (SqlColumnDefinition definition in apply.GetColumnDefinitions())
			{
				SqlColumn lCol = new SqlGeneralColumn(tablealias, definition.ColumnName);
				newSet.Add(lCol);
			}
			tnames.Add(StringHelper.fb(apply.GetAlias()));
			collInfo.v(StringHelper.fb(apply.GetAlias()), newSet);
		}

		/// <summary>
		/// This method corrects the query sent in.
		/// To fill in the reference information by a correct field to the field that
		/// has omitted the specification on the correct TABLE by the wildcard 
		/// specification (such as * .Name) on the column clause; When not able to specify 
		/// a correct table, the corresponding table is canceled when there is joint, and when 
		/// there is no joint, empty Strings are filled in.
		/// To correspond the reference of a non-existent field with the query which joins in
		/// to select queries
		/// </summary>
		/// <param name="qs"></param>
		/// <param name="tableinfos"></param>
		/// <param name="info"></param>
		/// <returns></returns>
		private static SqlQueryStatement RewriteQuery(SqlQueryStatement qs, KeyedMap<string, ColumnCollection> tableinfos, StatementBase info, PseudoColumnSet code)
		{
			// Only a plain select with a wildcard somewhere is rebuilt here; unions are handled
			// below, and anything else is returned unchanged.
			if (qs is SqlSelectStatement && ContainsWildcards(qs)) {
				SqlSelectStatement statement = (SqlSelectStatement) qs;
				SqlCollection<SqlColumn> columns = statement.GetColumns();
				SqlConditionNode where = statement.GetCriteria();
				SqlConditionNode having = statement.GetHavingClause();
				SqlCollection<SqlOrderSpec> order = statement.GetOrderBy();
				SqlCollection<SqlExpression> group = statement.GetGroupBy();
				SqlCollection<SqlTable> joins = statement.GetTables();
				SqlCollection<SqlValueExpression> parameters = statement.GetParameterList();
				bool fromLast = statement.GetFromLast();
				SqlExpression limit = statement.GetLimitExpr();
				SqlExpression offset = statement.GetOffsetExpr();
				SqlCollection<SqlColumn> newSet = new
											SqlCollection<SqlColumn>();
				SqlCollection<SqlTable> newJoins = new
											SqlCollection<SqlTable>();
				KeyedMap<string, SqlCollection<SqlColumn>> tcolinfo = new 
										KeyedMap<string, SqlCollection<
										SqlColumn>>();
				ItemCollection<string> names = new ItemCollection<string>();

				if (tableinfos == null) {
					if (info != null) {
						tableinfos = info.GetDependencies();
					}
				}
				// Without any table information there is nothing to expand from, so the statement
				// is returned as is.
				if (tableinfos == null || tableinfos.S() == 0)
					return qs;

			    // Expanding every FROM table first fills tcolinfo and names, which the column loop
			    // below depends on.
			    foreach (SqlTable tblRef in joins)
                {
                    SqlTable newTbl = ExpandTable(tblRef, tableinfos, 
										info, tcolinfo, names, code);
					newJoins.Add(newTbl);
                }
				for (int i = 0; i < columns.Size(); i++) 
				{
					SqlColumn rSc = columns.Get(i);
					// A qualified wildcard is looked up by its alias key, then through the table
					// it resolves to. If neither key is known, the wildcard is dropped from the
					// new column list.
					if (rSc is SqlWildcardColumn) {
						SqlTable table = rSc.GetTable();
						if (table != null) {
							String name = StringHelper.fb(table.GetAlias());
							if (!tcolinfo.ContainsKey(name)) {
								name = StringHelper.fb(qs.GetResolvedTable(name).GetAlias());
							}
							if (tcolinfo.ContainsKey(name)) {
								SqlCollection<SqlColumn> coll = 
												tcolinfo.v(name);
								foreach (SqlColumn tri in coll) {
									newSet.Add(tri);
								}
							}
						} else {
							// An unqualified * expands to the columns of every registered table,
							// in the order names recorded them. With no registered tables it is
							// dropped.
							if (tcolinfo.S() > 0) {
								foreach (string name in names.GetItemEnumerator()) {
									SqlCollection<SqlColumn> coll = 
													tcolinfo.v(name);
									foreach (SqlColumn tri in coll) {
										newSet.Add(tri);
									}
								}
							}
						}
					} else {
						// Non-wildcard columns keep their position relative to the expanded ones.
						newSet.Add(rSc);
					}
				}
				// Subqueries under EXISTS or IN are rewritten too; RewriteQuery hands back a
				// subquery without wildcards unchanged inside the new condition node.
				if (where is SqlConditionExists)
					where = new SqlConditionExists(RewriteQuery(((SqlConditionExists)where).GetSubQuery(), tableinfos, info, code));
				else if (where is SqlConditionInSelect)
					where = new SqlConditionInSelect(((SqlConditionInSelect)where).GetLeft(), RewriteQuery(((SqlConditionInSelect)where).GetRightQuery(), tableinfos, info, code), ((SqlConditionInSelect)where).IsAll(), ((SqlConditionInSelect)where).GetOperator());
				if (having is SqlConditionExists)
					having = new SqlConditionExists(RewriteQuery(((SqlConditionExists)having).GetSubQuery(), tableinfos, info, code));
				else if (having is SqlConditionInSelect)
					having = new SqlConditionInSelect(((SqlConditionInSelect)having).GetLeft(), RewriteQuery(((SqlConditionInSelect)having).GetRightQuery(), tableinfos, info, code), ((SqlConditionInSelect)having).IsAll(), ((SqlConditionInSelect)having).GetOperator());
				
				// The rebuilt select uses the new columns, the rebuilt tables and the rewritten
				// conditions, and reuses every other clause of the original.
				SqlSelectStatement statement1 = new SqlSelectStatement(newSet,
													  having,
													  where,
													  order,
													  group,
                                                      statement.GetEachGroupBy(),
													  newJoins,
													  parameters,
													  fromLast,
													  limit,
													  offset,
													  qs.IsDistinct(),
													  qs.GetDialectProcessor());
				statement1.SetOption(statement.GetOption());
				return statement1;
			}
			// Each side of a union is rewritten on its own, and a new union node keeps the
			// original union type.
			if (qs is SqlSelectUnionStatement && ContainsWildcards(qs)) {
				SqlSelectUnionStatement un = (SqlSelectUnionStatement) qs;
				SqlQueryStatement left = RewriteQuery(un.GetLeft(), tableinfos, info, code);
				SqlQueryStatement right	= RewriteQuery(un.GetRight(), tableinfos, info, code);
				SqlSelectUnionStatement stat = new SqlSelectUnionStatement(
					left, un.GetDialectProcessor());
				stat.SetUnionType(un.GetUnionType());
				stat.SetRight(right);
				return stat;
			}
			return qs;
		}

		/// <summary>
		/// Matching rules for SqlUtilities.GetTables in ExpandSelectFromResultSet. Create copies a
		/// table's name and alias, keeping the inner join or query for nested types. Accept rejects
		/// pivot parts, and Unwind always returns false.
		/// </summary>
		sealed class TableMatcher : ITableMatch {
			
			public SqlTable Create(SqlTable ref0, TablePartType type) { 
				
				return type == TablePartType.SimpleTable
					?  SqlTable.CreateBuilder(ref0.GetName())
						.SetAlias(ref0.GetAlias())
						.Build()
					: type == TablePartType.NestedJoin
					? SqlTable.CreateNestedJoinBuilder(
						ref0.GetNestedJoin()).SetAlias(ref0.GetAlias()).Build()
					: type == TablePartType.NestedQuery
					? SqlTable.CreateNestedQueryBuilder(
						ref0.GetQuery()).SetAlias(ref0.GetAlias()).Build()
					: type == TablePartType.JoinPart
					? SqlTable.CreateBuilder(ref0.GetName())
						.SetAlias(ref0.GetAlias())
						.Build()
					: SqlTable.CreateBuilder(ref0.GetName())
						.SetAlias(ref0.GetAlias())
						.Build();
			}
			
			public bool Accept(SqlTable ref0, TablePartType type) { 
				return type != TablePartType.Pivot;
			}

			public bool Unwind(SqlTable ref0, TablePartType type) { 
				return false;
			}
		}


		/// <summary>
		/// A tree walker that replaces wildcards using the resolver. The resolver is swapped for a
		/// cloned one while a subquery is visited, so that the subquery's wildcards resolve against
		/// the subquery and not the outer statement.
		/// </summary>
		sealed class WildcardRewriter : SqlModifier {
			private SqlColumnResolver resolver;

			private readonly ColumnCollector collector;

			public WildcardRewriter(SqlColumnResolver entity, DataConnection spi) {
				resolver = entity;
				collector = new ColumnCollector(spi);
			}

			/// <summary>
			/// Each wildcard element is replaced by the columns the resolver reports for it. When
			/// nothing changed, the original collection instance is returned so that callers can
			/// detect this by reference.
			/// </summary>
			protected override SqlCollection<M> Visit<M>(
				SqlCollection<M> collection) {
				SqlCollection<M> newSet = new SqlCollection<M>();
				bool modified = false;
				foreach (M next in collection) {
					M modifiedNode = _visit(next);

					// A reference comparison detects whether visiting the element produced a
					// different node.
					if ((object) next != (object) modifiedNode) {
						modified = true;
					}
					
					if (next is SqlWildcardColumn) {
						modified = true;
						resolver.ResolveColumn((SqlColumn) (object) next, collector);
						SqlCollection<SqlColumn> exps = collector.GetColumns();
						foreach (SqlColumn exp in exps) {
							newSet.Add((M) (object) exp);
						}
						// The collector is cleared after each wildcard; otherwise every later
						// wildcard would repeat the earlier expansions.
						collector.ClearColumns();
						continue;
					} else if (modifiedNode != null) {
						newSet.Add(modifiedNode);
					}
				}
				return modified ? newSet : collection;
			}

			protected override SqlColumn Visit(SqlColumn column) {
				if (column is SqlSubQueryColumn) {
					SqlSubQueryColumn col = (SqlSubQueryColumn) 
						column;
					SqlSubQueryExpression expr =
						(SqlSubQueryExpression) col.GetExpr();

					// The outer resolver is restored after the subquery column is visited, so
					// columns later in the outer list resolve against the outer statement again.
					SqlColumnResolver res = resolver;
					resolver = resolver.CloneResolver();
					resolver.SetStatement(expr.GetQuery());
						
					SqlColumn ret = base.Visit(column);
					resolver = res;
					return ret;					
				}

				return base.Visit(column);
			}

			protected override SqlTable Visit(SqlTable table) {
				if (table.IsNestedQueryTable()) {
					// A FROM subquery gets its own cloned resolver for the same reason, and the
					// previous resolver is put back afterwards.
					SqlColumnResolver prevResult = resolver;
					resolver = resolver.CloneResolver();
					resolver.SetStatement(table.GetQuery());
						
					SqlTable ret = base.Visit(table);
					resolver = prevResult;
					return ret;
				}
				return base.Visit(table);
			}

			/// <summary>
			/// The resolver must be bound to the statement before the base walk starts, because
			/// every wildcard found during the walk is resolved against it.
			/// </summary>
			protected override bool Modify(SqlStatement stmt) {
				resolver.SetStatement(stmt);
				return base.Modify(stmt);
			}
		}

		/// <summary>
		/// Receives the columns the resolver reports for one wildcard and keeps those that pass the
		/// connection's pseudo-column set and projection filter.
		/// </summary>
		sealed class ColumnCollector : IJoinVisitor {
			private readonly SqlCollection<SqlColumn> columns;

			private DataConnection connection;

			private PseudoColumnSet pseudoColumns;

			private IColumnFilter columnFilter;

			/// <summary>
			/// With a null connection no pseudo-column set or filter is loaded, so only hidden
			/// columns are excluded.
			/// </summary>
			public ColumnCollector(DataConnection spi) {
				columns = new SqlCollection<SqlColumn>();
				if (spi != null) {
					connection = spi;
					pseudoColumns = spi.GetPseudoColumns();
					columnFilter = (IColumnFilter)spi.GetDbOptionValue(DbOptions.ProjectionInclusionRuleManager);
				}
			}

			public void ClearColumns() { columns.Clear(); }

			public SqlCollection<SqlColumn> GetColumns() { return columns; }

			public void AddColumnInfo(MetaInfoReader entity, SqlTable table,
			               SqlColumn column, ColumnInfo columnInfo) { 
				string tableName = columnInfo.GetTableName();
				string columnName = columnInfo.GetColumnName();
				if (table != null) {
					// When a table is given, its alias replaces the metadata table name for the
					// pseudo-column match.
					tableName = table.GetAlias();
				}
				bool isPseudoColumn = StringHelper.QD(columnInfo.GetExtraInfo("IsPseudoColumn"), false);
				bool exclude = false;
				// Exclusion is decided in order. A pseudo column the set does not match is dropped
				// first; otherwise a hidden column is dropped; otherwise the filter, if present,
				// decides. A pseudo column with no set loaded goes on to the hidden and filter
				// checks.
				if (isPseudoColumn && pseudoColumns != null
					&& !pseudoColumns.Matches(tableName, columnName)) {
					exclude = true;
				} else if (columnInfo.GetIsHidden()) {
					exclude = true;
				} else if (columnFilter != null) {
					exclude = !columnFilter.L(columnInfo, entity, connection);
				}

				if (!exclude) {
					// The kept column is bound to the given table, which may be null, and uses the
					// metadata column name.
					columns.Add(new SqlGeneralColumn(table, columnInfo.GetColumnName()));
				}
			}

			/// <summary>
			/// The visit notification is accepted and ignored; all collecting happens in
			/// AddColumnInfo.
			/// </summary>
			public void OnColumnsVisited(MetaInfoReader entity, SqlTable table,
			               SqlColumn column, CodedException eachIds,
			               bool[] excluded) { 
			}
		}
	}
}
