/*
 * Holds the groups of AND-linked terms on one column that are joined by OR, and filters, combines
 * and renders them. CombineOr concatenates two trees' groups and CombineAnd pairs every group of
 * one tree with every group of the other. Both reduce each group to the terms of one ConditionKind
 * through TermGroup.FilterBy, and for OperatorDependency the groups go through
 * TermGroup.Propagate. A null tree means no usable condition, so callers must expect null from
 * most methods. ToSqlCriteria renders the groups as one OR chain of AND chains.
 */
using System;
using System.Windows.Forms;
using SqlNormalization;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Conditions on a single column, as groups linked by OR
	/// </summary>
	/// <remarks>
	/// Each group is a list of condition terms linked by AND
	/// </remarks>
	internal class ConditionTree: ItemCollection<TermGroup>
	{
		// column the conditions apply to
		private ColumnRef criterion;

		private ConditionTree(ColumnRef objCriterion)
		{
			this.criterion = objCriterion;
		}

		public ConditionTree(ColumnRef objCriterion, TermGroup objPath)
		{
			this.criterion = objCriterion;
			Add(objPath);
		}

		public ColumnRef GetTable()
		{
			return criterion;
		}

		private bool IsComparable(ConditionTerm objCondition)
		{
			// True only when the term's m() equals this tree's column and its comparison is one of
			// the five listed types; any other type falls through to false.
			if (!(this.criterion.Equals(objCondition.m())))
			{
				return false;
			}

			switch (objCondition.R())
			{
				case ComparisonType.EQUAL:
				case ComparisonType.BIGGER_EQUAL:
				case ComparisonType.BIGGER:
				case ComparisonType.SMALLER_EQUAL:
				case ComparisonType.SMALLER:
					return true;
			}

			return false;
		}

		/// <summary>
		/// If any group has no term of the kind, FilterBy returns null for it and the whole result
		/// is null. A group that Propagate turns into null is dropped. An empty group creates the
		/// tree but is not added to it.
		/// </summary>
		private ConditionTree FilterGroups(ConditionKind type, ColumnLookup profile, IQueryContext variant)
		{
			ConditionTree newDisjunction = null;
			foreach (TermGroup disjunction in this)
			{
				TermGroup newPath = disjunction.FilterBy(type);
				if (newPath == null)
				{
					return null;
				}
				if (type == ConditionKind.OperatorDependency)
				{
					newPath = newPath.Propagate(GetTable(), profile, variant);
				}
				if (newPath != null)
				{
					if (newDisjunction == null)
					{
						newDisjunction = new ConditionTree(GetTable());
					}
					if (newPath.GetCount() > 0)
					{
						newDisjunction.Add(newPath);
					}
				}
				// A dropped group resets a result that still holds no groups back to null.
				if (newPath == null && newDisjunction != null && newDisjunction.GetCount() == 0)
				{
					newDisjunction = null;
				}
			}
			return newDisjunction;
		}

		/// <summary>
		/// Merge independent disjunctions
		/// </summary>
		/// <param name="objToDisjunction">disjunction to be merged</param>
		/// <param name="type">condition type to consider</param>
		/// <returns>merged disjunction</returns>
		public ConditionTree CombineOr(ConditionTree objToDisjunction, ConditionKind type, ColumnLookup profile, IQueryContext variant)
		{
			if (objToDisjunction == null)
			{
				return FilterGroups(type, profile, variant);
			}

			ConditionTree results = null;
			// Example: groups {a},{b} here and {c} in the other give {a},{b},{c} on this tree's
			// column. Unlike FilterGroups, no propagation is done here.
			foreach (TermGroup path in this)
			{
				TermGroup newPath = path.FilterBy(type);
				if (newPath == null)
					return null;

				if (results == null)
					results = new ConditionTree(GetTable(), newPath);
				else
					results.Add(newPath);
			}

			foreach (TermGroup path in objToDisjunction)
			{
				TermGroup newPath = path.FilterBy(type);
				if (newPath == null)
					return null;

				if (results == null)
					results = new ConditionTree(GetTable(), newPath);
				else
					results.Add(newPath);
			}

			Assertions.Assert(results != null, "wrong disjunction");

			return results;
		}

		/// <summary>
		/// Combines every group of this disjunction with every group of another one
		/// </summary>
		public ConditionTree CombineAnd(ConditionTree objToDisjunction, ConditionKind type, ColumnLookup profile, IQueryContext variant)
		{
			if (objToDisjunction == null)
			{
				return FilterGroups(type, profile, variant);
			}

			ConditionTree results = null;
			// all combinations of groups
			foreach (TermGroup certainPath in this)
			{
				foreach (TermGroup otherPath in objToDisjunction)
				{
					// Two groups here and three in the other yield up to six groups. FilterBy
					// builds a new group, so adding the other side's terms to it leaves both
					// source trees unchanged.
					TermGroup path = certainPath.FilterBy(type);
					TermGroup other = otherPath.FilterBy(type);

					// A side with no term of the kind is ignored, so the pair reduces to the other
					// side. If both sides lack such terms, the pair is skipped.
					if (path == null)
					{
						path = other;
					}
					else if (other == null)
					{
						path = path;
					}
					else
					{
						path = path;
						foreach (ConditionTerm condition in other)
						{
							path.Add(condition);
						}
					}

					if (path != null)
					{
						if (type == ConditionKind.OperatorDependency)
						{
							ColumnRef certainColumn = this.GetTable();
							ColumnRef otherColumn = objToDisjunction.GetTable();
							// For dependency terms, a pair is dropped when G reports a non-zero
							// result for the two columns and neither column is a ConstantRef.
							// Otherwise the combined group is propagated over this tree's column.
							if (certainColumn.G(otherColumn) != 0 && (!(certainColumn is ConstantRef)) && (!(otherColumn is ConstantRef)))
							{
								path = null;
							}
							else
							{
								path = path.Propagate(GetTable(), profile, variant);
							}
						}

						if (path != null)
						{
							if (results == null)
								results = new ConditionTree(GetTable());

							if (path.GetCount() > 0)
							{
								results.Add(path);
							}
						}
					}
					if (path == null && results != null && results.GetCount() == 0)
					{
						results = null;
					}
				}
			}

			// results might be null
			return results;
		}

		/// <summary>
		/// Gets the groups reduced to the comparable terms on the column, if each has terms of a particular kind
		/// </summary>
		/// <param name="type">condition kind</param>
		/// <returns>selected groups, or null</returns>
		public ConditionTree SelectSingleGroup(ConditionKind type)
		{
			ConditionTree results = null;

			foreach (TermGroup path in this)
			{
				TermGroup newPath = null;
				foreach (ConditionTerm condition in path)
				{
					if (!IsComparable(condition))
						continue;

					if (newPath == null)
						newPath = new TermGroup();

					newPath.Add(condition);
				}

				if (newPath == null)
					return null;

				// The kind only gates the result: the stored group is newPath with all its
				// comparable terms, not the filtered copy.
				TermGroup newTypedPath = newPath.FilterBy(type);
				if (newTypedPath == null)
					return null;

				if (results == null)
				{
					results = new ConditionTree(GetTable(), newPath);
				}
				else
				{
					results.Add(newPath);
				}
			}

			return results;
		}

		public ItemCollection<ConditionTree> BuildJoinCondition(IQueryContext variant)
		{
			// Only a single group of exactly two terms qualifies. A different shape, a constant
			// K(), or a table that lG does not find returns null.
			if (GetCount() != 1)
			{
				return null;
			}

			TermGroup path = this.ItemAt(0);
			if (path.GetCount() != 2)
			{
				return null;
			}

			if (GetTable().K().IsConstant())
			{
				return null;
			}

			SqlTable table = GetTable().K().iF();
			TimeSpanSlicing tableSet = variant.GetContext().lG(table);
			if (tableSet == null)
			{
				return null;
			}

			IEntityLoader loader = SliceStrategyFactory.CreateForKind(GetTable().A());
			return loader.PlanSlices(this, tableSet, variant);
		}

		/// <summary>
		/// Builds the SQL criteria text of the groups
		/// </summary>
		public string ToSqlCriteria()
		{
			// lastAnd chains the terms of the current group and lastOr chains the finished groups,
			// both left-deep. Example: {x>1, x<5} and {x=7} give ((x>1 AND x<5) OR x=7).
			SqlConditionNode lastOr = null;
			SqlConditionNode lastAnd = null;
			SqlConditionNode conditionAnd = null;
			SqlExpression value;
			foreach (TermGroup path in this)
			{
				lastAnd = null;
				foreach (ConditionTerm condition in path)
				{
					value = condition.v();
					// A term without a value makes the whole result null: the inner loop stops,
					// and the null check after it leaves the outer loop.
					if (value == null)
					{
						conditionAnd = null;
						break;
					}

					ComparisonType comparison = condition.R();
					ColumnRef column = GetTable();

					// Lower-bound comparisons use the column from lV() and upper-bound ones the
					// column from la(). Equality keeps the tree's own column.
					if (comparison == ComparisonType.BIGGER || comparison == ComparisonType.BIGGER_EQUAL)
						column = column.lV();
					else if (comparison == ComparisonType.SMALLER || comparison == ComparisonType.SMALLER_EQUAL)
						column = column.la();

					SqlExpression valueType = column.K().Eb();
					conditionAnd = new SqlCriteria(valueType, comparison, value);

					if (lastAnd == null)
					{
						lastAnd = conditionAnd;
					}
					else
					{
						conditionAnd = new SqlCondition(lastAnd, SqlLogicalOperator.And, conditionAnd);
						lastAnd = conditionAnd;
					}
				}

				if (conditionAnd == null)
					break;

				if (lastOr == null)
				{
					lastOr = conditionAnd;
				}
				else
				{
					conditionAnd = new SqlCondition(lastOr, SqlLogicalOperator.Or, conditionAnd);
					lastOr = conditionAnd;
				}
			}

			return conditionAnd == null ? null : SqlBuilder.CreateBuilder().BuildCriteria(conditionAnd);
		}

		/// <summary>
		/// A tree with no groups also counts as empty.
		/// </summary>
		public bool AllGroupsEmpty()
		{
			foreach (TermGroup path in this)
			{
				if (path.GetCount() > 0)
				{
					return false;
				}
			}
			return true;
		}
	}
}
