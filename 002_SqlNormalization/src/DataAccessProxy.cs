/*
 * Sits in a chain of IDataAccess layers, forwarding each call to InnerAccess and falling back to
 * fixed defaults when there is no inner layer. SELECT queries not marked pass-through are
 * rewritten by NormalizeQuery before the inner layer runs them. The inner result set is then
 * wrapped by ResultSetBuilder in a cached cursor shaped by the original statement's columns. Union
 * selects take a separate path that builds a synthetic select from the inner result's metadata.
 * GetNext exposes the inner layer, so the connection can walk the chain.
 */
using System;
using System.Data;

using EvdeFen.Sql;

using SqlNormalization;

namespace SqlNormalization
{
	internal class DataAccessProxy : IDataAccess
	{
		/// <summary>
		/// Next layer in the chain; when null, every forwarding method returns its default instead.
		/// </summary>
		protected internal IDataAccess InnerAccess = null;
		protected internal ConnectionBase Connection = null;
		/// <summary>
		/// Read once at construction through Dj; when true, every SELECT skips normalization and
		/// result wrapping.
		/// </summary>
		private bool alwaysPassThrough = false;

		public DataAccessProxy(IDataConnection a, IDataAccess c)
		{
			Connection = (ConnectionBase)a;
			InnerAccess = c;
			this.alwaysPassThrough = Connection.Dj("", false);
		}

		public bool GetAutoCommit()
		{
			// With no inner layer, auto-commit reports true and isolation level reports 0, while
			// the transaction calls do nothing.
			return ((InnerAccess == null ? true : InnerAccess.GetAutoCommit()));
		}
		public void SetAutoCommit(bool a)
		{
			if (InnerAccess != null)
			{
				InnerAccess.SetAutoCommit(a);
			}
		}
		public void BeginTransaction()
		{
			if (InnerAccess != null)
			{
				InnerAccess.BeginTransaction();
			}
		}
		public void CommitTransaction()
		{
			if (InnerAccess != null)
			{
				InnerAccess.CommitTransaction();
			}
		}
		public void RollbackTransaction()
		{
			if (InnerAccess != null)
			{
				InnerAccess.RollbackTransaction();
			}
		}
		public int GetIsolationLevel()
		{
			return ((InnerAccess == null ? 0 : InnerAccess.GetIsolationLevel()));
		}
		public void SetIsolationLevel(int a)
		{
			if (InnerAccess != null)
			{
				InnerAccess.SetIsolationLevel(a);
			}
		}
		/// <summary>
		/// Not forwarded to the inner layer; resetting this proxy does nothing.
		/// </summary>
		public void Reset()
		{

		}

		public CatalogInfo[] GetCatalogs()
		{
			return ((InnerAccess == null ? new CatalogInfo[0] : InnerAccess.GetCatalogs()));
		}

		public SchemaInfo[] GetSchemas(string a)
		{
			return ((InnerAccess == null ? new SchemaInfo[0] : InnerAccess.GetSchemas(a)));
		}

		public TableInfo[] GetTables(string a, string c, string d, string[] e)
		{
			return ((InnerAccess == null ? new TableInfo[0] : InnerAccess.GetTables(a, c, d, e)));
		}

		public ColumnInfo[] GetColumns(string a, string c, string d, string e)
		{
			return ((InnerAccess == null ? new ColumnInfo[0] : InnerAccess.GetColumns(a, c, d, e)));
		}

		public PrimaryKeyInfo[] GetPrimaryKeys(string a, string c, string d)
		{
			// Unlike the other metadata calls, key lookups give null rather than an empty array
			// when there is no inner layer.
			return ((InnerAccess == null ? null : InnerAccess.GetPrimaryKeys(a, c, d)));
		}

		public ForeignKeyInfo[] GetForeignKeys(string a, string c, string d, int e)
		{
			return ((InnerAccess == null ? null : InnerAccess.GetForeignKeys(a, c, d, e)));
		}

		public IndexInfo[] GetIndexes(string a, string c, string d)
		{
			return ((InnerAccess == null ? new IndexInfo[0] : InnerAccess.GetIndexes(a, c, d)));
		}

		public SpInfo[] GetProcedures(string a, string c, string d)
		{
			return ((InnerAccess == null ? new SpInfo[0] : InnerAccess.GetProcedures(a, c, d)));
		}

		public SpInfo[] GetFunctions(string a, string c, string d)
		{
			return ((InnerAccess == null ? new SpInfo[0] : InnerAccess.GetFunctions(a, c, d)));
		}

