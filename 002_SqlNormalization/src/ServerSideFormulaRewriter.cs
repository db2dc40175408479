/*
 * Overrides the two NestedQueryRewriter hooks for formula columns. AggregateOnlyChecker treats a
 * formula as expandable unless the walk meets an analytic column, a known aggregation or a window
 * function. ServerSideColumnCollector then lists plain columns and the formulas the resolver
 * reports as server-side functions. It stops descending at each of those, and at subqueries and
 * literal values.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class ServerSideFormulaRewriter : NestedQueryRewriter
	{
		/// <summary>
		/// Delegates with a null name.
		/// </summary>
		public ServerSideFormulaRewriter(SqlQueryAnalyzer analyzer)
			: this(analyzer, null)
		{
		}

		public ServerSideFormulaRewriter(SqlQueryAnalyzer analyzer, string name)
			: base(analyzer, name)
		{
		}

		protected override SqlCollection<SqlColumn> ExpandFormulaColumns(SqlQueryAnalyzer analyzer, SqlTable table, SqlFormulaColumn formula)
		{
			ServerSideFormulaRewriter.ServerSideColumnCollector collector = new ServerSideFormulaRewriter.ServerSideColumnCollector(analyzer, table);
			// A new collector per formula keeps columns from earlier formulas out of the result.
			return collector.CollectColumns(formula);
		}

		protected override bool IsExpandableFormula(SqlQueryAnalyzer analyzer, SqlFormulaColumn formula)
		{
			ServerSideFormulaRewriter.AggregateOnlyChecker checker = new ServerSideFormulaRewriter.AggregateOnlyChecker();
			return checker.IsServerAggregate(formula);
		}

		private sealed class ServerSideColumnCollector : SqlModifier
		{
			public ServerSideColumnCollector(SqlQueryAnalyzer analyzer, SqlTable table)
			{
				this.analyzer = analyzer;
				this.table = table;
			}

			/// <summary>
			/// Columns accumulate on the instance across calls, and the returned list is that
			/// internal collection itself.
			/// </summary>
			public SqlCollection<SqlColumn> CollectColumns(SqlExpression expression)
			{
				this.Visit(expression);
				return this.columns;
			}

			protected override bool Modify(SqlStatement statement)
			{
				return true;
			}

			protected override SqlExpression Visit(SqlExpression expression)
			{
				SqlExpression result;
				if (expression is SqlValueExpression)
				{
					result = expression;
				}
				else
				{
					result = base.Visit(expression);
				}
				return result;
			}

			/// <summary>
			/// Plain columns and server-side formulas are recorded whole and not descended into.
			/// Other formulas go to the base walk, so server-side parts inside them are still
			/// found.
			/// </summary>
			protected override SqlColumn Visit(SqlColumn column)
			{
				if (column is SqlSubQueryColumn)
				{
					return column;
				}
				if (column is SqlGeneralColumn)
				{
					this.columns.Add(column);
					return column;
				}
				if (column is SqlFormulaColumn)
				{
					IFunctionResolver functionResolver = StatementRewriter.GetFunctionResolver(this.analyzer);
					SqlFormulaColumn formula = (SqlFormulaColumn)column;
					SqlTable formulaTable = formula.GetTable();
					// A formula without its own table is checked against the table given to the
					// collector.
					if (formulaTable == null)
					{
						formulaTable = this.table;
					}
					if (functionResolver.IsServerSideFunction(formulaTable, formula, false))
					{
						this.columns.Add(column);
						return column;
					}
				}
				return base.Visit(column);
			}

			private readonly SqlTable table;

			private readonly SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();

			private readonly SqlQueryAnalyzer analyzer;
		}

		private sealed class AggregateOnlyChecker : SqlModifier
		{
			/// <summary>
			/// An analytic formula rejects the check whatever its name. Other formulas reject it
			/// when named as an aggregation or a window function, and the walk does not enter
			/// either kind.
			/// </summary>
			protected override SqlColumn Visit(SqlColumn column)
			{
				if (column is SqlAnalyticFormulaColumn)
				{
					this.result = false;
					return column;
				}
				if (column is SqlFormulaColumn)
				{
					string columnName = column.GetColumnName();
					if (SqlUtilities.IsKnownAggragation(columnName) || SqlUtilities.IsWindowFunctions(columnName))
					{
						this.result = false;
						return column;
					}
				}
				return base.Visit(column);
			}

			/// <summary>
			/// result starts true and can only be cleared, so an instance gives a valid answer for
			/// one walk only; IsExpandableFormula builds a new checker each time.
			/// </summary>
			public bool IsServerAggregate(SqlColumn column)
			{
				this.Visit(column);
				return this.result;
			}

			private bool result = true;
		}
	}
}
