/*
 * Simplifies a SELECT's WHERE tree whose connectives are all AND or all OR by merging range
 * comparisons on the same column against constant values. The normalizer step hands the statement
 * to CriteriaCombiner, which splits unions and flattens each select's criteria into a list. It
 * then makes one pass for greater-than operators and a second for less-than operators. In each
 * pass a ValueComparer subclass decides which of two bounds survives, using metadata types or
 * types inferred from the literals. Merged lists are rejoined with the same operator and stored
 * back.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Normalization step that runs the combiner only on statements passing the shared select
	/// check.
	/// </summary>
	internal sealed class CombineCriteriaNormalizer : NormalizationStep
	{
		/// <summary>
		/// Registers the step under NormalizationOptions.CombineCriteria with the shared metadata
		/// and error list.
		/// </summary>
		public CombineCriteriaNormalizer(IDataMetadata lightDataMetadata, ItemCollection<Exception> errors) : base(NormalizationOptions.CombineCriteria, lightDataMetadata, errors) { }

		public override void Apply(SqlStatement statement, CommonTableScope nameHints)
		{
			// The combiner has no next handler and keeps the top statement as its root, which
			// GetColumnDataType uses for table metadata; Process is inherited from
			// StatementHandler.
			CriteriaCombiner combineCriteria = new CriteriaCombiner(null, Errors, statement);
			combineCriteria.Process(statement, Metadata, nameHints);
		}

		protected internal override bool ShouldApply(SqlStatement statement)
		{
			return NormalizationStep.IsSelectWithColumnsAndTable(statement);
		}
	}

	/// <summary>
	/// Handler that merges range bounds in each select reached from a statement, recursing through
	/// union branches.
	/// </summary>
	internal class CriteriaCombiner : StatementHandler
	{
		/// <summary>
		/// Statement given at construction; its table supplies column types, including while a
		/// nested union branch is being handled.
		/// </summary>
		private readonly SqlStatement rootStatement;
		public CriteriaCombiner(StatementHandler next, ItemCollection<Exception> errors, SqlStatement statement) : base(next, errors)
		{
			this.rootStatement = statement;
		}

		public override void Handle(SqlStatement statement, IDataMetadata lightDataMetadata, CommonTableScope nameHints)
		{
			if (!(statement is SqlQueryStatement)) return;

			// Each side of a union is handled separately, so bounds are never merged across the
			// two selects.
			if (statement is SqlSelectUnionStatement)
			{
				Handle(((SqlSelectUnionStatement)statement).GetLeft(), lightDataMetadata, nameHints);
				Handle(((SqlSelectUnionStatement)statement).GetRight(), lightDataMetadata, nameHints);
				return;
			}

			SqlSelectStatement select = (SqlSelectStatement)statement;


			// ModifySafely runs on the select first, so the criteria read below are the ones left
			// after it.
			MetadataModifier eft = new MetadataModifier(this, this.Errors, lightDataMetadata, nameHints);
			eft.ModifySafely(select);

			SqlConditionNode criteria = select.GetCriteria();
			// A missing WHERE or a single comparison leaf has nothing to merge.
			if (criteria == null || criteria is SqlCriteria) return;

			// Trees that mix AND and OR stay Unknown and are left alone; AND is tested before OR.
			SqlLogicalOperator logicalOperator = SqlLogicalOperator.Unknown;
			if (IsUniformOperator(criteria, SqlLogicalOperator.And)) logicalOperator = SqlLogicalOperator.And;
			else if (IsUniformOperator(criteria, SqlLogicalOperator.Or)) logicalOperator = SqlLogicalOperator.Or;
			
			if (logicalOperator != SqlLogicalOperator.Unknown)
			{
				// criteriaList is the flattened leaf list rebuilt in each pass; bigger holds the
				// operators a pass may merge and is reused for the smaller pass.
				ItemCollection<CriteriaEntry> criteriaList = new ItemCollection<CriteriaEntry>();
				ItemCollection<ComparisonType> bigger = new ItemCollection<ComparisonType>();
				bigger.Add(ComparisonType.BIGGER);
				bigger.Add(ComparisonType.BIGGER_EQUAL);
				bool updated = false;
				if (CollectCriteria(criteria, bigger, new BiggerCriteriaComparer(), criteriaList, logicalOperator, lightDataMetadata, nameHints))
				{
					// The first pass's result feeds the second, so the smaller pass sees the tree
					// with greater-than bounds already merged.
					criteria = JoinCriteria(criteriaList, logicalOperator);
					updated = true;
				}

				criteriaList.Clear();
				bigger.Clear();
				bigger.Add(ComparisonType.SMALLER);
				bigger.Add(ComparisonType.SMALLER_EQUAL);
				if (CollectCriteria(criteria, bigger, new SmallerCriteriaComparer(), criteriaList, logicalOperator, lightDataMetadata, nameHints))
				{
					criteria = JoinCriteria(criteriaList, logicalOperator);
					updated = true;
				}

				// The select is rewritten only when a pass actually merged something, so untouched
				// statements keep their original tree.
				if (updated)
				{
					select.SetCriteria(criteria);
				}
			}
		}

		/// <summary>
		/// Returns true when every SqlCondition in the subtree uses the given operator; leaves and
		/// any other node kinds count as uniform. Example: (a AND b) AND c is uniform for And,
		/// while (a OR b) AND c is not.
		/// </summary>
		private bool IsUniformOperator(SqlConditionNode condition, SqlLogicalOperator logicalOperator)
		{
			if (condition is SqlCondition)
			{
				SqlCondition con = (SqlCondition)condition;
				if (logicalOperator != con.GetLogicOp())
				{
					return false;
				}

				SqlExpression cond = con.GetLeft();
				if (cond is SqlConditionNode)
				{
					if (!IsUniformOperator((SqlConditionNode)cond, logicalOperator))
					{
						return false;
					}
				}

				SqlExpression cond1 = con.GetRight();
				if (cond1 is SqlConditionNode)
				{
					if (!IsUniformOperator((SqlConditionNode)cond1, logicalOperator))
					{
						return false;
					}
				}
			}

			return true;
		}

		/// <summary>
		/// Appends each SqlCriteria leaf, in left-to-right order, to modifications and reports
		/// whether any pair in the subtree was merged. A leaf is eligible when its operator is in
		/// ops, its left side is a plain column and its right side is an evaluatable value. An
		/// eligible leaf is then checked against the nearest earlier eligible entry on the same
		/// column.
		/// </summary>
		private bool CollectCriteria(SqlExpression cond, ItemCollection<ComparisonType> ops, ValueComparer matcher, ItemCollection<CriteriaEntry> modifications, SqlLogicalOperator joint, IDataMetadata lightDataMetadata, CommonTableScope nameHints)
		{
			if (cond is SqlCriteria)
			{
				SqlCriteria criteria = (SqlCriteria)cond;
				ComparisonType opCandidate = criteria.GetOperator();

				string leftName = null;
				bool keep = true;
				bool matched = false;
				CriteriaEntry replaced = null;

				if (ContainsOperator(opCandidate, ops) && criteria.GetLeft() is SqlGeneralColumn)
				{
					SqlGeneralColumn leftColumn = (SqlGeneralColumn)criteria.GetLeft();
					leftName = leftColumn.GetFullName();
					SqlExpression rightExpr = criteria.GetRight();
					if (rightExpr is SqlValueExpression && rightExpr.IsEvaluatable())
					{
						// The true flag marks the entry as eligible, so later leaves only compare
						// against eligible entries.
						replaced = new CriteriaEntry(criteria, leftName, true);
						// Scanning backward finds the most recent earlier bound on this column;
						// the break limits each leaf to at most one merge.
						for (int i = modifications.GetCount() - 1; i >= 0; --i)
						{
							CriteriaEntry previous = modifications.ItemAt(i);
							if (previous.IsLeft() && StringHelper.IsKeyMatch(leftName, previous.GetColumnName()) && ContainsOperator(previous.GetCriteria().GetOperator(), ops))
							{
								try
								{
									// True from the comparer means the current bound supersedes
									// the earlier one, which is removed; false means the current
									// leaf is dropped and the earlier one stays. Example under AND
									// with the bigger comparer: a > 5 then a > 3 compares 3 with 5
									// as LOW, returns false, and only a > 5 remains.
									if (matcher.Compare(criteria, previous.GetCriteria(), GetColumnDataType(leftName, lightDataMetadata, nameHints), joint))
									{
										modifications.RemoveAtPosition(i);
									}
									else
									{
										keep = false;
									}
									matched = true;
									break;
								}
								catch (Exception) 
								{
									continue;
								}
							}
						}
					}
				}

				if (keep)
				{
					// Ineligible leaves are still recorded, with the flag false, so JoinCriteria
					// keeps them in the rebuilt tree.
					modifications.Add(replaced != null ? replaced : new CriteriaEntry(criteria, leftName, false));
				}

				return matched;
			}
			else if (cond is SqlCondition)
			{
				SqlCondition sqlCondition = (SqlCondition)cond;
				// Both sides are always visited so every leaf is recorded, even when the left side
				// already merged.
				bool first = CollectCriteria(sqlCondition.GetLeft(), ops, matcher, modifications, joint, lightDataMetadata, nameHints);
				bool second = CollectCriteria(sqlCondition.GetRight(), ops, matcher, modifications, joint, lightDataMetadata, nameHints);
				return first || second;
			}
			else
			{
				// Other node kinds are not recorded and report no merge.
				return false;
			}
		}

		/// <summary>
		/// Looks up the column's type by name in the metadata of the root statement's table. If
		/// that table's name is a common-table-expression name in nameHints, the result is
		/// UnknownDataType, so the comparer infers a type from the two literals. A column with no
		/// metadata match throws, which CollectCriteria treats as an uncomparable entry.
		/// </summary>
		private int GetColumnDataType(string columnName, IDataMetadata lightDataMetadata, CommonTableScope nameHints)
		{
			SqlTable table = rootStatement.GetTable();
			string tableName = table.GetName();
			if (NormalizationHelper.IsCommonTableExpressionName(tableName, nameHints))
			{
				return ValueComparer.UnknownDataType;
			}

			ColumnInfo[] columns = lightDataMetadata.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), tableName);
			for (int i = 0; i < columns.Length; ++i)
			{
				ColumnInfo column = columns[i];
				if (StringHelper.IsKeyMatch(columnName, column.GetColumnName()))
				{
					return column.GetDataType();
				}
			}

			throw ResourceText.CreateException("The column meta is not found!");
		}


		private bool ContainsOperator(ComparisonType type, ItemCollection<ComparisonType> types)
		{
			for (int i = 0; i < types.GetCount(); i++)
			{
				if (type == types.ItemAt(i))
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Rebuilds a condition tree from the surviving entries in list order, joined with the
		/// single operator the tree used.
		/// </summary>
		private SqlConditionNode JoinCriteria(ItemCollection<CriteriaEntry> qualifies, SqlLogicalOperator logicalOperator)
		{
			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			for (int i = 0; i < qualifies.GetCount(); ++i)
			{
				conditions.Add(qualifies.ItemAt(i).GetCriteria());
			}
			return SqlUtilities.JoinConditions(conditions, logicalOperator);
		}

        /// <summary>
        /// Pairs a leaf with its left column's full name and its eligibility flag, which IsLeft
        /// returns. The name is null unless the leaf's operator matched and its left side is a
        /// plain column.
        /// </summary>
        sealed internal class CriteriaEntry
	    {
		    private SqlCriteria criteria;
		    private string columnName;
		    private bool replaced;

		    public CriteriaEntry(SqlCriteria criteria, string left, bool replaced)
		    {
			    this.criteria = criteria;
			    this.columnName = left;
			    this.replaced = replaced;
		    }

		    public SqlCriteria GetCriteria()
	        {
		        return criteria;
	        }
	        public string GetColumnName()
	        {
		        return columnName;
	        }
	        public bool IsLeft()
	        {
		        return replaced;
	        }
	    }

	    sealed internal class BiggerCriteriaComparer : ValueComparer
		{
			public BiggerCriteriaComparer()
			{
				allowNumericComparison = true;
				allowDateComparison = true;
            }

			/// <summary>
			/// Decides whether current replaces previous for lower bounds. Under AND the tighter
			/// bound wins: a larger current value, or equal values with current &gt; and previous
			/// &gt;=, returns true. Under OR the looser bound wins: a smaller current value, or
			/// equal values with current &gt;= and previous &gt;, returns true. Equal values with
			/// the same operator return false, so the later duplicate is dropped. UNKNOWN throws,
			/// and the caller then skips the pair.
			/// </summary>
			public override bool Compare(SqlCriteria current, SqlCriteria previous, int dataType, SqlLogicalOperator type)
            {
				ValueComparer.ComparisonOutcome compare = this.CompareExpressions(current.GetRight(), previous.GetRight(), dataType);
				if (compare == ValueComparer.ComparisonOutcome.UNKNOWN)
				{
					throw ResourceText.CreateException("The criteria can't be compared!");
				}
				else if (type == SqlLogicalOperator.And)
				{
					if (compare == ValueComparer.ComparisonOutcome.GREATER)
					{
						return true;
					}
					else if (compare == ValueComparer.ComparisonOutcome.NORMAL)
					{
						ComparisonType left = current.GetOperator();
						ComparisonType right = previous.GetOperator();
						if (left == ComparisonType.BIGGER && right == ComparisonType.BIGGER_EQUAL)
						{
							return true;
						}
						else if (left == ComparisonType.BIGGER_EQUAL && right == ComparisonType.BIGGER)
						{
							return false;
						}
						else
						{
							return false;
						}
                    }
                    else
                    {
                        return false;
                    }
				}
				else if (type == SqlLogicalOperator.Or)
				{
					if (compare == ValueComparer.ComparisonOutcome.GREATER)
                    {
                        return false;
                    }
                    else if (compare == ValueComparer.ComparisonOutcome.NORMAL)
                    {
                        ComparisonType left = current.GetOperator();
                        ComparisonType right = previous.GetOperator();
                        if (left == ComparisonType.BIGGER && right == ComparisonType.BIGGER_EQUAL)
                        {
                            return false;
                        }
                        else if (left == ComparisonType.BIGGER_EQUAL && right == ComparisonType.BIGGER)
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return true;
                    }
                }
				else
				{
					throw ResourceText.CreateException("Not Supported!");
                }
            }
        }

	    sealed internal class SmallerCriteriaComparer : ValueComparer
		{
			public SmallerCriteriaComparer()
			{
				allowNumericComparison = true;
				allowDateComparison = true;
			}

			/// <summary>
			/// Mirror of the bigger comparer for upper bounds. Under AND a smaller current value,
			/// or equal values with current &lt; and previous &lt;=, replaces previous. Under OR a
			/// larger value, or equal values with current &lt;= and previous &lt;, does. Example
			/// under OR: a &lt; 3 then a &lt; 8 compares 8 with 3 as GREATER and keeps only a &lt;
			/// 8.
			/// </summary>
			public override bool Compare(SqlCriteria current, SqlCriteria previous, int dataType, SqlLogicalOperator type)
            {
				ValueComparer.ComparisonOutcome compare = this.CompareExpressions(current.GetRight(), previous.GetRight(), dataType);
				if (compare == ValueComparer.ComparisonOutcome.UNKNOWN)
				{
					throw ResourceText.CreateException("The criteria can't be compared!");
				}
				else if (type == SqlLogicalOperator.And)
				{
					if (compare == ValueComparer.ComparisonOutcome.GREATER)
					{
						return false;
					}
					else if (compare == ValueComparer.ComparisonOutcome.NORMAL)
					{
						ComparisonType left = current.GetOperator();
						ComparisonType right = previous.GetOperator();
						if (left == ComparisonType.SMALLER && right == ComparisonType.SMALLER_EQUAL)
						{
							return true;
						}
						else if (left == ComparisonType.SMALLER_EQUAL && right == ComparisonType.SMALLER)
						{
							return false;
						}
						else
						{
							return false;
						}
                    }
                    else
                    {
                        return true;
                    }
				}
                else if (type == SqlLogicalOperator.Or)
				{
					if (compare == ValueComparer.ComparisonOutcome.GREATER)
                    {
                        return true;
                    }
					else if(compare == ValueComparer.ComparisonOutcome.NORMAL)
                    {
                        ComparisonType left = current.GetOperator();
                        ComparisonType right = previous.GetOperator();
                        if (left == ComparisonType.SMALLER && right == ComparisonType.SMALLER_EQUAL)
                        {
                            return false;
                        }
                        else if (left == ComparisonType.SMALLER_EQUAL && right == ComparisonType.SMALLER)
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
				}
				else
				{
					throw ResourceText.CreateException("Not Supported!");
                }
            }
        }
	}

	/// <summary>
	/// Base for comparers that order two literal values. Each allow flag enables one family of type
	/// codes and defaults to false, so a subclass must turn on what it compares.
	/// </summary>
	abstract class ValueComparer
	{
		/// <summary>
		/// Sentinel meaning no known type; passing it asks CompareValues to infer a type from the
		/// values.
		/// </summary>
		internal const int UnknownDataType = -99;

		protected internal bool ignoreCase = false;
		protected internal bool allowStringComparison = false;
		protected internal bool allowBooleanComparison = false;
		protected internal bool allowNumericComparison = false;
		protected internal bool allowDateComparison = false;

		protected ValueComparer() { }

		public abstract bool Compare(SqlCriteria current, SqlCriteria previous, int dataType, SqlLogicalOperator logicalOperator);

		/// <summary>
		/// Convenience form that infers the type from the values and compares under AND semantics.
		/// </summary>
		public bool CompareCriteria(SqlCriteria current, SqlCriteria previous)
		{
			return Compare(current, previous, UnknownDataType, SqlLogicalOperator.And);
		}

		internal enum ComparisonOutcome
		{
			LOW = 0,
			NORMAL = 1,
			GREATER = 2,
			UNKNOWN = 3
		}

		/// <summary>
		/// Only two evaluatable value expressions are compared; anything else yields UNKNOWN.
		/// </summary>
		public ComparisonOutcome CompareExpressions(SqlExpression left, SqlExpression right, int dataType)
		{
			if (!(left is SqlValueExpression) || !(right is SqlValueExpression))
            {
                return ComparisonOutcome.UNKNOWN;
            }

			SqlValueExpression first = (SqlValueExpression)left;
			SqlValueExpression second = (SqlValueExpression)right;
			if (first.IsEvaluatable() && second.IsEvaluatable())
			{
				SqlValue firstValue = first.Evaluate();
				SqlValue secondValue = second.Evaluate();
				return CompareValues(firstValue, secondValue, dataType);
			}
			else
			{
				return ComparisonOutcome.UNKNOWN;
			}
		}

		/// <summary>
		/// A NULL on either side, an undeterminable common type, or an exception while converting
		/// values all yield UNKNOWN rather than propagating.
		/// </summary>
		public ComparisonOutcome CompareValues(SqlValue first, SqlValue second, int dataType)
		{
			if (first.GetValueType() == SqlValueType.NULL || second.GetValueType() == SqlValueType.NULL)
			{
				return ComparisonOutcome.UNKNOWN;
			}

			if (dataType == UnknownDataType)
			{
				dataType = GetCommonType(first, second);
			}

			if (dataType == UnknownDataType)
			{
				return ComparisonOutcome.UNKNOWN;
			}

            try
			{
				return CompareByType(first, second, dataType);
			}
            catch (Exception)
			{
				return ComparisonOutcome.UNKNOWN;
			}
        }

		/// <summary>
		/// Infers a type only when both values map to the same code. For example, two NUMBER
		/// literals both map to 7 and are then compared as decimals, while a number against a
		/// boolean gives UnknownDataType.
		/// </summary>
		public virtual int GetCommonType(SqlValue first, SqlValue second)
		{
			int firstType = this.GetValueTypeCode(first);
			if (firstType == UnknownDataType)
			{
				return UnknownDataType;
			}

			int secondType = GetValueTypeCode(second);
			return (firstType != secondType) ? UnknownDataType : firstType;
		}

		/// <summary>
		/// NUMBER and BOOLEAN values map to fixed codes. Otherwise the value's own data type is
		/// kept when it is 5, 6 or 17, a DATETIME value falls back to 6, and anything else is
		/// unknown.
		/// </summary>
		protected virtual int GetValueTypeCode(SqlValue sqlValue)
		{
			SqlValueType type = sqlValue.GetValueType();
			if (type == SqlValueType.NUMBER)
			{
				return 7;
			}
			else if (type == SqlValueType.BOOLEAN)
			{
				return 3;
			}

			int dataType = sqlValue.GetDataType();
			switch (dataType)
			{
				case 5:
				case 6:
				case 17:
					return dataType;
			}

			if (type == SqlValueType.DATETIME)
			{
				return 6;
			}

			return UnknownDataType;
		}

		/// <summary>
		/// Chooses a conversion by type code and compares the converted values; a branch whose
		/// allow flag is off, or an unlisted code, returns UNKNOWN.
		/// </summary>
		private ComparisonOutcome CompareByType(SqlValue first, SqlValue second, int dataType)
		{
			if (dataType == 11 || dataType == 10 || dataType == 14)
			{
				if (this.allowNumericComparison)
				{
					IComparable left = first.GetValueAsInt(0);
					IComparable right = second.GetValueAsInt(0);
					return ToOutcome(left.CompareTo(right));
				}
			}
			else if (dataType == 12)
			{
				if (this.allowNumericComparison)
				{
					IComparable left = first.GetValueAsLong(0L);
					IComparable right = second.GetValueAsLong(0L);
					return ToOutcome(left.CompareTo(right));
				}
			}
			else if (dataType == 8)
			{
				if (this.allowNumericComparison)
				{
					IComparable left = first.GetValueAsDouble(0.0);
					IComparable right = second.GetValueAsDouble(0.0);
					return ToOutcome(left.CompareTo(right));
				}
			}
			else if (dataType == 15)
			{
				if (this.allowNumericComparison)
				{
					IComparable left = first.GetValueAsFloat(0.0F);
					IComparable right = second.GetValueAsFloat(0.0F);
					return ToOutcome(left.CompareTo(right));
				}
			}
			else if (dataType == 7 || dataType == 21)
			{
				if (this.allowNumericComparison)
				{
					IComparable left = first.GetValueAsDecimal(StringHelper.DecimalZero);
					IComparable right = second.GetValueAsDecimal(StringHelper.DecimalZero);
					return ToOutcome(left.CompareTo(right));
				}
			}
			else if (dataType == 6 || dataType == 5 || dataType == 17)
			{
				if (this.allowDateComparison)
				{
					// A date that cannot be produced on either side makes the result UNKNOWN.
					DateValue left = first.GetValueAsDate(null);
					if (left != null)
					{
						DateValue right = second.GetValueAsDate(null);
						if (right != null)
						{
							return ToOutcome(left.CompareTo(right));
						}
					}

					return ComparisonOutcome.UNKNOWN;
				}
			}
			else if (dataType == 3)
			{
				// Both comparers above enable only the numeric and date families, so for them
				// boolean and string codes end as UNKNOWN and make Compare throw.
				if (this.allowBooleanComparison)
				{
					IComparable left = first.GetValueAsBool(false);
					IComparable right = second.GetValueAsBool(false);
					return ToOutcome(left.CompareTo(right));
				}
			}
			else if (dataType == 23 || dataType == 16)
			{
				if (this.allowStringComparison)
				{
					string left = first.GetValueAsString(null);
					string right = second.GetValueAsString(null);
					if (this.ignoreCase)
					{
						return ToOutcome(string.Compare(left, right));
					}
					else
					{
						return ToOutcome(string.Compare(left, right, true));
					}
				}
			}

			return ComparisonOutcome.UNKNOWN;
		}
		/// <summary>
		/// Maps a CompareTo sign to an outcome: positive means the first value is greater, negative
		/// means it is lower, and zero means equal.
		/// </summary>
		private static ComparisonOutcome ToOutcome(int result)
		{
			if (result > 0)
			{
				return ComparisonOutcome.GREATER;
			}
			if (result < 0)
			{
				return ComparisonOutcome.LOW;
			}
			return ComparisonOutcome.NORMAL;
		}
	}
}
