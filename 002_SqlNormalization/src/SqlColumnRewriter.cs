/*
 * Static helpers that split a select list over one table into inner columns and outer columns,
 * where the outer columns read inner ones by alias. They also rewrite expressions against those
 * aliases. ExpandSelectList passes each column to TryExpandColumn, which appends to the caller's
 * outerColumns, innerColumns and aggregates collections. BuildColumnAliasMap looks up a second
 * list of columns in innerColumns and adds aliased copies through TryExpandColumn when nothing
 * matches. It returns a map from columns to alias-only columns, which is the shape
 * RewriteExpression takes for substitution, and ExpressionsEqual supplies the structural matching
 * both steps rely on.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
	internal class SqlColumnRewriter : StatementRewriter 
	{
		public SqlColumnRewriter(SqlQueryAnalyzer analyzer): base(analyzer)
		{
		}

		protected override SqlQueryStatement CreateStatement(SqlQueryAnalyzer analyzer, IStatementContext context)
		{
			return (SqlQueryStatement)null;
		}

		protected static bool IsKnownTable(SqlTable table)
		{
			return ColumnFactory.f(table.GetCatalog(), table.GetSchema(), table.GetName());
		}

		/// <summary>
		/// Rebuilds the tree bottom-up, swapping any column that is a key in replacements for its
		/// mapped column. For example, with a mapped to X, the criteria a &gt; 1 becomes a new
		/// criteria X &gt; 1. Values and subqueries come back as they are, so columns inside a
		/// subquery are not replaced.
		/// </summary>
		protected static SqlExpression RewriteExpression(SqlExpression expression, KeyedMap<SqlColumn, SqlColumn> replacements)
		{
			SqlExpression rewritten;
			if(expression is SqlColumn && replacements.ContainsKey((object)expression))
			{
				rewritten = replacements.v((SqlColumn)expression);
			}
			else if(expression is SqlValueExpression || expression is SqlSubQueryExpression)
			{
				rewritten = expression;
			}
			else if(expression is SqlFormulaColumn)
			{
				SqlFormulaColumn formula = (SqlFormulaColumn)expression;
				SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
				foreach(SqlExpression parameter in formula.GetParameters())
				{
					SqlExpression rewrittenParameter = RewriteExpression(parameter, replacements);
					parameters.Add(rewrittenParameter);
				}
				if(formula is SqlAnalyticFormulaColumn)
				{
					// Only the parameters are rewritten; the over clause, alias and analytic null
					// policy carry over unchanged.
					rewritten = new SqlAnalyticFormulaColumn(formula.GetColumnName(), formula.GetAlias(), parameters, formula.HasAlias(), formula.GetOverClause(), ((SqlAnalyticFormulaColumn)formula).GetNullPolicy());
				}
				else
				{
					rewritten = new SqlFormulaColumn(formula.GetColumnName(), formula.GetAlias(), parameters, formula.HasAlias(), formula.GetOverClause());
				}
			}
			else if(expression is SqlCondition)
			{
				SqlCondition condition = (SqlCondition)expression;
				SqlExpression left = RewriteExpression(condition.GetLeft(), replacements);
				SqlExpression right = RewriteExpression(condition.GetRight(), replacements);
				rewritten = new SqlCondition(left, condition.GetLogicOp(), right);
			}
			else if(expression is SqlCriteria)
			{
				SqlCriteria criteria = (SqlCriteria)expression;
				SqlExpression left = RewriteExpression(criteria.GetLeft(), replacements);
				SqlExpression right = RewriteExpression(criteria.GetRight(), replacements);
				rewritten = new SqlCriteria(left, criteria.GetOperator(), right);
			}
			else if(expression is SqlConditionNot)
			{
				SqlConditionNot not = (SqlConditionNot)expression;
				SqlExpression inner = RewriteExpression(not.GetCondition(), replacements);
				rewritten = new SqlConditionNot(inner);
			}
			else if(expression is SqlExpressionList)
			{
				SqlExpression[] source = ((SqlExpressionList)expression).GetExprList();
				SqlExpression[] items = new SqlExpression[source.Length];
				for(int i = 0; i < source.Length; i++)
				{
					items[i] = RewriteExpression(source[i], replacements);
				}
				rewritten = new SqlExpressionList(items);
			}
			else
			{
				rewritten = expression;
			}
			return rewritten;
		}

		/// <summary>
		/// Returns the first candidate, in list order, whose alias equals the column's name
		/// ignoring case, or that is structurally equal to the column. Returns null when none
		/// matches.
		/// </summary>
		private static SqlColumn FindMatchingColumn(SqlColumn column, SqlCollection<SqlColumn> candidates)
		{
			foreach(SqlColumn candidate in candidates)
			{
				// The alias shortcut is skipped when both are formulas, so two formulas match only
				// through ExpressionsEqual.
				if(StringComparisons.EqualsIgnoreCase(candidate.GetAlias(), column.GetColumnName()) && !(candidate is SqlFormulaColumn && column is SqlFormulaColumn))
				{
					return candidate;
				}
				if(ExpressionsEqual(candidate, column))
				{
					return candidate;
				}
			}
			return null;
		}

		/// <summary>
		/// Compares structure node type by node type, and pairs that fit none of the branches
		/// return false. Plain columns compare only their names, ignoring case and table. Formulas
		/// compare their name and then each parameter in order, ignoring alias and over clause.
		/// </summary>
		private static bool ExpressionsEqual(SqlExpression first, SqlExpression second)
		{
			if(first is SqlGeneralColumn && second is SqlGeneralColumn)
			{
				return StringComparisons.EqualsIgnoreCase(((SqlGeneralColumn)first).GetColumnName(), ((SqlGeneralColumn)second).GetColumnName());
			}
			if(first is SqlFormulaColumn && second is SqlFormulaColumn)
			{
				SqlFormulaColumn firstFormula = (SqlFormulaColumn)first;
				SqlFormulaColumn secondFormula = (SqlFormulaColumn)second;
				if(!StringComparisons.EqualsIgnoreCase(firstFormula.GetColumnName(), secondFormula.GetColumnName()))
				{
					return false;
				}
				SqlCollection<SqlExpression> firstParameters = firstFormula.GetParameters();
				SqlCollection<SqlExpression> secondParameters = secondFormula.GetParameters();
				if(!(firstParameters.Size() == secondParameters.Size()))
				{
					return false;
				}
				for(int i = 0; i < firstParameters.Size(); i++)
				{
					if(!ExpressionsEqual(firstParameters.Get(i), secondParameters.Get(i)))
					{
						return false;
					}
				}
				return true;
			}
			if(first is SqlConstantColumn && second is SqlConstantColumn)
			{
				return ExpressionsEqual(((SqlConstantColumn)first).GetExpr(), ((SqlConstantColumn)second).GetExpr());
			}
			if(first is SqlValueExpression && second is SqlValueExpression)
			{
				SqlValueExpression firstValue = (SqlValueExpression)first;
				SqlValueExpression secondValue = (SqlValueExpression)second;
				// Two parameters must agree on data type, name (ignoring case) and bound value.
				// Any other pair is evaluated on both sides and compared by value type and
				// original value, which also covers a parameter compared with a literal.
				if(firstValue.IsParameter() && secondValue.IsParameter())
				{
					if(!(firstValue.GetParameterDataType() == secondValue.GetParameterDataType()))
					{
						return false;
					}
					if(!StringComparisons.EqualsIgnoreCase(firstValue.GetParameterName(), secondValue.GetParameterName()))
					{
						return false;
					}
					return object.Equals(firstValue.GetParameterValue(), secondValue.GetParameterValue());
				}
				SqlValue firstEvaluated = firstValue.Evaluate();
				SqlValue secondEvaluated = secondValue.Evaluate();
				return firstEvaluated.GetValueType() == secondEvaluated.GetValueType() && object.Equals(firstEvaluated.GetOriginalValue(), secondEvaluated.GetOriginalValue());
			}
			if(first is SqlCondition && second is SqlCondition)
			{
				return ((SqlCondition)first).GetLogicOp() == ((SqlCondition)second).GetLogicOp() && ExpressionsEqual(((SqlCondition)first).GetLeft(), ((SqlCondition)second).GetLeft()) && ExpressionsEqual(((SqlCondition)first).GetRight(), ((SqlCondition)second).GetRight());
			}
			if(first is SqlCriteria && second is SqlCriteria)
			{
				return ((SqlCriteria)first).GetOperator() == ((SqlCriteria)second).GetOperator() && ExpressionsEqual(((SqlCriteria)first).GetLeft(), ((SqlCriteria)second).GetLeft()) && ExpressionsEqual(((SqlCriteria)first).GetRight(), ((SqlCriteria)second).GetRight());
			}
			if(first is SqlConditionNot && second is SqlConditionNot)
			{
				return ExpressionsEqual(((SqlConditionNot)first).GetCondition(), ((SqlConditionNot)second).GetCondition());
			}
			if(first is SqlExpressionList && second is SqlExpressionList)
			{
				SqlExpressionList firstList = (SqlExpressionList)first;
				SqlExpressionList secondList = (SqlExpressionList)second;
				if(!(firstList.GetExprList().Length == secondList.GetExprList().Length))
				{
					return false;
				}
				for(int i = 0; i < firstList.GetExprList().Length; i++)
				{
					if(!ExpressionsEqual(firstList.GetExprList()[i], secondList.GetExprList()[i]))
					{
						return false;
					}
				}
				return true;
			}
			return false;
		}

		/// <summary>
		/// Copies the column under a fresh alias from NextAlias, marks it as aliased and clones any
		/// formula parameter collection. Column types outside the three listed are cloned as they
		/// are and keep their existing alias.
		/// </summary>
		private static SqlColumn CloneWithNewAlias(SqlColumn column)
		{
			string alias = StatementRewriter.NextAlias("HPC0123456789");
			SqlColumn copy;
			if(column is SqlAnalyticFormulaColumn)
			{
				copy = new SqlAnalyticFormulaColumn(column.GetColumnName(), alias, (SqlCollection<SqlExpression>)((SqlFormulaColumn)column).GetParameters().Clone(), true, ((SqlAnalyticFormulaColumn)column).GetOverClause(), ((SqlAnalyticFormulaColumn)column).GetNullPolicy());
			}
			else if(column is SqlFormulaColumn)
			{
				copy = new SqlFormulaColumn(column.GetColumnName(), alias, (SqlCollection<SqlExpression>)((SqlFormulaColumn)column).GetParameters().Clone(), true, ((SqlFormulaColumn)column).GetOverClause());
			}
			else if(column is SqlGeneralColumn)
			{
				copy = new SqlGeneralColumn(column.GetTable(), column.GetColumnName(), alias, column.GetValueExpr(), true);
			}
			else
			{
				copy = (SqlColumn)column.Clone();
			}
			return copy;
		}

		/// <summary>
		/// Adds the column to the caller's collections. Returns false, before appending anything,
		/// for any of these: a function that cannot be resolved, a client-side aggregate when
		/// aggregateMap is given, an aggregate whose upper-cased name is not a key of aggregateMap,
		/// a parameterless client-side formula, or a failed nested rewrite.
		/// </summary>
		internal static bool TryExpandColumn(IStatementContext context, SqlQueryAnalyzer analyzer, SqlColumn column, bool skipOuterColumn, KeyedMap<string, string> aggregateMap, SqlTable table, SqlCollection<SqlColumn> outerColumns, SqlCollection<SqlColumn> innerColumns, bool hasWildcard, SqlCollection<SqlColumn> aggregates)
		{
			SqlColumn outerColumn = null;
			bool serverSide = true;
			if(column is SqlFormulaColumn)
			{
				SqlFormulaColumn formula = (SqlFormulaColumn)column;
				IFunction function = StatementRewriter.ResolveFunction(formula, analyzer);
				if(function == null)
				{
					return false;
				}
				if(!function.IsServerSideFunction())
				{
					serverSide = false;
				}
				if(function.IsAggregateFunction())
				{
					// An aggregate is recorded in aggregates only when the caller skips the outer
					// column or aggregateMap supplies a replacement for it.
					bool collectAggregate = skipOuterColumn;
					if(aggregateMap != null)
					{
						if(!serverSide)
						{
							return false;
						}
						// Map keys must be upper case. For example, with COUNT mapped to SUM,
						// COUNT(x) AS c gets the outer column SUM over a table column named c,
						// aliased c.
						string functionName = function.GetName().ToUpper();
						if(!aggregateMap.ContainsKey((object)functionName))
						{
							return false;
						}
						functionName = aggregateMap.v(functionName);
						string alias = StatementRewriter.NextAlias("HPC0123456789");
						SqlColumn source = new SqlGeneralColumn(table, formula.GetAlias(), alias, (SqlExpression)null, false);
						SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
						parameters.Add((SqlExpression)source);
						outerColumn = new SqlFormulaColumn(functionName, formula.GetAlias(), parameters);
						collectAggregate = true;
						// Clearing skipOuterColumn makes the mapped outer aggregate get added even
						// when the caller asked to skip the outer column.
						skipOuterColumn = false;
					}
					if(collectAggregate && aggregates != null)
					{
						aggregates.Add((SqlColumn)formula);
					}
				}
				else if(!serverSide)
				{
					if(formula.GetParameters().Size() == 0)
					{
						return false;
					}
					// A client-side scalar formula is rewritten through a one-table select. It
					// uses copies of the table's name, catalog, schema and alias, and lists the
					// outer columns collected so far plus this column.
					SqlSelectStatement nested = new SqlSelectStatement((Dialect)null);
					string tableAlias = table.GetAlias();
					nested.SetTable(SqlTable.CreateBuilder(table.GetName()).SetCatalog(table.GetCatalog()).SetSchema(table.GetSchema()).SetAlias(tableAlias).Build());
					SqlCollection<SqlColumn> nestedColumns = new SqlCollection<SqlColumn>();
					nestedColumns.AddAll(outerColumns);
					nestedColumns.Add(column);
					nested.SetColumns(nestedColumns);
					SqlQueryAnalyzer nestedAnalyzer = new SqlQueryAnalyzer(nested, analyzer.GetOptions(), analyzer.GetFilter(), analyzer.GetMetadata());
					nestedAnalyzer.AddToRank((object)column, OperationRank.SelectListItem);
					ServerSideFormulaRewriter rewriter = new ServerSideFormulaRewriter(nestedAnalyzer, tableAlias);
					AliasedSelectStatement rewritten = (AliasedSelectStatement)rewriter.GetStatement(context);
					if(rewritten == null)
					{
						return false;
					}
					SqlCollection<SqlColumn> rewrittenColumns = rewritten.GetColumns();
					// Only the first non-wildcard rewritten column goes to the outer list.
					foreach(SqlColumn rewrittenColumn in rewrittenColumns)
					{
						if(!(rewrittenColumn is SqlWildcardColumn))
						{
							outerColumns.Add(rewrittenColumn);
							break;
						}
					}
					if(innerColumns != null)
					{
						innerColumns.AddAll(rewritten.GetColumns());
					}
					// This path needs a non-null aggregates collection. It returns early, so it
					// skips the generic handling below.
					aggregates.AddAll(rewritten.GetColumns());
					return true;
				}
			}
			// Client-side functions reach this point only as aggregates without aggregateMap, and
			// they are kept out of the inner list.
			if(serverSide && innerColumns != null)
			{
				innerColumns.Add(column);
			}
			if(!skipOuterColumn)
			{
				if(outerColumn == null)
				{
					// An alias of * becomes a wildcard over table. When the list has a wildcard,
					// other columns get no outer column; otherwise the outer column reads the
					// inner column by its alias.
					outerColumn = StringComparisons.EqualsIgnoreCase(column.GetAlias(), "*") ? (SqlColumn)new SqlWildcardColumn(m: table) : (hasWildcard ? null : new SqlGeneralColumn(table, column.GetAlias()));
				}
				if(outerColumn != null)
				{
					outerColumns.Add(outerColumn);
				}
			}
			return true;
		}

		/// <summary>
		/// Expands each column in order and stops at the first failure, keeping whatever earlier
		/// columns added to the collections.
		/// </summary>
		protected static bool ExpandSelectList(IStatementContext context, SqlQueryAnalyzer analyzer, SqlCollection<SqlColumn> columns, SqlTable table, SqlCollection<SqlColumn> outerColumns, SqlCollection<SqlColumn> innerColumns, KeyedMap<string, string> aggregateMap, SqlCollection<SqlColumn> aggregates)
		{
			ItemCollection<object> selectItems = analyzer.GetElements(OperationRank.SelectListItem);
			bool hasWildcard = false;
			foreach(SqlColumn column in columns)
			{
				if(StringComparisons.EqualsIgnoreCase(column.GetColumnName(), "*"))
				{
					hasWildcard = true;
					break;
				}
			}
			foreach(SqlColumn column in columns)
			{
				bool isInner = true;
				if(selectItems != null)
				{
					ItemEnumerator<object> items = selectItems.GetItemEnumerator();
					try
					{
						while(items.MoveNext())
						{
							object item = items.Current;
							// This is a reference comparison, so only this exact column object
							// counts. A column found among the analyzer's select list items is
							// passed with null innerColumns and is not added to the inner list.
							if(item == (object)column)
							{
								isInner = false;
								break;
							}
						}
					}
					finally
					{
						if(items != null)
						{
							((IDisposable)items).Dispose();
						}
					}
				}
				if(!TryExpandColumn(context, analyzer, column, false, aggregateMap, table, outerColumns, isInner ? innerColumns : null, hasWildcard, aggregates))
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Maps each column to an alias-only column that names an inner select column. It reuses a
		/// matching inner column when FindMatchingColumn finds one, and otherwise adds a freshly
		/// aliased copy. Columns left without an alias get no entry.
		/// </summary>
		protected static KeyedMap<SqlColumn, SqlColumn> BuildColumnAliasMap(IStatementContext context, SqlQueryAnalyzer analyzer, SqlCollection<SqlColumn> columns, SqlTable table, SqlCollection<SqlColumn> outerColumns, SqlCollection<SqlColumn> innerColumns, KeyedMap<string, string> aggregateMap, SqlCollection<SqlColumn> aggregates)
		{
			bool hasWildcard = false;
			foreach(SqlColumn innerColumn in innerColumns)
			{
				if(StringComparisons.EqualsIgnoreCase(innerColumn.GetColumnName(), "*"))
				{
					hasWildcard = true;
					break;
				}
			}
			// duplicateOf[j] holds one plus the index of an earlier equal column, and 0 means
			// there is none. With three equal columns, i = 0 sets entries 1 and 2 to 1, then i = 1
			// sets entry 2 to 2. Entry 2 still resolves to column 0's alias because aliases are
			// filled in ascending order.
			int[] duplicateOf = new int[columns.Size()];
			for(int i = 0; i < columns.Size(); i++)
			{
				for(int j = i + 1; j < columns.Size(); j++)
				{
					if(ExpressionsEqual(columns.Get(i), columns.Get(j)))
					{
						duplicateOf[j] = i + 1;
					}
				}
			}
			string[] aliases = new string[columns.Size()];
			for(int i = 0; i < columns.Size(); i++)
			{
				SqlColumn column = columns.Get(i);
				if(duplicateOf[i] > 0)
				{
					aliases[i] = aliases[duplicateOf[i] - 1];
				}
				else
				{
					string alias;
					// innerColumns grows as copies are added below, so a later column can match a
					// copy made for an earlier one.
					SqlColumn match = FindMatchingColumn(column, innerColumns);
					if(match == null)
					{
						// When the inner list already has a wildcard, plain columns are left
						// unmapped, while formulas still get their own aliased copy.
						if(hasWildcard && !(column is SqlFormulaColumn))
						{
							alias = null;
						}
						else
						{
							SqlColumn copy = CloneWithNewAlias(column);
							alias = copy.GetAlias();
							// Adds the copy to the inner select list and does not add an outer
							// column. When that fails, no alias is mapped.
							if(!TryExpandColumn(context, analyzer, copy, true, aggregateMap, table, outerColumns, innerColumns, hasWildcard, aggregates))
							{
								alias = null;
							}
						}
					}
					else
					{
						alias = match.GetAlias();
					}
					aliases[i] = alias;
				}
			}
			KeyedMap<SqlColumn, SqlColumn> aliasMap = new KeyedMap<SqlColumn, SqlColumn>();
			for(int i = 0; i < columns.Size(); i++)
			{
				string alias = aliases[i];
				if(alias != null)
				{
					SqlColumn column = columns.Get(i);
					// The replacement has no table and uses the alias as both its name and its
					// alias. Duplicate columns get separate entries with the same alias.
					aliasMap.v(column, (SqlColumn)new SqlGeneralColumn((SqlTable)null, alias, alias, (SqlExpression)null, false));
				}
			}
			return aliasMap;
		}
	}
}
