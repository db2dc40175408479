/*
 * A normalization step under the WrapSubExpr option that runs SubQueryRewriter over each select
 * with columns and a table, adding any exception to Errors instead of throwing it.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class SubExpressionRewriter : NormalizationStep {
		public SubExpressionRewriter(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.WrapSubExpr, metadata, errors) {
		}

		public override void Apply(SqlStatement statement, CommonTableScope scope) {
			try {
				new SubQueryRewriter().Modify(new SqlParser(statement));
			} catch (Exception ex) {
				Errors.Add(ex);
			}
		}

		protected internal override bool ShouldApply(SqlStatement statement) {
			return IsSelectWithColumnsAndTable(statement);
		}
	}
}
