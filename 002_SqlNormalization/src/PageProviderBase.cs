/*
 * Abstract base for page readers. It holds the query, connection, parameters and paging state, and
 * gathers the pages that a subclass yields through ReadNext and ReadPages. The constructor stores
 * the instance in the document store under "pageprovider", builds a paging strategy from the
 * connection's paging mode option and takes page state from the statement handle when one exists.
 * GetAllPages reads once and caches the result. Along the way it splits schema-marked pages from
 * data pages or, for raw executions, builds a result schema from procedure parameters and page
 * contents. Flag bits tested on pageSize decide whether no pages, only the first page or all pages
 * are kept. Release drops the cache, runs and clears handlers registered under "statestore", and
 * writes pageIndex to the auth settings.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal abstract class PageProviderBase : IPageReader, IPagingHost, IHostDisposable {
		protected internal BaseDataAccess2 queryContext;
		protected internal PageState pageState = null;
		protected internal bool canPage = true;
		protected internal DataConnection config;
		protected internal PropertyBag parameters;
		protected internal IDocumentStore services;
		protected internal object owner;
		protected internal IDataStatement statement;
		protected internal SQLQuery query;
		protected internal int pageSize;
		protected internal int pageIndex;
		protected internal long startTicks;
		protected internal long lastTicks;
		protected internal Exception lastError;
		protected internal bool isComplete;
		/// <summary>
		/// Null until GetAllPages assigns it; once set, later calls return it without reading
		/// again.
		/// </summary>
		protected internal ItemCollection<IPropertyBag> cachedPages;
		protected internal ItemCollection<IPropertyBag> schemaPages;
		/// <summary>
		/// Built only on the raw-execution path, and set to null there when the pages carry their
		/// own schema rows.
		/// </summary>
		protected internal ColumnCollection resultSchema;
		protected internal Queue<string> pendingKeys;
		protected internal readonly PagingStrategy pagingStrategy;

		public abstract bool ReadNext();
		public abstract string GetQueryText();
		protected internal abstract ItemCollection<IPropertyBag> ReadPages();
		public abstract void ReadNext(string key);

		protected internal PageProviderBase(BaseDataAccess2 dataAccess, DataConnection connection, IDocumentStore documentStore, PropertyBag queryParameters, IDataStatement dataStatement, SQLQuery sqlQuery, object queryOwner, int size) {
			queryContext = dataAccess;
			config = connection;
			parameters = queryParameters;
			statement = dataStatement;
			query = sqlQuery;
			pageSize = size;
			services = documentStore;
			owner = queryOwner;
			isComplete = false;
			lastTicks = Clock.GetTicks();
			pendingKeys = new Queue<string>();
			services.Store("pageprovider", this);
			pagingStrategy = CreatePagingStrategy(connection, dataStatement);
			// pageState stays null unless the statement is a DataStatementBase that has a handle.
			if (statement is DataStatementBase && ((DataStatementBase)statement).GetHandle() != null) {
				pageState = ((DataStatementBase)statement).GetHandle().GetPageState();
			}
		}

		/// <summary>
		/// Returns null when the connection has no paging mode option set.
		/// </summary>
		public virtual PagingStrategy CreatePagingStrategy(IDataConnection connection, IDataStatement dataStatement) {
			PagingMode mode = (PagingMode)connection.GetDbOption(DbOptions.PagingMode);
			PagingStrategy strategy;
			if (mode != null) {
				strategy = mode.CreatePageSource(connection, dataStatement);
			} else {
				strategy = null;
			}
			return strategy;
		}

		public ItemCollection<IPropertyBag> GetPages() {
			return schemaPages;
		}

		public ColumnCollection GetResultSchema() {
			return resultSchema;
		}

		/// <summary>
		/// Reads pages through the subclass and keeps reading until a batch has rows or ReadNext
		/// reports no more, re-sorting and re-caching each new batch. If isComplete was already set
		/// by the subclass, pages are only read until non-empty and are cached as they are.
		/// </summary>
		public ItemCollection<IPropertyBag> GetAllPages() {
			ItemCollection<IPropertyBag> pages;
			bool keyNotFound;
			bool rawExecution;
			SqlTable table;
			ItemCollection<IPropertyBag> first;
			bool inSchema;
			ItemCollection<IPropertyBag> dataPages;
			int i;
			IPropertyBag page;
			ItemCollection<IPropertyBag> result;
			if (cachedPages == null) {
				pages = null;
				try {
					pages = ReadPages();
				} catch (CodedException ex) {
					// A key-not-found error becomes an empty result plus lastError, unless the
					// connection's ThrowsKeyNotFound property is true. Other coded errors are
					// rethrown.
					keyNotFound = !(DriverErrors.AsKeyNotFoundException(ex) == null);
					if (keyNotFound && !config.GetBoolProperty("ThrowsKeyNotFound", false)) {
						pages = new ItemCollection<IPropertyBag>();
						lastError = ex;
					} else {
						throw;
					}
				}
				if (!isComplete) {
					do {
						rawExecution = ConnectionHelpers.RequiresRawExecution(query, config);
						if (rawExecution) {
							table = null;
							// With no parsed statement, the table comes from the "SpName" setting.
							// A placeholder DUMMY table keeps the schema build from receiving a
							// null table.
							if (query.GetQuery().GetStatement() == null) {
								table = (SqlTable)query.GetSettings().GetValue("SpName");
							} else {
								table = query.GetQuery().GetStatement().GetTable();
							}
							if (table == null) {
								table = SqlTable.CreateBuilder("DUMMY").Build();
							}
							if (HasSchemaResult(pages)) {
								resultSchema = null;
							} else {
								resultSchema = BuildResultSchema(table.GetCatalog(), table.GetSchema(), table.GetName(), pages);
							}
							// Flag two keeps no pages and flag eight keeps only the first page;
							// otherwise every page is kept. With flag eight and no pages,
							// cachedPages is left as it was.
							if (OptionFlags.HasOptionTwo(pageSize)) {
								cachedPages = new ItemCollection<IPropertyBag>();
							} else if (OptionFlags.HasOptionEight(pageSize)) {
								if (pages != null && pages.GetCount() > 0) {
									first = new ItemCollection<IPropertyBag>();
									first.Add(pages.ItemAt(0));
									cachedPages = first;
								}
							} else {
								cachedPages = pages;
							}
						} else if (HasSchemaResult(pages)) {
							// Marked pages go to schemaPages until a data page follows at least
							// one schema page, and after that every page counts as data. For
							// example, [S, S, D, S] gives schema [S, S] and data [D, S], while [D,
							// S, D] gives schema [S] and data [D, D].
							inSchema = true;
							schemaPages = new ItemCollection<IPropertyBag>();
							dataPages = new ItemCollection<IPropertyBag>();
							for (i = 0; i < pages.GetCount(); i++) {
								page = pages.ItemAt(i);
								if (inSchema && page.GetValue("@isschema") != null) {
									schemaPages.Add(page);
								} else {
									if (schemaPages.GetCount() > 0) {
										inSchema = false;
									}
									dataPages.Add(page);
								}
							}
							if (OptionFlags.HasOptionTwo(pageSize)) {
								cachedPages = new ItemCollection<IPropertyBag>();
							} else if (OptionFlags.HasOptionEight(pageSize)) {
								if (dataPages != null && dataPages.GetCount() > 0) {
									first = new ItemCollection<IPropertyBag>();
									first.Add(dataPages.ItemAt(0));
									cachedPages = first;
								}
							} else {
								cachedPages = dataPages;
							}
						} else {
							if (OptionFlags.HasOptionTwo(pageSize)) {
								cachedPages = new ItemCollection<IPropertyBag>();
							} else if (OptionFlags.HasOptionEight(pageSize)) {
								if (pages != null && pages.GetCount() > 0) {
									first = new ItemCollection<IPropertyBag>();
									first.Add(pages.ItemAt(0));
									cachedPages = first;
								}
							} else {
								cachedPages = pages;
							}
						}
						// A batch with rows ends the loop. An empty batch moves to the next result
						// while ReadNext succeeds.
						if (pages != null && pages.GetCount() > 0) {
							isComplete = true;
						} else if (ReadNext()) {
							pages = ReadPages();
						} else {
							isComplete = true;
						}
					} while (!isComplete);
				} else {
					while (pages == null || pages.GetCount() == 0) {
						if (ReadNext()) {
							pages = ReadPages();
						} else {
							break;
						}
					}
					cachedPages = pages;
				}
				result = cachedPages;
			} else {
				result = cachedPages;
			}
			return result;
		}

		/// <summary>
		/// Runs the retrying request and throws the first error it collected, if any.
		/// </summary>
		protected internal static void ValidateKeys(DataConnection connection, IResultCursor cursor) {
			RetryingRequest request = new RetryingRequest(connection, cursor);
			request.Execute();
			ItemCollection<CodedException> errors = request.GetErrors();
			if (errors.GetCount() > 0) {
				throw errors.ItemAt(0);
			}
		}

		/// <summary>
		/// Executes the query through the retrying request and throws the first collected error
		/// rather than returning partial pages.
		/// </summary>
		protected internal ItemCollection<IPropertyBag> CollectPages(RetryingRequest request) {
			ItemCollection<IPropertyBag> pages = request.ExecuteQuery();
			ItemCollection<CodedException> errors = request.GetErrors();
			ItemCollection<IPropertyBag> result;
			if (errors.GetCount() > 0) {
				throw errors.ItemAt(0);
			}
			result = pages;
			return result;
		}

		/// <summary>
		/// A null source yields an empty bag; otherwise each key and its value are put into a new
		/// bag.
		/// </summary>
		protected internal static PropertyBag CloneParameters(PropertyBag source) {
			PropertyBag copy;
			IValueHolder keys;
			object key;
			PropertyBag result;
			if (source == null) {
				result = new PropertyBag();
			} else {
				copy = new PropertyBag();
				keys = source.GetKeys();
				while (keys.HasMoreElements()) {
					key = keys.NextElement();
					copy.Put(key, source.Get(key));
				}
				result = copy;
			}
			return result;
		}

		/// <summary>
		/// Clears the cache before running the stored handlers, then records the current pageIndex
		/// on the connection's auth settings.
		/// </summary>
		public virtual void Release() {
			IHandlerRegistry registry;
			if (cachedPages != null) {
				cachedPages = null;
			}
			registry = (IHandlerRegistry)services.Lookup("statestore");
			if (registry != null) {
				registry.RunAndClear();
			}
			config.GetAuthSettings().SetPageIndex((long)pageIndex);
		}

		public virtual void Disable() {
			canPage = false;
		}

		public Exception GetError() {
			return lastError;
		}

		protected internal bool HasSchemaResult(ItemCollection<IPropertyBag> pages) {
			int i;
			IPropertyBag page;
			if (pages != null && pages.GetCount() > 0) {
				for (i = 0; i < pages.GetCount(); i++) {
					page = pages.ItemAt(i);
					try {
						if (page.GetValue("@isschema") != null) {
							return true;
						}
					} catch (CodedException) {
					}
				}
			}
			return false;
		}

		/// <summary>
		/// Procedure parameters of type 3, or also of type 4 when MapResultColumnsAsOutParameters
		/// is set, become typed columns first. Unless output schema is enforced, string columns of
		/// size 2000 are then added from the first page's column list or from the row keys. Names
		/// already present are skipped, so each name appears once.
		/// </summary>
		private ColumnCollection BuildResultSchema(string catalogName, string schemaName, string procedureName, ItemCollection<IPropertyBag> pages) {
			ProcedureParameterCollection procedureParameters = config.GetParameterSetWithDefaults(catalogName, schemaName, procedureName);
			bool mapResultColumns = config.GetBoolProperty("MapResultColumnsAsOutParameters", false);
			ItemCollection<ColumnInfo> columns = new ItemCollection<ColumnInfo>();
			string catalog;
			string schema;
			int ordinal;
			ItemCollection<string> names = new ItemCollection<string>();
			int i;
			string table;
			string name;
			int size;
			int scale;
			string typeName;
			bool enforceSchema;
			SpInfo[] procedures;
			Hashtable columnTable;
			NameList columnNames;
			string columnName;
			IPropertyBag row;
			string[] keys;
			int j;
			string key;
			int valueCount;
			string countName;
			int n;
			string valueName;
			ColumnCollection result;

			if (procedureParameters.GetCount() > 0) {
				for (i = 0; i < procedureParameters.GetCount(); i++) {
					if (procedureParameters.ParamTypeAt(i) == 3 || (mapResultColumns && procedureParameters.ParamTypeAt(i) == 4)) {
						catalog = procedureParameters.GetItemAt(i);
						schema = procedureParameters.SchemaNameAt(i);
						table = procedureParameters.AddItem(i);
						name = procedureParameters.ParameterNameAt(i);
						size = procedureParameters.ColumnSizeAt(i);
						scale = procedureParameters.ScaleAt(i);
						ordinal = procedureParameters.OrdinalAt(i);
						typeName = ColumnFactory.GetTypeName(procedureParameters.DataTypeAt(i));
						columns.Add(ColumnFactory.CreateColumnInfo(catalog, schema, table, name, "" + size, ordinal, typeName, false, true, null, "", "", "" + scale, false, null, false));
						names.Add(name);
					}
				}
			}
			// Enforcement comes from a connection option, but is switched off when the first
			// matching procedure reports WildcardOutput as true.
			enforceSchema = config.GetDbOptionBool(DbOptions.EnforceStoredProcedureOutputSchema, false);
			if (enforceSchema && !ColumnFactory.IsEmptyName(procedureName)) {
				procedures = config.GetProcedures(catalogName, schemaName, procedureName);
				if (procedures.Length > 0) {
					enforceSchema = !StringHelper.ToBool(procedures[0].GetExtraInfo("WildcardOutput"), false);
				}
			}
			// A null catalog or schema falls back to the connection's own names.
			catalog = catalogName;
			if (catalog == null) {
				catalog = config.GetCatalogName();
			}
			schema = schemaName;
			if (schema == null) {
				schema = config.GetSchemaName();
			}
			ordinal = 0;
			columnTable = null;
			if (!enforceSchema) {
				if (pages != null && pages.GetCount() > 0 && ((IResultSetMeta)pages.ItemAt(0)).HasColumnList()) {
					columnTable = ((IResultSetMeta)pages.ItemAt(0)).GetColumnTable();
				}
				// Column names from the column table are sorted first, so their ordinals follow
				// sorted order and not page order.
				if (columnTable != null) {
					columnNames = new NameList(columnTable);
					columnNames.Sort();
					for (i = 0; i < columnNames.GetCount(); i++) {
						columnName = columnNames.GetItemAt(i);
						if (!ContainsName(names, columnName)) {
							columns.Add(ColumnFactory.CreateColumnInfo(catalog, schema, procedureName, columnNames.GetItemAt(i), "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
							names.Add(columnName);
						}
					}
				} else if (pages != null) {
					ItemEnumerator<IPropertyBag> rows = pages.GetItemEnumerator();
					try {
						while (rows.MoveNext()) {
							row = rows.get_Current();
							keys = row.GetNames();
							for (j = 0; j < keys.Length; j++) {
								key = keys[j];
								// A key with several values is split into numbered columns plus a
								// "#" column. For example, "phone" with 3 values yields "phone#",
								// "phone#1", "phone#2" and "phone#3". A read-only connection caps
								// the count at 1, which gives just "phone", and a key with no
								// values adds no column.
								valueCount = columnTable == null ? row.GetValueCount(key) : 1;
								if (config.IsReadOnly()) {
									valueCount = valueCount > 0 ? 1 : 0;
								}
								if (valueCount > 1) {
									countName = key + "#";
									if (!ContainsName(names, countName)) {
										columns.Add(ColumnFactory.CreateColumnInfo(catalog, schema, procedureName, countName, "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
										names.Add(countName);
									}
								}
								for (n = 0; n < valueCount; n++) {
									if (valueCount > 1) {
										valueName = key + "#" + StringHelper.IntToString(n + 1);
									} else {
										valueName = key;
									}
									// The "rows@next" key is never turned into a column.
									if (StringHelper.IsKeyMatch(valueName, "rows@next")) {
										continue;
									}
									if (!ContainsName(names, valueName)) {
										columns.Add(ColumnFactory.CreateColumnInfo(catalog, schema, procedureName, valueName, "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
										names.Add(valueName);
									}
								}
							}
						}
					} finally {
						if (rows != null) {
							((IDisposable)rows).Dispose();
						}
					}
				}
			}
			result = new ColumnCollection(columns.ToArrayOf(typeof(ColumnInfo)));
			return result;
		}

		/// <summary>
		/// Linear scan using StringHelper.IsKeyMatch, so duplicates are judged by that helper's
		/// comparison rather than plain equality.
		/// </summary>
		private bool ContainsName(ItemCollection<string> names, string name) {
			string item;
			ItemEnumerator<string> items = names.GetItemEnumerator();
			try {
				while (items.MoveNext()) {
					item = items.get_Current();
					if (StringHelper.IsKeyMatch(item, name)) {
						return true;
					}
				}
			} finally {
				if (items != null) {
					((IDisposable)items).Dispose();
				}
			}
			return false;
		}
	}
}
