/*
 * Performs one join comparison between two rows by handing them to a join operator and deciding
 * whether the combined row is kept. An optional key scope condition filters combined rows; with no
 * scope, every combined row is accepted. TryJoin records whether the last attempt matched, which
 * subclasses read through IsMatched. The virtual methods supply default behaviour that the queued
 * and merge variants override.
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
            IExpressionCollection result = joinOperator.oE(i, k);
            return result;
        }

        protected JoinType GetJoinType() {
            JoinType retValue = joinOperator.EV();
            return retValue;
        }

        protected bool IsMatched() {
            bool retValue = matched;
            return retValue;
        }

        /// <summary>
        /// Keeps the combined row only when the key scope is unset or evaluates to ResultState.v
        /// for it; otherwise returns null, meaning no match. Subclasses override this to substitute
        /// other rows.
        /// </summary>
        protected virtual IExpressionCollection ResolveUnmatched(IExpressionCollection i, IExpressionCollection k, IExpressionCollection temp) {
            IExpressionCollection result = keyScope == null || keyScope.lw(temp).Equals(ResultState.v) ? temp : null;
            return result;
        }

        public void SetKeyScope(IExpressionBase boolExpr) {
            keyScope = boolExpr;
        }

        public virtual bool ShouldEmitOnMiss() {
            bool result = true;
            return result;
        }

        public virtual bool IsFirstCall() {
            bool result = true;
            return result;
        }

        /// <summary>
        /// Ignores pkSoFar and simply asks the join operator for its next row.
        /// </summary>
        public virtual IExpressionCollection NextRow(IExpressionCollection pkSoFar) {
            IExpressionCollection result = joinOperator.Ea();
            return result;
        }

        public bool TryJoin(IExpressionCollection i, IExpressionCollection k, ItemCollection<IExpressionCollection> output) {
            // The combined row is built first and then filtered. The match flag is stored as a
            // side effect of the assignment inside the condition, for later reads through
            // IsMatched.
            IExpressionCollection tmpActualVal = this.ResolveUnmatched(i, k, this.JoinRows(i, k));
            if ((matched = (tmpActualVal != null))) {
                output.Add(tmpActualVal);
            }

            return matched;
        }

        /// <summary>
        /// The base step buffers nothing, so there is never anything to flush.
        /// </summary>
        public virtual bool TryFlush(bool hitKey) {
            bool retValue = false;
            return retValue;
        }

        public virtual void CollectUnmatched(IExpressionCollection firstAire, ItemCollection<IExpressionCollection> output) {
        }
    }
}
