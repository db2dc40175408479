/*
 * Splits select-list formulas that cannot run on the server into the plain columns they read, so
 * that only server-side expressions stay in the list. The constructor takes the statement's table
 * and its general and constant select columns from the parser. Visit keeps each column that is not
 * a formula, is a known aggregation, or passes IsServerSideExpression. It replaces every other
 * formula with the output of ExtractColumns, optionally dropping duplicates with the shared
 * ColumnReferenceComparer. When a replaced formula had an alias, references to that alias in GROUP
 * BY and ORDER BY are rewritten so they no longer point at a column that has left the list.
 */
using EvdeFen.Sql;
namespace SqlNormalization {
	// Represents a custom SQL modifier that aggregates SQL columns based on specific conditions and rules for grouping
	internal sealed class AggregationColumnModifier : SqlModifier
	{
		private readonly IFunctionResolver functionResolver;
		private readonly SqlTable table;
		private readonly SqlParser parser;
		/// <summary>
		/// Filled once by CollectBaseColumns at construction; ExtractColumns resolves the columns
		/// it finds against this list.
		/// </summary>
		private SqlCollection<SqlColumn> baseColumns;
		private readonly bool removeDuplicates;
		/// <summary>
		/// One comparer instance serves every duplicate check, and its reference is reset before
		/// each FetchElement call, so the checks must run one after another.
		/// </summary>
		private readonly ColumnReferenceComparer<SqlColumn> comparer;

		public AggregationColumnModifier(IFunctionResolver resolver, SqlParser sqlParser, bool removeDuplicateColumns)
		{
			this.comparer = new ColumnReferenceComparer<SqlColumn>();
			this.functionResolver = resolver;
			this.parser = sqlParser;
			// Table and parser are assigned before CollectBaseColumns runs, because it reads the
			// parser's statement and IsServerSideExpression later passes this table to the
			// resolver.
			this.table = this.parser.GetStatement().GetTable();
			this.removeDuplicates = removeDuplicateColumns;
			this.CollectBaseColumns();
		}

		/// <summary>
		/// Defaults to removing duplicate columns.
		/// </summary>
		public AggregationColumnModifier(IFunctionResolver resolver, SqlParser sqlParser)
			: this(resolver, sqlParser, true)
		{
		}

		/// <summary>
		/// Takes a snapshot of the select list at construction and keeps only general and constant
		/// columns; later changes to the statement are not seen.
		/// </summary>
		private void CollectBaseColumns()
		{
			this.baseColumns = new SqlCollection<SqlColumn>();
			foreach (var current in this.parser.GetStatement().GetColumns())
			{
				bool flag = current is SqlGeneralColumn;
				if (flag)
				{
					this.baseColumns.Add(current);
				}
				else
				{
					flag = current is SqlConstantColumn;
					if (flag)
					{
						this.baseColumns.Add(current);
					}
				}
			}
		}

		// Checks if an SQL expression is valid under certain conditions for function resolution
		private bool IsServerSideExpression(SqlExpression expression, IFunctionResolver resolver)
		{
			// Plain columns, constants and literal values count as server side. Operation columns,
			// conditions and criteria count only when both sides do, and a NOT only when its inner
			// condition does. The resolver decides for a formula column, for this table, and any
			// other type counts as server side. Example: a + F(b) counts only when the resolver
			// accepts F.
			bool result;
			bool flag = expression is SqlGeneralColumn;
			if (flag)
			{
				result = true;
				return result;
			}
			flag = (expression is SqlConstantColumn);
			if (flag)
			{
				result = true;
				return result;
			}
			flag = (expression is SqlValueExpression);
			if (flag)
			{
				result = true;
				return result;
			}
			flag = (expression is SqlOperationColumn);
			if (flag)
			{
				SqlOperationColumn sqlOperationColumn = (SqlOperationColumn)expression;
				SqlOperationExpression sqlOperationExpression = (SqlOperationExpression)sqlOperationColumn.GetExpr();
				result = (this.IsServerSideExpression(sqlOperationExpression.GetLeft(), resolver) && this.IsServerSideExpression(sqlOperationExpression.GetRight(), resolver));
			}
			else
			{
				flag = (expression is SqlCondition);
				if (flag)
				{
					SqlCondition sqlCondition = (SqlCondition)expression;
					result = (this.IsServerSideExpression(sqlCondition.GetLeft(), resolver) && this.IsServerSideExpression(sqlCondition.GetRight(), resolver));
				}
				else
				{
					flag = (expression is SqlConditionNot);
					if (flag)
					{
						SqlConditionNot sqlConditionNot = (SqlConditionNot)expression;
						result = this.IsServerSideExpression(sqlConditionNot.GetCondition(), resolver);
					}
					else
					{
						flag = (expression is SqlCriteria);
						if (flag)
						{
							result = (this.IsServerSideExpression(((SqlCriteria)expression).GetLeft(), resolver) && this.IsServerSideExpression(((SqlCriteria)expression).GetRight(), resolver));
						}
						else
						{
							flag = (expression is SqlFormulaColumn);
							if (!flag)
							{
								result = true;
							}
							else
							{
								SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)expression;
								result = resolver.IsServerSideFunction(this.table, sqlFormulaColumn, false);
							}
						}
					}
				}
			}
			return result;
		}

