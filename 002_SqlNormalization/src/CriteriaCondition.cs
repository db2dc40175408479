/*
 * Turns one SQL comparison criterion into a node that can be evaluated in memory, and into SQL
 * text or key lookups that can be pushed to a source table. The constructor picks a nested
 * comparison strategy from the operator. Evaluate then hands that strategy the query context and
 * both operands, and CompareValues sends each value pair to it. BuildSqlCondition picks one of
 * three paths: a subquery becomes an IN list, key-batch conditions or inlined subquery SQL; a
 * literal IN list with a slicing tip becomes key batches; anything else is rewritten with scalar
 * values and mapped columns. On that last path, ResolveConstantResult and CreateKeyedSet also add
 * a known result and a key-based join set.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using EvdeFen.Sql;
namespace SqlNormalization
{
	/// <summary>
	/// Expression node for one comparison. It keeps the operator, the join and the optional flag,
	/// plus the strategy that runs the comparison.
	/// </summary>
	internal class CriteriaCondition : BinaryOperatorNode, IExpressionBase, IComparableValue
	{
		private readonly EvdeFen.Sql.ComparisonType comparisonType;
		private readonly CriteriaCondition.ComparisonStrategy strategy;
		private readonly EvdeFen.Sql.SqlJoin join;
        private readonly bool optional;
		/// <summary>
		/// True only for operators whose criteria may be rewritten by SubstituteScalarValues and
		/// MapColumns. It stays false for subquery comparisons, IS, IS NOT and unknown operators.
		/// </summary>
		private bool strategyApplied = false;

		public CriteriaCondition(SqlCriteria criteria, IExpressionBase parent, EvdeFen.Sql.SqlJoin sqlJoin, bool isOptional)
		: 
		base(criteria.GetOperatorAsString(), parent, criteria)
		{
            comparisonType = criteria.GetOperator();
			join = sqlJoin;
            optional = isOptional;
            // The subquery test runs first, so IN, DISTINCT FROM and NOT DISTINCT FROM against a
            // subquery use the set strategy and never reach the plain IN or DISTINCT branches
            // below.
            if (IsSubqueryComparison())
			{
				strategy = new CriteriaCondition.DistinctFromSetStrategy(GetComparisonType());
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.EQUAL))
			{
				strategy = new CriteriaCondition.EqualStrategy();
				strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.CONTAINS))
			{
				strategy = new CriteriaCondition.ContainsStrategy();
				strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.BIGGER))
			{
				strategy = new CriteriaCondition.GreaterThanStrategy();
				strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.BIGGER_EQUAL))
			{
                strategy = new CriteriaCondition.GreaterOrEqualStrategy();
                strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.SMALLER))
			{
                strategy = new CriteriaCondition.LessThanStrategy();
                strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.SMALLER_EQUAL))
			{
                strategy = new CriteriaCondition.LessOrEqualStrategy();
                strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.NOT_EQUAL))
			{
                strategy = new CriteriaCondition.NotEqualStrategy();
                strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.IS))
			{
				strategy = new CriteriaCondition.IsStrategy();
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.IS_NOT))
			{
				strategy = new CriteriaCondition.IsNotStrategy();
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.LIKE))
			{
				// A single backslash is the LIKE escape character; LikeStrategy uses it to keep
				// escaped wildcards literal.
				strategy = new CriteriaCondition.LikeStrategy("\\");
				strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.IN))
			{
				// With allowNulls false, a null on either side makes IN compare as Unknown.
				strategy = new CriteriaCondition.InStrategy(false);
				strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.NOT_IN))
			{
				strategy = new CriteriaCondition.NotInStrategy();
				strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.FALSE))
			{
                strategy = new CriteriaCondition.FalseStrategy();
                strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.DISTINCT_FROM))
			{
				strategy = new CriteriaCondition.DistinctFromStrategy();
				strategyApplied = true;
				return;
            }
            if (comparisonType.Equals(EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM))
			{
                strategy = new CriteriaCondition.NotDistinctFromStrategy();
                strategyApplied = true;
				return;
            }
            // Any operator not matched above compares as Unknown and leaves strategyApplied false.
            strategy = new UnknownStrategy();
		}

		public bool IsStrategyApplied()
		{
			return strategyApplied;
		}

		public override SqlJoin GetJoin()
		{
			return join;
		}

		public EvdeFen.Sql.ComparisonType GetComparisonType()
		{
			return comparisonType;
		}

		/// <summary>
		/// True only when the right side of the criterion is a subquery and the operator is IN, NOT
		/// DISTINCT FROM or DISTINCT FROM.
		/// </summary>
		public bool IsSubqueryComparison()
		{
            return GetSqlNode() is SqlCriteria && ((SqlCriteria)GetSqlNode()).GetRight() is SqlSubQueryExpression && (comparisonType.Equals(EvdeFen.Sql.ComparisonType.IN) || comparisonType.Equals(EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM) || comparisonType.Equals(EvdeFen.Sql.ComparisonType.DISTINCT_FROM));
        }

		public bool IsInOperator()
		{
			return comparisonType == EvdeFen.Sql.ComparisonType.IN;
		}

		public bool IsIsOperator()
		{
			return comparisonType == EvdeFen.Sql.ComparisonType.IS;
		}

		/// <summary>
		/// The strategy is initialized after the base evaluation, so it sees the operands in their
		/// evaluated state. If either operand holds a nested item and this node has no join and is
		/// not optional, the node is fixed to True rather than compared.
		/// </summary>
		public override void Evaluate(IQueryContext context)
		{
            base.Evaluate(context);
			strategy.Initialize(context, GetLeftOperand(), base.GetRightOperand());
			if ((GetLeftOperand().HasNestedItem() || base.GetRightOperand().HasNestedItem()) && (!HasJoin() && !IsOptional()))
			{
                SetConstantResult(ResultState.True);
            }
		}

		public override bool IsComplete()
		{
			return true;
		}

		/// <summary>
		/// Children of every child row are resolved first; the base class then resolves this node.
		/// </summary>
		public override void ResolveChildren()
		{
			using (ItemEnumerator<IOperand> enumerator = GetChildRows().GetItemEnumerator())
			{
				while (enumerator.MoveNext())
				{
					IOperand current = enumerator.Current;

					current.ResolveChildren();
				}
			}
			base.ResolveChildren();
		}

		public override bool IsOptional()
		{
			return base.IsOptional() || optional;
		}

		public override bool HasJoin()
		{
			return join != null || base.HasJoin();
		}

		/// <summary>
		/// Returns null when there is no join or the join has no table.
		/// </summary>
		public override string GetTableAlias()
		{
			return (join != null) ? ((join.GetTable() != null) ? join.GetTable().GetAlias() : null) : null;
		}

		/// <summary>
		/// Returns the condition set for one table. The known result starts as true when the
		/// condition is not pushed, and as null (still to be found) when it is. An IS comparison
		/// whose table is not in tables is un-pushed first, so it is kept as true rather than sent
		/// down.
		/// </summary>
		internal ConditionSet BuildSqlCondition(SqlQueryAnalyzer analyzer, bool pushed, EvdeFen.Sql.SqlTable table, ColumnSortedStore columnStore, RowHashSet scalarOperands, IQueryContext context, bool option, HashSet<EvdeFen.Sql.SqlTable> tables)
		{
			bool? flag = new bool?(true);
			if (pushed && IsIsOperator() && tables != null && !tables.Contains(table))
			{
				pushed = false;
			}
			if (!pushed)
			{
				flag = new bool?(true);
			}
			else
			{
				flag = null;
			}
			bool? flag2 = flag;

			if (this.IsSubqueryComparison())
			{
				IOperand leftOperand = this.GetLeftOperand();
				IOperand rightOperand = base.GetRightOperand();

				// Single-column subquery whose left side is a column of this table.
				if (rightOperand is SubQueryCursor && leftOperand is IJoinCondition)
				{
					if (StringComparisons.EqualsIgnoreCase(((IJoinCondition)leftOperand).GetTable().GetAlias(), table.GetAlias()))
					{
						// Once pushed, if the analyzer already has an evaluation, the node is
						// fixed to True and control falls to the generic path.
						if (pushed && analyzer.HasEvaluation())
						{
							SetConstantResult(ResultState.True);
						}
						else
						{
							// Only conditions not referenced by WHERE elements are rewritten here.
							// They are marked pushed, with the known result unresolved.
							if (!IsReferencedIn(analyzer.GetElements(OperationRank.Where)))
							{
								pushed = true;
								flag2 = null;
								SqlExpression[] list = new SqlExpression[]
								{
									((SqlCriteria)GetSqlNode()).GetLeft()
								};
								SqlExpression[] array = list;
								string sql = null;

								object tip = analyzer.GetExecutionTip(GetSqlNode());
								var slicingMode = tip as SlicingMode;

								// With a slicing tip, the subquery's key rows are taken while
								// fetching is disabled. Fetching is turned back on in finally even
								// if building fails. If there are no key rows, sql stays null and
								// the IN (NULL) fallback below applies.
								if (slicingMode != null && slicingMode.HasMode())
								{
									((SubQueryCursor)rightOperand).DisableFetch();

									try
									{
										var keyRows = ((SubQueryCursor)rightOperand).TakeKeyExpressions(option);
										ConditionSet conditionSet = BuildKeyConditions(slicingMode, array, keyRows, pushed, flag2);
										if (conditionSet != null)
										{
											return conditionSet;
										}
									}
									finally
									{
										((SubQueryCursor)rightOperand).EnableFetch();
									}
								}
								else
								{
									sql = ((SubQueryCursor)rightOperand).GetSqlText(option);
								}

								// An empty or unavailable subquery becomes "left IN (NULL)", whose
								// known result is false.
								if (sql == null)
								{
									flag2 = new bool?(false);
									sql = "IN (NULL)";
								}
								SqlTextBuilder text = new SqlTextBuilder();
								// The output reads "<left expression> <subquery sql>", for example
								// "t.id IN (SELECT ...)".
								text.Append(EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildExpr(array[0]));
								text.Append(" ").Append(sql);

								return new ConditionSet(pushed, text.ToString(), flag2, null);
							}
						}
					}
				}
				else if (rightOperand is MultiColumnSubQueryCursor && leftOperand is InTargetList)
				{
					if (pushed && analyzer.HasEvaluation())
					{
						SetConstantResult(ResultState.True);
					}
					else
					{
						if (!IsReferencedIn(analyzer.GetElements(OperationRank.Where)))
						{
							pushed = true;
							flag2 = null;
							SqlExpression[] array = ((InTargetList)leftOperand).ToExpressions(ExecModel.GetTracer((IDataStatement)context.GetStatementSource()));

							if (array != null)
							{
								((SubQueryCursor)rightOperand).DisableFetch();

								try
								{
									var keyRows = ((SubQueryCursor)rightOperand).TakeKeyExpressions(option);

									// Size -1 never equals a batch count, so every key row goes
									// into one IN condition.
									SlicingMode mode = new SlicingMode(SlicingMode.RestrictionKind.Rows, -1);
									ConditionSet conditionSet = BuildKeyConditions(mode, array, keyRows, pushed, flag2);
									if (conditionSet != null)
									{
										return conditionSet;
									}
								}
								finally
								{
									((SubQueryCursor)rightOperand).EnableFetch();
								}
							}

							// Reached when no key conditions could be built. The result is known
							// false, and control falls through to the generic path with pushed
							// set.
							flag2 = new bool?(false);
						}
					}
				}
			}
			else if (this.IsInOperator() && this.GetLeftOperand() is IJoinCondition && StringComparisons.EqualsIgnoreCase(((IJoinCondition)this.GetLeftOperand()).GetTable().GetAlias(), table.GetAlias()))
			{
				object tip = analyzer.GetExecutionTip(GetSqlNode());
				var slicingMode = tip as SlicingMode;

				if (slicingMode != null && slicingMode.HasMode())
				{
					SqlExpression left = ((SqlCriteria)GetSqlNode()).GetLeft();
					SqlExpression right = ((SqlCriteria)GetSqlNode()).GetRight();
					if (right is SqlExpressionList)
					{
						SqlExpression[] list = new SqlExpression[]
						{
							left
						};
						SqlExpression[] array = list;
						SqlExpression[] exprList = ((SqlExpressionList)right).GetExprList();
						var keyRows = new ItemCollection<ItemCollection<SqlExpression>>();

						foreach (SqlExpression item in exprList)
						{
							var row = new ItemCollection<SqlExpression>();
							row.Add(item);
							keyRows.Add(row);
						}
						ConditionSet conditionSet = BuildKeyConditions(slicingMode, array, keyRows, pushed, flag2);
						if (conditionSet != null)
						{
							return conditionSet;
						}
					}
				}
			}

			// Generic path: used when the paths above returned nothing.
			SqlCriteria criteria = (SqlCriteria)this.GetSqlNode();
			bool value = false;
			// Only unpushed, strategy-backed conditions are rewritten. Any change to the criteria
			// marks the condition pushed. A null result, which comes from a null scalar subquery
			// value, makes the known result false.
			if (!pushed && this.IsStrategyApplied())
			{
				criteria = this.SubstituteScalarValues(criteria, scalarOperands);
				criteria = this.MapColumns(criteria, columnStore);
				if (criteria != this.GetSqlNode())
				{
					pushed = true;
					if (criteria != null)
					{
						criteria.GetOperator();
						// Records whether the rewritten criterion is an IN, and passes that flag
						// to the ConditionSet.
						value = (criteria.GetOperator() == EvdeFen.Sql.ComparisonType.IN);
					}
					if (criteria != null)
					{
						flag2 = null;
					}
					else
					{
						flag2 = new bool?(false);
					}
				}
			}
			var result = this.ResolveConstantResult(flag2, table, context);
			// No keyed set is built when the condition is already known to be true.
			KeyedSet keyedSet = (result != null && result.Equals(true)) ? null : this.CreateKeyedSet(table, columnStore, context);
			return new ConditionSet(pushed, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(criteria), result, keyedSet, value);
        }

		/// <summary>
		/// A known value that is passed in is returned unchanged. Otherwise the comparison is
		/// evaluated now when both operands are constants and neither is a subquery; an exception
		/// leaves the result null.
		/// </summary>
		private bool? ResolveConstantResult(bool? known, EvdeFen.Sql.SqlTable table, IQueryContext context)
		{
			if (known != null)
			{
				return known;
			}
			var leftOperand = this.GetLeftOperand();
			var rightOperand = base.GetRightOperand();
			IJoinCondition column = null;
			if (rightOperand.IsConstant() && leftOperand.IsConstant() && !(rightOperand is SubQueryExpressionBase) && !(leftOperand is SubQueryExpressionBase))
			{
				try
				{
					IValueNode resultValue = this.GetResultValue(null);

					known = new bool?(resultValue == ResultState.True);
				}
				catch (Exception)
				{
				}
			}
			else if (rightOperand.IsConstant() && rightOperand is IJoinCondition)
			{
				column = (IJoinCondition)rightOperand;
			}
			else if (leftOperand.IsConstant() && leftOperand is IJoinCondition)
			{
				column = (IJoinCondition)leftOperand;
			}
			if (column != null)
			{
				TimeSpanSlicing slicing = context.GetContext().GetJoinInfo(table);
				if (slicing != null)
				{
					SqlExpression sqlExpression = column.GetExpression();
					if (slicing.ContainsCondition(sqlExpression))
					{
						// A >= comparison where the slicing's left side is empty, or a <= where
						// its right side is empty, is taken as known true. Such a node is also
						// fixed to True.
						bool flag = (this.GetComparisonType() == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL && slicing.IsLeftEmpty()) || (this.GetComparisonType() == EvdeFen.Sql.ComparisonType.SMALLER_EQUAL && slicing.IsRightEmpty());
						if (flag)
						{
							known = new bool?(true);
							this.SetConstantResult(ResultState.True);
						}
					}
				}
			}
			return known;
		}

		/// <summary>
		/// Replaces any scalar-subquery operand listed in scalarOperands with its computed value as
		/// a literal. Returns null if such a value is null. If nothing is replaced, the same
		/// criteria object comes back, and the caller uses that identity to detect change.
		/// </summary>
		private SqlCriteria SubstituteScalarValues(EvdeFen.Sql.SqlCriteria criteria, RowHashSet scalarOperands)
		{
			SqlExpression sqlExpression = criteria.GetLeft();
			SqlExpression sqlExpression2 = criteria.GetRight();
			EvdeFen.Sql.ComparisonType operatorType = criteria.GetOperator();
			IOperand leftOperand = this.GetLeftOperand();
			if (scalarOperands.Contains(leftOperand) && leftOperand is ScalarSubQuery)
			{
				IValueNode leftValue = leftOperand.GetResultValue(null);
				if (leftValue.IsNull())
				{
					return null;
				}
				sqlExpression = new SqlValueExpression(new SqlValue(leftValue.GetSentinel(), leftValue.GetValue(), null));
				// Clearing criteria forces a new SqlCriteria to be built from the updated sides.
				criteria = null;
			}
			var rightOperand = base.GetRightOperand();
			if (scalarOperands.Contains(rightOperand) && rightOperand is ScalarSubQuery)
			{
				IValueNode rightValue = rightOperand.GetResultValue(null);
				if (rightValue.IsNull())
				{
					return null;
				}
				sqlExpression2 = new SqlValueExpression(new SqlValue(rightValue.GetSentinel(), rightValue.GetValue(), null));
				criteria = null;
			}
			return (criteria != null) ? criteria : new SqlCriteria(sqlExpression, operatorType, sqlExpression2);
		}

		/// <summary>
		/// Rewrites both sides into columns from columnStore. If either side cannot be mapped, the
		/// original criteria is returned whole, so there is no partial mapping.
		/// </summary>
		private SqlCriteria MapColumns(EvdeFen.Sql.SqlCriteria criteria, ColumnSortedStore columnStore)
		{
			if (criteria == null)
			{
				return null;
			}
			if (columnStore == null || columnStore.GetCount() == 0)
			{
				return criteria;
			}
			SqlExpression sqlExpression = this.MapOperand(this.GetLeftOperand(), criteria.GetLeft(), columnStore);
			if (sqlExpression == null)
			{
				return criteria;
			}
			SqlExpression sqlExpression2 = this.MapOperand(base.GetRightOperand(), criteria.GetRight(), columnStore);
			if (sqlExpression2 == null)
			{
				return criteria;
			}
			return new SqlCriteria(sqlExpression, criteria.GetOperator(), sqlExpression2);
		}

		/// <summary>
		/// A non-constant column maps only if columnStore has it; it is rebuilt as a column of the
		/// mapped table. Constant columns and constant target lists keep their expression. Anything
		/// else cannot be mapped and yields null.
		/// </summary>
		private SqlExpression MapOperand(IOperand operand, SqlExpression expression, ColumnSortedStore columnStore)
		{
			if (operand is IJoinCondition)
			{
				if (!operand.IsConstant())
				{
					IJoinCondition column = (IJoinCondition)operand;
					if (!columnStore.ContainsKey(column))
					{
						return null;
					}
					IJoinCondition mapped = columnStore.GetMapped(column);
					return new SqlGeneralColumn(mapped.GetTable(), mapped.GetColumnName());
				}
				else
				{
					return expression;
				}
			}
			else
			{
				if (operand is InTargetList && operand.IsConstant())
				{
					return expression;
				}
				return null;
			}
		}

		private void AddInCondition(ItemCollection<ConditionItem> items, ItemCollection<ItemCollection<SqlExpression>> keyRows, SqlExpression[] columns, bool pushed, bool? known)
		{
			SqlCriteria sqlCriteria = EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(CriteriaCondition.CreateInCriteria(columns, keyRows));
			items.Add(new ConditionItem(pushed, sqlCriteria, known, true, null));
		}

		/// <summary>
		/// With one column the result is "c IN (v1, v2)". With several, each key row becomes a
		/// tuple: "(c1, c2) IN ((a, b), (x, y))".
		/// </summary>
		private static SqlCriteria CreateInCriteria(SqlExpression[] columns, ItemCollection<ItemCollection<SqlExpression>> keyRows)
		{
			bool flag = columns.Length > 1;
			SqlExpression[] array = new SqlExpression[keyRows.GetCount()];
			for (int i = 0; i < keyRows.GetCount(); i++)
			{
				var row = keyRows.ItemAt(i);
				if (flag)
				{
					SqlExpression[] list = row.ToArrayOf(typeof(SqlExpression));
					array[i] = new SqlExpressionList(list);
				}
				else
				{
					array[i] = row.ItemAt(0);
				}
			}
			SqlExpression sqlExpression;
			if (flag)
			{
				sqlExpression = new SqlExpressionList(columns);
			}
			else
			{
				sqlExpression = columns[0];
			}
			SqlExpression sqlExpression2 = new SqlExpressionList(array);
			return new SqlCriteria(sqlExpression, EvdeFen.Sql.ComparisonType.IN, sqlExpression2);
		}

		/// <summary>
		/// Returns null when there are no key rows, so callers fall back. Row-based modes cut the
		/// keys into IN batches of mode size. For example, 5 keys with size 2 give IN(k1,k2),
		/// IN(k3,k4), IN(k5). Other modes give one condition per key row, made of column = value
		/// terms joined with AND.
		/// </summary>
		private ConditionSet BuildKeyConditions(SlicingMode mode, SqlExpression[] columns, ItemCollection<ItemCollection<SqlExpression>> keyRows, bool pushed, bool? known)
		{
			if (keyRows == null || keyRows.IsEmpty())
			{
				return null;
			}
			var items = new ItemCollection<ConditionItem>();
			var flag = mode.IsCountBased();
			if (mode.IsRowBased())
			{
				var batch = new ItemCollection<ItemCollection<SqlExpression>>();
				using (ItemEnumerator<ItemCollection<SqlExpression>> enumerator = keyRows.GetItemEnumerator())
				{
					while (enumerator.MoveNext())
					{
						var row = enumerator.Current;
						batch.Add(row);
						if (batch.GetCount() == mode.GetSize())
						{
							this.AddInCondition(items, batch, columns, pushed, known);
							batch.Clear();
						}
					}
				}
				// Flushes the final partial batch.
				if (!batch.IsEmpty())
				{
					this.AddInCondition(items, batch, columns, pushed, known);
				}
			}
			else
			{
				using (ItemEnumerator<ItemCollection<SqlExpression>> enumerator = keyRows.GetItemEnumerator())
				{
					while (enumerator.MoveNext())
					{
						var row = enumerator.Current;
						SqlExpression right = row.ItemAt(0);
						SqlExpression left = columns[0];
						SqlConditionNode left2 = new SqlCriteria(left, EvdeFen.Sql.ComparisonType.EQUAL, right);
						// Each value in the row is paired with the column at the same index, so a
						// row must not hold more values than there are columns.
						for (int i = 1; i < row.GetCount(); i++)
						{
							right = row.ItemAt(i);
							left = columns[i];
							SqlCriteria right2 = new SqlCriteria(left, EvdeFen.Sql.ComparisonType.EQUAL, right);
							left2 = new SqlCondition(left2, EvdeFen.Sql.SqlLogicalOperator.And, right2);
						}
						items.Add(new ConditionItem(pushed, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(left2), known, true, null));
					}
				}
			}
			// The set is flagged only for count-based modes with unlimited size (-1) or a size
			// above one.
			bool flag2 = flag && (mode.GetSize() == -1 || mode.GetSize() > 1);
			return new ConditionSet(items, flag2);
		}

		/// <summary>
		/// Builds a key-based join set only when the table is allowed and both operands are join
		/// columns with one constant, non-subquery side. The other side is the key column, and
		/// range operators also attach matching slicing info.
		/// </summary>
		private KeyedSet CreateKeyedSet(EvdeFen.Sql.SqlTable table, ColumnSortedStore columnStore, IQueryContext context)
		{
			if (!context.GetContext().IsTableAllowed(table))
			{
				return null;
			}
			IJoinCondition constant = null;
			IJoinCondition column = null;
			if (this.GetLeftOperand() is IJoinCondition && base.GetRightOperand() is IJoinCondition)
			{
				var leftColumn = (IJoinCondition)this.GetLeftOperand();
				var rightColumn = (IJoinCondition)base.GetRightOperand();
				if (rightColumn.IsConstant() && !(rightColumn is SubQueryExpressionBase))
				{
					column = leftColumn;
					constant = rightColumn;
				}
				else if (leftColumn.IsConstant() && !(leftColumn is SubQueryExpressionBase))
				{
					column = rightColumn;
					constant = leftColumn;
				}
			}
			if (constant == null)
			{
				return null;
			}
			TimeSpanSlicing slicing = (this.IsRangeComparison(this.GetComparisonType())) ? this.FindSlicing(this.GetComparisonType(), table, column, constant, context) : null;
			return CriteriaCondition.CreateJoinCondition(column, constant, columnStore, context, this.GetComparisonType(), slicing);
		}

		/// <summary>
		/// The constant becomes a KeyMatch with the comparison. The column is swapped for its
		/// mapped column when columnStore has one. With slicing, the key is a ConstantRef
		/// registered with the slicing; BIGGER and BIGGER_EQUAL register it with true, and the
		/// other range operators with false.
		/// </summary>
		internal static KeyedSet CreateJoinCondition(IJoinCondition column, IJoinCondition constant, ColumnSortedStore columnStore, IQueryContext context, EvdeFen.Sql.ComparisonType comparison, TimeSpanSlicing slicing)
		{
			MasterKey dimension = new MasterKey(constant, context.GetEventSink());
			KeyMatch leftNode = new KeyMatch(dimension, comparison, ConditionKind.Simple);
			TermGroup terms = new TermGroup();
			terms.Add(leftNode);
			if (columnStore != null && columnStore.ContainsKey(column))
			{
				column = columnStore.GetMapped(column);
			}
			MasterKey key;
			if (slicing != null)
			{
				ConstantRef constantRef = new ConstantRef(column, context.GetEventSink());
				slicing.AddExpressions(constantRef, (comparison == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL) || (comparison == EvdeFen.Sql.ComparisonType.BIGGER));
				key = constantRef;
			}
			else
			{
				key = new MasterKey(column, context.GetEventSink());
			}
			ConditionTree tree = new ConditionTree(key, terms);
			return new KeyedSet(key, tree, context);
		}

		protected override IValueNode CompareValues(IValueNode left, IValueNode right)
		{
			return strategy.Compare(left, right);
		}

		protected override IValueNode CompareOperands(IValueNode left, IValueNode right)
		{
			return this.CompareValues(left, right);
		}

		/// <summary>
		/// Slicing is returned only for a column of this table. A greater-than comparison also
		/// requires the column to match the lower bound name. A less-than comparison requires a
		/// match with the other name compared here.
		/// </summary>
		private TimeSpanSlicing FindSlicing(EvdeFen.Sql.ComparisonType comparison, EvdeFen.Sql.SqlTable table, IJoinCondition column, IJoinCondition constant, IQueryContext context)
		{
			if (column == null || constant == null)
			{
				return null;
			}
			if (!StringComparisons.EqualsIgnoreCase(column.GetTable().GetAlias(), table.GetAlias()))
			{
				return null;
			}
			TimeSpanSlicing slicing = context.GetContext().GetJoinInfo(table);
			if (slicing == null)
			{
				return null;
			}
			bool flag = (comparison == EvdeFen.Sql.ComparisonType.BIGGER || comparison == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL) && StringComparisons.EqualsIgnoreCase(slicing.GetLowerBound(), column.GetColumnName());
			if (flag)
			{
				return slicing;
			}
			bool flag2 = (comparison == EvdeFen.Sql.ComparisonType.SMALLER || comparison == EvdeFen.Sql.ComparisonType.SMALLER_EQUAL) && StringComparisons.EqualsIgnoreCase(slicing.IsRowBased(), column.GetColumnName());
			if (flag2)
			{
				return slicing;
			}
			return null;
		}

		private bool IsRangeComparison(EvdeFen.Sql.ComparisonType comparison)
		{
			return comparison == EvdeFen.Sql.ComparisonType.BIGGER_EQUAL || comparison == EvdeFen.Sql.ComparisonType.BIGGER || comparison == EvdeFen.Sql.ComparisonType.SMALLER_EQUAL || comparison == EvdeFen.Sql.ComparisonType.SMALLER;
		}

		/// <summary>
		/// Regex metacharacters escaped before wildcard translation. Backslash is not in the set,
		/// so the LIKE escape character survives for ReplaceWildcard to find.
		/// </summary>
		private static Regex RegexSpecialChars = new Regex("[\\{\\}\\(\\)\\[\\]\\.\\+\\*\\?\\^\\$\\|]");

		/// <summary>
		/// Base for the operator strategies. Initialize must run before Compare, since Compare and
		/// some subclasses use the stored context.
		/// </summary>
		private abstract class ComparisonStrategy
		{
            protected IQueryContext GetContext()
			{
				return this.context;
			}

			protected virtual bool IsNullOperand(IValueNode left, IValueNode right)
			{
				return left.IsNull() || right.IsNull();
			}

            /// <summary>
            /// Any null operand, as defined by IsNullOperand, yields Unknown before any comparison.
            /// On the first non-null call, it decides once whether to run comparisons with the
            /// context set active. That happens when one value has sentinel 5 and the opposite
            /// operand is constant.
            /// </summary>
            public EmptyResult Compare(IValueNode left, IValueNode right)
			{
				if (this.IsNullOperand(left, right))
				{
					return ResultState.Unknown;
				}
				if (this.pendingCheck)
				{
					this.switchActive = ((left.GetSentinel() == 5 && this.operandConstant[1]) || (right.GetSentinel() == 5 && this.operandConstant[0]));
					this.pendingCheck = false;
				}
				if (this.switchActive)
				{
					bool wasActive = this.context.IsActive();
					this.context.SetActive(this.switchActive);
					EmptyResult result;
					try
					{
						result = this.CompareResult(left, right, this.context);
					}
					finally
					{
						// Restores the context's previous active state even if the comparison
						// throws.
						this.context.SetActive(wasActive);
					}
					return result;
				}
				return this.CompareResult(left, right, this.context);
			}

            /// <summary>
            /// The context is stored before OnInitialize, because LikeStrategy and ContainsStrategy
            /// read it there. Operand constness is recorded for Compare's one-time check.
            /// </summary>
            public void Initialize(IQueryContext queryContext, IOperand left, IOperand right)
			{
				this.context = queryContext;
				this.OnInitialize(left, right);
				this.operandConstant[0] = left.IsConstant();
				this.operandConstant[1] = right.IsConstant();
			}

			public virtual void OnInitialize(IOperand left, IOperand right)
			{
			}

            protected IQueryContext context
			{
				get;
				set;
			}

			private readonly bool[] operandConstant = new bool[2];

            private bool switchActive
			{
				get;
				set;
			}

            protected abstract ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext);

			private bool pendingCheck = true;
		}

		private sealed class GreaterThanStrategy : CriteriaCondition.ComparisonStrategy
		{
            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
                return (left.CompareWith(right, queryContext) > 0) ? ResultState.True : ResultState.False;
            }
        }

		private sealed class GreaterOrEqualStrategy : CriteriaCondition.ComparisonStrategy
		{
            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
                return (left.CompareWith(right, queryContext) >= 0) ? ResultState.True : ResultState.False;
            }
        }

		private class EqualStrategy : CriteriaCondition.ComparisonStrategy
		{
            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
                return (left.CompareWith(right, queryContext) == 0) ? ResultState.True : ResultState.False;
            }
        }

		private class NotEqualStrategy : CriteriaCondition.ComparisonStrategy
		{
            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
                return (left.CompareWith(right, queryContext) == 0) ? ResultState.False : ResultState.True;
            }
        }

		private sealed class LessThanStrategy : CriteriaCondition.ComparisonStrategy
		{
            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
                return (left.CompareWith(right, queryContext) < 0) ? ResultState.True : ResultState.False;
            }
        }

		private sealed class LessOrEqualStrategy : CriteriaCondition.ComparisonStrategy
		{
            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
                return (left.CompareWith(right, queryContext) <= 0) ? ResultState.True : ResultState.False;
            }
        }

		/// <summary>
		/// IS compares like equality, but nulls are compared instead of short-circuiting to
		/// Unknown.
		/// </summary>
		private sealed class IsStrategy : CriteriaCondition.EqualStrategy
		{
			protected override bool IsNullOperand(IValueNode left, IValueNode right)
			{
				return false;
			}
		}

		/// <summary>
		/// IS NOT inverts equality and likewise compares nulls directly.
		/// </summary>
		private sealed class IsNotStrategy : CriteriaCondition.NotEqualStrategy
		{
			protected override bool IsNullOperand(IValueNode left, IValueNode right)
			{
				return false;
			}
		}

		/// <summary>
		/// Implements LIKE by translating the pattern into an anchored regular expression. For
		/// example, 'a_[bc]%' becomes ^a.[bc].*$.
		/// </summary>
		private sealed class LikeStrategy : CriteriaCondition.ComparisonStrategy
		{
            public LikeStrategy(string escapeText)
			{
                escape = escapeText;
            }

			private string EscapeRegex(string text)
			{
				return CriteriaCondition.RegexSpecialChars.Replace(text, "\\$0");
			}

			/// <summary>
			/// Finds the first escape+wildcard pair and counts the run of escape characters ending
			/// at it. An odd count means the wildcard is escaped. The text before the pair is
			/// translated, the pair becomes a literal wildcard, and the rest is handled
			/// recursively. For example, a\%b% gives a%b.* . An even count, such as \\%, or no pair
			/// at all, replaces every wildcard.
			/// </summary>
			private string ReplaceWildcard(string text, string wildcard, string replacement)
			{
				int num = 0;
				int num2 = text.IndexOf(this.escape + wildcard);
				for (int i = num2; i >= 0; i--)
				{
					if (!StringSlicer.Slice(text, i, i + 1).Equals(this.escape))
					{
						break;
					}
					num++;
				}
				string result;
				if (num % 2 > 0)
				{
					string head = StringSlicer.Slice(text, 0, num2);
					string tail = this.ReplaceWildcard(StringSlicer.Slice(text, num2 + 2), wildcard, replacement);
					result = (head.Replace(wildcard, replacement) + wildcard + tail);
				}
				else
				{
					result = text.Replace(wildcard, replacement);
				}
				return result;
			}

			/// <summary>
			/// Metacharacters are escaped first, so the ".*" and "." inserted for % and _ stay
			/// live. Escaped brackets and caret are then turned back into regex syntax, so bracket
			/// expressions like [bc] act as character classes.
			/// </summary>
			private string ToRegexPattern(string text)
			{
				text = this.EscapeRegex(text);
				text = this.ReplaceWildcard(text, "%", ".*");
				text = this.ReplaceWildcard(text, "_", ".");
				text = text.Replace(this.escape + "[", "[");
				text = text.Replace(this.escape + "]", "]");
				text = text.Replace(this.escape + "^", "^");
				return "^" + text + "$";
			}

            /// <summary>
            /// A constant pattern is compiled once here. A non-constant pattern is rebuilt on each
            /// comparison.
            /// </summary>
            public override void OnInitialize(IOperand left, IOperand right)
			{
                if (right.IsConstant())
				{
                    IValueNode patternValue = right.GetResultValue(null);
                    this.BuildRegex(patternValue);
                    this.isPrecompiled = true;
                }
            }

			/// <summary>
			/// A null pattern clears Pattern, so the comparison gives Unknown. Case-insensitive
			/// contexts add IgnoreCase, and Singleline lets .* span newlines.
			/// </summary>
			private void BuildRegex(IValueNode patternValue)
			{
				if (patternValue == null || patternValue.IsNull())
				{
					this.Pattern = null;
					return;
				}
				string pattern = patternValue.GetValue().ToString();
				string pattern2 = this.ToRegexPattern(pattern);
				RegexOptions regexOptions = RegexOptions.Singleline;
				if (GetContext().IsCaseInsensitive())
				{
					regexOptions |= RegexOptions.IgnoreCase;
				}
				this.Pattern = new Regex(pattern2, regexOptions);
			}

			/// <summary>
			/// Only a null left value short-circuits. A null pattern is handled through Pattern
			/// being null.
			/// </summary>
			protected override bool IsNullOperand(IValueNode left, IValueNode right)
			{
				return left.IsNull();
			}

            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				if (!this.isPrecompiled)
				{
					this.BuildRegex(right);
				}
				if (this.Pattern == null)
				{
					return ResultState.Unknown;
				}
				return this.Pattern.IsMatch(left.GetValue().ToString()) ? ResultState.True : ResultState.False;
			}

            private Regex Pattern
			{
				get;
				set;
			}

			private readonly string escape;

			private bool isPrecompiled;
		}

		private sealed class FalseStrategy : CriteriaCondition.ComparisonStrategy
		{
			protected override bool IsNullOperand(IValueNode left, IValueNode right)
			{
				return false;
			}

			protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				return ResultState.False;
			}
		}

        /// <summary>
        /// Membership test. The right value must be a ClauseBuilder holding the left value; any
        /// other right value gives False.
        /// </summary>
        private class InStrategy : CriteriaCondition.ComparisonStrategy
		{
            public InStrategy(bool allowNulls)
			{
                this.allowNulls = allowNulls;
            }

            protected override bool IsNullOperand(IValueNode left, IValueNode right)
			{
                return !this.allowNulls && base.IsNullOperand(left, right);
            }

			protected virtual bool MatchMember(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				return right is ClauseBuilder && ((ClauseBuilder)right).ContainsValue(left, queryContext);
			}

            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
                return this.MatchMember(left, right, queryContext) ? ResultState.True : ResultState.False;
            }

            private readonly bool allowNulls;
        }

        /// <summary>
        /// Used for subquery comparisons. Nulls are compared for DISTINCT FROM and NOT DISTINCT
        /// FROM but give Unknown for IN. Membership is looked up in a key set, and the result is
        /// inverted only for DISTINCT FROM.
        /// </summary>
        private sealed class DistinctFromSetStrategy : CriteriaCondition.InStrategy
		{
            public DistinctFromSetStrategy(EvdeFen.Sql.ComparisonType comparison) : base(comparison.Equals(EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM) || comparison.Equals(EvdeFen.Sql.ComparisonType.DISTINCT_FROM))
			{
				this.negate = comparison.Equals(EvdeFen.Sql.ComparisonType.DISTINCT_FROM);
			}

            protected override bool MatchMember(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				return this.negate != ((KeySet)right).ContainsKeyValue(left);
			}

            private readonly bool negate;
        }

		/// <summary>
		/// Nulls are always compared. A non-set right value is matched by CompareWith returning 0,
		/// so a scalar also works.
		/// </summary>
		private class NotDistinctFromStrategy : CriteriaCondition.InStrategy
		{
            public NotDistinctFromStrategy() : base(true)
			{
            }

            protected override bool IsNullOperand(IValueNode left, IValueNode right)
			{
				return false;
			}

            protected override bool MatchMember(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				if (right is ClauseBuilder)
				{
					return base.MatchMember(left, right, queryContext);
				}
				return left.CompareWith(right, queryContext) == 0;
			}
		}

		/// <summary>
		/// Inverts NOT DISTINCT FROM, so only a True match gives False.
		/// </summary>
		private sealed class DistinctFromStrategy : CriteriaCondition.NotDistinctFromStrategy
		{
            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				return (base.CompareResult(left, right, queryContext) == ResultState.True) ? ResultState.False : ResultState.True;
			}
        }

		/// <summary>
		/// Inverts membership. Nulls give Unknown because allowNulls is false.
		/// </summary>
		private sealed class NotInStrategy : CriteriaCondition.InStrategy
		{
            public NotInStrategy() : base(false)
			{
            }

            protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				return this.MatchMember(left, right, queryContext) ? ResultState.False : ResultState.True;
			}
		}

		private sealed class ContainsStrategy : CriteriaCondition.ComparisonStrategy
		{
			/// <summary>
			/// Creates the function and its evaluation context from the query context's connection,
			/// which Initialize has already stored.
			/// </summary>
			public override void OnInitialize(IOperand left, IOperand right)
			{
				base.OnInitialize(left, right);
				this.function = new ContainsFunction();
				this.evaluationContext = new ProviderEvaluationContext(this.context.GetConnection());
			}

			/// <summary>
			/// The function result counts as True only when it compares equal to True. Any
			/// exception from evaluation gives False.
			/// </summary>
			protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				try
				{
					object value = this.function.Evaluate(this.evaluationContext, new object[]
					{
						left.GetValue(),
						right.GetValue()
					});
					return ((new EmptyResult(value, null)).CompareWith(ResultState.True, queryContext) == 0) ? ResultState.True : ResultState.False;
				}
				catch (Exception)
				{
				}
				return ResultState.False;
			}

			private ScalarFunctionBase function;

			private EvdeFen.Sql.FunctionEvaluationContext evaluationContext;
		}

		/// <summary>
		/// Used for unrecognized operators; every non-null comparison is Unknown.
		/// </summary>
		private sealed class UnknownStrategy : CriteriaCondition.ComparisonStrategy
		{
			protected override ResultState CompareResult(IValueNode left, IValueNode right, IQueryContext queryContext)
			{
				return ResultState.Unknown;
			}
		}
	}
}
