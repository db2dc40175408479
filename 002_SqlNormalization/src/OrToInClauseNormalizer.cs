/*
 * Runs an OrConditionMerger over a parser built from the statement, for SELECT statements that
 * have columns and a table.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// ReplaceOrLogicalOperatorWithInClause
    /// </summary>
    internal sealed class OrToInClauseNormalizer : NormalizationStep {
        public OrToInClauseNormalizer(IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(NormalizationOptions.ReplaceOrLogicalOperatorWithInClause, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            // An exception from building the parser or from the merge is added to Errors instead
            // of propagating to the caller.
            try {
                new OrConditionMerger().Modify(new SqlParser(statement));
            } catch (Exception ex) {
                Errors.Add(ex);
            }
        }

        protected internal override bool ShouldApply(SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