		// Visits and processes a collection of SQL elements, modifies them based on various conditions
		protected override SqlCollection<F> Visit<F>(SqlCollection<F> items)
		{
			// Only the select list is rewritten; other clauses pass through untouched.
			bool flag = this._clause != CLAUSE_TYPE.COLUMNS;
			SqlCollection<F> result;
			if (flag)
			{
				result = items;
			}
			else
			{
				// Even in the select list, nothing changes unless the check on _statuses passes.
				flag = !(this._statuses.W() || this._statuses.Q().Clause == CLAUSE_TYPE.NONE);
				if (flag)
				{
					result = items;
				}
				else
				{
					// sqlCollection is the rebuilt list, flag2 records whether any formula was
					// split, and sqlCollection2 is a scratch list reused for every duplicate
					// lookup.
					SqlCollection<F> sqlCollection = new SqlCollection<F>();
					bool flag2 = false;
					SqlCollection<SqlColumn> sqlCollection2 = new SqlCollection<SqlColumn>();
					foreach (F current in items)
					{
						bool flag3 = false;
						// flag3 marks a column kept as it is: any non-formula column, a formula
						// named as a known aggregation, or a formula the resolver runs server
						// side. Only the remaining formulas are split.
						flag = !(current is SqlFormulaColumn);
						if (flag)
						{
							flag3 = true;
						}
						flag = (flag3 || !(current is SqlFormulaColumn) || !SqlUtilities.IsKnownAggragation(((SqlColumn)((object)current)).GetColumnName()));
						if (!flag)
						{
							flag3 = true;
						}
						flag = (flag3 || !this.IsServerSideExpression((SqlExpression)((object)current), this.functionResolver));
						if (!flag)
						{
							flag3 = true;
						}
						flag = flag3;
						if (flag)
						{
							flag = this.removeDuplicates;
							if (flag)
							{
								// With duplicate removal on, a column is added only when
								// FetchElement puts nothing into the scratch list for it. The
								// comparer matches only general columns, so constant, formula and
								// operation columns are never dropped as duplicates.
								this.comparer.SetReference((SqlColumn)((object)current));
								sqlCollection2.Clear();
								SqlUtilities.FetchElement<SqlColumn>((SqlCollection<SqlColumn>)((object)sqlCollection), sqlCollection2, this.comparer);
								flag = (0 == sqlCollection2.Size());
								if (flag)
								{
									sqlCollection.Add(current);
								}
							}
							else
							{
								sqlCollection.Add(current);
							}
						}
						else
						{
							// The formula is replaced by the columns it reads. Example: if F and G
							// are both client-side, F(a, G(b)) yields a and b.
							SqlCollection<SqlColumn> sqlCollection3 = this.ExtractColumns((SqlExpression)((object)current), this.baseColumns, this.functionResolver);
							foreach (SqlColumn current2 in sqlCollection3)
							{
								flag = this.removeDuplicates;
								if (flag)
								{
									this.comparer.SetReference(current2);
									sqlCollection2.Clear();
									SqlUtilities.FetchElement<SqlColumn>((SqlCollection<SqlColumn>)((object)sqlCollection), sqlCollection2, this.comparer);
									flag = (0 == sqlCollection2.Size());
									if (flag)
									{
										sqlCollection.Add((F)((object)current2));
									}
								}
								else
								{
									sqlCollection.Add((F)((object)current2));
								}
							}
							// The alias of the split formula no longer exists in the select list,
							// so GROUP BY and ORDER BY are rewritten. Each rewrite runs
							// ClauseAliasReplacer on a throwaway select statement holding only
							// this column and that clause, then copies the processed clause back
							// into the real statement.
							flag = (current is SqlColumn && ((SqlColumn)((object)current)).HasAlias());
							if (flag)
							{
								SqlQueryStatement sqlQueryStatement = (SqlQueryStatement)this._statement;
								flag = (sqlQueryStatement.GetGroupBy().Size() > 0);
								if (flag)
								{
									ClauseAliasReplacer replacer = new ClauseAliasReplacer(null, null, CLAUSE_TYPE.GROUPBY);
									SqlSelectStatement sqlSelectStatement = new SqlSelectStatement((Dialect)null);
									sqlSelectStatement.SetTable(SqlTable.CreateBuilder("").Build());
									SqlCollection<SqlColumn> sqlCollection4 = new SqlCollection<SqlColumn>();
									sqlCollection4.Add((SqlColumn)((object)current));
									sqlSelectStatement.SetColumns(sqlCollection4);
									sqlSelectStatement.SetGroupByClause(sqlQueryStatement.GetGroupBy(), sqlQueryStatement.GetEachGroupBy());
									replacer.Process(sqlSelectStatement, null, CommonTableScope.Create(sqlSelectStatement));
									((SqlSelectStatement)sqlQueryStatement).SetGroupByClause(sqlSelectStatement.GetGroupBy(), sqlQueryStatement.GetEachGroupBy());
								}
								flag = (sqlQueryStatement.GetOrderBy().Size() > 0);
								if (flag)
								{
									ClauseAliasReplacer replacer2 = new ClauseAliasReplacer(null, null, CLAUSE_TYPE.GROUPBY);
									SqlSelectStatement sqlSelectStatement = new SqlSelectStatement((Dialect)null);
									sqlSelectStatement.SetTable(SqlTable.CreateBuilder("").Build());
									SqlCollection<SqlColumn> sqlCollection4 = new SqlCollection<SqlColumn>();
									sqlCollection4.Add((SqlColumn)((object)current));
									sqlSelectStatement.SetColumns(sqlCollection4);
									sqlSelectStatement.SetOrderBy(sqlQueryStatement.GetOrderBy());
									replacer2.Process(sqlSelectStatement, null, CommonTableScope.Create(sqlSelectStatement));
									sqlQueryStatement.SetOrderBy(sqlSelectStatement.GetOrderBy());
								}
							}
							// Marks the list as changed even when the formula contributed no
							// columns.
							flag2 = true;
						}
					}
					// When no formula was split, the original list object is returned, so
					// duplicates are removed only from lists in which at least one formula was
					// replaced.
					flag = flag2;
					if (flag)
					{
						result = sqlCollection;
					}
					else
					{
						result = items;
					}
				}
			}
			return result;
		}

