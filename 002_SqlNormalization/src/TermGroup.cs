/*
 * FilterBy copies the terms accepted for a condition kind into a new group, returning null instead
 * of an empty group. Propagate splits the terms by whether their m() reports P(). It sorts the
 * reporting terms with CriterionBinder and reduces neighbouring pairs through e(). It returns the
 * other terms plus the kept ones, sorted.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using SqlNormalization;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Group of condition terms
	/// </summary>
	internal class TermGroup: ItemCollection<ConditionTerm>
	{
		/// <summary>
		/// Select terms which match a specified condition kind
		/// </summary>
		/// <param name="type">condition kind</param>
		/// <returns>selected terms, or null if none</returns>
		public TermGroup FilterBy(ConditionKind type)
		{
			TermGroup results = null;
			foreach (ConditionTerm item in this)
			{
				if (!item.A(type))
					continue;
				if (results == null)
					results = new TermGroup();

				results.Add(item);
			}

			return results;
		}

		public TermGroup Propagate(ColumnRef criterion, ColumnLookup profile, IQueryContext variant)
		{

			TermGroup results = null;
			TermGroup matches = null;

			if (profile != null)
			{
				criterion.H(profile);
			}

			foreach (ConditionTerm item in this)
			{
				if (item.m().P())
				{
					item.m().G(criterion.A(), variant);

					if (matches == null)
						matches = new TermGroup();

					matches.Add(item);
				}
				else
				{
					if (results == null)
						results = new TermGroup();

					results.Add(item);
				}
			}

			// With fewer than two such terms nothing is reduced, and the same instance is
			// returned.
			if (matches == null || matches.GetCount() < 2)
				return this;

			if (results == null)
				results = new TermGroup();
			ConditionTerm.CriterionBinder comparator = new ConditionTerm.CriterionBinder(variant);
			matches.SortByComparer(comparator);

			HashSet<ConditionTerm> removed = new HashSet<ConditionTerm>();
			ConditionTerm match = matches.ItemAt(0);
			ConditionTerm next;
			for (int i = 1; i < matches.GetCount(); i++)
			{
				next = matches.ItemAt(i);

				// A null from e() aborts with null. An empty array clears even the other terms and
				// returns an empty group, which callers do not add. When several terms come back,
				// the next step starts from next.
				ConditionTerm[] champions = next.e(match, criterion.A(), variant);
				if (champions == null)
				{
					return null;
				}
				if (champions.Length == 0)
				{
					results.Clear();
					return results;
				}
				foreach (ConditionTerm champion in champions)
				{
					match = champion;
					removed.Add(champion);
				}
				if (champions.Length > 1)
				{
					match = next;
				}
			}

			foreach (ConditionTerm remove in removed)
			{
				results.Add(remove);
			}

			results.SortByComparer(comparator);
			return results;
		}
	}
}