		public SpParameterInfo[] GetFunctionParameters(string a, string c, string d)
		{
			return ((InnerAccess == null ? new SpParameterInfo[0] : InnerAccess.GetFunctionParameters(a, c, d)));
		}

		public SpParameterInfo[] GetProcedureParameters(string a, string c, string d)
		{
			return ((InnerAccess == null ? new SpParameterInfo[0] : InnerAccess.GetProcedureParameters(a, c, d)));
		}

		public IDataStatement CreateStatement(SQLQuery a)
		{
			return ((InnerAccess == null ? null : InnerAccess.CreateStatement(a)));
		}

		public PreparedResult PrepareQuery(IDataStatement a)
		{
			return ((InnerAccess == null ? null : InnerAccess.PrepareQuery(a)));
		}

		public IResultSet ExecuteQuery(IDataStatement a, QueryParameterCollection c, int d)
		{
			SQLQuery e = a.GetQuery();
			// Pass-through needs three things: a SELECT, one of the three pass-through signals,
			// and an inner layer. The query then goes down unchanged and its result comes back
			// unwrapped.
			if ((e.GetCommandType() == SQLQuery.CommandType.SELECT && (this.alwaysPassThrough || a.GetQueryPassThrough() || e.GetQuery().GetStatement() is SqlPassThroughStatement)) && InnerAccess != null)
			{
				return ((InnerAccess == null ? null : InnerAccess.ExecuteQuery(a, c, d)));
			}
			SqlParser f = e.GetQuery();
			// Union selects bypass normalization and are rebuilt from the inner result's metadata.
			if (f.GetSelect() is SqlSelectUnionStatement)
			{
				return ExecuteUnionQuery(a, c, d);
			}
			SqlParser g = f;
			// Only selects are normalized; other statements reach the inner layer as they are.
			if (f.GetSelect() != null)
			{
				g = NormalizeQuery(f);
				// Parameters are bound into the normalized tree unless OptionFlags.HasOptionTwo is
				// set in d.
				if (!OptionFlags.HasOptionTwo(d))
				{
					ConnectionHelpers.BindStatementParameters(g, c, Connection.wM());
				}
				// The statement now carries the rewritten parser, so the inner layer executes g
				// while f still holds the original used to shape the result.
				a.GetQuery().SetQuery(g);
			}
			IResultSet h = null;
			if (InnerAccess != null)
			{
				h = InnerAccess.ExecuteQuery(a, c, d);
			}
			try
			{
				SqlStatement k = f.GetStatement();
				SqlTable l = null;
				if (k != null)
				{
					l = k.GetTable();
				}
				if (l == null)
				{
					l = SqlTable.CreateBuilder("").Build();
				}
				if (f.GetSelect() != null)
				{
					SqlParser m = null;
					// Checking both g and f catches an asterisk in either the executed or the
					// original query. The parser expanded from h's actual columns replaces f only
					// when it differs.
					if ((g.GetSelect() != null && g.GetSelect().IsAsteriskQuery()) || (f.GetSelect() != null && f.GetSelect().IsAsteriskQuery()))
					{
						m = WildcardExpander.ExpandWildcardsFromResultSet(f, h);
						if (!m.Equals(f))
						{
							f = m;
						}
					}
					if (f.GetStatement() is SqlQueryStatement)
					{
						// Walks the layer chain from Connection.wg(). At the first ExecModel, each
						// subquery column is replaced by a plain column named by its alias, and
						// the walk stops.
						for (IDataAccess n = Connection.wg(); n != null; n = n.GetNext())
						{
							if (n is ExecModel)
							{
								SqlCollection<SqlColumn> o = f.GetStatement().GetColumns();
								for (int p = 0; p < o.Size(); p++)
								{
									SqlColumn q = o.Get(p);
									if (q is SqlSubQueryColumn)
									{
										o.Set(p, new SqlGeneralColumn(q.GetAlias()));
									}
								}
								break;
							}
						}
					}
					// The cached cursor is driven by f's statement, so the caller sees the
					// original column list rather than the normalization rewrites.
					return new ResultSetBuilder(Connection, h).WithCachedCursor(new ExpressionBuilder(), f.GetStatement(), Connection.Dh(DbOptions.SourceResolvesAliases, false)).GetResultSet();
				}
				return h;
			}
			catch (Exception)
			{
				// On failure the inner result set is closed, any close error is swallowed, and the
				// original exception is rethrown.
				if (h != null)
				{
					try
					{
						h.Close();
					}
					catch (Exception)
					{
					}
				}
				throw;
			}
		}

