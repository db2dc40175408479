/*
 * Groups child statements under one statement that has no ordering of its own. A visitor is passed
 * to each child in the order the children were added.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal abstract class CompositeQueryStatement : SqlQueryStatement
	{
		private ItemCollection<SqlQueryStatement> children = new ItemCollection<SqlQueryStatement>();

		protected CompositeQueryStatement()
			: base(null)
		{
		}

		public void AddChild(SqlQueryStatement child)
		{
			this.children.Add(child);
		}

		public ItemCollection<SqlQueryStatement> GetChildren()
		{
			return this.children;
		}

		/// <summary>
		/// Ignores the argument, so any ORDER BY given to the composite is dropped; GetOrderBy
		/// returns a new empty collection on each call.
		/// </summary>
		public override void SetOrderBy(SqlCollection<SqlOrderSpec> orderBy)
		{
		}

		public override SqlCollection<SqlOrderSpec> GetOrderBy()
		{
			return new SqlCollection<SqlOrderSpec>();
		}

		public override void Accept(ISqlQueryVisitor visitor)
		{
			using (ItemEnumerator<SqlQueryStatement> enumerator = this.children.GetItemEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlQueryStatement current = enumerator.Current;
					current.Accept(visitor);
				}
			}
		}
	}
}
