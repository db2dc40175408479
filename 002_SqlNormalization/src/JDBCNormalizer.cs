/*
 * Rewrites parsed SQL query trees in place through a set of normalization steps and the statement
 * handlers they drive. Each step pairs a ShouldApply test with an Apply method; most tests require
 * a select with columns and a table. Apply either calls Process on a handler chain or runs a
 * modifier over a SqlParser built on the statement. Several steps catch exceptions into the shared
 * Errors collection instead of throwing. The handlers recurse into both sides of a union and run
 * MetadataModifier.ModifySafely on each select before rewriting its FROM clause: comma lists
 * become explicit joins, WHERE criteria move into inner join conditions, or a full outer join
 * becomes a union of left and right joins.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization
{
	/// <summary>
	/// Runs GroupByCleaner only on selects whose GROUP BY holds exactly one expression; a missing
	/// or multi-expression GROUP BY leaves the statement untouched.
	/// </summary>
	internal sealed class SingleGroupByNormalizer : NormalizationStep
	{
		public SingleGroupByNormalizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.EmptyGroupBy, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			new GroupByCleaner(null, Errors).Process(statement, Metadata, scope);
		}

		protected internal override bool ShouldApply(SqlStatement statement)
		{
			// GetGroupBy is checked for null before Size is called, so a select with no GROUP BY
			// collection yields false instead of throwing.
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement) && (((SqlQueryStatement)statement).GetGroupBy() != null)
							&& (((SqlQueryStatement)statement).GetGroupBy().Size() == 1);
			return (result);
		}
	}

	/// <summary>
	/// Hands qualifying selects to InnerJoinFlattener, which moves WHERE criteria between joined
	/// tables into the ON conditions of an all-inner join chain.
	/// </summary>
	internal sealed class EquiJoinNormalizer : NormalizationStep
	{

		public EquiJoinNormalizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.EquiInnerJoin, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			InnerJoinFlattener flattener = new InnerJoinFlattener(null, Errors);
			flattener.Process((SqlQueryStatement)statement, Metadata, scope);
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement);
			return (result);
		}
	}

	/// <summary>
	/// Turns a select whose joins are all INNER or NATURAL into a left-deep INNER join chain,
	/// attaching the WHERE criteria that link the chain's tables to their join's ON condition.
	/// </summary>
	internal class InnerJoinFlattener : StatementHandler
	{

		public InnerJoinFlattener(StatementHandler next, ItemCollection<Exception> defaultHandler) : base(next, defaultHandler)
		{

		}

        public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
		{
			// A union is handled by flattening each side on its own; the union node itself has no
			// FROM clause.
			if (statement is SqlSelectUnionStatement)
			{
				Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
				Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
				return;
			}
			SqlSelectStatement select = (SqlSelectStatement)statement;
			if (select.GetTable() == null)
			{
				return;
			}
			MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
			// Runs before the joins are read, so the rewrite below sees the select as
			// MetadataModifier leaves it.
			modifier.ModifySafely(select);
			bool allInner = true;
			SqlCollection<SqlJoin> joins = select.GetJoins();
			SqlCollection<SqlTable> tables = new SqlCollection<SqlTable>();
			SqlTable outerTable = select.GetTable();
			// Index 0 of tables is a detached copy of the FROM table, with its join and nested
			// join cleared, and index k is the table of the k-th join; joinConditions[k-1] holds
			// that join's ON condition, so both lists stay aligned.
			tables.Add(SqlTable.CreateBuilder(outerTable.GetCatalog(), outerTable.GetSchema(), outerTable.GetName())
				.SetAlias(outerTable.GetAlias()).SetJoin(null).SetNestedJoin(null).SetQuery(outerTable.GetQuery()).SetTableValueFunction(outerTable.GetTableValueFunction()).SetCrossApply(outerTable.GetCrossApply()).SetPivot(outerTable.GetPivot()).Build());
			SqlCollection<SqlConditionNode> joinConditions = new SqlCollection<SqlConditionNode>();
			foreach (SqlJoin join in joins)
			{
				
				// Any join other than INNER or NATURAL, or one on a nested join table, abandons
				// the rewrite and leaves the statement as it was, since moving WHERE criteria into
				// an outer join's ON clause would change which rows are kept.
				if ((join.GetJoinType() != JoinType.INNER && join.GetJoinType() != JoinType.NATURAL) || join.GetTable().IsNestedJoinTable())
				{
					allInner = false;
					break;
				}
				
				SqlTable joinTable = join.GetTable();
				tables.Add(SqlTable.CreateBuilder(joinTable.GetCatalog(), joinTable.GetSchema(), joinTable.GetName())
					.SetAlias(joinTable.GetAlias()).SetJoin(null).SetNestedJoin(null).SetQuery(joinTable.GetQuery()).SetTableValueFunction(joinTable.GetTableValueFunction()).SetCrossApply(joinTable.GetCrossApply()).SetPivot(joinTable.GetPivot()).Build());
				joinConditions.Add(join.GetCondition());
			}
			
			if (!allInner)
			{
				return;
			}
			
			SqlCollection<SqlCriteria> joinCriteria = new SqlCollection<SqlCriteria>();
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlConditionNode> otherConditions = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlConditionNode>();
			// SqlCriteria entries go into joinCriteria and all other conditions into
			// otherConditions; joinCriteria shrinks as entries are matched to joins below.
			NormalizationHelper.SplitJoinConditions(statement.GetCriteria(), joinCriteria, otherConditions);
			
			// With one table, or no criteria to move, the joins and WHERE clause stay as they
			// were.
			if (tables.Size() < 2 || joinCriteria.Size() == 0)
			{
				return;
			}
			
			SqlTable joined = tables.Get(0);
			// Example: FROM a JOIN b ON c1 JOIN c ON c2 with a.id = c.aid in joinCriteria. At i=0
			// nothing links a to b, so CombineConditions gets c1 and null; at i=1 tables a and b
			// are searched against c, a.id = c.aid is taken out and combined with c2, giving (a
			// JOIN b) JOIN c, all INNER.
			for (int i = 0; i < tables.Size() - 1; i++)
			{
				SqlConditionNode condition = joinConditions.Get(i);
				SqlCriteria crit = FindCriteria(joinCriteria, 0, i, i + 1, tables);
				condition = (SqlConditionNode)NormalizationHelper.CombineConditions(condition, crit);
				SqlTable right = tables.Get(i + 1);
				joined = NormalizationHelper.AppendJoin(joined, right, JoinType.INNER, false, false, condition);
			}
			
			// Criteria no join claimed go back to the WHERE clause after the other conditions, so
			// no predicate is lost; if nothing remains, criteria stays null and the WHERE clause
			// is removed.
			SqlConditionNode criteria = null;
			foreach (SqlCriteria crit in joinCriteria)
			{
				otherConditions.Add(crit);
			}
			
			foreach (SqlConditionNode condition in otherConditions)
			{
				if (criteria == null)
				{
					criteria = condition;
				}
				else
				{
					// Conditions chain from the left: c1, c2, c3 becomes ((c1 AND c2) AND c3).
					criteria = new EvdeFen.Sql.SqlCondition(criteria, SqlLogicalOperator.And, condition);
				}
			}
			
			statement.SetTable(joined);
			statement.SetCriteria(criteria);
		}
		/// <summary>
		/// Returns the first criterion linking table rightIndex to any table from start through
		/// pivot, trying the leftmost first, or null when none does; with pivot i and rightIndex
		/// i+1 every table already in the chain is tried.
		/// </summary>
		private SqlCriteria FindCriteria(SqlCollection<SqlCriteria> critCollection, int start, int pivot, int rightIndex, SqlCollection<SqlTable> tables)
		{
			SqlTable right = tables.Get(rightIndex);
			for (int i = start; i <= pivot; i++)
			{
				SqlTable left = tables.Get(i);
				SqlCriteria ret = TakeCriteria(critCollection, left, right);
				if (ret != null)
				{
					return ret;
				}
			}
			return null;
		}
		/// <summary>
		/// Finds the first criterion whose two column tables carry the aliases of the given tables
		/// in either order, then removes it so it is attached to one join at most. Both sides are
		/// cast to SqlGeneralColumn, so each entry must compare two columns; the collection is
		/// unchanged when nothing matches.
		/// </summary>
		private SqlCriteria TakeCriteria(SqlCollection<SqlCriteria> critCollection, SqlTable leftTable, SqlTable rightTable)
		{
			int index = -1;
			for (int i = 0; i < critCollection.Size(); i++)
			{
				SqlGeneralColumn leftColumn = ((SqlGeneralColumn)critCollection.Get(i).GetLeft());
				SqlTable leftColumnTable = leftColumn.GetTable();
				SqlGeneralColumn rightColumn = ((SqlGeneralColumn)critCollection.Get(i).GetRight());
				SqlTable rightColumnTable = rightColumn.GetTable();
				if (StringHelper.IsKeyMatch(leftColumnTable.GetAlias(), leftTable.GetAlias()) && StringHelper.IsKeyMatch(rightColumnTable.GetAlias(), rightTable.GetAlias()))
				{
					index = i;
					break;
				}
				else if (StringHelper.IsKeyMatch(leftColumnTable.GetAlias(), rightTable.GetAlias()) && StringHelper.IsKeyMatch(rightColumnTable.GetAlias(), leftTable.GetAlias()))
				{
					index = i;
					break;
				}
			}
			SqlCriteria ret = null;
			if (index != -1)
			{
				ret = critCollection.Get(index);
				critCollection.RemoveAt(index);
			}
			return ret;
		}
	}

	/// <summary>
	/// Rewrites a select whose FROM table starts with a FULL join as SELECT qN.* over a UNION of
	/// the same query with every join turned LEFT in one branch and RIGHT in the other.
	/// </summary>
	internal sealed class FullOuterJoinExpander : StatementHandler
	{
		/// <summary>
		/// Numbers generated subquery aliases q0, q1 and so on for this instance, so two full joins
		/// expanded by one expander, such as one on each side of a union, get different aliases.
		/// </summary>
		private int aliasCounter = 0;
		public FullOuterJoinExpander(StatementHandler next,
            ItemCollection<Exception> defaultHandler) : base(next, defaultHandler)
		{

		}

		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
		{
			if (statement is SqlSelectUnionStatement)
			{
				SqlSelectUnionStatement unionStatement = (SqlSelectUnionStatement)statement;
				Handle(unionStatement.GetLeft(), metadata, scope);
				Handle(unionStatement.GetRight(), metadata, scope);
			}
			else
			{
				SqlSelectStatement select = (SqlSelectStatement)statement;
				if (select.GetTable() == null)
				{
					return;
				}
				MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
				modifier.ModifySafely(select);
				// Only the first join on the FROM table is tested; when it is FULL the whole join
				// list is rebuilt, otherwise the select is left alone.
				if (!select.GetTable().HasJoin() || select.GetTable().GetJoin().GetJoinType() != JoinType.FULL)
				{
					return;
				}
				EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlJoin> joins = select.GetJoins();
				// The LEFT branch keeps unmatched rows from the base table and the RIGHT branch
				// keeps unmatched rows from the joined tables, which together give the rows a full
				// outer join returns.
				SqlTable left = BuildJoinedTable(select.GetTable(), joins, JoinType.LEFT);
				SqlTable right = BuildJoinedTable(select.GetTable(), joins, JoinType.RIGHT);


				SqlSelectUnionStatement union = new SqlSelectUnionStatement(CreateBranch(left, select), select.GetDialectProcessor());
				// UNION rather than UNION ALL, so a matched row, which both branches produce,
				// appears once.
				union.SetUnionType(UnionType.UNION);
				union.SetRight(CreateBranch(right, select));


				// The wildcard's table is built from the alias alone, so the new column list names
				// only the subquery.
				SqlTable subQueryTable = SqlTable.CreateNestedQueryBuilder(union).SetAlias("q" + (aliasCounter++)).Build();
				string subQueryAlias = subQueryTable.GetAlias();
				SqlWildcardColumn wildcard = new SqlWildcardColumn(SqlTable.CreateBuilder(subQueryAlias).Build());
				SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
				columns.Add(wildcard);
				select.SetColumns(columns);
				// Set subquery table as target table
				select.SetTable(subQueryTable);
				// Each branch already carries the original WHERE, GROUP BY, HAVING, ORDER BY,
				// limit and offset, and those clauses name tables the outer query can no longer
				// see, so all of them are cleared here.
				select.SetHavingClause(null);
				select.SetGroupByClause(new SqlCollection<SqlExpression>(), false);
				select.SetCriteria(null);
				select.SetOrderBy(new SqlCollection<SqlOrderSpec>());
				select.SetLimitExpr(null);
				select.SetOffsetExpr(null);
			}
		}

		/// <summary>
		/// Copies the base table without its join, keeping its parts, alias, nested join and other
		/// attributes, then appends the joins in order with the forced join type, each keeping its
		/// outer and each flags and its condition.
		/// </summary>
		private SqlTable BuildJoinedTable(SqlTable table, SqlCollection<SqlJoin> joins, JoinType joinType)
		{
			SqlTable ret = SqlTable.CreateBuilder(table.GetName()).SetParts(table.GetParts())
				.SetAlias(table.GetAlias()).SetJoin(null).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
			foreach (SqlJoin join in joins)
			{
				ret = NormalizationHelper.AppendJoin(ret, join.GetTable(), joinType, join.HasOuter(), join.IsEach(), join.GetCondition());
			}
			return ret;
		}

		/// <summary>
		/// Builds one union branch from the source select's clauses over the given FROM table; the
		/// branch gets a null dialect processor, while the union takes the source's.
		/// </summary>
		private SqlSelectStatement CreateBranch(SqlTable table, SqlSelectStatement source)
		{
			SqlSelectStatement branch = new SqlSelectStatement(null);
			branch.SetColumns(source.GetColumns());
			branch.SetTable(table);
			branch.SetHavingClause(source.GetHavingClause());
			branch.SetGroupByClause(source.GetGroupBy(),source.GetEachGroupBy());
			branch.SetCriteria(source.GetCriteria());
			branch.SetLimitExpr(source.GetLimitExpr());
			branch.SetOffsetExpr(source.GetOffsetExpr());
			branch.SetOrderBy(source.GetOrderBy());
			return branch;
		}
	}

	internal sealed class AsteriskExpander : NormalizationStep
	{

		public AsteriskExpander(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.ExpandAsterisk, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			// Process is called on SubQueryFlattener, which is given WildcardExpander2 as its next
			// handler; the wildcard expander is built first because each handler takes its
			// successor in the constructor.
			StatementHandler handler = new WildcardExpander2(null, Errors, true);
			handler = new SubQueryFlattener(handler, Errors);
			handler.Process((SqlQueryStatement)statement, Metadata, scope);
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement);
			return (result);
		}
	}

	internal sealed class UniqueAliasFixer : NormalizationStep
	{

		public UniqueAliasFixer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.FixUniqueAlias, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			try
			{
				// Failures are added to Errors instead of thrown, leaving the statement in
				// whatever state the rewrite had reached.
				FixAliases((SqlQueryStatement)statement);
			}
			catch (Exception exp)
			{
				Errors.Add(exp);
			}
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement);
			return (result);
		}

        /// <summary>
        /// Only a plain select is changed; any other query, a union included, is returned as it is
        /// without visiting its parts. The column list is renamed in place and then set back on the
        /// select.
        /// </summary>
        private static SqlQueryStatement FixAliases(SqlQueryStatement query)
		{
			if (query is SqlSelectStatement)
			{
				SqlSelectStatement select = (SqlSelectStatement)query;
                SqlCollection<SqlColumn> columns = select.GetColumns();
				SqlConditionNode havNode = select.GetHavingClause();
				SqlConditionNode criteria = select.GetCriteria();
                SqlCollection<SqlOrderSpec> orderBy = select.GetOrderBy();
                SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
                SqlCollection<SqlTable> tables = select.GetTables();
                SqlCollection<SqlValueExpression> parameters = select.GetParameterList();
				bool fromLast = select.GetFromLast();
				SqlExpression limitNode = select.GetLimitExpr();
				SqlExpression offsetNode = select.GetOffsetExpr();
				
				RenameDuplicateAliases(columns, select.GetTable());
				select.SetColumns(columns);
                return select;
			}
			else
			{
			
				return query;
			}
		}

		/// <summary>
		/// Walks the columns from last to first and gives a numeric suffix to each non-wildcard
		/// general, formula or distinct-from column whose alias matches another column of the same
		/// table under StringSlicer.O. The suffix counts those other columns: an alias total
		/// matched by two of them becomes total2. Columns without an alias are never renamed, and a
		/// null list is ignored.
		/// </summary>
		private static void RenameDuplicateAliases(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns, EvdeFen.Sql.SqlTable baseTable)
		{
			if (columns == null)
			{
				return;
			}
			for (int i = columns.Size() - 1; i >= 0; i--)
			{
				SqlColumn column = columns.Get(i);
				if ((column is SqlGeneralColumn && !(column is SqlWildcardColumn)) || column is SqlFormulaColumn || column is SqlDistinctFromColumn)
				{	
					
					string alias = column.GetAlias();
					int index = 0;

					if (alias != null)
					{
						
						for (int j = 0; j < columns.Size(); j++)
						{
							SqlColumn other = columns.Get(j);
							if (j == i)
							{
								continue;
							}
							if (other.GetAlias() == null)
							{
								continue;
							}
							bool isSame = false;

							// Equal aliases collide only within one table: both table aliases are
							// compared when both columns have a table, a column without a table is
							// taken to belong to baseTable, and two columns without tables always
							// count as the same.
							if (StringSlicer.O(alias, other.GetAlias()))
							{
								if (other.GetTable() != null && column.GetTable() != null)
								{
									string otherTableAlias = other.GetTable().GetAlias();
									string tAlias = column.GetTable().GetAlias();
									
									if (StringSlicer.O(otherTableAlias, tAlias))
									{
										isSame = true;
									}
								}
                                else if (other.GetTable() != null)
                                {
                                    string otherTableAlias = other.GetTable().GetAlias();
                                    string tAlias = baseTable.GetAlias();

                                    if (StringSlicer.O(otherTableAlias, tAlias))
                                    {
                                        isSame = true;
                                    }
                                }
                                else if (column.GetTable() != null)
                                {
                                    string otherTableAlias = column.GetTable().GetAlias();
                                    string tAlias = baseTable.GetAlias();

                                    if (StringSlicer.O(otherTableAlias, tAlias))
                                    {
                                        isSame = true;
                                    }
                                }
                                else
                                {
                                    isSame = true;
                                }
							}
							if (isSame)
							{
								index++;
							}
						}
					}

					// The column is rebuilt as a new object of the same kind, keeping its name and
					// kind-specific parts, with only the alias changed.
					if (index > 0)
					{
						string newAlias = alias + index;
						if (column is SqlGeneralColumn)
						{
							column = new SqlGeneralColumn(column.GetTable(), column.GetColumnName(), newAlias, column.GetValueExpr());
						}
						else if (column is SqlAnalyticFormulaColumn)
						{
							// Tested ahead of SqlFormulaColumn, so a column passing both tests
							// keeps its over clause and null policy as an analytic column.
							column = new SqlAnalyticFormulaColumn(column.GetColumnName(), newAlias,
								((SqlAnalyticFormulaColumn)column).GetParameters(), true, ((SqlAnalyticFormulaColumn)column).GetOverClause(), ((SqlAnalyticFormulaColumn)column).GetNullPolicy());
						}
						else if (column is SqlFormulaColumn)
						{
							column = new SqlFormulaColumn(column.GetColumnName(), newAlias,
								((SqlFormulaColumn)column).GetParameters(), ((SqlFormulaColumn)column).GetOverClause());
						}
						else if (column is SqlDistinctFromColumn)
						{
							SqlDistinctFromColumn sdfc = (SqlDistinctFromColumn)column;
							column = new SqlDistinctFromColumn(sdfc.GetColumnName(), newAlias, sdfc.GetLeft(), sdfc.GetRight(), sdfc.IsNotDistinct());
						}
						// Since the loop runs backwards, the renamed column's new alias is
						// compared again with every other column; once it matches none, index
						// stays 0 and the walk moves on.
						columns.Set(i, column);
						// re-examine the renamed column at the same position
						i++;
					}
				}
			}
		}
	}

	internal sealed class FormulaAliasNormalizer : NormalizationStep
	{

		public FormulaAliasNormalizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.FormulaAlias, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			ColumnAliasAssigner assigner = new ColumnAliasAssigner(null, Errors);
			assigner.Process(statement, Metadata, scope);
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool ret;
			// Accepts any query statement with at least one column, including selects without a
			// table, unlike steps that require a table.
			if (!(statement is SqlQueryStatement))
			{
				ret = false;
			}
			else
			{
				ret = (statement.GetColumns().Size() != 0);
			}
			return (ret);
		}
	}

	internal sealed class FullOuterJoinNormalizer : NormalizationStep
	{

		public FullOuterJoinNormalizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.FullOuterJoin, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			FullOuterJoinExpander expander = new FullOuterJoinExpander(null, Errors);
			expander.Process(statement, Metadata, scope);
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement);
			return (result);
		}
	}

	internal sealed class FunctionResolutionNormalizer : NormalizationStep
	{
		/// <summary>
		/// ColumnMapping2 entries handed to ColumnMappingModifier for each select the step reaches.
		/// </summary>
		private readonly ItemCollection<ColumnMapping2> functionProviders;
		/// <summary>
		/// May be null; then no function resolver is requested and null is passed on as the
		/// resolver.
		/// </summary>
		IDataConnection connection;
		public FunctionResolutionNormalizer(NormalizationOptions options,
            IDataConnection dataConnection, IDataMetadata metadata, ItemCollection<Exception> defaultHandler,
			ItemCollection<ColumnMapping2> paramPositionHandler) : base(options, metadata,  defaultHandler)
		{
			functionProviders = paramPositionHandler;
			connection = dataConnection;
		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			try
			{
				// The resolver is requested for this statement, and exceptions from the request or
				// the rewrite are recorded in Errors.
				IFunctionResolver resolver = connection == null ? null : connection.GetFunctionResolver(statement);
				ResolveFunctions((SqlQueryStatement)statement, functionProviders, resolver);
			}
			catch (Exception exp)
			{
				Errors.Add(exp);
			}
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			// Accepts every SqlQueryStatement, with or without a table, as well as whatever
			// IsSelectWithColumnsAndTable accepts.
			bool ret = NormalizationStep.IsSelectWithColumnsAndTable(statement) || (statement is SqlQueryStatement);
			return (ret);
		}

		/// <summary>
		/// Recurses through both sides of a union down to each select, where a
		/// ColumnMappingModifier edits the statement through a SqlParser built on it.
		/// </summary>
		private static SqlQueryStatement ResolveFunctions(SqlQueryStatement query,
			ItemCollection<ColumnMapping2> functionProviders, IFunctionResolver resolver)
		{
			
			if (query is SqlSelectUnionStatement)
			{
				SqlSelectUnionStatement union = (SqlSelectUnionStatement)query;
				SqlQueryStatement left = union.GetLeft();
				SqlQueryStatement right = union.GetRight();
				ResolveFunctions(left, functionProviders, resolver);
				ResolveFunctions(right, functionProviders, resolver);
				return query;
			}
			
			ColumnMappingModifier
				modifier = new ColumnMappingModifier(functionProviders, resolver);

			SqlParser parser = new SqlParser(query);
			modifier.Modify(parser);
			return (SqlSelectStatement)query;			
		}
	}

	/// <summary>
	/// Replaces a select's list of several FROM tables with one explicit join chain of the
	/// configured type, carrying no ON conditions, for a following handler to fill in.
	/// </summary>
	internal class JoinTypeConverter : StatementHandler
	{
		/// <summary>
		/// Join type used for every join the converter creates.
		/// </summary>
		private JoinType joinType;
		public JoinTypeConverter(StatementHandler next, ItemCollection<Exception> defaultHandler, JoinType joinType) : base(next, defaultHandler)
		{
			this.joinType = joinType;
		}

		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
		{
			if (!(statement is SqlQueryStatement))
			{
				return;
			}
			if (statement is SqlSelectUnionStatement)
			{
				Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
				Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
				return;
			}
			SqlSelectStatement select = (SqlSelectStatement)statement;
			MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
			modifier.ModifySafely(select);
			// A select with a single table has nothing to join and is left unchanged.
			if (!SqlQueryAnalysis.HasMultipleTables(select))
			{
				return;
			}
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables = select.GetTables();
			// Read before the tables are replaced and written back afterwards, so the rewritten
			// select keeps the original WHERE clause.
			EvdeFen.Sql.SqlConditionNode criteria = statement.GetCriteria();
			SqlTable right = tables.Get(tables.Size() - 1);
			// Folds from the right. For tables a, b, c with INNER: at i=2, b is joined to c; at
			// i=1 the right side b JOIN c already has a join, so it is wrapped as a nested join
			// and a is joined to (b JOIN c).
			for (int i = tables.Size() - 1; i >= 1; i--)
			{
				SqlTable left = tables.Get(i - 1);
				// Only INNER, RIGHT and FULL wrap a right side that already has a join; for CROSS,
				// NATURAL or COMMA it is passed to AppendJoin as it is.
				bool flag = this.joinType == JoinType.INNER || this.joinType == JoinType.RIGHT || this.joinType == JoinType.FULL;
				if (right.HasJoin() && flag)
				{
					right = SqlTable.CreateNestedJoinBuilder(right).Build();
				}
				// Joins get a null condition; matching criteria stay in the WHERE clause.
				right = NormalizationHelper.AppendJoin(left, right, this.joinType, false, false, null);
			}
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> joinedTables = new EvdeFen.Sql.SqlCollection<SqlTable>();
			joinedTables.Add(right);
			select.SetTables(joinedTables);
			select.SetCriteria(criteria);
		}
	}

	internal sealed class ImplicitJoinNormalizer : NormalizationStep
	{
		public ImplicitJoinNormalizer(NormalizationOptions options, IDataMetadata metadata, ItemCollection<Exception> errors) : base(options, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			JoinTypeConverter converter = null;
			// Options picks the join type; any other option leaves converter null and the
			// statement untouched. The cross join gets no InnerJoinFlattener as next handler,
			// while the natural, comma and inner cases do.
			if (NormalizationOptions.ImplicitCrossJoin == this.Options)
			{
				converter = new JoinTypeConverter(null, Errors, JoinType.CROSS);
			}
			else if (NormalizationOptions.ImplicitNaturalJoin == this.Options)
			{
				converter = new JoinTypeConverter(new InnerJoinFlattener(null, Errors), Errors, JoinType.NATURAL);
			}
			else if (NormalizationOptions.ImplicitCommaJoin == this.Options)
			{
				converter = new JoinTypeConverter(new InnerJoinFlattener(null, Errors), Errors, JoinType.COMMA);
			}
			else if (NormalizationOptions.ImplicitInnerJoin == this.Options)
			{
				converter = new JoinTypeConverter(new InnerJoinFlattener(null, Errors), Errors, JoinType.INNER);
			}
			if (converter == null)
			{
				return;
			}
			converter.Process((SqlQueryStatement)statement, Metadata, scope);
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement);
			return (result);
		}
	}

	internal sealed class LikeToEqualsNormalizer : NormalizationStep
	{

		public LikeToEqualsNormalizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.TransformLikeToEquals, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			try
			{
				// The modifier edits the statement through a SqlParser built on it; failures go to
				// Errors.
				new LikeToEqualityModifier().Modify(new SqlParser(statement));
			}
			catch (Exception exp)
			{
				Errors.Add(exp);
			}
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement);
			return (result);
		}
	}

	internal sealed class CriteriaMinimizer : NormalizationStep
	{
		/// <summary>
		/// May be null, in which case folding is case-insensitive.
		/// </summary>
		IDataConnection connection;
		public CriteriaMinimizer(IDataMetadata metadata, IDataConnection dataConnection, ItemCollection<Exception> errors) : base(NormalizationOptions.MinimizeCriteria, metadata, errors)
		{
			connection = dataConnection;
		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{

			// Selects with columns and a table are constant-folded inside a try that records
			// failures in Errors; column statements with a table go through a CriteriaSimplifier
			// handler instead.
			if (NormalizationStep.IsSelectWithColumnsAndTable(statement))
			{
				try
				{
					bool isCaseSensitive = false;
					
					if (connection != null)
					{
						// Case-sensitive folding is chosen only when the connection's
						// QueryEngineMode property matches CaseSensitive under
						// StringHelper.IsKeyMatch.
						isCaseSensitive = StringHelper.IsKeyMatch("CaseSensitive",connection.GetConnectionProperty("QueryEngineMode"));
					}

					new ConstantFoldingModifier(isCaseSensitive).Modify(new SqlParser(statement));
				}
				catch (Exception exp)
				{
					Errors.Add(exp);
				}
			}
			else if (NormalizationStep.IsColumnStatementWithTable(statement))
			{
				CriteriaSimplifier simplifier = new CriteriaSimplifier(null, Errors);
				simplifier.Process(statement, Metadata, scope);
			}
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement) || NormalizationStep.IsColumnStatementWithTable(statement);
			return (result);
		}
	}

	/// <summary>
	/// Runs KeyNullCriteriaRemover, built with the step's metadata, over a SqlParser on qualifying
	/// selects, recording failures in Errors.
	/// </summary>
	internal sealed class IsNullKeyColumnMinimizer : NormalizationStep
	{

		public IsNullKeyColumnMinimizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.MinimizeIsnullKeyColumn, metadata, errors)
		{

		}

		public override void Apply(SqlStatement statement, CommonTableScope scope)
		{
			try
			{
				new KeyNullCriteriaRemover(Metadata).Modify(new SqlParser(statement));
			}
			catch (Exception exp)
			{
				Errors.Add(exp);
			}
		}

        protected internal override bool ShouldApply(SqlStatement statement)
		{
			bool result = NormalizationStep.IsSelectWithColumnsAndTable(statement);
			return (result);
		}
	}
}
