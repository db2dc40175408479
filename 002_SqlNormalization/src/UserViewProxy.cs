/*
 * Layers user-defined views over a next data access. Registered ViewStore objects supply views
 * that appear under one extra catalog and schema, whose names come from connection properties.
 * Catalog, schema, table and column metadata combine these view entries with the next layer's
 * results. Procedure and function lookups aimed exactly at the view schema return nothing.
 * ExecuteQuery runs a SELECT that uses local views through a SelectCommand and applies local
 * CREATE, ALTER and DROP VIEW to every registered store; everything else goes to the base proxy.
 * RegisterHandler gives each store the schema name, so stores should be registered before
 * querying.
 */
using System.Transactions;
using System.Security;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class UserViewProxy : ProxyIDataAccess
	{
		/// <summary>
		/// SupportMetaQueryFilter is read once and defaults to false. It decides whether GetColumns
		/// passes the schema and table names through StringHelper.ps.
		/// </summary>
		public UserViewProxy(ConnectionBase conn, IDataAccess next) : base(conn, next)
		{
			_conn = conn;
			_tables = new ItemCollection<ViewStore>();
			_supportMetaQueryFilter = conn.GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false);
		}

		/// <summary>
		/// Each store gets the views schema name before it is added.
		/// </summary>
		public void RegisterHandler(ViewStore provider)
		{
			provider.SetSchemaName(GetUserViewsSchemaName());
			_tables.Add(provider);
		}

		/// <summary>
		/// Starts from the next layer's catalogs and appends the views catalog only when no catalog
		/// of that name is listed yet, so a name collision never produces a duplicate entry.
		/// </summary>
		public override CatalogInfo[] GetCatalogs()
		{
			CatalogCollection mci = null;
			if (_next != null)
			{
				mci = new CatalogCollection(_next.GetCatalogs());
			}
			if (mci == null)
			{
				mci = new CatalogCollection();
			}
			CatalogInfo[] cis = BuildCatalogs();
			foreach (CatalogInfo ci in cis)
			{
				if (mci.IndexOfName(ci.GetCatalogName()) == -1)
				{
					mci.n(ci);
				}
			}
			return mci.v();
		}

		/// <summary>
		/// Unlike GetCatalogs, the views schema is added to the next layer's list only when catalog
		/// is null or matches the default catalog. Without a next layer, only BuildSchemas is
		/// returned.
		/// </summary>
		public override SchemaInfo[] GetSchemas(string catalog)
		{
			SchemaCollection mci = null;
			if (_next != null)
			{
				mci = new SchemaCollection(_next.GetSchemas(catalog));
			}
			if (mci != null)
			{
				string defaultCatalog = GetDefaultCatalogName();
				if (catalog == null || StringHelper.IsKeyMatch(catalog, defaultCatalog))
				{
					SchemaInfo[] sis = BuildSchemas();
					foreach (SchemaInfo si in sis)
					{
						if (mci.IndexOfSchema(si.GetCatalogName(), si.GetSchemaName()) == -1)
						{
							mci.n(si);
						}
					}
				}
				return mci.H();
			}
			return BuildSchemas();
		}

		public override ColumnInfo[] GetColumns(string catalog, string schema, string tableName, string columnName)
		{
			string defaultCatalog = GetDefaultCatalogName();
			string defaultSchema = GetUserViewsSchemaName();

			// With the filter option on, the schema and table are replaced by their
			// StringHelper.ps forms, but only when the processed schema matches the views schema.
			if (_supportMetaQueryFilter)
			{
				string sn = StringHelper.ps(schema);
				if ((catalog == null || StringHelper.IsKeyMatch(catalog, defaultCatalog)) && StringHelper.IsKeyMatch(sn, defaultSchema))
				{
					schema = sn;
					tableName = StringHelper.ps(tableName);
				}
			}

			ItemCollection<ColumnInfo> mci = new ItemCollection<ColumnInfo>();
			// View columns are gathered only when catalog and schema are null or match the view
			// catalog and schema. An empty table name gathers the columns of every view in every
			// store. Otherwise the first store whose view list gives a StringHelper.QJ index of 0
			// or more supplies the columns, using that store's spelling of the name.
			if ((catalog == null || StringHelper.IsKeyMatch(catalog, defaultCatalog)) && (schema == null || StringHelper.IsKeyMatch(schema, defaultSchema)))
			{
				string tn = tableName;
				if (StringHelper.IsNullOrEmpty(tn))
				{
					using (ItemEnumerator<ViewStore> handlers = _tables.GetItemEnumerator())
					{
						while (handlers.MoveNext())
						{
							ViewStore p = handlers.Current;
							foreach (string s in p.GetNamesOfKind(ViewStore.ViewsKey))
							{
								mci.AddAll(p.GetColumnInfos(defaultCatalog, defaultSchema, s));
							}
						}
					}
				}
				else
				{
					ColumnInfo[] cis = null;
					using (ItemEnumerator<ViewStore> handlers = _tables.GetItemEnumerator())
					{
						while (handlers.MoveNext())
						{
							ViewStore p = handlers.Current;
							string[] viewsNames = p.GetNamesOfKind(ViewStore.ViewsKey);
							int idx = StringHelper.QJ(viewsNames, tn);
							if (idx >= 0)
							{
								tn = viewsNames[idx];
								cis = p.GetColumnInfos(defaultCatalog, defaultSchema, tn);
								break;
							}
						}
					}
					if (cis != null)
					{
						// With an explicit schema, the view's columns are returned alone. With a
						// null schema, they are merged with the next layer's columns below.
						if (schema == null)
						{
							mci.AddAll(cis);
						}
						else
						{
							return cis;
						}
					}
				}
			}

			// When execution reaches this point, the next layer is asked as well. Its columns are
			// returned alone when no view columns were found; otherwise they are appended after
			// the view columns.
			if (mci.GetCount() == 0)
			{
				return _next.GetColumns(catalog, schema, tableName, columnName);
			}
			else
			{
				ColumnInfo[] cis = _next.GetColumns(catalog, schema, tableName, columnName);
				mci.AddAll(cis);
				return mci.ToArray();
			}
		}

		public override TableInfo[] GetTables(string catalog, string schema, string tableName, string[] tableTypes)
		{
			TableCollection mci = new TableCollection();
			string defaultCatalog = GetDefaultCatalogName();
			string defaultSchema = GetUserViewsSchemaName();

			// View rows are listed only when tableTypes is null or StringHelper.QB accepts "VIEW"
			// for it, and the catalog and schema filters are null or match. A null table name
			// lists every view.
			if (tableTypes == null || StringHelper.QB(tableTypes, "VIEW"))
			{
				if ((catalog == null || StringHelper.IsKeyMatch(catalog, defaultCatalog)) && (schema == null || StringHelper.IsKeyMatch(schema, defaultSchema)))
				{
					if (_tables != null)
					{
						for (int i = 0; i < _tables.GetCount(); ++i)
						{
							ViewStore p = _tables.ItemAt(i);
							string[] viewNames = p.GetNamesOfKind(ViewStore.ViewsKey);
							// When _conn.CreateBuilder().J() is true, the catalog, schema and view
							// names used in the rows are the StringHelper.fc forms. The catalog
							// and schema values changed here are also the ones compared at the
							// end.
							bool preserveCase = _conn.CreateBuilder().J();
							if (preserveCase)
							{
								defaultCatalog = StringHelper.fc(defaultCatalog);
								defaultSchema = StringHelper.fc(defaultSchema);
							}
							foreach (string vn in viewNames)
							{
								if (tableName == null || StringHelper.IsKeyMatch(tableName, vn))
								{
									string s = vn;
									if (preserveCase)
									{
										s = StringHelper.fc(s);
									}
									mci.n(new TableInfo(defaultCatalog, defaultSchema, s, "VIEW", null, null, false, null));
								}
							}
						}
					}
				}
			}

			// The next layer is skipped only when both IsKeyMatch checks succeed, so a request
			// aimed at the view catalog and schema returns views alone.
			if (!(StringHelper.IsKeyMatch(catalog, defaultCatalog) && StringHelper.IsKeyMatch(schema, defaultSchema)))
			{
				if (_next != null)
				{
					mci.B(_next.GetTables(catalog, schema, tableName, tableTypes));
				}
			}
			return mci.A();
		}

		/// <summary>
		/// A request matching both the view catalog and the view schema, or any request made
		/// without a next layer, gets an empty array. GetFunctions below follows the same rule.
		/// </summary>
		public override SpInfo[] GetProcedures(string catalog, string schema, string procedure)
		{
			if (_next != null)
			{
				string defaultCatalog = GetDefaultCatalogName();
				string defaultSchema = GetUserViewsSchemaName();
				if (!(StringHelper.IsKeyMatch(catalog, defaultCatalog) && StringHelper.IsKeyMatch(schema, defaultSchema)))
				{
					return _next.GetProcedures(catalog, schema, procedure);
				}
			}
			return new SpInfo[0];
		}

		public override SpInfo[] GetFunctions(string catalog, string schema, string function)
		{
			if (_next != null)
			{
				string defaultCatalog = GetDefaultCatalogName();
				string defaultSchema = GetUserViewsSchemaName();
				if (!(StringHelper.IsKeyMatch(catalog, defaultCatalog) && StringHelper.IsKeyMatch(schema, defaultSchema)))
				{
					return _next.GetFunctions(catalog, schema, function);
				}
			}
			return new SpInfo[0];
		}

		public override IResultSet ExecuteQuery(IDataStatement queryStatement, QueryParameterCollection parameters, int maxRows)
		{
			SQLQuery query = queryStatement.GetQuery();
			SqlParser sqlparser = query.GetQuery();
			IResultSet ret = null;
			if (sqlparser.GetSelect() != null)
			{
				// ViewQueryRewriter.Rewrite runs over the parsed query with the registered stores.
				// When it reports a local view, the parser's select is built back into SQL for the
				// connection's dialect, parsed again and run by a SelectCommand, bypassing the
				// base proxy.
				bool m_hasLocalView = new ViewQueryRewriter(false, false).Rewrite(_tables, query.GetQuery());
				if (m_hasLocalView)
				{
					SelectCommand selectCommand = new SelectCommand();
					selectCommand.SetConnection(_conn.GetConnection());
					SqlBuilder builderNoFilter = SqlBuilder.CreateBuilder(_conn.GetConnection().GetDialect());
					selectCommand.SetParser(SqlParser.Parse(builderNoFilter.Build(sqlparser.GetSelect())));
					selectCommand.SetAttempt(1);
					selectCommand.ResolveTable();
					ret = selectCommand.Execute(parameters);
				}
				else
				{
					ret = base.ExecuteQuery(queryStatement, parameters, maxRows);
				}
			}
			else
			{
				if (sqlparser.GetCreateView() != null)
				{
					// A local CREATE VIEW with a column list is rejected. Otherwise the view is
					// created in every registered store, not just one, and a result with a row
					// count of 0 is returned. ALTER and DROP below follow the same pattern.
					SqlCreateViewStatement csvs = sqlparser.GetCreateView();
					if (csvs.IsLocalView())
					{
						if (csvs.GetColumns() != null && csvs.GetColumns().Size() > 0)
						{
							throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The user defined view does not support create view with columns.", new object[0]);
						}

						using (ItemEnumerator<ViewStore> handlers = _tables.GetItemEnumerator())
						{
							while (handlers.MoveNext())
							{
								ViewStore table = handlers.Current;
								SqlTable sqlTable = csvs.GetTable();
								table.CreateView(sqlTable.GetName(), csvs.GetViewQuery());
							}
						}

						ret = new ResultSetBuilder(_conn, null).WithRowCount(0).GetResultSet();
					}
					else
					{
						ret = base.ExecuteQuery(queryStatement, parameters, maxRows);
					}
				}
				else if (sqlparser.GetAlterView() != null)
				{
					SqlAlterViewStatement lavs = sqlparser.GetAlterView();
					if (lavs.IsLocalView())
					{
						if (lavs.GetColumns() != null && lavs.GetColumns().Size() > 0)
						{
							throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The user defined view does not support alter view with columns.", new object[0]);
						}

						using (ItemEnumerator<ViewStore> handlers = _tables.GetItemEnumerator())
						{
							while (handlers.MoveNext())
							{
								ViewStore table = handlers.Current;
								SqlTable sqlTable = lavs.GetTable();
								table.AlterView(sqlTable.GetName(), lavs.GetViewQuery());
							}
						}

						ret = new ResultSetBuilder(_conn, null).WithRowCount(0).GetResultSet();
					}
					else
					{
						ret = base.ExecuteQuery(queryStatement, parameters, maxRows);
					}
				}
				else if (sqlparser.GetDrop() != null)
				{
					SqlDropStatement sds = sqlparser.GetDrop();
					// A drop is recognised by its target type "LOCAL VIEW", not by an IsLocalView
					// flag.
					if (StringHelper.IsKeyMatch(sds.DropTargetType(), "LOCAL VIEW"))
					{
						if (sds.GetColumns() != null && sds.GetColumns().Size() > 0)
						{
							throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The user defined view does not support drop view with columns.", new object[0]);
						}

						using (ItemEnumerator<ViewStore> handlers = _tables.GetItemEnumerator())
						{
							while (handlers.MoveNext())
							{
								ViewStore table = handlers.Current;
								SqlTable sqlTable = sds.GetTable();
								table.DropView(sqlTable.GetName());
							}
						}

						ret = new ResultSetBuilder(_conn, null).WithRowCount(0).GetResultSet();
					}
					else
					{
						ret = base.ExecuteQuery(queryStatement, parameters, maxRows);
					}
				}
				else
				{
					ret = base.ExecuteQuery(queryStatement, parameters, maxRows);
				}
			}
			return ret;
		}

		/// <summary>
		/// Both builders return one entry only when HasActiveHandler is true; with no such store,
		/// the views catalog and schema are not reported at all.
		/// </summary>
		public CatalogInfo[] BuildCatalogs()
		{
			if (HasActiveHandler())
			{
				return new CatalogInfo[] {
					new CatalogInfo(GetDefaultCatalogName(), null)
				};
			}
			return new CatalogInfo[0];
		}

		public SchemaInfo[] BuildSchemas()
		{
			if (HasActiveHandler())
			{
				return new SchemaInfo[] {
					new SchemaInfo(GetDefaultCatalogName(), GetUserViewsSchemaName(), null)
				};
			}
			return new SchemaInfo[0];
		}

		/// <summary>
		/// Returns true as soon as any registered store reports IsHidden, and false when no store
		/// is registered.
		/// </summary>
		public bool HasActiveHandler()
		{
			using (ItemEnumerator<ViewStore> handlers = _tables.GetItemEnumerator())
			{
				while (handlers.MoveNext())
				{
					ViewStore table = handlers.Current;
					if (table.IsHidden())
					{
						return true;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// The name is computed once per instance: the UserViewsSchemaName property, or "UserViews"
		/// when that is unset or empty.
		/// </summary>
		private string GetUserViewsSchemaName()
		{
			if (StringHelper.IsNullOrEmpty(_viewsSchemaName))
			{
				_viewsSchemaName = _conn.GetConnectionProperty("UserViewsSchemaName");
				if (StringHelper.IsNullOrEmpty(_viewsSchemaName))
				{
					_viewsSchemaName = "UserViews";
				}
			}
			return _viewsSchemaName;
		}

		/// <summary>
		/// Not cached: the CustomizedDefaultCatalogName property is read on every call, and a fixed
		/// default name is used when it is unset or empty.
		/// </summary>
		private string GetDefaultCatalogName()
		{
			string catalog = _conn.GetConnectionProperty("CustomizedDefaultCatalogName");
			if (!StringHelper.IsNullOrEmpty(catalog))
			{
				return catalog;
			}
			return "EvdeFen";
		}

		private ConnectionBase _conn;

		private string _viewsSchemaName;

		private ItemCollection<ViewStore> _tables;

		private bool _supportMetaQueryFilter;
	}
}
