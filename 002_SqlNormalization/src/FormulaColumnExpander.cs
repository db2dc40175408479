/*
 * Overrides the two NestedQueryRewriter hooks by walking a formula with DependencyCollector. A
 * formula counts as expandable only when an aggregate call turns up somewhere other than at its
 * root. Its expansion lists the plain columns it references, followed by those aggregate calls.
 * The walk stops at subqueries, literal values, aggregates and plain columns, so columns inside an
 * aggregate's arguments are never collected.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class FormulaColumnExpander : NestedQueryRewriter
	{
		public FormulaColumnExpander(SqlQueryAnalyzer analyzer)
			: base(analyzer)
		{
		}

		protected override bool IsExpandableFormula(SqlQueryAnalyzer analyzer, SqlFormulaColumn formula)
		{
			FormulaColumnExpander.DependencyCollector collector = new FormulaColumnExpander.DependencyCollector(analyzer);
			collector.CollectFrom(formula);
			return !collector.GetAggregateColumns().IsEmpty();
		}

		protected override SqlCollection<SqlColumn> ExpandFormulaColumns(SqlQueryAnalyzer analyzer, SqlTable table, SqlFormulaColumn formula)
		{
			// A fresh collector is used here because collected lists are never cleared between
			// walks.
			FormulaColumnExpander.DependencyCollector collector = new FormulaColumnExpander.DependencyCollector(analyzer);
			collector.CollectFrom(formula);
			SqlCollection<SqlColumn> aggregateColumns = collector.GetAggregateColumns();
			SqlCollection<SqlColumn> generalColumns = collector.GetGeneralColumns();
			// General columns come first in the result, then the aggregate calls.
			SqlCollection<SqlColumn> result = new SqlCollection<SqlColumn>();
			if (!generalColumns.IsEmpty())
			{
				result.AddAll(generalColumns);
			}
			result.AddAll(aggregateColumns);
			return result;
		}

		private sealed class DependencyCollector : SqlModifier
		{
			public DependencyCollector(SqlQueryAnalyzer analyzer)
			{
				this.analyzer = analyzer;
			}

			public void CollectFrom(SqlFormulaColumn formula)
			{
				// Only depth is reset. The two lists keep what earlier calls gathered, so a reused
				// instance reports the union of all walks.
				this.depth = 0;
				this.Visit((SqlColumn)formula);
			}

			public SqlCollection<SqlColumn> GetAggregateColumns()
			{
				return this.aggregateColumns;
			}

			public SqlCollection<SqlColumn> GetGeneralColumns()
			{
				return this.generalColumns;
			}

			protected override bool Modify(SqlStatement statement)
			{
				return true;
			}

			/// <summary>
			/// Literal values are returned without descending into them.
			/// </summary>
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
			/// depth is never decremented, so it counts column visits rather than nesting; the root
			/// formula is visit 1. For example, a non-aggregate root wrapping SUM(x) makes SUM
			/// visit 2, so SUM is recorded, while a root that is itself an aggregate is returned
			/// unrecorded.
			/// </summary>
			protected override SqlColumn Visit(SqlColumn column)
			{
				this.depth++;
				if (column is SqlSubQueryColumn)
				{
					return column;
				}
				if (column is SqlFormulaColumn)
				{
					IFunction function = StatementRewriter.ResolveFunction((SqlFormulaColumn)column, this.analyzer);
					if (function != null && function.IsAggregateFunction())
					{
						// An aggregate is returned without visiting its arguments, whether or not
						// it is recorded.
						if (this.depth > 1)
						{
							this.aggregateColumns.Add(column);
						}
						return column;
					}
				}
				else if (column is SqlGeneralColumn)
				{
					this.generalColumns.Add(column);
					return column;
				}
				// Non-aggregate formulas and other columns go to the base walk, which reaches
				// their inner columns.
				return base.Visit(column);
			}

			private readonly SqlQueryAnalyzer analyzer;

			private readonly SqlCollection<SqlColumn> aggregateColumns = new SqlCollection<SqlColumn>();

			private readonly SqlCollection<SqlColumn> generalColumns = new SqlCollection<SqlColumn>();

			private int depth;
		}
	}
}
