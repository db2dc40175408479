/*
 * Rewrites IN subquery conditions through the same four-handler chain as the EXISTS step, when the
 * statement contains one. Only the option given to SemiJoinRewriter and the detector check differ.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// SemiAntiJoinIN
    /// </summary>
    internal sealed class SemiAntiJoinInNormalizer : NormalizationStep {
        public SemiAntiJoinInNormalizer(IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(NormalizationOptions.SemiAntiJoinIN, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            StatementHandler handler;
            // The last handler built, SubQueryFlattener, is the one Process is called on;
            // SemiJoinRewriter is constructed with no next and ends the chain.
            handler = new SemiJoinRewriter(NormalizationOptions.SemiAntiJoinIN, null, this.Errors);
            handler = new NestedQueryFlattener(handler, this.Errors);
            handler = new WildcardExpander2(handler, this.Errors);
            handler = new SubQueryFlattener(handler, this.Errors);
            handler.Process((SqlQueryStatement)statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement) {
            StatementFeatureDetector detector = new StatementFeatureDetector();
            try {
                detector.Analyze(statement);
            } catch (Exception ex) {
                Errors.Add(ex);
            }
            return detector.HasInSelectCondition();
        }
    }
}
