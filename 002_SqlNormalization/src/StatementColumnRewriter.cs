/*
 * Rewrites column references in a parsed statement against that statement's own select list. The
 * constructor reads the select list once and splits it into plain (general and constant) columns
 * and formula columns. The visitor then resolves general columns in the select list. In HAVING it
 * replaces a name that matches a formula's alias with an unaliased copy of that formula.
 * Collections and ORDER BY entries are rebuilt only when a member changes.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class StatementColumnRewriter : SqlModifier
	{
		/// <summary>
		/// The select list is captured at construction into new collections, so later changes to
		/// the statement's column collection are not seen.
		/// </summary>
		public StatementColumnRewriter(SqlParser parser, bool skipResolution)
		{
			this.skipResolution = skipResolution;
			this.parser = parser;
			this.CollectColumns();
		}

		private void CollectColumns()
		{
			this.plainColumns = new SqlCollection<SqlColumn>();
			this.formulaColumns = new SqlCollection<SqlFormulaColumn>();
			// Column types other than general, formula and constant are left out of both
			// collections.
			foreach (SqlColumn sqlColumn in this.parser.GetStatement().GetColumns())
			{
				if (sqlColumn is SqlGeneralColumn)
				{
					this.plainColumns.Add(sqlColumn);
				}
				else if (sqlColumn is SqlFormulaColumn)
				{
					this.formulaColumns.Add((SqlFormulaColumn)sqlColumn);
				}
				else if (sqlColumn is SqlConstantColumn)
				{
					this.plainColumns.Add(sqlColumn);
				}
			}
		}

		private bool ShouldResolveColumns()
		{
			return !this.skipResolution;
		}

		protected override SqlColumn Visit(SqlColumn column)
		{
			SqlColumn result;
			// Columns pass through unchanged unless _statuses.W() holds or the clause reported by
			// _statuses.Q() is NONE.
			if (!(this._statuses.W() || this._statuses.Q().Clause == CLAUSE_TYPE.NONE))
			{
				result = column;
			}
			else if (column is SqlGeneralColumn)
			{
				if (this._clause == CLAUSE_TYPE.COLUMNS)
				{
					if (this.ShouldResolveColumns())
					{
						column = QueryNormalizer.ResolveColumn(column, this.plainColumns);
					}
				}
				else if (this._clause == CLAUSE_TYPE.HAVING)
				{
					// The first select formula whose alias key-matches the name wins, and the copy
					// drops the alias, so HAVING total > 5 with SUM(x) AS total becomes HAVING
					// SUM(x) > 5.
					bool flag = false;
					SqlFormulaColumn sqlFormulaColumn = null;
					if (column is SqlGeneralColumn)
					{
						foreach (SqlFormulaColumn sqlFormulaColumn2 in this.formulaColumns)
						{
							if (sqlFormulaColumn2.HasAlias() && StringHelper.IsKeyMatch(sqlFormulaColumn2.GetAlias(), column.GetColumnName()))
							{
								flag = true;
								sqlFormulaColumn = sqlFormulaColumn2;
								break;
							}
						}
					}
					if (flag)
					{
						if (sqlFormulaColumn is SqlAnalyticFormulaColumn)
						{
							column = new SqlAnalyticFormulaColumn(sqlFormulaColumn.GetColumnName(), sqlFormulaColumn.GetParameters(), sqlFormulaColumn.GetOverClause(), ((SqlAnalyticFormulaColumn)sqlFormulaColumn).GetNullPolicy());
						}
						else
						{
							column = new SqlFormulaColumn(sqlFormulaColumn.GetColumnName(), sqlFormulaColumn.GetParameters(), sqlFormulaColumn.GetOverClause());
						}
					}
					else if (this.ShouldResolveColumns())
					{
						// Otherwise the name is resolved against the plain select columns, and any
						// alias picked up from the match is removed before the column is used in
						// the condition.
						column = QueryNormalizer.ResolveColumn(column, this.plainColumns);
						if (column.HasAlias())
						{
							column = StatementColumnRewriter.StripAlias(column);
						}
					}
				}
				result = column;
			}
			else
			{
				result = column;
			}
			return result;
		}

		protected override SqlOrderSpec Visit(SqlOrderSpec orderSpec)
		{
			// Only column expressions in ORDER BY are visited; a new spec is made only when the
			// column changes, keeping its direction and null ordering.
			if (this._clause == CLAUSE_TYPE.ORDERBY && orderSpec.GetExpr() is SqlColumn)
			{
				SqlColumn sqlColumn = (SqlColumn)orderSpec.GetExpr();
				SqlColumn sqlColumn2 = this.Visit((SqlColumn)orderSpec.GetExpr());
				if (sqlColumn != sqlColumn2)
				{
					orderSpec = new SqlOrderSpec(sqlColumn2, orderSpec.GetOrder(), orderSpec.IsNullsFirst(), orderSpec.HasNulls());
				}
			}
			return orderSpec;
		}

		/// <summary>
		/// Returns the original collection instance when no member changed, so callers can compare
		/// by reference; a null order spec is left out of the new collection.
		/// </summary>
		protected override SqlCollection<P> Visit<P>(SqlCollection<P> collection)
		{
			SqlCollection<P> sqlCollection = new SqlCollection<P>();
			bool flag = false;
			foreach (P item in collection)
			{
				if (item is SqlColumn)
				{
					SqlColumn sqlColumn = this.Visit((SqlColumn)(object)item);
					if ((object)sqlColumn != (object)item)
					{
						flag = true;
					}
					sqlCollection.Add((P)((object)sqlColumn));
				}
				else if (item is SqlOrderSpec)
				{
					SqlOrderSpec sqlOrderSpec = this.Visit((SqlOrderSpec)(object)item);
					if ((object)sqlOrderSpec != (object)item)
					{
						if (sqlOrderSpec != null)
						{
							sqlCollection.Add((P)((object)sqlOrderSpec));
						}
						flag = true;
					}
					else
					{
						sqlCollection.Add(item);
					}
				}
				else
				{
					sqlCollection.Add(item);
				}
			}
			SqlCollection<P> result;
			if (flag)
			{
				result = sqlCollection;
			}
			else
			{
				result = collection;
			}
			return result;
		}

		/// <summary>
		/// Rebuilds general and constant columns without their alias; other column types, and
		/// columns without an alias, are returned as they are.
		/// </summary>
		private static SqlColumn StripAlias(SqlColumn column)
		{
			SqlColumn sqlColumn = column;
			if (column.HasAlias())
			{
				if (column is SqlGeneralColumn)
				{
					SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)column;
					sqlColumn = new SqlGeneralColumn(sqlGeneralColumn.GetTable(), sqlGeneralColumn.GetColumnName(), sqlGeneralColumn.GetValueExpr());
				}
				else if (column is SqlConstantColumn)
				{
					SqlConstantColumn sqlConstantColumn = (SqlConstantColumn)column;
					sqlColumn = new SqlConstantColumn((SqlValueExpression)sqlConstantColumn.GetExpr());
				}
			}
			return sqlColumn;
		}

		/// <summary>
		/// When true, general columns are left unresolved in both the select list and HAVING.
		/// </summary>
		private readonly bool skipResolution;

		/// <summary>
		/// General and constant columns from the select list, used as the targets for resolution.
		/// </summary>
		private SqlCollection<SqlColumn> plainColumns;

		private SqlCollection<SqlFormulaColumn> formulaColumns;

		private SqlParser parser;
	}
}
