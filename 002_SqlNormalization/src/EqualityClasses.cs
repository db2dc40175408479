using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SqlNormalization;
using EvdeFen.Sql;

namespace SqlNormalization
{
	// sets of columns linked by equality
	internal class EqualityClasses : ItemCollection<HashSet<ColumnRef>>
	{
		/// <summary>
		/// Records the equality of two columns, merging their containing sets
		/// </summary>
		public void AddEquality(ColumnRef source, ColumnRef target)
		{
			// try to find the set which contains the target
			HashSet<ColumnRef> containingPrimar = null;
			foreach (HashSet<ColumnRef> set in this)
			{
				if (set.Contains(target))
				{
					containingPrimar = set;
					break;
				}
			}

			// target found
			if (containingPrimar != null)
			{
				// try to find source
				HashSet<ColumnRef> containingSecondar = null;
				foreach (HashSet<ColumnRef> set in this)
				{
					if (set.Contains(source))
					{
						containingSecondar = set;
						break;
					}
				}

				// found two sets, merge them
				if (containingSecondar != null)
				{
					if (containingSecondar != containingPrimar)
					{
						foreach (ColumnRef foreign in containingSecondar)
						{
							containingPrimar.Add(foreign);
						}

						Remove(containingSecondar);
					}
				}
				else
				{
					containingPrimar.Add(source);
				}
			}
			else
			{
				// add a new set holding the source and the target
				HashSet<ColumnRef> hashSet = new HashSet<ColumnRef>();
				hashSet.Add(source);
				hashSet.Add(target);
				Add(hashSet);
			}
		}

		/// <summary>
		/// Gets the columns of the sets which belong to any of the tables
		/// </summary>
		public ItemCollection<IJoinCondition> GetColumnsForTables(ItemCollection<SqlTable> tables)
		{
			ItemCollection<IJoinCondition> results = null;

			foreach (SqlTable table in tables)
			{

				ItemCollection<IJoinCondition> providers = GetColumnsForTable(table);
				if (providers != null)
				{
					if (results == null)
					{
						results = new ItemCollection<IJoinCondition>();
					}
					foreach (IJoinCondition provider in providers)
					{
						results.Add(provider);
					}
				}
			}

			return results;
		}

		/// <summary>
		/// Gets the columns of the sets which belong to one table
		/// </summary>
		public ItemCollection<IJoinCondition> GetColumnsForTable(SqlTable table)
		{
			ItemCollection<IJoinCondition> results = null;
			foreach (HashSet<ColumnRef> set in this)
			{
				foreach (ColumnRef item in set)
				{
					IJoinCondition provider = item.K();

					// Tables are matched by alias, ignoring case, so one table joined under two
					// aliases is treated as two tables.
					if (StringComparisons.EqualsIgnoreCase(provider.iF().GetAlias(), table.GetAlias()))
					{
						if (results == null)
						{
							results = new ItemCollection<IJoinCondition>();
						}
						results.Add(provider);
					}
				}
			}
			return results;
		}

		/// <summary>
		/// Gets a column of the given table which is equal to the given column
		/// </summary>
		public IJoinCondition FindEquivalentColumn(IJoinCondition certainProvider, SqlTable linkTable)
		{
			HashSet<ColumnRef> matchSet = null;
			IJoinCondition matchProvider = null;

			foreach (HashSet<ColumnRef> set in this)
			{
				foreach (ColumnRef item in set)
				{
					IJoinCondition provider = item.K();
					// Columns are matched by name and table alias, ignoring case; the last set
					// holding a match wins.
					if (StringComparisons.EqualsIgnoreCase(provider.iZ(), certainProvider.iZ()) && StringComparisons.EqualsIgnoreCase(provider.iF().GetAlias(), certainProvider.iF().GetAlias()))
					{
						matchSet = set;
						matchProvider = provider;
						break;
					}
				}
			}

			if (matchSet == null)
			{
				return null;
			}

			foreach (ColumnRef item in matchSet)
			{
				IJoinCondition provider = item.K();

				// The found column itself is skipped so a column is never returned as its own
				// equivalent.
				if (matchProvider == provider)
					continue;

				if (StringComparisons.EqualsIgnoreCase(provider.iF().GetAlias(), linkTable.GetAlias()))
				{
					return provider;
				}
			}

			return null;
		}

		/// <summary>
		/// Removes the sets holding fewer than two columns
		/// </summary>
		public void RemoveTrivialClasses()
		{
			// Sets are collected first and removed afterwards, since removing while enumerating
			// would break the loop.
			ItemCollection<HashSet<ColumnRef>> notificationSet = null;
			foreach (HashSet<ColumnRef> set in this)
			{
				if (set.Count < 2)
				{
					if (notificationSet == null)
						notificationSet = new ItemCollection<HashSet<ColumnRef>>();

					notificationSet.Add(set);
				}
			}
			if (notificationSet != null)
			{
				foreach (HashSet<ColumnRef> set in notificationSet)
				{
					Remove(set);
				}
			}
		}
	}
}
