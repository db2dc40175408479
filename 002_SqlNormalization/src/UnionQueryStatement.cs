/*
 * A composite statement with no state of its own. Clone builds a new union, copies each child in
 * order, then applies Copy.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class UnionQueryStatement : CompositeQueryStatement
	{
		public override object Clone()
		{
			UnionQueryStatement copy = new UnionQueryStatement();
			using (ItemEnumerator<SqlQueryStatement> enumerator = this.GetChildren().GetItemEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlQueryStatement current = enumerator.Current;
					copy.AddChild((SqlQueryStatement)current.Clone());
				}
			}
			copy.Copy(this);
			return copy;
		}
	}
}
