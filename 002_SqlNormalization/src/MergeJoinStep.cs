/*
 * Merge-join step. From equality terms it builds one ANDed condition that links every master key
 * to the keyed source columns, whose base keys are adjusted by a column offset. BuildMergeKeys
 * must run before joining, because ResolveUnmatched uses mergeCondition on a scoped miss. There,
 * it decides whether to emit an outer row with one side null. For LEFT joins, CollectUnmatched
 * also adds the left row padded with null when nothing else was collected.
 */
namespace SqlNormalization {
    using System;
    using System.Collections.Generic;
    using EvdeFen.Sql;

    internal class MergeJoinStep : QueuedJoinStep {
        private IConditionJoin mergeCondition;
        private ItemCollection<IJoinCondition> masterKeys;

        internal MergeJoinStep(ItemCollection<IJoinCondition> masterPK, IJoinOperator itemMatcher) : base(itemMatcher) {
            masterKeys = masterPK;
        }

        private IConditionJoin CombineConditions(IConditionJoin temp1, IConditionJoin temp2) {
            IConditionJoin result;
            // The first condition starts the chain, and each later one is ANDed onto the
            // accumulated one. Terms a, b, c therefore give ((a AND b) AND c).
            if (null == temp1) {
                result = temp2;
            } else {
                SqlCondition tmpCondition =
                    new SqlCondition(temp1.GetCondition(), SqlLogicalOperator.And, temp2.GetCondition());
                ConditionBuilder tmpUtvPred = new ConditionBuilder(tmpCondition, null, null, false);
                tmpUtvPred.H(temp1);
                tmpUtvPred.n(temp2);
                result = tmpUtvPred;
            }

            return result;
        }

        private bool MatchesMergeKeys(IExpressionCollection temp2) {
            // No merge condition means no merge-key match, so ResolveUnmatched then returns null.
            bool matches = mergeCondition != null && mergeCondition.lw(temp2).Equals(ResultState.v);
            return matches;
        }

        internal void BuildMergeKeys(KeyedSet rsFrom, int offset) {
            HashSet<IJoinCondition> tmpCols = null;
            try {
                if (null == rsFrom) {
                    return;
                }

                tmpCols = new HashSet<IJoinCondition>();
                IConditionJoin tmpLastTwo = null;
                foreach (MasterKey tmpTopKey in rsFrom.Keys) {
                    ConditionTree tmpSubList = rsFrom.NN(tmpTopKey);
                    IJoinCondition tmpBaseKey = tmpTopKey.K();
                    tmpBaseKey = tmpBaseKey.Eq();
                    tmpBaseKey.NX(tmpBaseKey.Ew() + offset);
                    using (ItemEnumerator<TermGroup> groups = tmpSubList.GetItemEnumerator()) {
                        while (groups.MoveNext()) {
                            TermGroup tmpMatchSelectV = groups.Current;
                            using (ItemEnumerator<KeyMatch> terms = tmpMatchSelectV.GetItemEnumerator()) {
                                while (terms.MoveNext()) {
                                    KeyMatch tmpMatchSelect = terms.Current;
                                    // Only equality terms can drive a merge, so every other
                                    // comparison is skipped.
                                    if (tmpMatchSelect.R() != ComparisonType.EQUAL) {
                                        continue;
                                    }

                                    using (ItemEnumerator<IJoinCondition> keys = masterKeys.GetItemEnumerator()) {
                                        while (keys.MoveNext()) {
                                            IJoinCondition tmpMasterKey = keys.Current;
                                            IJoinCondition tmpSubKey = tmpMatchSelect.m().K();
                                            // A term pairs with a master key only when both the
                                            // name and the table alias are equal, ignoring case.
                                            if (!StringComparisons.EqualsIgnoreCase(tmpSubKey.iZ(), tmpMasterKey.iZ()) ||
                                                !StringComparisons.EqualsIgnoreCase(tmpSubKey.iF().GetAlias(), tmpMasterKey.iF().GetAlias())) {
                                                continue;
                                            }

                                            // The set counts each matched master key once, even
                                            // when several terms match it. The finally block
                                            // compares that count with the number of master keys.
                                            tmpCols.Add(tmpMasterKey);
                                            tmpSubKey = tmpSubKey.Eq();
                                            SqlCriteria tmpCriteria =
                                                new SqlCriteria(tmpSubKey.Eb(), ComparisonType.EQUAL, tmpBaseKey.Eb());
                                            CriteriaCondition tmpUtvPred = new CriteriaCondition(tmpCriteria, null, null, false);
                                            tmpUtvPred.H(tmpSubKey);
                                            tmpUtvPred.n(tmpBaseKey);
                                            tmpUtvPred.Evaluate(rsFrom.L());
                                            tmpLastTwo = this.CombineConditions(tmpLastTwo, tmpUtvPred);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                mergeCondition = tmpLastTwo;
            } finally {
                // Runs on every exit, including the early return when rsFrom is null. If any
                // master key stayed unmatched or no condition was built, the condition is cleared
                // and an exception is thrown. For example, two master keys with only one matched
                // fail.
                if (null == tmpCols || tmpCols.Count != masterKeys.GetCount() || null == mergeCondition) {
                    mergeCondition = null;
                    throw new Exception("Master keys cannot be joined by merge join");
                }
            }
        }

        protected override IExpressionCollection ResolveUnmatched(IExpressionCollection i, IExpressionCollection k, IExpressionCollection temp) {
            temp = base.ResolveUnmatched(i, k, temp);
            IExpressionCollection result;
            if (null != temp) {
                result = temp;
            } else {
                // On a scoped miss, the rows are combined again and tested against the merge keys.
                // When they agree, the outer row is produced: the left row with a null right side
                // for LEFT, otherwise a null left side with the right row.
                if (!MatchesMergeKeys(JoinRows(i, k))) {
                    result = null;
                } else {
                    result = GetJoinType() == JoinType.LEFT ? JoinRows(i, null) : JoinRows(null, k);
                }
            }

            return result;
        }

        public override void CollectUnmatched(IExpressionCollection firstAire, ItemCollection<IExpressionCollection> output) {
            base.CollectUnmatched(firstAire, output);
            // For LEFT joins, the left row padded with null is added only if the output is still
            // empty after the base call.
            if (output.GetCount() == 0 && GetJoinType() == JoinType.LEFT) {
                output.Add(JoinRows(firstAire, null));
            }
        }
    }
}
