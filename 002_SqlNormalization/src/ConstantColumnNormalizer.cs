/*
 * Runs AggregateSimplifier, with no successor handler and the shared error list, over selects that
 * have columns and a table.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class ConstantColumnNormalizer : NormalizationStep
	{
		public ConstantColumnNormalizer(IDataMetadata lightDataMetadata, ItemCollection<Exception> errors) : base(NormalizationOptions.ConstantColumn, lightDataMetadata, errors) { }

		public override void Apply(SqlStatement statement, CommonTableScope nameHints)
		{
			AggregateSimplifier feature = new AggregateSimplifier(null, Errors);
			feature.Process((SqlQueryStatement)statement, Metadata, nameHints);
		}

		protected internal override bool ShouldApply(SqlStatement statement)
		{
			return NormalizationStep.IsSelectWithColumnsAndTable(statement);
		}
	}
}
