/*
 * Wraps a negation condition as a value node named "NOT", keeping an optional join that supplies a
 * filter dimension. Evaluate must run first, because it stores the context that WrapRowNode later
 * needs for comparing. Evaluate then passes the inner expression's MC() result to the base through
 * lg. Row values and key values are both mapped by WrapRowNode.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Represents a negated condition.
    /// </summary>
    internal class NegatedCondition : DelegatingWrapper, IConditionJoin, IOperand, IExpressionBase, IComparableValue, IValueNode
    {
        private bool strictMode;
        private SqlConditionNot negation;
        private SqlJoin dimensionsFilter;
        private IQueryContext context;

        /// <summary>
        /// Creates a new negation node with the specified arguments.
        /// </summary>
        public NegatedCondition(SqlConditionNot negation, IExpressionBase parent, SqlJoin dimensions_filter, bool strict_mode) : base("NOT", parent)
        {
            this.strictMode = strict_mode;

            this.rh(negation);

            this.negation = negation;

            this.dimensionsFilter = dimensions_filter;
        }

        /// <summary>
        /// Gets the join statement used to specify a filer dimension.
        /// </summary>
        public SqlJoin GetJoin()
        {
            return this.dimensionsFilter;
        }

        /// <summary>
        /// Gets the negated condition.
        /// </summary>
        public SqlConditionNode GetCondition()
        {
            return this.negation;
        }

        /// <summary>
        /// Evaluates the node with the given configuration.
        /// </summary>
        public override void Evaluate(IQueryContext configuration)
        {
            base.Evaluate(configuration);

            this.context = configuration;

            IExpressionBase part = this.GetInner();
            if (part != null)
            {
                base.lg(part.MC());
            }
        }

        /// <summary>
        /// A null input maps to ResultState.n. A value comparing equal to ResultState.v becomes
        /// ResultState.u, and every other value becomes ResultState.v.
        /// </summary>
        protected override IValueNode WrapRowNode(IValueNode xrh)
        {
            if (xrh.IsNull())
            {
                return ResultState.n;
            }

            return xrh.CompareWith(ResultState.v, this.context) == 0 ? (IValueNode)ResultState.u : ResultState.v;
        }

        public override bool IsComplete()
        {
            return true;
        }

        /// <summary>
        /// Strict mode makes the node report optional regardless of the base answer.
        /// </summary>
        public override bool IsOptional()
        {
            return base.IsOptional() || this.strictMode;
        }

        public override bool HasJoin()
        {
            return (this.dimensionsFilter != null) || base.HasJoin();
        }

        public override string GetTableAlias()
        {
            // Returns null when there is no join or the join has no table; otherwise returns that
            // table's alias.
            return (this.dimensionsFilter == null) ? null : ((this.dimensionsFilter.GetTable() == null) ? null : this.dimensionsFilter.GetTable().GetAlias());
        }

        /// <summary>
        /// Keys are mapped exactly like row values.
        /// </summary>
        protected override IValueNode WrapKeyNode(IValueNode target)
        {
            return this.WrapRowNode(target);
        }
    }
}
