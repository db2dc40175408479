/*
 * A numbered statement with arity 1 that also carries a grid of string values and a table. Clone
 * gives the copy the same array and table objects, copies each child, then applies Copy.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class TableValuesQueryStatement : NumberedQueryStatement
	{
		private string[][] values;

		private SqlTable table;

		public TableValuesQueryStatement(string[][] values, SqlTable table) : base(1)
		{
			this.values = values;
			this.table = table;
		}

		public override object Clone()
		{
			TableValuesQueryStatement copy = new TableValuesQueryStatement(this.values, this.table);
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

		public SqlTable GetTable()
		{
			return this.table;
		}

		/// <summary>
		/// The stored array itself is returned, so changes made through it also show in every
		/// clone.
		/// </summary>
		public string[][] GetValues()
		{
			return this.values;
		}
	}
}
