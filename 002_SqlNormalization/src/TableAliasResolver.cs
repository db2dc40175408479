/*
 * Runs a SubQueryFlattener with no next handler over the statement, for SELECTs with columns and a
 * table.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// ResolveTableAlias
    /// </summary>
    internal sealed class TableAliasResolver : NormalizationStep {
        public TableAliasResolver(IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(NormalizationOptions.ResolveTableAlias, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            // The cast throws InvalidCastException if the statement is not a SqlQueryStatement.
            new SubQueryFlattener(null, Errors).Process((SqlQueryStatement)statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
