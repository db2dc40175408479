/*
 * Runs a RightJoinRewriter with no next handler over the statement, for SELECT statements that
 * have columns and a table.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// A RIGHT JOIN B → B LEFT JOIN A
    /// </summary>
    internal sealed class RightJoinNormalizer : NormalizationStep {
        public RightJoinNormalizer(IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(NormalizationOptions.RightJoin, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            RightJoinRewriter rewriter = new RightJoinRewriter(null, Errors);
            // If the statement is not a SqlQueryStatement, this cast throws InvalidCastException.
            rewriter.Process((SqlQueryStatement)statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
