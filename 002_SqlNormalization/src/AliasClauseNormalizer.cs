/*
 * Rewrites one clause of a SELECT, chosen by the options value, so that expressions repeating an
 * aliased select column refer to that alias instead. Apply maps the option to a clause type and
 * hands the statement to a ClauseAliasRewriter that has no next handler. ShouldApply limits the
 * step to SELECTs with columns and a table.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// ReplaceByAliasInGroupBy,ReplaceByAliasInOrderBy,ReplaceByAliasInHaving
    /// </summary>
    internal sealed class AliasClauseNormalizer : NormalizationStep {
        public AliasClauseNormalizer(IDataMetadata metadata, ItemCollection<System.Exception> errors, NormalizationOptions options) : base(options, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            CLAUSE_TYPE clauseType;
            // Only the GROUP BY and ORDER BY options are tested; any other options value, not just
            // the HAVING one, falls through to HAVING.
            if (Options == NormalizationOptions.ReplaceByAliasInGroupBy) {
                clauseType = CLAUSE_TYPE.GROUPBY;
            } else if (Options == NormalizationOptions.ReplaceByAliasInOrderBy) {
                clauseType = CLAUSE_TYPE.ORDERBY;
            } else {
                clauseType = CLAUSE_TYPE.HAVING;
            }
            ClauseAliasRewriter rewriter = new ClauseAliasRewriter(null, Errors, clauseType);
            rewriter.Process(statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
