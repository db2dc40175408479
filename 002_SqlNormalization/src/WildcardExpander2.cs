using System;
using EvdeFen.Sql;

/// <summary>
/// WildcardExpander2 replaces wildcard columns with the columns they stand for.
/// </summary>
namespace SqlNormalization
{
	internal sealed class WildcardExpander2 : StatementHandler
	{
        private readonly bool expandSourceTables;

        /// <summary>
        /// Source-table wildcards are expanded only when the three-argument constructor is called
        /// with true.
        /// </summary>
        public WildcardExpander2(StatementHandler parent, ItemCollection<System.Exception> errors) : this(parent, errors, false)
		{
		}

        public WildcardExpander2(StatementHandler parent, ItemCollection<System.Exception> errors, bool expandSourceTables) : base(parent, errors)
		{
			this.expandSourceTables = expandSourceTables;
		}

        private static EvdeFen.Sql.ITableMatch tableMatch = new UnaliasedTableMatch(false);
        /// <summary>
        /// Holds state between calls, so each column list needs a new instance. Reusing one would
        /// flag aliases that were seen in an earlier list.
        /// </summary>
        internal sealed class AliasComparer<TColumn> : EvdeFen.Sql.ISqlElementComparable<TColumn> where TColumn : SqlColumn
        {
            public int CompareTo(TColumn column)
			{
				// A null column or a column with no alias never counts as a duplicate.
				if (null == column)
				{
					return -1;
				}

				if (null == column.GetAlias())
				{
                    return (-1);
				}

				// An alias matches (returns 0) only when this instance has already seen it, so the
				// first column with a given alias never matches and every later one does. For
				// aliases A, B, A, only the second A matches.
				if (this.aliases.ContainsKey(column.GetAlias()))
				{
					return 0;
				}

				this.aliases.v(column.GetAlias(), column.GetAlias());
				return -1;
			}

			private KeyedMap<string, string> aliases = new KeyedMap<string, string>();
		}

