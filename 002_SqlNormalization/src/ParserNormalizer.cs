/*
 * Runs InSelectNormalizer on a parser built from the statement, for selects with columns and a
 * table. Any exception is added to the shared error list instead of propagating.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class ParserNormalizer : NormalizationStep
	{
		public ParserNormalizer(IDataMetadata lightDataMetadata, ItemCollection<Exception> errors) : base(NormalizationOptions.ComparisonQuantifier, lightDataMetadata, errors) { }

		public override void Apply(SqlStatement statement, CommonTableScope nameHints)
		{
			try
			{
				InSelectNormalizer flatten = new InSelectNormalizer();
				flatten.Modify(new SqlParser(statement));
			}
			catch (Exception e)
			{
				Errors.Add(e);
			}
		}

		protected internal override bool ShouldApply(SqlStatement statement)
		{
			return NormalizationStep.IsSelectWithColumnsAndTable(statement);
		}
	}
}
