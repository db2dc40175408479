/*
 * A composite statement that also carries an arity number. Clone copies each child in order into a
 * new instance with the same arity, then applies Copy.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class NumberedQueryStatement : CompositeQueryStatement
	{
		private int arity;

		public NumberedQueryStatement(int arity)
		{
			this.arity = arity;
		}

		public override object Clone()
		{
			NumberedQueryStatement copy = new NumberedQueryStatement(this.arity);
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

		public int GetArity()
		{
			return this.arity;
		}
	}
}
