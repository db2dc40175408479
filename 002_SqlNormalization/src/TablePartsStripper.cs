using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
  /**
   * This rule clears the catalog part of the table qualifier of
   * qualified columns in result sets.
   */
  internal sealed class TablePartsStripper : StatementHandler
  {
      /**
       * Constructs a new copy of this rewrite rule.
       *
       * <param name="next">The handler to apply after this rule.</param>
       * <param name="errors">The collection to append error to.</param>
       */
      public TablePartsStripper(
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
          // Only the catalog slot of each table qualifier in the select list is cleared, in place
          // through the parts array; schema and table parts stay.
          statement.GetDialectProcessor().GetRebuildOptions();
          SqlCollection<SqlColumn> columns = statement.GetColumns();
          foreach (SqlColumn column in columns)
          {
              if(column.GetTable() != null)
              {
                  SqlTable table = column.GetTable();
                  string[] parts = table.GetParts();
                  parts[0] = null;
              }
          }
      }
  }
}