		private void ExpandWildcard(SqlWildcardColumn wildcard, SqlCollection<SqlColumn> result, IDataMetadata metadata, SqlCollection<SqlTable> tables)
		{
			// This branch adds nothing to the result, so the wildcard is dropped from the column
			// list.
			if (wildcard.GetTable() == null)
			{
				// Ignore denormalized SqlWildcardColumn that was returned from method normalizeParentColumn() 
				// in base class. This resolves the problem where a denormalized SqlWildcardColumn was 
				// added to the SELECT.
			}
			else if (wildcard.GetTable().IsNestedQueryTable() && !wildcard.GetTable().GetQuery().IsAsteriskQuery())
			{
				// Retrieve columns.
                var columns = wildcard.GetTable().GetQuery().GetColumns();
				// Check for ambiguous columns.
                var ambiguous = new SqlCollection<SqlColumn>();
				// Nested-query columns are expanded by alias, so two columns that share an alias
				// would give two identical column references. The statement is rejected instead.
				SqlUtilities.FetchElement(columns, ambiguous, new AliasComparer<SqlColumn>());
				if (ambiguous.Size() > 0)
				{
					throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder().WithCode(0).WithSource(ErrorSource.SQL).WithMessage("Column '{0}' is ambiguous.", ambiguous.Get(0).GetAlias()).WithProperty("exception.code", "Column Ambiguous Exception").Build());
				}

				// Rebuild table.
				for (int i = 0; i < columns.Size(); i++)
				{
					// A column without an alias cannot be referenced by name, so the wildcard stays.
					if (null == columns.Get(i).GetAlias())
					{
						result.Add(wildcard);
						return;
					}
				}
                for (int i = 0; i < columns.Size(); i++)
				{
                    var column = columns.Get(i);
					// Each nested column becomes a reference to its alias on the wildcard's table.
					// Every column here has an alias, as checked above.
					result.Add(new SqlGeneralColumn(wildcard.GetTable(), column.GetAlias()));
				}
			}
			else if (wildcard.GetTable().IsSourceTable() && metadata != null && expandSourceTables)
			{
				// Search for an alias.
                var table = wildcard.GetTable();
                // Uses the FROM clause table whose alias matches, so the metadata lookup uses that
                // table's catalog, schema and name. Added columns still point at the wildcard's
                // own table.
                for (int i = 0; tables != null && i < tables.Size(); i++)
				{
                    var candidate = tables.Get(i);
					if (StringHelper.IsKeyMatch(table.GetAlias(), candidate.GetAlias()))
					{
						table = candidate;
						break;
					}
				}

				// Replace wildcard with column names.
                var columnInfos = metadata.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), table.GetName());
                for (int i = 0; i < columnInfos.Length; i++)
				{
					// Ignore pseudo columns.
					if (StringHelper.Qc(columnInfos[i].GetExtraInfo("IsPseudoColumn"), false))
					{
						continue;
					}
					result.Add(new SqlGeneralColumn(wildcard.GetTable(), columnInfos[i].GetColumnName()));
				}
			}
			else
			{
				// Wildcards that cannot be expanded stay as they are: those with no table, over an
				// asterisk nested query, or over a source table when source expansion is off or
				// metadata is null.
				result.Add(wildcard);
			}
		}

		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
		{
			// Normalize statement.
			if (statement is SqlSelectUnionStatement)
			{
				// Normalize SqlSelectUnionStatement.
			    Handle(((SqlSelectUnionStatement) statement).GetLeft(), metadata, scope);
			    Handle(((SqlSelectUnionStatement) statement).GetRight(), metadata, scope);
			}
			else
			{
                var modifier = new MetadataModifier(this, this.Errors, metadata, scope);
				modifier.ModifySafely(statement);

                var select = (SqlSelectStatement) statement;

				// Pivot queries are left unexpanded. The metadata modifier above still runs on
				// them.
				if (statement.GetTable() != null && statement.GetTable().GetPivot() != null)
				{
					// Do nothing when a pivot table exists.
                    return;
				}

				if (!select.IsAsteriskQuery())
				{
					// Do nothing when query is not an asterisk query.
                    return;
				}

                SqlCollection<SqlTable> tables = null;
				if (expandSourceTables)
				{
					// Retrieve tables in order to perform column name matching.
                    tables = SqlUtilities.GetTables(statement, tableMatch);
				}

				/// <summary>
				/// Normalize asterisk queries.
				/// Iterate through Query columns.
				/// If column is an asterisk,
				/// Get table metadata
				/// For each column in metadata
				/// Replace the asterisk with a new column with the column name, no alias.
				/// Replace in the parent Query.
				/// Skip pseudo-columns
				/// </summary>
                var columns = statement.GetColumns();
                var count = columns.Size();
                var result = new SqlCollection<SqlColumn>();

                for (int i = 0; i < count; i++)
				{
                    var column = columns.Get(i);
					// Add the column and skip.
					if (!(column is SqlWildcardColumn))
					{
						result.Add(column);
						continue;
					}

					// Wildcard query table.
					if (column.GetTable() == null)
					{
						// Retrieve tables in order to perform column name matching.
						if (null == tables)
						{
							tables = SqlUtilities.GetTables(statement, tableMatch);
						}
                        var tableCount = tables.Size();

						if (tableCount == 0)
						{
							result.Add(column);
						}
						else
						{
							// Process each table within the FROM clause.
							for (int j = 0; j < tableCount; j++)
							{
                                var table = tables.Get(j);
                                var tableWildcard = new SqlWildcardColumn(table);

								// Common table expression names have no source metadata, so their
								// wildcards are kept. With only one table, an unqualified wildcard
								// is added instead of a table-qualified one.
								if (!NormalizationHelper.IsCommonTableExpressionName(table.GetName(), scope))
								{
									// Passing null for the tables means no alias lookup takes
									// place. The generated wildcard already carries the FROM table
									// itself.
									ExpandWildcard(tableWildcard, result, metadata, null);
								}
								else if (tableCount == 1)
								{
									// Add an empty wildcard to resolve multiple wildcards columns in Query resulting in missing aliases.
									result.Add(new SqlWildcardColumn());
								}
								else
								{
									result.Add(tableWildcard);
								}
							}
						}
						continue;
					}

					// Check filtered table.
					if (!(NormalizationHelper.IsCommonTableExpressionName(column.GetTableName(), scope)))
					{
						ExpandWildcard((SqlWildcardColumn) column, result, metadata, tables);
						continue;
					}

					result.Add(column);
				}

				// Replaces the column list even when nothing was expanded. The order of the result
				// follows the original columns, with each wildcard replaced at its own position.
				select.SetColumns(result);
			}
		}
	}
}
