/*
 * Rewrites column references as the modifier visits them, using registered rules. For each column,
 * Visit works out its clause and resolves its table through _statement. It collects every rule
 * whose Matches accepts that location and applies them in registration order, each rule getting
 * the previous rule's output, before passing the result to base.Visit. Rename rules change the
 * column name in any clause; filter rules add an alias equal to the name, but only for select-list
 * columns.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Rewrites column references in a query according to the registered column rules.
	/// </summary>
	internal sealed class ColumnMappingModifier2 : SqlModifier
	{
		/// <summary>
		/// Clause codes passed to the rules; GetClauseType returns 0 when none applies.
		/// </summary>
		const int TYPE_COLUMN =		0x0001;
		const int TYPE_WHERE =		0x0003;
		const int TYPE_GROUP_BY =	0x0004;
		const int TYPE_HAVING =		0x0005;
		const int TYPE_ORDER_BY =	0x0006;

		/// <summary>
		/// Rules are kept in registration order, which decides the result when several match.
		/// </summary>
		ItemCollection<ColumnRule> columns;

		public ColumnMappingModifier2()
		{
			this.columns = new ItemCollection<ColumnRule>();
		}

		/// <summary>
		/// Adds a rule that renames a matching column.
		/// </summary>
		/// <param name="catalog">The column catalog.</param>
		/// <param name="schema">The column schema.</param>
		/// <param name="table">The column table.</param>
		/// <param name="rcolumn">The column name to match.</param>
		/// <param name="alias">The column name to use instead.</param>
		public void AddRenameRule (string catalog, string schema, string table, string rcolumn, string alias)
		{
			ColumnRenameRule p = new ColumnRenameRule (catalog, schema, table, rcolumn, alias);
			this.columns.Add (p);
		}

		/// <summary>
		/// Adds a rule that gives an unaliased output column its own name as alias.
		/// </summary>
		/// <param name="catalog">The column catalog.</param>
		/// <param name="schema">The column schema.</param>
		/// <param name="table">The column table.</param>
		/// <param name="column">The underlying column name.</param>
		public void AddFilterRule (string catalog, string schema, string table, string column)
		{
			ColumnFilterRule up = new ColumnFilterRule (catalog, schema, table, column);
			this.columns.Add (up);
		}

		protected override SqlColumn Visit(SqlColumn column)
		{
			int type = GetClauseType (column);

			// Matching is decided once on the original column, so a selected rule still runs after
			// an earlier rule renamed the column. Example with rules matching old: filter then
			// rename gives new AS old, while rename then filter gives new AS new.
			ColumnRule[] relatedPairs = GetRelatedPairs(type, column);
			foreach (ColumnRule p in relatedPairs)
			{
				column = p.RewriteColumn (column);
			}
			return base.Visit(column);
		}

		ColumnRule[] GetRelatedPairs (int type, SqlColumn c)
		{
			ItemCollection<ColumnRule> l = new ItemCollection<ColumnRule>();
			int size = this.columns.GetCount();
			// An unqualified column or an unresolved table is matched with null catalog, schema
			// and table.
			SqlTable st = _statement.GetResolvedTable(c.GetTable () == null ? null : c.GetTable().GetName());
			for (int i = 0; i < size; i++)
			{
				ColumnRule temp = this.columns.ItemAt(i);
				if ((st == null && temp.Matches(type, null, null, null, c.GetColumnName ()))
					|| (st != null && temp.Matches (type, st.GetCatalog (), st.GetSchema (), st.GetName(), c.GetColumnName ()))
					)
					l.Add(temp);
			}
			return l.ToArrayOf (typeof (ColumnRule));
		}

		int GetClauseType (SqlColumn c)
		{
			int type = 0;
			// Membership in the select list is tested first, so a column found there counts as
			// TYPE_COLUMN whatever _clause says.
			if (_statement.GetColumns ().IndexOf (c) > -1)
			{
				type = TYPE_COLUMN;
			}
			else if (_clause == CLAUSE_TYPE.CRITERIA)
			{
				type = TYPE_WHERE;
			}
			else if (_clause == CLAUSE_TYPE.ORDERBY)
			{
				type = TYPE_ORDER_BY;
			}
			else if (_clause == CLAUSE_TYPE.HAVING)
			{
				type = TYPE_HAVING;
			}
			else if (_clause == CLAUSE_TYPE.GROUPBY)
			{
				type = TYPE_GROUP_BY;
			}
			return type;
		}

		internal sealed class ColumnFilterRule : ColumnRule
		{
			string catalog, schema, table, column;

			public ColumnFilterRule (string catalog, string schema, string table, string column)
			{
				this.catalog = catalog;
				this.schema = schema;
				this.table = table;
				this.column = column;
			}

			protected internal override SqlColumn RewriteColumn(SqlColumn column)
			{
				if (!(column is SqlGeneralColumn))
					return column;
				if (column is SqlWildcardColumn)
					return column;
				if (!column.HasAlias())
				{
					// The column name is reused as the alias, so price becomes price AS price; an
					// existing alias is kept.
					column = new SqlGeneralColumn(column.GetTable(), column.GetColumnName(), column.GetColumnName(), column.GetValueExpr());
				}
				return column;
			}

			protected internal override bool Matches(int type, string catalog, string schema, string table, string column)
			{
				// A null rule field matches anything; only TYPE_COLUMN locations qualify.
				return type == TYPE_COLUMN && ((this.catalog == null || StringHelper.IsKeyMatch(catalog, this.catalog)) &&
					(this.schema == null || StringHelper.IsKeyMatch(schema, this.schema)) &&
					(this.table == null || StringHelper.IsKeyMatch(table, this.table)) &&
					(this.column == null || StringHelper.IsKeyMatch(column, this.column))
					);
			}
		}

		internal sealed class ColumnRenameRule : ColumnRule
		{
			string catalog, schema, table, rcolumn, alias;

			public ColumnRenameRule (string catalog, string schema, string table, string rcolumn, string alias)
			{
				this.catalog = catalog;
				this.schema = schema;
				this.table = table;
				this.rcolumn = rcolumn;
				this.alias = alias;
			}

			protected internal override SqlColumn RewriteColumn(SqlColumn column)
			{
				if(!(column is SqlGeneralColumn))
					return column;
				if(column is SqlWildcardColumn)
					return column;
				if (column.HasAlias())
				{
					// The rule's alias replaces the column name and any existing alias is kept:
					// with rule old to new, t.old AS o becomes t.new AS o, and plain old becomes
					// new.
					column = new SqlGeneralColumn(column.GetTable(), alias, column.GetAlias(), column.GetValueExpr());
				}
				else
				{
					column = new SqlGeneralColumn(column.GetTable(), alias, column.GetValueExpr());
				}
				return column;
			}

			protected internal override bool Matches(int type, string catalog, string schema, string table, string column)
			{
				// The clause type is ignored, so renaming applies in every clause. Null catalog,
				// schema or table match anything, but rcolumn is always compared.
				return !(this.catalog != null && !StringHelper.IsKeyMatch(catalog, this.catalog) ||
						 this.schema != null && !StringHelper.IsKeyMatch(schema, this.schema) ||
						 this.table != null && !StringHelper.IsKeyMatch(table, this.table) ||
						 !StringHelper.IsKeyMatch(column, this.rcolumn)
						);
			}
		}
	}

	internal abstract class ColumnRule
	{
		protected ColumnRule()
		{
		}

		/// <summary>
		/// Both rules return non-general and wildcard columns unchanged.
		/// </summary>
		protected internal abstract SqlColumn RewriteColumn(SqlColumn column);

		protected internal abstract bool Matches(int type, string catalog, string schema, string table, string column);
	}
}
