/*
 * Base join resolver that combines two rows through a join operator and keeps the result only if
 * it satisfies an optional key-scope condition. TryJoin appends each accepted row to the output
 * and records whether the attempt matched. Subclasses override ResolveUnmatched, NextRow, TryFlush
 * and CollectUnmatched to buffer or emit rows that do not match. In this base, rows always come
 * straight from the operator, nothing is buffered, and nothing extra is collected.
 */
namespace SqlNormalization {
    using System;
    using EvdeFen.Sql;

    internal class JoinStep : IJoinResolver {
        private IJoinOperator joinOperator;
        private IExpressionBase keyScope;
        private bool matched;

        internal JoinStep(IJoinOperator itemMatcher) {
            joinOperator = itemMatcher;
        }

        protected IExpressionCollection JoinRows(IExpressionCollection i, IExpressionCollection k) {
            return joinOperator.oE(i, k);
        }

        protected JoinType GetJoinType() {
            return joinOperator.EV();
        }

        protected bool IsMatched() {
            return matched;
        }

        protected virtual IExpressionCollection ResolveUnmatched(IExpressionCollection i, IExpressionCollection k, IExpressionCollection temp) {
            // With no scope set, every combined row passes. Otherwise the scope's result must
            // equal ResultState.v, and null signals a miss to TryJoin.
            return keyScope == null || keyScope.lw(temp).Equals(ResultState.v) ? temp : null;
        }

        public void SetKeyScope(IExpressionBase boolExpr) {
            keyScope = boolExpr;
        }

        public virtual bool ShouldEmitOnMiss() {
            return true;
        }

        public virtual bool IsFirstCall() {
            return true;
        }

        public virtual IExpressionCollection NextRow(IExpressionCollection pkSoFar) {
            return joinOperator.Ea();
        }

        public bool TryJoin(IExpressionCollection i, IExpressionCollection k, ItemCollection<IExpressionCollection> output) {
            IExpressionCollection tmpActualVal = this.ResolveUnmatched(i, k, this.JoinRows(i, k));
            // The assignment inside the condition lets IsMatched report the outcome of the most
            // recent TryJoin, misses included.
            if ((matched = (tmpActualVal != null))) {
                output.Add(tmpActualVal);
            }

            return matched;
        }

        public virtual bool TryFlush(bool hitKey) {
            return false;
        }

        public virtual void CollectUnmatched(IExpressionCollection firstAire, ItemCollection<IExpressionCollection> output) {
        }
    }
}
