/*
 * Runs a CaseConditionRewriter over a parser built from the statement, for SELECT statements that
 * have columns and a table.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// ReplaceCaseWithNotIn
    /// </summary>
    internal sealed class CaseToNotInNormalizer : NormalizationStep {
        public CaseToNotInNormalizer(IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(NormalizationOptions.ReplaceCaseWithNotIn, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            SqlParser parser = new SqlParser(statement);
            // An exception from the rewrite is added to Errors instead of propagating to the
            // caller, so a failed rewrite leaves only a recorded error.
            try {
                new CaseConditionRewriter().Modify(parser);
            } catch (Exception ex) {
                Errors.Add(ex);
            }
        }

        protected internal override bool ShouldApply(SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
