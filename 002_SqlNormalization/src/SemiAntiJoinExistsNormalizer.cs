/*
 * Rewrites EXISTS conditions through a chain of four statement handlers when the statement
 * contains one. ShouldApply asks a StatementFeatureDetector, and Apply builds the chain and starts
 * it with Process.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// SemiAntiJoinEXISTS
    /// </summary>
    internal sealed class SemiAntiJoinExistsNormalizer : NormalizationStep {
        public SemiAntiJoinExistsNormalizer(IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(NormalizationOptions.SemiAntiJoinEXISTS, metadata, errors) {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope) {
            StatementHandler handler;
            // Each handler is constructed with the previous one as its next, so SubQueryFlattener
            // is the one Process is called on and SemiJoinRewriter ends the chain with no next.
            handler = new SemiJoinRewriter(NormalizationOptions.SemiAntiJoinEXISTS, null, this.Errors);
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
            return detector.HasExistsCondition();
        }
    }
}
