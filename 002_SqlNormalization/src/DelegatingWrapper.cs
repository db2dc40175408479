/*
 * An abstract expression node that hands constancy checks, table alias, evaluation and metadata
 * lookups to one inner operand, and leaves subclasses to wrap the value nodes that operand yields
 * for rows and for keys. BindArguments takes the inner operand from its second argument and drops
 * the cached child list. GetChildRows then rebuilds that list lazily as a single item, or returns
 * null while no operand is bound.
 */
namespace SqlNormalization
{
	abstract class DelegatingWrapper : ExpressionNode
	{
		private IOperand inner;
		private ItemCollection<IOperand> children;


		protected DelegatingWrapper(string T, IExpressionBase z) : base(T, z)
		{
		}

		protected IExpressionBase GetInner()
		{
			return (IExpressionBase)inner;
		}

		public override void BindArguments(IOperand first, IOperand second) {
			this.inner = second;

			this.children = null;
		}

		public override ItemCollection<IOperand> GetChildRows() {

			if (this.children != null)
				return this.children;

			if (this.inner != null) {
				this.children = new ItemCollection<IOperand>();
				this.children.Add(inner);
			}

			return this.children;
		}

		public override bool IsConstant()
		{
			return this.inner.IsConstant();
		}

		public override string GetTableAlias()
		{
			return this.inner.GetTableAlias();
		}

		public override void Evaluate(IQueryContext context)
		{
			this.inner.Evaluate(context);
		}

		protected override IValueNode ComputeRows(IExpressionCollection rows)
		{
			return this.WrapRowNode(this.inner.lw(rows));
		}

		public override IValueNode EvaluateValue(IExpressionCollection rows)
		{
			return this.WrapKeyNode(this.inner.EvaluateValue(rows));
		}

		protected override EvdeFen.Sql.MetaInfo gp(int index, int flags) {

			// With no operand bound, this falls back to v instead of delegating.
			return inner == null ? v(index) : inner.GetMetaInfo(index, flags);
		}

		protected abstract IValueNode WrapRowNode(IValueNode O);
		protected abstract IValueNode WrapKeyNode(IValueNode l);
	}
}
