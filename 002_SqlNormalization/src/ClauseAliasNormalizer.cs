using System;
using EvdeFen.Sql;
using System.Diagnostics;
 
namespace SqlNormalization
{
  /**
   * This rule modifies select-statements so that the aliases in the scope are referenced
   * in the group-by, order-by or having clauses.
   */
  internal sealed class ClauseAliasNormalizer : NormalizationStep
  {
      /**
       * Default constructor
       *
       * <param name="metadata">Metadata for underlying data source.</param>
       * <param name="errors">The collection to use for aggregate error reporting.</param>
       * <param name="options">The mode of alias replacement to perform</param>
       */
      public ClauseAliasNormalizer(
          IDataMetadata metadata, 
          ItemCollection<Exception> errors, 
          NormalizationOptions options
      ) : base(options, metadata, errors)
      {
      }

      /**
       * Apply this rule, as specified by filters, to the specified statement.
       * <param name="statement">The statement to normalize.</param>
       * <param name="scope">Scope used to resolve common table expressions in the query</param>
       */
      public override void Apply(SqlStatement statement, CommonTableScope scope)
      {
          CLAUSE_TYPE clause;
          // Any option other than the GROUP BY and ORDER BY options selects HAVING.
          if(Options == NormalizationOptions.ReplaceAliasInGroupBy)
          {
              clause = CLAUSE_TYPE.GROUPBY;
          } else if(Options == NormalizationOptions.ReplaceAliasInOrderBy)
          {
              clause = CLAUSE_TYPE.ORDERBY;
          } else
          {
              clause = CLAUSE_TYPE.HAVING;
          }

          // The chosen clause is passed to a single ClauseAliasReplacer, so each step rewrites one
          // clause only.
          ClauseAliasReplacer handler = new ClauseAliasReplacer(null, Errors, clause);
          handler.Process(statement, Metadata, scope);
      }

      /**
       * This method is called to determine if the filter should actually be applied
       * to the statement or not.
       * <param name="statement">The statement to check.</param>
       */
      protected internal override bool ShouldApply(SqlStatement statement)
      {
          // Runs only on select statements that have both columns and a table.
          return NormalizationStep.IsSelectWithColumnsAndTable(statement);
      }
  }
}