		public void TestConnection()
		{
			if (InnerAccess != null)
			{
				InnerAccess.TestConnection();
			}
		}

		public void Connect()
		{
			if (InnerAccess != null)
			{
				InnerAccess.Connect();
			}
		}

		public void Disconnect()
		{
			if (InnerAccess != null)
			{
				InnerAccess.Disconnect();
			}
		}

		public IDataAccess GetNext()
		{
			return InnerAccess;
		}

		public void CancelQuery(IDataStatement a)
		{
			if (InnerAccess != null)
			{
				InnerAccess.CancelQuery(a);
			}
		}

		public SqlParser NormalizeQuery(SqlParser a)
		{
			// Works on a clone so the caller's parser is left untouched when no modifier changes
			// anything.
			SqlParser c = (SqlParser)a.Clone();
			IFunctionResolver d = Connection.GetFunctionResolver(c.GetStatement());
			ColumnAliasResolver e = new ColumnAliasResolver(c.GetSelect().GetColumns());
			StatementColumnRewriter f = new StatementColumnRewriter(c, Connection.Dh(DbOptions.SourceResolvesAliases, false));
			AggregationColumnModifier g = new AggregationColumnModifier(d, c);
			bool h;
			bool k;
			bool l;
			try
			{
				// Each Modify is called before the test, so all three rewrites run even if an
				// earlier one reports a change.
				h = e.Modify(c);
				k = f.Modify(c);
				l = g.Modify(c);
				if (h || k || l)
				{
					NormalizationOptionBuilder m = new NormalizationOptionBuilder();
					m.Config(NormalizationOptions.FixUniqueAlias, true);
					// The final normalization with FixUniqueAlias runs only after some change;
					// otherwise the original a is returned.
					c.Normalize(m.Build(), null);
					return c;
				}
				return a;
			}
			catch (Exception n)
			{
				// Any failure during the rewrites is converted by DriverErrors with
				// ErrorSource.CORE.
				throw DriverErrors.ToOmExceptionFromSource(n, ErrorSource.CORE);
			}
		}

		/// <summary>
		/// Runs the union unchanged on the inner layer, then describes its result with a synthetic
		/// select. The select has one column per metadata entry, in order, so the cached cursor
		/// matches the result's column positions.
		/// </summary>
		private IResultSet ExecuteUnionQuery(IDataStatement a, QueryParameterCollection c, int d)
		{
			IResultSet e = null;
			SQLQuery f = a.GetQuery();
			SqlParser g = f.GetQuery();
			if (this.InnerAccess != null)
			{
				e = InnerAccess.ExecuteQuery(a, c, d);
			}
			SqlCollection<SqlColumn> h = new SqlCollection<SqlColumn>();
			ColumnInfo[] metadata = e.GetMetadata();
			for (int i = 0; i < metadata.Length; i++)
			{
				ColumnInfo k = metadata[i];
				// Columns with a table alias are qualified by catalog, schema and that alias; the
				// others keep only name and alias. Each column keeps its ColumnInfo as metadata.
				SqlColumn l = StringHelper.IsNullOrEmpty(k.GetTableAlias()) ? new SqlGeneralColumn(k.GetColumnName(), k.GetColumnAlias()) : new SqlGeneralColumn(SqlTable.CreateBuilder(k.GetCatalogName(), k.GetSchemaName(), k.GetTableAlias()).Build(), k.GetColumnName(), k.GetColumnAlias());
				l.SetMetadata(new SqlColumnMeta(k));
				h.Add(l);
			}
			SqlStatement m = new SqlSelectStatement((EvdeFen.Sql.Dialect)null);
			((SqlSelectStatement)m).SetColumns(h);
			// The select gets a clone of the union statement's table, or a table named DUMMY when
			// there is none, so the built statement always has a table.
			SqlTable n = g.GetStatement().GetTable();
			if (n == null)
			{
				SqlTable o = SqlTable.CreateBuilder("DUMMY").Build();
				((SqlSelectStatement)m).SetTable(o);
			}
			else
			{
				((SqlQueryStatement)m).SetTable((SqlTable)n.Clone());
			}
			// Passes true for alias resolution here, regardless of the SourceResolvesAliases
			// option that ExecuteQuery reads.
			return new ResultSetBuilder(this.Connection, e).WithCachedCursor(new ExpressionBuilder(), m, true).GetResultSet();
		}
	}
}