		// Recursively extracts and collects SQL columns from a given SQL expression, while considering certain conditions
		private SqlCollection<SqlColumn> ExtractColumns(SqlExpression expression, SqlCollection<SqlColumn> columns, IFunctionResolver resolver)
		{
			// A column that counts as server side is returned whole, and a client-side formula
			// contributes the columns of its parameters. Operation expressions, criteria,
			// conditions and NOT are walked into, and any other expression adds nothing. Results
			// are concatenated without removing duplicates. Most are mapped through
			// QueryNormalizer.ResolveColumn against the base columns, but columns from the left
			// side of an operation expression are added as found.
			SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
			bool flag = expression is SqlColumn && this.IsServerSideExpression(expression, resolver);
			SqlCollection<SqlColumn> result;
			if (flag)
			{
				sqlCollection.Add((SqlColumn)expression);
				result = sqlCollection;
			}
			else
			{
				flag = (expression is SqlFormulaColumn);
				if (flag)
				{
					SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)expression;
					foreach (var item in sqlFormulaColumn.GetParameters())
					{
						SqlCollection<SqlColumn> sqlCollection2 = this.ExtractColumns(item, columns, resolver);
						foreach (var item2 in sqlCollection2)
						{
							sqlCollection.Add(item2);
						}
					}
					result = sqlCollection;
				}
				else
				{
					flag = (expression is SqlOperationColumn);
					if (flag)
					{
						// An operation column is unwrapped to its expression so the next check can
						// handle it.
						expression = ((SqlOperationColumn)expression).GetExpr();
					}
					flag = (expression is SqlOperationExpression);
					if (flag)
					{
						SqlOperationExpression sqlOperationExpression = (SqlOperationExpression)expression;
						SqlCollection<SqlColumn> sqlCollection3 = this.ExtractColumns(sqlOperationExpression.GetLeft(), columns, resolver);
						foreach (var item3 in sqlCollection3)
						{
							sqlCollection.Add(item3);
						}
						SqlExpression right = sqlOperationExpression.GetRight();
						SqlCollection<SqlColumn> sqlCollection4 = this.ExtractColumns(right, columns, resolver);
						foreach (var item4 in sqlCollection4)
						{
							sqlCollection.Add(QueryNormalizer.ResolveColumn(item4, columns));
						}
						result = sqlCollection;
					}
					else
					{
						flag = (expression is SqlGeneralColumn);
						if (flag)
						{
							sqlCollection.Add(QueryNormalizer.ResolveColumn((SqlGeneralColumn)expression, columns));
							result = sqlCollection;
						}
						else
						{
							flag = (expression is SqlCriteria);
							if (flag)
							{
								SqlCollection<SqlColumn> sqlCollection5 = this.ExtractColumns(((SqlCriteria)expression).GetLeft(), columns, resolver);
								foreach (var item5 in sqlCollection5)
								{
									sqlCollection.Add(QueryNormalizer.ResolveColumn(item5, columns));
								}
								sqlCollection5 = this.ExtractColumns(((SqlCriteria)expression).GetRight(), columns, resolver);
								foreach (var item6 in sqlCollection5)
								{
									sqlCollection.Add(QueryNormalizer.ResolveColumn(item6, columns));
								}
								result = sqlCollection;
							}
							else
							{
								flag = (expression is SqlCondition);
								if (flag)
								{
									SqlCollection<SqlColumn> sqlCollection6 = this.ExtractColumns(((SqlCondition)expression).GetLeft(), columns, resolver);
									foreach (var item7 in sqlCollection6)
									{
										sqlCollection.Add(QueryNormalizer.ResolveColumn(item7, columns));
									}
									sqlCollection6 = this.ExtractColumns(((SqlCondition)expression).GetRight(), columns, resolver);
									foreach (var item8 in sqlCollection6)
									{
										sqlCollection.Add(QueryNormalizer.ResolveColumn(item8, columns));
									}
									result = sqlCollection;
								}
								else
								{
									flag = (expression is SqlConditionNot);
									if (flag)
									{
										SqlCollection<SqlColumn> sqlCollection7 = this.ExtractColumns(((SqlConditionNot)expression).GetCondition(), columns, resolver);
										foreach (var item9 in sqlCollection7)
										{
											sqlCollection.Add(QueryNormalizer.ResolveColumn(item9, columns));
										}
										result = sqlCollection;
									}
									else
									{
										result = sqlCollection;
									}
								}
							}
						}
					}
				}
			}
			return result;
		}

		// Represents a generic comparison mechanism for SQL column collections
		private sealed class ColumnReferenceComparer<TColumn> : ISqlElementComparable<TColumn> where TColumn : SqlColumn
		{
			/// <summary>
			/// Set by SetReference before each lookup; while it is null, every comparison fails.
			/// </summary>
			private SqlColumn reference;

			// Sets the reference for the SQL column to be compared
			public void SetReference(SqlColumn column)
			{
				this.reference = column;
			}

			// Compares the current SQL column with another to determine if they are equal based on various conditions
			public int CompareTo(TColumn other)
			{
				// Returns 0 only when the other column is a general column whose alias and name
				// key-match the reference and either both have no table or both tables match by
				// alias and name; otherwise it returns -1. Example: t.a and a do not match,
				// because only one side has a table.
				bool flag = other == null || null == this.reference;
				int result;
				if (flag)
				{
					result = -1;
				}
				else
				{
					flag = !(other is SqlGeneralColumn);
					if (flag)
					{
						result = -1;
					}
					else
					{
						flag = !StringHelper.IsKeyMatch(this.reference.GetAlias(), other.GetAlias());
						if (flag)
						{
							result = -1;
						}
						else
						{
							flag = !StringHelper.IsKeyMatch(this.reference.GetColumnName(), other.GetColumnName());
							if (flag)
							{
								result = -1;
							}
							else
							{
								flag = (this.reference.GetTable() == null && other.GetTable() == null);
								if (flag)
								{
									result = 0;
								}
								else
								{
									flag = (this.reference.GetTable() == null || other.GetTable() == null || !StringHelper.IsKeyMatch(this.reference.GetTable().GetAlias(), other.GetTable().GetAlias()) || !StringHelper.IsKeyMatch(this.reference.GetTable().GetName(), other.GetTable().GetName()));
									if (flag)
									{
										result = -1;
									}
									else
									{
										result = 0;
									}
								}
							}
						}
					}
				}
				return result;
			}
		}
	}
}
