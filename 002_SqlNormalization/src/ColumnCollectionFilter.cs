/*
 * In the select-list clause, keeps only the column items of a collection and aliases the formula
 * columns among them. Other clauses go through the base visitor unchanged.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class ColumnCollectionFilter : SqlModifier
	{
		protected override SqlCollection<M> Visit<M>(SqlCollection<M> collection)
		{
			SqlCollection<SqlColumn> sqlCollection;
			SqlCollection<M> sqlCollection2;
			if (this._clause != CLAUSE_TYPE.COLUMNS)
			{
				sqlCollection2 = base.Visit<M>(collection);
			}
			else
			{
				sqlCollection = new SqlCollection<SqlColumn>();
				// Items that are not SqlColumn are dropped from the result here.
				foreach (M item in collection)
				{
					if (item is SqlColumn)
					{
						sqlCollection.Add((SqlColumn)(object)item);
					}
				}
				QueryNormalizer.AliasFormulaColumns(sqlCollection);
				sqlCollection2 = new SqlCollection<M>();
				foreach (SqlColumn sqlColumn in sqlCollection)
				{
					sqlCollection2.Add((M)(object)sqlColumn);
				}
			}
			return sqlCollection2;
		}
	}
}
