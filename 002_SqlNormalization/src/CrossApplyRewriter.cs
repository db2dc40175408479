/*
 * Rewrites a SELECT whose FROM chain has CROSS APPLY table-valued functions into a chain of inner
 * joins onto generated nested queries. ResolveStatement clones the statement and passes its table
 * to RewriteTable. RewriteTable first recurses down the join chain, then has NormalizeCrossApplies
 * qualify bare column parameters and rebuild applies that lack an alias or column definitions.
 * Each apply then becomes a synthetic table, recognisable by the name prefix IsCrossApplyTable
 * checks, whose query selects one function column built from the apply. The aliases and
 * columnNames stacks are shared down the recursion, with m calls paired against e calls.
 */
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class CrossApplyRewriter : TableAwareBuilder
	{
		/// <summary>
		/// Recognises the synthetic tables built by RewriteTable by their name prefix; a null table
		/// or a null name gives false.
		/// </summary>
		public static bool IsCrossApplyTable(SqlTable table)
		{
			if (table != null && table.GetName() != null)
			{
				return table.GetName().StartsWith("_ca1234567890");
			}
			return false;
		}

		/// <summary>
		/// Returns the table unchanged when no apply needs rebuilding; otherwise returns a rebuilt
		/// copy carrying a new cross-apply chain, with its pivot cleared.
		/// </summary>
		private static SqlTable NormalizeCrossApplies(SqlTable table, NodeStack<string> aliases, NodeStack<string[]> columnNames)
		{
			NodeStack<SqlCrossApply> applies = new NodeStack<SqlCrossApply>();
			SqlCrossApply sqlCrossApply = table.GetCrossApply();
			// First pass, in chain order: bare column parameters are qualified against the aliases
			// recorded so far. Then the apply's alias, or its function name when the alias is
			// blank, and its declared column names are recorded for the applies after it.
			while (sqlCrossApply != null)
			{
				applies.m(sqlCrossApply);
				ResolveParameters(sqlCrossApply.GetTableValuedFunction(), aliases, columnNames);
				aliases.m(StringComparisons.IsBlank(sqlCrossApply.GetAlias()) ? sqlCrossApply.GetTableValuedFunction().GetColumnName() : sqlCrossApply.GetAlias());
				string[] array = new string[sqlCrossApply.GetColumnDefinitions().Size()];
				for (int i = 0; i < sqlCrossApply.GetColumnDefinitions().Size(); i++)
				{
					SqlColumnDefinition sqlColumnDefinition = sqlCrossApply.GetColumnDefinitions().Get(i);
					array[i] = sqlColumnDefinition.ColumnName;
				}
				columnNames.m(array);
				sqlCrossApply = sqlCrossApply.GetCrossApply();
			}
			bool flag = false;
			SqlCrossApply sqlCrossApply2 = null;
			while (applies.c() > 0)
			{
				sqlCrossApply = applies.e();
				SqlCollection<SqlColumnDefinition> columnDefinitions = sqlCrossApply.GetColumnDefinitions();
				// An apply is rebuilt once any apply handled before it was rebuilt, because each
				// new node takes sqlCrossApply2 as its successor. It is also rebuilt when it has
				// no alias or declares no columns. Otherwise the existing node is reused with its
				// own link.
				if (flag || StringComparisons.IsBlank(sqlCrossApply.GetAlias()) || columnDefinitions.Size() == 0)
				{
					string alias = sqlCrossApply.GetAlias();
					// STRING_SPLIT with no WITH list gets one varchar(2000) column named value, so
					// it takes the column-definition path in RewriteTable.
					if (columnDefinitions.Size() == 0 && StringComparisons.EqualsIgnoreCase(sqlCrossApply.GetTableValuedFunction().GetColumnName(), "STRING_SPLIT"))
					{
						SqlColumnDefinition sqlColumnDefinition2 = new SqlColumnDefinition();
						sqlColumnDefinition2.ColumnName = "value";
						sqlColumnDefinition2.DataType = "varchar";
						sqlColumnDefinition2.ColumnSize = "2000";
						columnDefinitions.Add(sqlColumnDefinition2);
					}
					sqlCrossApply2 = new SqlCrossApply(sqlCrossApply.GetTableValuedFunction(), alias, columnDefinitions, sqlCrossApply2);
					flag = true;
				}
				else
				{
					sqlCrossApply2 = sqlCrossApply;
				}
				// Balances the one m call on each stack made per apply in the first pass.
				aliases.e();
				columnNames.e();
			}
			return flag ? SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction())
				.SetCrossApply(sqlCrossApply2)
				.SetPivot(null)
				.Build() : table;
		}

		/// <summary>
		/// A parameter that ResolveExpression returns as a different object is removed and
		/// reinserted at the same index i, so the argument order is kept.
		/// </summary>
		private static void ResolveParameters(SqlFormulaColumn function, NodeStack<string> aliases, NodeStack<string[]> columnNames)
		{
			SqlCollection<SqlExpression> parameters = function.GetParameters();
			for (int i = 0; i < parameters.Size(); i++)
			{
				SqlExpression expr = parameters.Get(i);
				SqlExpression sqlExpression = ResolveExpression(expr, aliases, columnNames);
				if (sqlExpression != expr)
				{
					parameters.RemoveAt(i);
					parameters.Add(i, sqlExpression);
				}
			}
		}

		private static SqlExpression ResolveExpression(SqlExpression expr, NodeStack<string> aliases, NodeStack<string[]> columnNames)
		{
			// Nested function calls are resolved in place and the same object is returned.
			if (expr is SqlFormulaColumn)
			{
				ResolveParameters((SqlFormulaColumn)expr, aliases, columnNames);
			}
			else if (!(expr is SqlWildcardColumn) && expr is SqlGeneralColumn)
			{
				SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)expr;
				// A column with no table qualifier is reported as ambiguous when aliases.c()
				// exceeds 1. Otherwise it is rebuilt against a table named aliases.S(0), keeping
				// its name, alias and value expression.
				if (sqlGeneralColumn.GetTable() == null)
				{
					if (aliases.c() > 1)
					{
						SelectRewriter.ThrowAmbiguousColumn(sqlGeneralColumn.GetColumnName(), null);
					}
					string text = aliases.S(0);
					SqlTable table = SqlTable.CreateBuilder(text).Build();
					expr = new SqlGeneralColumn(table, sqlGeneralColumn.GetColumnName(), sqlGeneralColumn.GetAlias(), sqlGeneralColumn.GetValueExpr(), sqlGeneralColumn.HasAlias());
				}
			}
			return expr;
		}

		public CrossApplyRewriter(IStatementContext context, IFunctionResolver r)
			: base(context, r)
		{
		}

		/// <summary>
		/// Returns null when neither this table nor any table down its join chain has a cross
		/// apply. A rewritten join on a table without a cross apply is attached to a rebuilt copy
		/// of that table. The stacks get this table's alias (or name) and a wildcard column list,
		/// undone in finally even when an error is thrown.
		/// </summary>
		private static SqlTable RewriteTable(SqlTable table, Dialect dialect, SqlCollection<SqlValueExpression> parameters, System.Collections.Generic.HashSet<string> aliasSet, NodeStack<string> aliases, NodeStack<string[]> columnNames)
		{
			aliases.m(table.HasAlias() ? table.GetAlias() : table.GetName());
			columnNames.m(new string[] { "*" });
			try
			{
				SqlJoin sqlJoin = table.GetJoin();
				if (sqlJoin != null)
				{
					SqlTable sqlTable = RewriteTable(sqlJoin.GetTable(), dialect, parameters, aliasSet, aliases, columnNames);
					if (sqlTable != null)
					{
						sqlJoin = new SqlJoin(sqlJoin.GetJoinType(), sqlTable, sqlJoin.GetCondition(), sqlJoin.IsEach(), sqlJoin.HasOuter());
						if (!table.HasCrossApply())
						{
							return SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(sqlJoin)
								.Build();
						}
					}
				}
				if (!table.HasCrossApply())
				{
					return null;
				}
				// Normalization runs on a clone of the table rather than on the table itself.
				table = NormalizeCrossApplies((SqlTable)table.Clone(), aliases, columnNames);
				int num = 1;
				NodeStack<SqlCrossApply> applies = new NodeStack<SqlCrossApply>();
				SqlCrossApply sqlCrossApply = table.GetCrossApply();
				while (sqlCrossApply != null)
				{
					applies.m(sqlCrossApply);
					sqlCrossApply = sqlCrossApply.GetCrossApply();
				}
				// num2 is the total number of applies, and a missing alias is an error only when
				// there is more than one.
				int num2 = applies.c();
				// Each synthetic table takes the current sqlJoin as its join and then becomes the
				// next sqlJoin. Tables handled later therefore wrap those handled earlier, with
				// the rewritten original join innermost.
				while (applies.c() > 0)
				{
					sqlCrossApply = applies.e();
					SqlCollection<SqlExpression> sqlCollection = new SqlCollection<SqlExpression>();
					SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)sqlCrossApply.GetTableValuedFunction().Clone();
					string alias = sqlCrossApply.GetAlias();
					if (StringComparisons.IsBlank(alias))
					{
						if (num2 > 1)
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Table-valued function '" + sqlFormulaColumn.GetColumnName() + "' in CROSS APPLY clause requires an alias"));
						}
					}
					else
					{
						aliasSet.Add(alias.ToLower());
					}
					SqlCollection<SqlColumnDefinition> columnDefinitions = sqlCrossApply.GetColumnDefinitions();
					// With declared columns the arguments are OUTPARNUM (column count), then
					// P1..Pn with alias-qualified names, INPARNUM (input count), clones of the
					// inputs, and CA. E.g. alias s with columns a, b and one input x gives
					// OUTPARNUM=2, P1='s.a', P2='s.b', INPARNUM=1, x, then CA.
					if (columnDefinitions.Size() > 0)
					{
						sqlCollection.Add(new SqlConstantColumn("OUTPARNUM", new SqlValueExpression(new SqlValue(11, columnDefinitions.Size()))));
						for (int i = 0; i < columnDefinitions.Size(); i++)
						{
							SqlColumnDefinition sqlColumnDefinition = columnDefinitions.Get(i);
							string value = (!StringComparisons.IsBlank(alias)) ? (alias + "." + sqlColumnDefinition.ColumnName) : sqlColumnDefinition.ColumnName;
							sqlCollection.Add(new SqlConstantColumn("P" + (i + 1), new SqlValueExpression(new SqlValue(SqlValueType.STRING, value))));
						}
						sqlCollection.Add(new SqlConstantColumn("INPARNUM", new SqlValueExpression(new SqlValue(11, sqlFormulaColumn.GetParameters().Size()))));
						foreach (SqlExpression parameter in sqlFormulaColumn.GetParameters())
						{
							sqlCollection.Add((SqlExpression)parameter.Clone());
						}
						// The rebuilt apply has a null successor, so the CA text covers only this
						// function; a null result is raised as a syntax error.
						SqlCrossApply expr = new SqlCrossApply(sqlCrossApply.GetTableValuedFunction(), sqlCrossApply.GetAlias(), sqlCrossApply.GetColumnDefinitions(), null);
						string value2 = SqlBuilder.CreateBuilder().BuildCrossApply(expr);
						if (value2 == null)
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, CrossApplyRowSource.CrossApplyErrorMessage));
						}
						sqlCollection.Add(new SqlConstantColumn("CA", new SqlValueExpression(new SqlValue(SqlValueType.STRING, value2))));
					}
					else
					{
						// Without column definitions, functions for which TableFunctionChecker.Mr
						// is true are rejected; any other function call is passed as the only
						// argument.
						if (TableFunctionChecker.Mr(sqlFormulaColumn.GetColumnName()))
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Cross apply table valued function '" + sqlFormulaColumn.GetColumnName() + "' should be used with WITH clause."));
						}
						sqlCollection.Add(sqlFormulaColumn);
					}
					// The wrapper name is CrossApplyRowSource.TableValueTag when columns are
					// declared and RowBuilder.Y otherwise.
					SqlFormulaColumn funCol = new SqlFormulaColumn(columnDefinitions.Size() > 0 ? CrossApplyRowSource.TableValueTag : RowBuilder.Y, sqlFormulaColumn.GetAlias(), sqlCollection);
					SqlCollection<SqlColumn> sqlCollection2 = new SqlCollection<SqlColumn>();
					sqlCollection2.Add(funCol);
					// The synthetic query selects that single column from a placeholder #dummy
					// table carrying the apply's alias, and it shares the outer statement's
					// parameter list.
					SqlSelectStatement sqlSelectStatement = new AliasedSelectStatement(new SqlSelectStatement(dialect), false, AliasedSelectStatement.SelectMode.Default);
					sqlSelectStatement.SetParameterList(parameters);
					sqlSelectStatement.SetColumns(sqlCollection2);
					sqlSelectStatement.SetTable(SqlTable.CreateBuilder("#dummy").SetAlias(alias).Build());
					// Names are the prefix plus a counter starting at 1, so the first apply
					// handled gets _ca12345678901 and the second _ca12345678902.
					SqlTable sqlTable2 = SqlTable.CreateBuilder(null, null, "_ca1234567890" + num++).SetAlias(alias).SetJoin(sqlJoin)
						.SetNestedJoin(null)
						.SetQuery(sqlSelectStatement)
						.SetTableValueFunction(null)
						.SetCrossApply(null)
						.SetPivot(null)
						.Build();
					sqlJoin = new SqlJoin(JoinType.INNER, sqlTable2, null);
				}
				// The original table is rebuilt with its catalog, schema, name, alias and query,
				// but without setting a cross apply; the chain of synthetic inner joins takes its
				// place.
				return SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(sqlJoin)
					.SetQuery(table.GetQuery())
					.Build();
			}
			finally
			{
				aliases.e();
				columnNames.e();
			}
		}

		/// <summary>
		/// Only SELECT statements are handled, and the statement is cloned before its table is
		/// replaced; null means no rewrite applies.
		/// </summary>
		protected override SqlQueryStatement ResolveStatement(IStatementContext query)
		{
			SqlQueryStatement select = query.GetQuery().GetQuery().GetSelect();
			if (!(select is SqlSelectStatement))
			{
				return null;
			}
			SqlTable table = select.GetTable();
			System.Collections.Generic.HashSet<string> aliasSet = new System.Collections.Generic.HashSet<string>();
			NodeStack<string> aliases = new NodeStack<string>();
			NodeStack<string[]> columnNames = new NodeStack<string[]>();
			select = (SqlQueryStatement)select.Clone();
			SqlTable table2 = RewriteTable(table, select.GetDialectProcessor(), select.GetParameterList(), aliasSet, aliases, columnNames);
			if (table2 == null)
			{
				return null;
			}
			select.SetTable(table2);
			return select;
		}

		/// <summary>
		/// Always passes false for ignoreErrorsFlag, whatever the caller supplied.
		/// </summary>
		protected override MockQueryRunner CreateResult(IDataAccessor e, IStatementContext query, bool ignoreErrorsFlag)
		{
			return base.CreateResult(e, query, false);
		}
	}
}
