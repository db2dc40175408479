/*
 * Runs a TableResolver with no next handler over the statement, using the step's metadata.
 * ShouldApply accepts either a SELECT with columns and a table or a column statement with a table.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// ResolveObjectNames
    /// </summary>
    internal sealed class ObjectNameResolver : NormalizationStep {
        public ObjectNameResolver(IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(NormalizationOptions.ResolveObjectNames, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            TableResolver resolver = new TableResolver(null, Errors);
            resolver.Process(statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement) || NormalizationStep.IsColumnStatementWithTable(statement);
        }
    }
}
