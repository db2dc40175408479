using System;
using EvdeFen.Sql;
using System.Diagnostics;
 
namespace SqlNormalization
{
  /**
   * This rule shortens overly long generated aliases of formula columns
   * in the projection list of select statements.
   */
  internal sealed class ProjectionAliasNormalizer : NormalizationStep
  {
      /**
       * Default constructor
       *
       * <param name="metadata">Metadata for underlying data source.</param>
       * <param name="errors">The collection to use for aggregate error reporting.</param>
       */
      public ProjectionAliasNormalizer(
          IDataMetadata metadata, 
          ItemCollection<Exception> errors
      ) : base(NormalizationOptions.ReplaceAliasInProjection, metadata, errors)
      {
      }

      /**
       * Apply this rule, as specified by filters, to the specified statement.
       * <param name="statement">The statement to normalize.</param>
       * <param name="scope">Scope used to resolve common table expressions in the query</param>
       */
      public override void Apply(SqlStatement statement, CommonTableScope scope)
      {
          // Delegates to ProjectionAliasRewriter as the only handler in its chain, since next is
          // null.
          ProjectionAliasRewriter handler = new ProjectionAliasRewriter(null, Errors);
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
