/*
 * Qualifies every unqualified column reference in a select statement with the alias of the table
 * that supplies it, across the select list, join conditions, WHERE, GROUP BY, HAVING and ORDER BY.
 * Handle works on a single select, splitting unions into their two sides and skipping statements
 * that use a common table expression. It then gathers the statement's tables and shares one
 * ClauseColumnResolver across all clauses, switching its clause before each pass so GROUP BY,
 * HAVING and ORDER BY can leave select-list aliases alone. Nested joins are resolved by wrapping
 * them in a temporary select and running Handle on it again. The resolver keeps the first
 * ambiguity or unknown-column error, and Handle throws it only for join queries.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
  /**
   * This rule qualifies ownerless column references in the
   * query with the alias of the table that provides them.
   */
  internal sealed class ColumnResolver2 : StatementHandler
  {
      /**
       * Constructs a new copy of this rewrite rule.
       *
       * <param name="next">The handler to apply after this rule.</param>
       * <param name="errors">The collection to append error to.</param>
       */
      public ColumnResolver2(StatementHandler next, ItemCollection<Exception> errors)
          : base(next, errors)
      {
      }

      /**
       * Applies this rule to the tables of a nested join and rebuilds
       * the table if the nested join changed.
       */
      private SqlTable ResolveNestedJoin(SqlTable table, IDataMetadata metadata)
      {
          SqlTable result;
          // A nested join is wrapped in a throwaway select with an empty column list, so Handle
          // skips the select-list loop and only rewrites the joins and their conditions.
          if (table.IsNestedJoinTable())
          {
              // The cast to Dialect selects the constructor overload for the null argument.
              SqlSelectStatement statement = new SqlSelectStatement((Dialect)null);
              statement.SetColumns(new SqlCollection<SqlColumn>());
              statement.SetTable(table.GetNestedJoin());
              // The temporary statement gets a fresh scope built from itself rather than the
              // caller's scope.
              Handle(statement, metadata, CommonTableScope.Create(statement));
              SqlTable resolved = statement.GetTable();
              // Handle writes its result back through SetTable, so a different reference means
              // something inside the nested join was rewritten.
              if(resolved != table.GetNestedJoin())
              {
                  // The rebuilt table keeps name, alias, outer join and the resolved nested join,
                  // and sets query, table-valued function, cross apply and pivot to null.
                  result = SqlTable.CreateBuilder(null, null, table.GetName()).
                      SetAlias(table.GetAlias()).
                      SetJoin(table.GetJoin()).
                      SetNestedJoin(resolved).
                      SetQuery(null).
                      SetTableValueFunction(null).
                      SetCrossApply(null).
                      SetPivot(null).
                      Build();
              } else
              {
                  result = table;
              }
          } else
          {
              // Returning the same reference lets callers detect "no change" by reference
              // comparison.
              result = table;
          }

          return result;
      }


      /**
       * Applies the rules required for normalization for the
       * specified Sql statement.
       *
       * <param name="statement">The Sql statement for which to apply this normalization rule.</param>
       * <param name="metadata">The underlying data transaction handling access to columns.</param>
       * <param name="scope">Scope used to resolve common table expressions in the query</param>
       */
      public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
      {
          // Non-query statements are left untouched.
          if(!(statement is SqlQueryStatement))
          {
              return;
          }

          // A union has no single select list of its own, so each side is resolved separately with
          // the same scope.
          if(statement is SqlSelectUnionStatement)
          {
              Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
              Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
              return;
          }

          if(NormalizationHelper.UsesCommonTableExpression(statement, scope))
          {
              return;
          }

          // MetadataModifier runs on the statement before its tables are gathered, with this
          // handler, the error collection, metadata and scope.
          MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
          modifier.ModifySafely(statement);

          SqlCollection<SqlTable> tables = SqlUtilities.GetTables(statement, NormalizationHelper.ParseOptionsDefault);
          // With no tables there is nothing to qualify against; this return also comes before the
          // cast to SqlSelectStatement below.
          if(tables.Size() == 0)
          {
              return;
          }

          SqlSelectStatement select = (SqlSelectStatement)statement;
          SqlCollection<SqlColumn> columns = select.GetColumns();

          //Record aliased columns
          SqlCollection<SqlColumn> aliasedColumns = new SqlCollection<SqlColumn>();

          // A single resolver is reused for every clause; SetClause must be called before each
          // clause is rewritten, since it decides whether select-list aliases are excluded.
          ClauseColumnResolver resolver = new ClauseColumnResolver();
          resolver.SetClause(CLAUSE_TYPE.COLUMNS);
          resolver.SetMetadata(metadata);
          resolver.SetTables(tables);

          // The index is advanced inside the body, and count is kept in step as wildcard expansion
          // inserts and removes entries.
          for (int index = 0, count = select.GetColumns().Size(); index < count; )
          {
              SqlColumn column = columns.Get(index);
              // Aliases are collected during this loop but handed to the resolver only after it,
              // so they apply to the later clauses.
              if(column.HasAlias())
              {
                  aliasedColumns.Add(column);
              }

              // Columns that already have a table qualifier are kept as they are.
              if(column.GetTable() != null)
              {
                  //Ignore qualified columns
                  index++;
              } else if(column is SqlWildcardColumn)
              {
                  //Replace unqualified wildcard column with set of
                  //qualified wildcard columns
                  int offset = 0;
                  // Example: columns [*, x] with tables a and b. Inserting gives [a.*, b.*, *, x]
                  // with offset 2; removing at index 2 gives [a.*, b.*, x]; count goes 2 → 1 → 3
                  // and index jumps to 2, which is x.
                  for(;offset < tables.Size();offset++)
                  {
                      SqlTable source = tables.Get(offset);
                      string alias = source.GetAlias();
                      // The qualifier carries only the table's alias, not its catalog, schema or
                      // name.
                      SqlTable owner = SqlTable.CreateBuilder(alias).Build();
                      columns.Add(index + offset, new SqlWildcardColumn(owner));
                  }

                  columns.RemoveAt(index + offset);

                  count--;
                  index += offset;
                  count += offset;
              } else
              {
                  // The column is replaced only if the rewrite returns a different object.
                  SqlColumn resolvedColumn = (SqlColumn)NormalizationHelper.RewriteExpression(column, null, resolver);
                  if(column != resolvedColumn)
                  {
                      columns.Set(index, resolvedColumn);
                  }
                  index++;
              }
          }
          resolver.SetSelectColumns(aliasedColumns);

          select.SetColumns(columns);

          // The root table's own nested join is resolved before its join chain is walked.
          SqlTable table = select.GetTable();
          if(table.IsNestedJoinTable())
          {
              table = ResolveNestedJoin(table, metadata);
          }

          // The chain is followed through each joined table's own join, so every join in a flat
          // chain is visited once.
          SqlJoin join = table.GetJoin();
          while(join != null)
          {
              SqlTable joinedTable = join.GetTable();
              if(joinedTable.IsNestedJoinTable())
              {
                  joinedTable = ResolveNestedJoin(joinedTable, metadata);
              }

              // The clause is still COLUMNS here, so every unqualified column in an ON condition
              // is qualified, whatever select-list aliases exist.
              SqlConditionNode condition = (SqlConditionNode)NormalizationHelper.RewriteExpression(join.GetCondition(), null, resolver);
              // A new join is built only when the condition or the joined table changed;
              // ReplaceJoin returns the root table with that join swapped in.
              if(condition != join.GetCondition() || joinedTable != join.GetTable())
              {
                  SqlJoin replacement = new SqlJoin(
                      join.GetJoinType(),
                      joinedTable,
                      condition,
                      join.IsEach(),
                      join.HasOuter()
                  );

                  table = NormalizationHelper.ReplaceJoin(table, join, replacement);
              }
              // The next join is read from the possibly rebuilt joined table.
              join = joinedTable.GetJoin();
          }

          // The table is written back only when some join or nested join changed it.
          if(table != select.GetTable())
          {
              select.SetTable(table);
          }

          if(select.GetCriteria() != null)
          {
              // WHERE, like the select list, qualifies every unqualified column regardless of
              // aliases.
              resolver.SetClause(CLAUSE_TYPE.CRITERIA);
              select.SetCriteria((SqlConditionNode)NormalizationHelper.RewriteExpression(select.GetCriteria(), null, resolver));
          }

          SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
          if(groupBy != null && groupBy.Size() > 0)
          {
              // In GROUP BY, names that match a select-list alias are not qualified.
              resolver.SetClause(CLAUSE_TYPE.GROUPBY);
              for(int index = 0,count = groupBy.Size();index < count;index++)
              {
                  SqlExpression expression = groupBy.Get(index);
                  SqlExpression rewritten = NormalizationHelper.RewriteExpression(expression, null, resolver);
                  if(expression != rewritten)
                  {
                      groupBy.Set(index, rewritten);
                  }
              }
              // The existing each-group-by setting is passed back unchanged.
              select.SetGroupByClause(groupBy, select.GetEachGroupBy());
          }

          if(select.GetHavingClause() != null)
          {
              resolver.SetClause(CLAUSE_TYPE.HAVING);
              select.SetHavingClause((SqlConditionNode)NormalizationHelper.RewriteExpression(select.GetHavingClause(), null, resolver));
          }

          SqlCollection<SqlOrderSpec> orderBy = select.GetOrderBy();
          if(orderBy != null && orderBy.Size() > 0)
          {
              resolver.SetClause(CLAUSE_TYPE.ORDERBY);
              for(int index = 0, count = orderBy.Size();index < count;index++)
              {
                  SqlOrderSpec spec = orderBy.Get(index);
                  SqlExpression expression = spec.GetExpr();
                  SqlExpression rewritten = NormalizationHelper.RewriteExpression(expression, null, resolver);
                  if(expression != rewritten)
                  {
                      // The order spec is rebuilt with its original sort order and nulls settings,
                      // because only the expression changes.
                      orderBy.Set(index, new SqlOrderSpec(rewritten, spec.GetOrder(), spec.IsNullsFirst(), spec.HasNulls()));
                  }
              }
              select.SetOrderBy(orderBy);
          }

          // The collected error is thrown only for join queries; for a single table, any error is
          // dropped and unresolved columns stay unqualified.
          if(select.IsJoinQuery())
          {
              if(resolver.GetError() != null)
              {
                  throw resolver.GetError();
              }
          }
      }

      /**
       * Support class for implementing this rewrite rule
       */
      internal sealed class ClauseColumnResolver : ColumnAliasMapBase
      {
          /**
           * Indicates which clause the visitor happens to be traversing
           * at the moment.
           */
          private CLAUSE_TYPE clause = CLAUSE_TYPE.COLUMNS;

          /**
           * Local storage of tables that may need to be qualified
           * with an alias.
           */
          private SqlCollection<SqlTable> tables;

          /**
           * Local storage of all aliased columns
           */
          private SqlCollection<SqlColumn> aliasedColumns;

          /**
           * Represents the metadata for the underlying data source.
           */
          private IDataMetadata metadata;

          /**
           * Local storage for mid-visit exceptions
           */
          private Exception error = null;

          /**
           * <code>SetClause</code> configures the visitor as to what
           * clause it is currently traversing. Based upon this information,
           * the visitor decides whether a reference may name an aliased
           * column of the select list.
           *
           * <param name="clause">The clause being traversed.</param>
           */
          public void SetClause(CLAUSE_TYPE clause)
          {
              // Later calls to MatchesSelectList read this value, so it must be set before each
              // clause is rewritten.
              this.clause = clause;
          }

          public void SetMetadata(IDataMetadata metadata)
          {
              this.metadata = metadata;
          }

          public void SetTables(SqlCollection<SqlTable> tables)
          {
              this.tables = tables;
          }

          public void SetSelectColumns(SqlCollection<SqlColumn> columns)
          {
              aliasedColumns = columns;
          }

          /// <summary>
          /// Decides whether an unqualified column should be qualified with a table alias. In the
          /// select list and WHERE clause every unqualified column is qualified; in the other
          /// clauses a name matching a select-list alias is left alone.
          /// </summary>
          public bool MatchesSelectList(SqlExpression expression, SqlExpression parent)
          {
              // A wildcard that has a parent expression is not a match.
              if(expression is SqlWildcardColumn && parent != null)
              {
                  return false;
              }

              // Anything other than a SqlGeneralColumn is not a match.
              if(!(expression is SqlGeneralColumn))
              {
                  return false;
              }

              SqlGeneralColumn column = (SqlGeneralColumn)expression;
              // Columns that already have an owner are not a match.
              if(column.GetTable() != null)
              {
                  return false;
              }

              // In the select list and WHERE clause every remaining unqualified column is a match.
              if(clause == CLAUSE_TYPE.COLUMNS || clause == CLAUSE_TYPE.CRITERIA)
              {
                  return true;
              }

              // Before SetSelectColumns is called, or when no column is aliased, every unqualified
              // column is a match.
              if(aliasedColumns == null || aliasedColumns.Size() == 0)
              {
                  return true;
              }

              foreach(SqlColumn aliased in aliasedColumns)
              {
                  // A column whose name matches a select-list alias refers to that alias, so it is
                  // left unqualified; for example, ORDER BY total with SELECT sum(x) AS total.
                  if(StringHelper.IsKeyMatch(aliased.GetAlias(), column.GetColumnName()))
                  {
                      return false;
                  }
              }

              return true;
          }

          public SqlExpression ResolveColumn(SqlExpression expression, SqlExpression parent)
          {
              // The cast is unchecked; MatchesSelectList returns true only for a SqlGeneralColumn
              // without a table.
              SqlGeneralColumn column = (SqlGeneralColumn)expression;
              SqlCollection<SqlTable> owners = new SqlCollection<SqlTable>();
              // Every table is tested rather than stopping at the first hit, so that ambiguity can
              // be detected; for example, id found in tables a and b gives two owners.
              for(int index = 0;tables != null && index < tables.Size();index++) { 
                SqlTable table = tables.Get(index);
                SqlTable owner = FindOwner(table, column, metadata);
                if(null != owner)
                {
                    owners.Add(owner);
                }
            }

            if(owners.Size() > 1)
            {
                // Only the first error is kept; later problems in any clause do not replace it.
                if(error == null)
                {
                    error = DriverErrors.CreateFromRecord(
                        new ErrorRecord.Builder().
                            WithCode(0).
                            WithSource(ErrorSource.SQL).
                            WithMessage("Column '{0}' is ambiguous.", new object[] { column.GetColumnName() }).
                            WithProperty("exception.code", "Column Ambiguous Exception").
                            Build()
                    );
                }
            } else if(owners.Size() == 0)
            {
                if(error == null)
                {
                    error = DriverErrors.CreateFromRecord(
                        new ErrorRecord.Builder().
                        WithCode(0).
                        WithSource(ErrorSource.SQL).
                        WithMessage("Unknown column '{0}'.", new object[] { column.GetColumnName() }).
                        WithProperty("exception.code", "Column Ambiguous Exception").
                        Build()
                    );
                }
            }

            // Once an error is recorded, every column resolved later is returned unchanged, even
            // ones that would have a single owner.
            if(error != null)
            {
                return expression;
            }

            // Exactly one owner remains here, so its alias becomes the qualifier.
            return QualifyColumn(column, owners.Get(0));
          }

          /**
           * Determines if the specified table supports the column.
           *
           * <param name="table">The Table whose output to check.</param>
           * <param name="column">The SqlColumn name to search for.</param>
           * <param name="metadata">The metadata for the underlying data source.</param>
           */
          private SqlTable FindOwner(SqlTable table, SqlGeneralColumn column, IDataMetadata metadata)
          {
              SqlTable owner = null;
              // A derived table owns the column if its select list contains a wildcard or a column
              // whose alias matches the name; columns without an alias are not compared by name.
              if (table.IsNestedQueryTable())
              {
                  SqlCollection<SqlColumn> columns = table.GetQuery().GetColumns();
                  foreach(SqlColumn candidate in columns)
                  {
                      if(candidate is SqlWildcardColumn)
                      {
                          owner = table;
                          break;
                      }
                      if(StringHelper.IsKeyMatch(candidate.GetAlias(), column.GetColumnName()))
                      {
                          owner = table;
                          break;
                      }
                  }
              } else if(table.IsNestedJoinTable())
              {
                  // A nested join is listed with the same temporary-select approach, and each
                  // inner table is checked recursively; the nested join table itself is reported
                  // as the owner.
                  SqlSelectStatement statement = new SqlSelectStatement((Dialect)null);
                  statement.SetColumns(new SqlCollection<SqlColumn>());
                  statement.SetTable(table.GetNestedJoin());

                  SqlCollection<SqlTable> nestedTables = null;
                  try {
                      nestedTables = SqlUtilities.GetTables(statement, NormalizationHelper.ParseOptionsDefault);
                  } catch (Exception)
                  {
                      throw;
                  }

                  foreach(SqlTable nested in nestedTables)
                  {
                      if(null != FindOwner(nested, column, metadata))
                      {
                          owner = table;
                          break;
                      }
                  }
              } else if(table.IsFunctionValueTable() && SqlUtilities.IsValuesDerivedTable(table))
              {
                  SqlCollection<SqlExpression> columns = null;
                  try {
                      columns = table.GetTableValueFunction().GetColumns();
                  } catch (Exception)
                  {
                      throw;
                  }

                  foreach(SqlExpression candidate in columns)
                  {
                      if(candidate is SqlGeneralColumn)
                      {
                          if(StringHelper.IsKeyMatch(((SqlGeneralColumn)candidate).GetColumnName(), column.GetColumnName()))
                          {
                              owner = table;
                              break;
                          }
                      }
                  }
              } else if(table.IsSourceTable() && metadata != null)
              {
                  ColumnInfo[] columns = null;
                  try {
                      columns = metadata.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), table.GetName());
                  } catch (Exception)
                  {
                      throw;
                  }

                  foreach(ColumnInfo info in columns)
                  {
                      if(StringHelper.IsKeyMatch(info.GetColumnName(), column.GetColumnName()))
                      {
                          owner = table;
                          break;
                      }
                  }
              }

              return owner;
          }

          /**
           * Appends a qualifier to a SqlGeneralColumn based upon the specified Table
           * reference.
           *
           * <param name="column">The column to alter.</param>
           * <param name="table">The parent to qualify this column with.</param>
           */
          private SqlGeneralColumn QualifyColumn(SqlGeneralColumn column, SqlTable table)
          {
              // The new qualifier holds only the alias, and the column's own alias is kept if it
              // has one.
              string alias = table.GetAlias();
              SqlTable owner = SqlTable.CreateBuilder(alias).Build();

              SqlGeneralColumn qualified;
              if(column.HasAlias())
              {
                  qualified = new SqlGeneralColumn(owner, column.GetColumnName(), column.GetAlias());
              } else
              {
                  qualified = new SqlGeneralColumn(owner, column.GetColumnName());
              }

              return qualified;
          }

          /**
           * <code>GetError</code> retrieves any mid-visit exception
           * if one was encountered.
           */
          public Exception GetError()
          {
              // Returns null when every column in every clause resolved to exactly one owner.
              return error;
          }
      }
  }
}
