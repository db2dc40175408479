using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
  /**
   * This rule modifies DISTINCT select statements to deduplicate and remove
   * the clause if the output is a unique column.
   */
  internal sealed class DistinctRemover : NormalizationStep
  {
      /**
       * Default constructor
       *
       * <param name="metadata">Metadata for underlying data source.</param>
       * <param name="errors">The collection to use for aggregate error reporting.</param>
       */
      public DistinctRemover(
          IDataMetadata metadata, 
          ItemCollection<Exception> errors
      ) : base(NormalizationOptions.RemoveDistinctIfColumnUnique, metadata, errors)
      {
      }

      /**
       * Apply this rule, as specified by filters, to the specified statement.
       * <param name="statement">The statement to normalize.</param>
       * <param name="scope">Scope used to resolve common table expressions in the query</param>
       */
      public override void Apply(SqlStatement statement, CommonTableScope scope)
      {
          // Failures while walking the query are added to Errors instead of being thrown, so later
          // normalization steps can still run.
          QueryTraversalVisitor visitor = new QueryTraversalVisitor(Metadata);
          try {
            statement.Accept(visitor);
          } catch (Exception ex)
          {
              Errors.Add(ex);
          }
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
