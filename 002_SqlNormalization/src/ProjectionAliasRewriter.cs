using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
  /**
   * This rule truncates generated aliases of formula columns that are
   * longer than 128 characters.
   */
  internal class ProjectionAliasRewriter : StatementHandler
  {
      /**
       * Constructs a new copy of this rewrite rule.
       *
       * <param name="next">The handler to apply after this rule.</param>
       * <param name="errors">The collection to append error to.</param>
       */
      public ProjectionAliasRewriter(
          StatementHandler next, 
          ItemCollection<Exception> errors
      ) : base(next, errors)
      {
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
          if(!(statement is SqlQueryStatement))
          {
              return;
          }

          if(statement is SqlSelectUnionStatement)
          {
              Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
              Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
              return;
          }

          MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
          modifier.ModifySafely(statement);

          SqlSelectStatement select = (SqlSelectStatement)statement;

          SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
          bool changed = false;
          foreach(SqlColumn column in select.GetColumns())
          {
              //Generated aliases are limited to 128 characters
              if((column is SqlFormulaColumn) && 
                  StringHelper.IsKeyMatch(column.GetAlias(), 
                  new SqlFormulaColumn(column.GetColumnName(), ((SqlFormulaColumn)column).GetParameters()).GetAlias()) &&
                  column.GetAlias().Length > 128)
              {
                  changed = true;
                  string alias = column.GetAlias();
                  // The alias is cut to its first 128 characters. A generated 200-character alias
                  // keeps characters 0 to 127.
                  alias = StringSlicer.Slice(alias, 0, 128);

                  // Analytic formula columns are rebuilt as the same type so the over clause and
                  // null policy are kept.
                  if(column is SqlAnalyticFormulaColumn)
                  {
                      columns.Add(new SqlAnalyticFormulaColumn(
                        column.GetColumnName(), 
                        alias, 
                        ((SqlAnalyticFormulaColumn)column).GetParameters(), 
                        column.HasAlias(), 
                        ((SqlAnalyticFormulaColumn)column).GetOverClause(), 
                        ((SqlAnalyticFormulaColumn)column).GetNullPolicy()
                      ));
                  } else
                  {
                      columns.Add(new SqlFormulaColumn(
                        column.GetColumnName(), 
                        alias, 
                        ((SqlFormulaColumn)column).GetParameters(), 
                        column.HasAlias(), 
                        ((SqlFormulaColumn)column).GetOverClause()
                      ));
                        
                  }
              } else
              {
                  columns.Add(column);
              }
          }

          // The select list is replaced only if at least one alias was shortened.
          if(changed)
          {
              select.SetColumns(columns);
          }
      }
  }
}
