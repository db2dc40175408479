/*
 * Runs select-query normalization as a chain of three statement handlers that share one error
 * collection. Apply makes SubQueryFlattener the head, followed by WildcardExpander2, then
 * NestedQueryFlattener with no successor, and passes the statement to the head's Process.
 * ShouldApply limits the step to selects that have columns and a table.
 */
using System;
using System.Diagnostics;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /*
     * Normalization for select queries.
     * 
     * Performs:
     *   SubQueryFlattener
     *   WildcardExpander2
     *   NestedQueryFlattener
     */
    internal sealed class FullNormalizer : NormalizationStep //@Ok
    {
        //* Construct the normalization handler.
        public FullNormalizer(EvdeFen.Sql.NormalizationOptions options, EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(options, metadata, errors) //@Ok
        {
        }

        //Normalize Query.
        public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope) //@Ok
        {
            // The chain is built tail first, because each constructor takes the handler that
            // follows it.
            StatementHandler handler = new NestedQueryFlattener(null, Errors);
            handler = new WildcardExpander2(handler, Errors);
            handler = new SubQueryFlattener(handler, Errors);

            handler.Process((EvdeFen.Sql.SqlQueryStatement)statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement) //@Ok
        {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
