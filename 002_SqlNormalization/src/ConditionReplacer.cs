/*
 * Swaps one specific condition node for another while walking a condition tree. The match is by
 * reference, not by equal content.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class ConditionReplacer : SqlModifier {
        private readonly SqlConditionNode target;
        private readonly SqlConditionNode replacement;
        public ConditionReplacer(SqlConditionNode original, SqlConditionNode substitute) {
            target = original;
            replacement = substitute;
        }

        protected override SqlConditionNode Visit(SqlConditionNode node) {
            // When a node matches, the replacement is returned as is and its children are not
            // visited.
            if (node == target) { return replacement; }

            return base.Visit(node);
        }
    }
}
