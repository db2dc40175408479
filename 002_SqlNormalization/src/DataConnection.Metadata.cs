/*
 * Gathers table, view, column, primary-key, foreign-key and procedure metadata for a
 * DataConnection by querying an IDataAccess chosen per call and merging the answers into typed
 * collections. Each query first checks the SupportMetaQueryFilter option. When it is off, the
 * caller's names go straight to the provider. When it is on, names are split into values sent to
 * the provider and MetaFilter objects applied afterwards with ApplyFilter. Several paths expand a
 * request over catalogs, schemas or listed tables and views, catching errors per item so each one
 * is either swallowed or rethrown. ReadColumns and GetPrimaryKeys call GetViews2 (and so
 * GetTables2) to list tables, and GetPrimaryKeys falls back to GetColumns2 key flags when the
 * provider returns null.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	public partial class DataConnection
	{
		/// <summary>
		/// Returns tables matching the catalog, schema and table name, optionally limited to
		/// aTableTypes. oOptions turns on catalog or schema expansion, post-filtering and sorting.
		/// When StrictMode is off, every call counts as a specific catalog or schema.
		/// </summary>
		public TableInfo[] GetTables2(string sCatalog, string sSchema, string sTable, string[] aTableTypes, ExecutionFlags oOptions)
		{
			IDataAccess oConn;
			// bSpecificCatalogOrSchema is true unless StrictMode is on and IsUserViewsSchema
			// returns false. It selects the data access below and is passed to every ReadSchemas
			// call.
			bool bSpecificCatalogOrSchema = oOptions.StrictMode ? IsUserViewsSchema(sCatalog, sSchema) : true;

			oConn = GetDataAccessForMode(bSpecificCatalogOrSchema);

			// args collects the rows from every query below and is filtered in place before it is
			// returned.
			TableCollection args = new TableCollection();

			ItemCollection<MetaFilter> metadataFilters = new ItemCollection<MetaFilter>();
			// These three filters are built before the branch, but only the SupportMetaQueryFilter
			// path reads them; the TrimValues step at the end uses its own filter.
			MetaFilter oCatalogFilter = MetaFilter.S(sCatalog, "CatalogName", oOptions.ReadOnly);
			MetaFilter oSchemaFilter = MetaFilter.S(sSchema, "SchemaName", oOptions.ReadOnly);
			MetaFilter oTableFilter = MetaFilter.S(sTable, "TableName", oOptions.ReadOnly);

			if (!GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false))
			{
				// Catalog expansion takes precedence over schema expansion. With UseSsl set and
				// BrowsableCatalogs non-empty, every catalog from ReadCatalogs is walked and each
				// of its schemas is queried.
				if (oOptions.UseSsl && !StringHelper.IsNullOrEmpty(ChangeNotifier.BrowsableCatalogs))
				{
					CatalogInfo[] oCatalogs = ReadCatalogs(sCatalog, oOptions.ShowWarnings);
					foreach (CatalogInfo oCatalogInfo in oCatalogs)
					{
						// The try wraps a whole catalog, so a swallowed error skips the remaining
						// schemas of that catalog but not later catalogs.
						try
						{
							SchemaInfo[] oSchemas = ReadSchemas(oCatalogInfo.GetCatalogName(), sSchema, bSpecificCatalogOrSchema, oOptions.ShowWarnings);
							foreach (SchemaInfo oSchemaInfo in oSchemas)
							{
								args.AddRange(oConn.GetTables(oSchemaInfo.GetCatalogName(), oSchemaInfo.GetSchemaName(), sTable, aTableTypes));
							}
						}
						catch (Exception e)
						{
							// The error is swallowed when IsFatalForMetadata2 returns true and
							// ShowWarnings is set, or when HandleMetadataException returns true.
							// Otherwise the bare throw rethrows it with its stack intact.
							bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ShowWarnings;
							if (!bIgnoreException && !HandleMetadataException(this, e))
							{
								throw;
							}
						}
					}
				}
				else if (oOptions.IgnoreCase && !StringHelper.IsNullOrEmpty(ChangeNotifier.BrowsableSchemas))
				{
					SchemaInfo[] oSchemas = ReadSchemas(sCatalog, sSchema, bSpecificCatalogOrSchema, oOptions.ShowWarnings);
					foreach (SchemaInfo oSchemaInfo in oSchemas)
					{
						// Here the try is per schema, so one failing schema does not stop the
						// others.
						try
						{
							args.AddRange(oConn.GetTables(oSchemaInfo.GetCatalogName(), oSchemaInfo.GetSchemaName(), sTable, aTableTypes));
						}
						catch (Exception e)
						{
							bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ShowWarnings;
							if (!bIgnoreException && !HandleMetadataException(this, e))
							{
								throw;
							}
						}
					}
				}
				else
				{
					args.AddRange(oConn.GetTables(sCatalog, sSchema, sTable, aTableTypes));
				}
			}
			else
			{
				// QueryFullMetadata lists the kinds, such as "Tables" and "Views", that decide
				// which list a type goes to. Types of a listed kind go to the real list and the
				// others to the pseudo list, and each list gets its own provider query below.
				string[] aQueryTypes = (string[])GetDbOption(DbOptions.QueryFullMetadata);
				bool bTablesOption = (IndexOfValue(aQueryTypes, "Tables") > -1);
				bool bViewsOption = (IndexOfValue(aQueryTypes, "Views") > -1);

				ItemCollection<string> aRealTableTypesList = new ItemCollection<string>();
				ItemCollection<string> aPseudoTableTypesList = new ItemCollection<string>();
				/* If there are no table type filters, get the table type (distinction) extension's types */
				if (aTableTypes == null)
				{
					// With no type filter, all table types and all view types from the extension
					// are split between the two lists according to the two options.
					ITableTypeExtension oTableTypesExt = GetTableTypeExtension();
					/* Filter out the Tables or Views based off of the option */
					if (bTablesOption)
					{
						StringHelper.pa<string>(aRealTableTypesList, oTableTypesExt.GetTableTypes());
					}
					else
					{
						StringHelper.pa<string>(aPseudoTableTypesList, oTableTypesExt.GetTableTypes());
					}
					/* Filter out the Tables or Views based off of the option */
					if (bViewsOption)
					{
						StringHelper.pa<string>(aRealTableTypesList, oTableTypesExt.GetViewTypes());
					}
					else
					{
						StringHelper.pa<string>(aPseudoTableTypesList, oTableTypesExt.GetViewTypes());
					}

				}
				else
				{
					/* If table types were specified, filter them out into their corresponding list */
					for (int i = 0; i < aTableTypes.Length; i++)
					{
						string sType = aTableTypes[i];
						// A FindTableType result of 0 is handled as a table and 1 as a view. Any
						// other result drops the type from both lists, so it is never requested.
						// For example, with "Tables" in the option but not "Views", types
						// returning 0 and 1 end up as real and pseudo respectively.
						int iTypeID = FindTableType(sType);
						if (iTypeID == 0)
						{
							if (bTablesOption)
							{
								aRealTableTypesList.Add(sType);
							}
							else
							{
								aPseudoTableTypesList.Add(sType);
							}
						}
						else if (iTypeID == 1)
						{
							if (bViewsOption)
							{
								aRealTableTypesList.Add(sType);
							}
							else
							{
								aPseudoTableTypesList.Add(sType);
							}
						}
					}
				}

				// Only a filter whose Q is 1 passes its X value to the provider. Otherwise null is
				// sent, and if Q is nonzero the value is matched afterwards by ApplyFilter.
				string sInputCatalog = oCatalogFilter.Q == 1 ? oCatalogFilter.X : null;
				string sInputSchema = oSchemaFilter.Q == 1 ? oSchemaFilter.X : null;
				string sInputTable = oTableFilter.Q == 1 ? oTableFilter.X : null;

				if (aRealTableTypesList.GetCount() > 0)
				{
					// The real-type query is a single call with no catalog or schema expansion,
					// whatever the browsable settings are.
					args.AddRange(oConn.GetTables(sInputCatalog, sInputSchema, sInputTable, aRealTableTypesList.ToArray()));

					// Every filter with a nonzero Q is applied again to the returned rows,
					// including values already sent to the provider.
					if (oCatalogFilter.Q != 0)
					{
						metadataFilters.Add(oCatalogFilter);
					}
					if (oSchemaFilter.Q != 0)
					{
						metadataFilters.Add(oSchemaFilter);
					}
					if (oTableFilter.Q != 0)
					{
						metadataFilters.Add(oTableFilter);
					}

					/* Remove any element filters we handled in query for real tables */
					if (metadataFilters.GetCount() > 0)
					{
						// This ApplyFilter runs before the pseudo rows are added, so the pseudo
						// rows are checked only by the second filter pass.
						args.ApplyFilter(metadataFilters);
					}
				}

				if (aPseudoTableTypesList.GetCount() > 0)
				{
					// The list is cleared so the pseudo pass builds its own filter set; the real
					// filters have already been applied to args.
					metadataFilters.Clear();
					/* Add the true filters for the Provider to request 
						* We must specificly check whether the driver can handle the matching, 
						* because if not, we force the result-set ourselves
						* */
					ColumnRestriction oConfig = CachingDataAccess.CreateCacheSettings(this);
					bool bForceMetadataCache = !ConnectionSettings.IsRealDb() || GetBoolProperty("ForceMetadataCache", false);
					// The table name is kept only when metadata caching is forced (not a real
					// database, or ForceMetadataCache set) and either flag checked on oConfig is
					// true. Otherwise the name is withheld from the provider.
					if (!(bForceMetadataCache && (oConfig.e || oConfig.U)))
					{
						sInputTable = null;
					}

					bool bDriverExactMatchSupport = DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMetadataTableExactFilter, false);
					bool bHasPseudoTableProvider = (DataProvider.OptionBuilder.GetConfigAsObject(DbOptions.PseudoTableProvider) != null);
					// Exact-match support or a configured pseudo table provider restores the table
					// name from the filter, overriding the caching decision above.
					if (bDriverExactMatchSupport || bHasPseudoTableProvider)
					{
						sInputTable = oTableFilter.Q == 1 ? oTableFilter.X : null;
					}

					string[] aRequestTableTypes = aPseudoTableTypesList.ToArray();

					// Same catalog and schema expansion as the unfiltered path, plus a third
					// branch for EnableStreaming that walks ReadSchemas even when BrowsableSchemas
					// is empty.
					if (oOptions.UseSsl && !StringHelper.IsNullOrEmpty(ChangeNotifier.BrowsableCatalogs))
					{
						CatalogInfo[] oCatalogs = ReadCatalogs(sCatalog, oOptions.ShowWarnings);
						foreach (CatalogInfo oCatalogInfo in oCatalogs)
						{
							try
							{
								SchemaInfo[] oSchemas = ReadSchemas(oCatalogInfo.GetCatalogName(), sSchema, bSpecificCatalogOrSchema, oOptions.ShowWarnings);
								foreach (SchemaInfo oSchemaInfo in oSchemas)
								{
									args.AddRange(oConn.GetTables(oSchemaInfo.GetCatalogName(), oSchemaInfo.GetSchemaName(), sInputTable, aRequestTableTypes));
								}
							}
							catch (Exception e)
							{
								bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ShowWarnings;
								if (!bIgnoreException && !HandleMetadataException(this, e))
								{
									throw;
								}
							}
						}
					}
					else if (oOptions.IgnoreCase && !StringHelper.IsNullOrEmpty(ChangeNotifier.BrowsableSchemas))
					{
						SchemaInfo[] oSchemas = ReadSchemas(sCatalog, sSchema, bSpecificCatalogOrSchema, oOptions.ShowWarnings);
						foreach (SchemaInfo oSchemaInfo in oSchemas)
						{
							try
							{
								args.AddRange(oConn.GetTables(oSchemaInfo.GetCatalogName(), oSchemaInfo.GetSchemaName(), sInputTable, aRequestTableTypes));
							}
							catch (Exception e)
							{
								bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ShowWarnings;
								if (!bIgnoreException && !HandleMetadataException(this, e))
								{
									throw;
								}
							}
						}
					}
					else if (oOptions.EnableStreaming)
					{
						SchemaInfo[] oSchemas = ReadSchemas(sCatalog, sSchema, bSpecificCatalogOrSchema, oOptions.ShowWarnings);

						foreach (SchemaInfo oSchemaInfo in oSchemas)
						{
							try
							{
								args.AddRange(oConn.GetTables(oSchemaInfo.GetCatalogName(), oSchemaInfo.GetSchemaName(), sInputTable, aRequestTableTypes));
							}
							catch (Exception e)
							{
								bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ShowWarnings;
								if (!bIgnoreException && !HandleMetadataException(this, e))
								{
									throw;
								}
							}
						}
					}
					else
					{
						// This fallback sends the filter-derived catalog and schema, while the
						// expansion branches pass the raw arguments to ReadCatalogs and
						// ReadSchemas.
						args.AddRange(oConn.GetTables(sInputCatalog, sInputSchema, sInputTable, aRequestTableTypes));
					}

					/* Schema filters that we can't handle ourself (force cache or we can't match out) */
					if (IsConcreteFilter(oCatalogFilter))
					{
						metadataFilters.Add(oCatalogFilter);
					}
					if (IsConcreteFilter(oSchemaFilter))
					{
						metadataFilters.Add(oSchemaFilter);
					}
					// The table filter is always applied again unless the driver matches exactly
					// and a table name was actually sent.
					if (!bDriverExactMatchSupport || sInputTable == null)
					{
						metadataFilters.Add(oTableFilter);
					}

					if (metadataFilters.GetCount() > 0)
					{
						args.ApplyFilter(metadataFilters);
					}
				}
			}

			// With TrimValues off, a filter with code 1001 on TableName runs over all rows, real
			// and pseudo alike.
			if (!oOptions.TrimValues)
			{
				metadataFilters.Clear();
				metadataFilters.Add(new MetaFilter(1001, null, null, "TableName"));
				args.ApplyFilter(metadataFilters);
			}

			if (oOptions.LogQueries)
			{
				// Sorting happens only when LogQueries is set; otherwise rows keep provider order,
				// with real types first.
				args.Sort();
			}

			return args.A();
		}

		/// <summary>
		/// Calls GetTables2 with the extension's view types as the type filter, so views go through
		/// the same real/pseudo split.
		/// </summary>
		public TableInfo[] GetViews2(string sCatalog, string sSchema, string sTable, ExecutionFlags oOptions)
		{
			ITableTypeExtension oTableTypeExt = GetTableTypeExtension();
			return GetTables2(sCatalog, sSchema, sTable, oTableTypeExt.GetViewTypes(), oOptions);
		}

		/// <summary>
		/// Column lookup for a whole table: ReadColumns with a null column name.
		/// </summary>
		public ColumnInfo[] GetColumns2(string sCatalog, string sSchema, string sTable, ConnectionFlags oOptions)
		{
			return this.ReadColumns(sCatalog, sSchema, sTable, null, oOptions);
		}

		/// <summary>
		/// Returns the columns matching catalog, schema, table and column. It first chooses the
		/// data access: a ConnectionAccessor when ColumnFactory.f accepts the names, the session
		/// connection for a temp table, or the mode-selected access otherwise. Throws when a table
		/// was named and no column is left.
		/// </summary>
		public ColumnInfo[] ReadColumns(string sCatalog, string sSchema, string sTable, string sColumn, ConnectionFlags oOptions)
		{
			IDataAccess oConn;

			if (ColumnFactory.f(sCatalog, sSchema, sTable))
			{
				oConn = new ConnectionAccessor(this);
			}
			else
			{
				if (!StringHelper.IsNullOrEmpty(sTable) && SqlUtilities.IsTempTable(sTable))
				{
					oConn = GetSessionConnection().A(sTable);
				}
				else
				{
					// With CompressOutput off, the call always counts as specific.
					bool bSpecificCatalogOrSchema = oOptions.CompressOutput ? IsUserViewsSchema(sCatalog, sSchema) : true;

					oConn = GetDataAccessForMode(bSpecificCatalogOrSchema);
				}
			}

			ColumnCollection oColsArl = new ColumnCollection();

			MetaFilter oCatalogFilter = MetaFilter.S(sCatalog, "CatalogName", oOptions.AllowRetry);
			MetaFilter oSchemaFilter = MetaFilter.S(sSchema, "SchemaName", oOptions.AllowRetry);
			MetaFilter oTableFilter = MetaFilter.S(sTable, "TableName", oOptions.AllowRetry);
			MetaFilter oColFilter = MetaFilter.S(sColumn, "ColumnName", oOptions.AllowRetry);

			ItemCollection<MetaFilter> metadataFilters = new ItemCollection<MetaFilter>();

			if (!GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false))
			{
				oColsArl.AddRange(oConn.GetColumns(sCatalog, sSchema, sTable, sColumn));
			}
			else if (oConn is ConnectionAccessor) // if temporary table, do not cache metadata
			{
				// The filter values go straight to the accessor. No catalog, schema, table or
				// column filter is queued on this path; only the flag filters added below apply.
				oColsArl.AddRange(oConn.GetColumns(oCatalogFilter.X, oSchemaFilter.X, oTableFilter.X, oColFilter.X));
			}
			else if (oConn is CachedDataAccess)
			{
				// Cached access gets the table value passed through ColumnFactory.n, and no name
				// filters are queued afterwards.
				oColsArl.AddRange(oConn.GetColumns(oCatalogFilter.X, oSchemaFilter.X, ColumnFactory.n(oTableFilter.X), oColFilter.X));
			}
			else if (IndexOfValue((string[])GetDbOption(DbOptions.QueryFullMetadata), "Columns") > -1)
			{
				// When "Columns" is in the full-metadata option and the metadata source has a
				// ".rsd" entry named after the table, the columns come from the relational data
				// access with the raw names and no post-filter.
				ObjectDescriptor oDefn = null;
				if (!StringHelper.IsNullOrEmpty(sTable))
				{
					CacheStore oCache = GetMetadataSource();
					oDefn = oCache.A(sTable + ".rsd");

					if (oDefn != null)
					{
						oColsArl.AddRange(GetRelationalDataAccess().GetColumns(sCatalog, sSchema, sTable, sColumn));
					}
				}

				// With no definition found, the provider gets the values whose Q is 1, and every
				// filter with a nonzero Q, column included, is applied again.
				if (oDefn == null)
				{
					string sInputCatalog = oCatalogFilter.Q == 1 ? oCatalogFilter.X : null;
					string sInputSchema = oSchemaFilter.Q == 1 ? oSchemaFilter.X : null;
					string sInputTable = oTableFilter.Q == 1 ? oTableFilter.X : null;

					string sInputColumn = oColFilter.Q == 1 ? oColFilter.X : null;

					oColsArl.AddRange(oConn.GetColumns(sInputCatalog, sInputSchema, sInputTable, sInputColumn));
					if (oCatalogFilter.Q != 0)
					{
						metadataFilters.Add(oCatalogFilter);
					}
					if (oSchemaFilter.Q != 0)
					{
						metadataFilters.Add(oSchemaFilter);
					}
					if (oTableFilter.Q != 0)
					{
						metadataFilters.Add(oTableFilter);
					}
					if (oColFilter.Q != 0)
					{
						metadataFilters.Add(oColFilter);
					}
				}
			}
			else
			{
				// Default path: missing catalog and schema are filled in from the active
				// connection, then the query may be expanded across tables and views.
				string sInputCatalog = oCatalogFilter.Q == 1 ? oCatalogFilter.X : null;
				string sInputSchema = oSchemaFilter.Q == 1 ? oSchemaFilter.X : null;
				string sInputTable = oTableFilter.Q == 1 ? oTableFilter.X : null;

				string sInputColumn = oColFilter.Q == 1 ? oColFilter.X : null;

				bool bIsRealDb = ConnectionSettings.IsRealDb();
				bool bHasCatalogQuery = GetDbOptionBool(DbOptions.SupportsMultipleCatalogs, false);

				// if there was no catalog specified and we support catalogs, lets
				// get the correct catalog from the active connection
				if ((sInputCatalog == null) && bHasCatalogQuery && !bIsRealDb)
				{
					string sActiveCatalog = GetCatalogName();
					if (!StringHelper.IsNullOrEmpty(sActiveCatalog))
					{
						sInputCatalog = sActiveCatalog;
					}
				}

				bool bHasSchemaQuery = GetDbOptionBool(DbOptions.SupportsMultipleSchemas, false);

				// if there was no schema specified and we support schemas, lets
				// get the correct schema from the active connection
				if ((sInputSchema == null) && bHasSchemaQuery && !bIsRealDb)
				{
					string sActiveSchema = GetSchemaName();
					if (!StringHelper.IsNullOrEmpty(sActiveSchema))
					{
						sInputSchema = sActiveSchema;
					}
				}

				bool bHasCatalogAndSchemaExpand = GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true);

				// calculates if any of the schema elements are missing and we want to expand
				// multiple columns.  We will use the conditions here to determine if we should expand
				// multiple tables.
				bool bMissingCatalogExpand = sInputCatalog == null && bHasCatalogAndSchemaExpand && bHasCatalogQuery;
				bool bMissingSchemaExpand = sInputSchema == null && bHasCatalogAndSchemaExpand && bHasSchemaQuery;
				// bMissingTableExpand does not depend on catalog or schema support. Any missing
				// table name sets it while ExpandCatalogSchemas is on, and that option defaults to
				// true.
				bool bMissingTableExpand = sInputTable == null && bHasCatalogAndSchemaExpand;


				// Expansion also needs UseCache, a database that is not real, and no "rsd"
				// resource for the resolved names. Example: UseCache on, table null, no rsd entry:
				// every listed table and view is queried for its columns one at a time.
				bool bExpandMultipleColumns = oOptions.UseCache && (bMissingCatalogExpand || bMissingSchemaExpand || bMissingTableExpand)
					&& !bIsRealDb
					&& FindResourceEntry(sInputCatalog, sInputSchema, sInputTable, "rsd") == null;

				if (bExpandMultipleColumns)
				{
					// The listing options fix EnableStreaming, ReadOnly and LogQueries, and copy
					// TrimValues and ShowWarnings from ValidateInput and ForceRefresh. In
					// GetViews2, EnableStreaming turns on GetTables2's schema walk for pseudo
					// types.
					ExecutionFlags oExpandOptions = new ExecutionFlags();
					oExpandOptions.EnableStreaming = true;
					oExpandOptions.TrimValues = oOptions.ValidateInput;
					oExpandOptions.LogQueries = false;
					oExpandOptions.ReadOnly = true;
					oExpandOptions.ShowWarnings = oOptions.ForceRefresh;

					TableInfo[] oTables = null;
					try
					{
						// The raw arguments are used here, not the catalog and schema filled in
						// from the connection.
						oTables = GetTableInfos(sCatalog, sSchema, sTable, oExpandOptions);
					}
					catch (Exception e)
					{
						bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ForceRefresh;
						if (!bIgnoreException && !HandleMetadataException(this, e))
						{
							throw;
						}
					}

					TableInfo[] oViews = null;
					try
					{
						oViews = GetViews2(sCatalog, sSchema, sTable, oExpandOptions);
					}
					catch (Exception e)
					{
						bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ForceRefresh;
						if (!bIgnoreException && !HandleMetadataException(this, e))
						{
							throw;
						}
					}

					int iNumTables = oTables == null ? 0 : oTables.Length;
					int iNumViews = oViews == null ? 0 : oViews.Length;

					// go through results
					for (int i = 0, iNumTotal = iNumTables + iNumViews; i < iNumTotal; i++)
					{
						try
						{
							// Index i covers tables first, then views. With 3 tables and 2 views,
							// i = 3 reads oViews[0] and i = 4 reads oViews[1].
							TableInfo oTableColInfo = i < iNumTables ? oTables[i] : oViews[i - iNumTables];
							// Each listed table's own names are used, so no catalog, schema or
							// table filter is queued for these rows; only sInputColumn and the
							// column filter below narrow them.
							oColsArl.AddRange(oConn.GetColumns(oTableColInfo.GetCatalogName(), oTableColInfo.GetSchemaName(), oTableColInfo.GetTableName(), sInputColumn));
						}
						catch (Exception e)
						{
							bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.ForceRefresh;
							if (!bIgnoreException && !HandleMetadataException(this, e))
							{
								throw;
							}
						}
					}

					// If nothing was listed, including when both listings failed and were
					// swallowed, one direct query runs with the same post-filters as the
					// non-expanded branch.
					if (iNumTables + iNumViews == 0)
					{
						// pushes the information we gathered onto our table
						oColsArl.AddRange(oConn.GetColumns(sInputCatalog, sInputSchema, sInputTable, sInputColumn));

						if (IsConcreteFilter(oCatalogFilter))
						{
							metadataFilters.Add(oCatalogFilter);
						}
						if (IsConcreteFilter(oSchemaFilter))
						{
							metadataFilters.Add(oSchemaFilter);
						}
						if (IsConcreteFilter(oTableFilter))
						{
							metadataFilters.Add(oTableFilter);
						}
					}
				}
				else
				{
					oColsArl.AddRange(oConn.GetColumns(sInputCatalog, sInputSchema, sInputTable, sInputColumn));
					if (IsConcreteFilter(oCatalogFilter))
					{
						metadataFilters.Add(oCatalogFilter);
					}
					if (IsConcreteFilter(oSchemaFilter))
					{
						metadataFilters.Add(oSchemaFilter);
					}
					if (IsConcreteFilter(oTableFilter))
					{
						metadataFilters.Add(oTableFilter);
					}
				}


				// The column filter is queued on both default-path branches whenever its Q is
				// nonzero.
				if (oColFilter.Q != 0)
				{
					metadataFilters.Add(oColFilter);
				}
			}

			// The flag filters 1001 and 1002 on TableName can apply on every path, including the
			// early ones that queue no name filters.
			if (!oOptions.ValidateInput)
			{
				metadataFilters.Add(new MetaFilter(1001, null, null, "TableName"));
			}

			if (!oOptions.TrackChanges)
			{
				metadataFilters.Add(new MetaFilter(1002, null, null, "TableName"));
			}

			oColsArl.ApplyFilter(metadataFilters);

			// API-call columns are appended only for connections that are not a
			// ConnectionAccessor, with LogErrors set, and only when at least one column exists to
			// supply their catalog, schema and table.
			if (!(oConn is ConnectionAccessor) && oOptions.LogErrors && oColsArl.GetCount() > 0)
			{
				ColumnCollection oInfoHandler = GetApiCallColumns();
				if (oInfoHandler != null)
				{
					// Appended API-call columns take the catalog, schema and table of the last
					// listed column. Their ordinals start right after that column's ordinal and are
					// post-incremented for each column added.
					ColumnInfo oColInfo = oColsArl.ColumnAt(oColsArl.GetCount() - 1);
					int iOrdinal = oColInfo.GetOrdinal() + 1;
					for (int i = 0; i < oInfoHandler.GetCount(); i++)
					{
						ColumnInfo oCol = oInfoHandler.ColumnAt(i);
						// An API-call column is added when it has no table name, or when its
						// table name key-matches the requested table.
						if (StringHelper.IsNullOrEmpty(oCol.GetTableName()) || (!StringHelper.IsNullOrEmpty(sTable) && StringHelper.IsKeyMatch(sTable, oCol.GetTableName())))
						{
							oColsArl.AddItem(
								EvdeFen.Sql.ColumnInfo.CreateFrom(
									oCol,
									iOrdinal++,
									oColInfo.GetCatalogName(),
									oColInfo.GetSchemaName(),
									oColInfo.GetTableName(),
									oColInfo.GetTableAlias(),
									oCol.GetColumnName(),
									oCol.GetColumnAlias(),
									oCol.GetDataType(),
									oCol.GetBinaryDataType(),
									oCol.GetColumnSize(),
									oCol.GetPrecision(),
									oCol.GetScale(),
									oCol.GetIsDbGenerated(),
									oCol.GetIsOwnedByDB(),
									oCol.GetIsHidden(),
									oCol.GetIsNullable(),
									oCol.GetIsReadonly(),
									oCol.GetIsKey(),
									oCol.GetIsAutoIncrement(),
									oCol.GetDescription(),
									oCol.GetReference()
								)
							);
						}
					}
				}
			}

			// An empty result is an error only when a table was named. The exception is marked
			// with SetFatalForMetadata(false) before it is thrown.
			if (sTable != null && oColsArl.GetCount() <= 0)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.Metadata, "Unable to retrieve columns for table [{0}].", new object[1]
				{
					sTable == null ? "<NULL>" : sTable
				}).SetFatalForMetadata(false);
			}

			return oColsArl.L();
		}

		/// <summary>
		/// Returns primary keys for the named table, either from the provider or, when it returns
		/// null, built from columns flagged as keys. Returns an empty array at once when
		/// ColumnFactory.f accepts the names.
		/// </summary>
		internal PrimaryKeyInfo[] GetPrimaryKeys(string sCatalog, string sSchema, string sTable, SelectFlags oOptions)
		{
			if (ColumnFactory.f(sCatalog, sSchema, sTable))
			{
				return new PrimaryKeyInfo[0];
			}

			IDataAccess oConn = GetDataAccess();

			PrimaryKeyCollection oPKsArl = new PrimaryKeyCollection();
			ColumnCollection oColsArl = new ColumnCollection();

			MetaFilter oCatalogFilter = MetaFilter.S(sCatalog, "CatalogName", oOptions.AllowUpdate);
			MetaFilter oSchemaFilter = MetaFilter.S(sSchema, "SchemaName", oOptions.AllowUpdate);
			MetaFilter oTableFilter = MetaFilter.S(sTable, "TableName", oOptions.AllowUpdate);

			ItemCollection<MetaFilter> metadataFilters = new ItemCollection<MetaFilter>();

			// This branch collects no columns, so the key-building step below has no input here.
			if (!GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false))
			{
				oPKsArl.AddRange(oConn.GetPrimaryKeys(sCatalog, sSchema, sTable));
			}
			else
			{
				string sInputCatalog = oCatalogFilter.Q == 1 ? oCatalogFilter.X : null;
				string sInputSchema = oSchemaFilter.Q == 1 ? oSchemaFilter.X : null;
				string sInputTable = oTableFilter.Q == 1 ? oTableFilter.X : null;

				// Per-table expansion runs when AllowRead is set and ExpandCatalogSchemas is on,
				// so EnableStreaming below is always true on this path.
				if (oOptions.AllowRead && GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true))
				{
					ExecutionFlags oColumnOptions = new ExecutionFlags();
					oColumnOptions.EnableStreaming = GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true);
					oColumnOptions.TrimValues = oOptions.AllowWrite;
					oColumnOptions.LogQueries = false;
					oColumnOptions.ReadOnly = true;
					oColumnOptions.ShowWarnings = oOptions.AllowExecute;

					TableInfo[] oTables = null;
					try
					{
						oTables = GetTableInfos(sCatalog, sSchema, sTable, oColumnOptions);
					}
					catch (Exception e)
					{
						bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.AllowExecute;
						if (!bIgnoreException && !HandleMetadataException(this, e))
						{
							throw;
						}
					}

					TableInfo[] oViews = null;
					try
					{
						oViews = GetViews2(sCatalog, sSchema, sTable, oColumnOptions);
					}
					catch (Exception e)
					{
						bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.AllowExecute;
						if (!bIgnoreException && !HandleMetadataException(this, e))
						{
							throw;
						}
					}

					int iNumTables = oTables == null ? 0 : oTables.Length;
					int iNumViews = oViews == null ? 0 : oViews.Length;

					for (int i = 0, iNumTotal = iNumTables + iNumViews; i < iNumTotal; i++)
					{
						try
						{
							TableInfo oTableInfo = i < iNumTables ? oTables[i] : oViews[i - iNumTables];

							PrimaryKeyInfo[] oPKs = oConn.GetPrimaryKeys(oTableInfo.GetCatalogName(), oTableInfo.GetSchemaName(), oTableInfo.GetTableName());
							// A null result from the provider switches this table to column
							// lookup. SelectFlags fields are mapped one by one onto the
							// ConnectionFlags that GetColumns2 expects.
							if (oPKs != null)
							{
								oPKsArl.AddRange(oPKs);
							}
							else
							{
								ConnectionFlags oOpts = new ConnectionFlags();
								oOpts.UseCache = oOptions.AllowRead;
								oOpts.AllowRetry = oOptions.AllowUpdate;
								oOpts.ValidateInput = oOptions.AllowWrite;
								oOpts.TrackChanges = oOptions.AllowDelete;
								oOpts.ForceRefresh = oOptions.AllowExecute;
								oColsArl.AddRange(this.GetColumns2(oTableInfo.GetCatalogName(), oTableInfo.GetSchemaName(), oTableInfo.GetTableName(), oOpts));
							}
						}
						catch (Exception e)
						{
							bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.AllowExecute;
							if (!bIgnoreException && !HandleMetadataException(this, e))
							{
								throw;
							}
						}
					}
				}
				else
				{
					PrimaryKeyInfo[] oPKs = oConn.GetPrimaryKeys(sInputCatalog, sInputSchema, sInputTable);
					if (oPKs != null)
					{
						oPKsArl.AddRange(oPKs);
					}
					else
					{
						ConnectionFlags oOpts = new ConnectionFlags();
						oOpts.UseCache = oOptions.AllowRead;
						oOpts.AllowRetry = oOptions.AllowUpdate;
						oOpts.ValidateInput = oOptions.AllowWrite;
						oOpts.TrackChanges = oOptions.AllowDelete;
						oOpts.ForceRefresh = oOptions.AllowExecute;
						oColsArl.AddRange(this.GetColumns2(sInputCatalog, sInputSchema, sInputTable, oOpts));
					}

					// Post-filters are queued only on this non-expanded path; expanded rows
					// already carry each listed table's own names.
					if (IsConcreteFilter(oCatalogFilter))
					{
						metadataFilters.Add(oCatalogFilter);
					}
					if (IsConcreteFilter(oSchemaFilter))
					{
						metadataFilters.Add(oSchemaFilter);
					}
					if (IsConcreteFilter(oTableFilter))
					{
						metadataFilters.Add(oTableFilter);
					}
				}
			}

			PrimaryKeyInfo[] oPrimaryKeyDefns = null;
			// Keys are built from columns only when no provider keys were collected.
			if (oPKsArl != null && oPKsArl.GetCount() > 0)
			{
				oPKsArl.ApplyFilter(metadataFilters);

				oPrimaryKeyDefns = oPKsArl.c();
			}
			else
			{
				string sActiveCatalog = GetCatalogName();
				string sActiveSchema = GetSchemaName();
				// oPKName is reused for every key column, with W(0) called before each name is
				// built.
				SqlTextBuilder oPKName = new SqlTextBuilder(30);
				KeyedMap<string, short> oPKNameUID = new KeyedMap<string, short>();

				//generate primary key list dynamically
				for (int i = 0; i < oColsArl.GetCount(); i++)
				{
					ColumnInfo oColInfo = oColsArl.GetItemAt(i);
					if (!oColInfo.GetIsKey())
					{
						continue;
					}

					string sInputCatalog = oColInfo.GetCatalogName();
					if (sInputCatalog == null)
					{
						sInputCatalog = sActiveCatalog;
					}

					string sInputSchema = oColInfo.GetSchemaName();
					if (sInputSchema == null)
					{
						sInputSchema = sActiveSchema;
					}

					// A PrimaryKeyName extra value replaces the generated name
					// catalog_schema_table_PRIMARYKEY, and a null catalog or schema part is left
					// out. Example: no catalog (including no active catalog), schema dbo, table
					// Orders gives dbo_Orders_PRIMARYKEY.
					string sInputPKName = oColInfo.GetExtraInfo("PrimaryKeyName");

					oPKName.W(0);
					if (StringHelper.IsNullOrEmpty(sInputPKName))
					{
						if (sInputCatalog != null)
						{
							oPKName.Append(sInputCatalog).Append("_");
						}
						if (sInputSchema != null)
						{
							oPKName.Append(sInputSchema).Append("_");
						}
						oPKName.Append(oColInfo.GetTableName()).Append("_PRIMARYKEY");
					}
					else
					{
						oPKName.Append(sInputPKName);
					}

					string sPKName = oPKName.ToString();

					short iPKUID;
					// oPKNameUID keeps the last number used for each key name, so the columns of
					// one key are numbered from 1. For example, a two-column key named K gets 1
					// and then 2.
					if (!oPKNameUID.ContainsKey(sPKName))
					{
						iPKUID = 1;
					}
					else
					{
						iPKUID = (short)(1 + oPKNameUID.v(sPKName));
					}
					oPKNameUID.v(sPKName, iPKUID);

					oPKsArl.AddItem(new PrimaryKeyInfo(iPKUID, sPKName, sInputCatalog, sInputSchema, oColInfo.GetTableName(), oColInfo.GetColumnName(), null));
				}

				// metadataFilters is empty unless the non-expanded filtered branch filled it.
				oPKsArl.ApplyFilter(metadataFilters);

				oPrimaryKeyDefns = oPKsArl.c();
			}

			return oPrimaryKeyDefns;
		}

		/// <summary>
		/// Returns the provider's foreign keys when it gives a non-null array. Otherwise, iType 2
		/// reads foreign keys from every table in the catalog and schema and keeps those that point
		/// at sTable's primary-key columns. Any other iType reads sTable's own foreign keys.
		/// </summary>
		internal ForeignKeyInfo[] GetForeignKeys2(string sCatalog, string sSchema, string sTable, int iType, bool bIsInternal)
		{
			IDataAccess oConn = GetDataAccess();

			ForeignKeyInfo[] oReturn = oConn.GetForeignKeys(sCatalog, sSchema, sTable, iType);
			if (oReturn != null)
			{
				return oReturn;
			}

			if (iType == 2)
			{
				ColumnInfo[] oCols = this.ReadPrimaryKeyColumns(sCatalog, sSchema, sTable);
				TableInfo[] oTables = this.GetTablesWithoutTypes(sCatalog, sSchema, null);

				ForeignKeyCollection oForeignKeys = new ForeignKeyCollection();
				foreach (TableInfo oTableInfo in oTables)
				{
					try
					{
						oForeignKeys.AddRange(this.ReadForeignKeys(oTableInfo.GetCatalogName(), oTableInfo.GetSchemaName(), oTableInfo.GetTableName(), bIsInternal));
					}
					catch (Exception e)
					{
						// bIsInternal plays the role that ShowWarnings plays elsewhere in deciding
						// whether an error is swallowed.
						bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && bIsInternal;
						if (!bIgnoreException && !HandleMetadataException(this, e))
						{
							throw;
						}
					}
				}

				ForeignKeyInfo[] oFKs = oForeignKeys.G();

				ForeignKeyCollection oForeignKeysInUse = new ForeignKeyCollection();
				// A key is kept when both its PK column name and PK table name key-match one of
				// the columns from ReadPrimaryKeyColumns; every column is compared with every key.
				foreach (ColumnInfo oColInfo in oCols)
				{
					foreach (ForeignKeyInfo oForeignKey in oFKs)
					{
						if (StringHelper.IsKeyMatch(oColInfo.GetColumnName(), oForeignKey.GetPkColumnName()) && StringHelper.IsKeyMatch(oColInfo.GetTableName(), oForeignKey.GetPkTableName()))
						{
							oForeignKeysInUse.AddItem(oForeignKey);
						}
					}
				}

				oReturn = oForeignKeysInUse.G();
			}
			else
			{
				oReturn = this.ReadForeignKeys(sCatalog, sSchema, sTable, bIsInternal);
			}

			return oReturn;
		}

		/// <summary>
		/// Lists stored procedures. JoinFlags choose post-filtering (IsOrdered), schema expansion
		/// (IncludeNulls), error swallowing (IsCached), the 1001 filter (IncludeCount) and sorting
		/// (UseIndex).
		/// </summary>
		internal SpInfo[] GetProcedures3(string sCatalog, string sSchema, string sProcedure, JoinFlags oOptions)
		{
			IDataAccess oConn = GetDataAccess();

			MetaFilter oCatalogFilter = MetaFilter.S(sCatalog, "CatalogName", oOptions.IsOrdered);
			MetaFilter oSchemaFilter = MetaFilter.S(sSchema, "SchemaName", oOptions.IsOrdered);
			MetaFilter oProcFilter = MetaFilter.S(sProcedure, "ProcedureName", oOptions.IsOrdered);

			ProcedureCollection oProcs = new ProcedureCollection();

			ItemCollection<MetaFilter> metadataFilters = new ItemCollection<MetaFilter>();
			if (!GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false))
			{
				oProcs.AddRange(oConn.GetProcedures(sCatalog, sSchema, sProcedure));
			}
			else
			{
				string[] aQueryTypes = (string[])GetDbOption(DbOptions.QueryFullMetadata);

				if (IndexOfValue(aQueryTypes, "Procedures") > -1)
				{
					// When "Procedures" is in the full-metadata option, every procedure is fetched
					// unfiltered and each filter with a nonzero Q narrows the list.
					oProcs.AddRange(oConn.GetProcedures(null, null, null));
					if (oCatalogFilter.Q != 0)
					{
						metadataFilters.Add(oCatalogFilter);
					}
					if (oSchemaFilter.Q != 0)
					{
						metadataFilters.Add(oSchemaFilter);
					}
					if (oProcFilter.Q != 0)
					{
						metadataFilters.Add(oProcFilter);
					}
				}
				else
				{
					string sInputCatalog = oCatalogFilter.Q == 1 ? oCatalogFilter.X : null;
					string sInputSchema = oSchemaFilter.Q == 1 ? oSchemaFilter.X : null;
					// The procedure name is never sent to the provider on this path; oProcFilter
					// is always queued below to match it afterwards.
					string sInputProc = null;

					if (oOptions.IncludeNulls)
					{
						// IncludeNulls walks the schemas from ReadSchemas using the raw catalog
						// and schema, with the specific flag false. A failing schema is skipped or
						// rethrown as elsewhere.
						SchemaInfo[] oSchemas = ReadSchemas(sCatalog, sSchema, false, oOptions.IsCached);
						foreach (SchemaInfo oSchemaInfo in oSchemas)
						{
							try
							{
								oProcs.AddRange(oConn.GetProcedures(oSchemaInfo.GetCatalogName(), oSchemaInfo.GetSchemaName(), sInputProc));
							}
							catch (Exception e)
							{
								bool bIgnoreException = DriverErrors.IsFatalForMetadata2(e) && oOptions.IsCached;
								if (!bIgnoreException && !HandleMetadataException(this, e))
								{
									throw;
								}
							}
						}
					}
					else
					{
						oProcs.AddRange(oConn.GetProcedures(sInputCatalog, sInputSchema, sInputProc));
					}

					if (IsConcreteFilter(oCatalogFilter))
					{
						metadataFilters.Add(oCatalogFilter);
					}
					if (IsConcreteFilter(oSchemaFilter))
					{
						metadataFilters.Add(oSchemaFilter);
					}

					metadataFilters.Add(oProcFilter);
				}
			}

			if (!oOptions.IncludeCount)
			{
				// Same 1001 flag filter as GetTables2, but on ProcedureName, applied when
				// IncludeCount is off.
				metadataFilters.Add(new MetaFilter(1001, null, null, "ProcedureName"));
			}

			oProcs.ApplyFilter(metadataFilters);

			// Sorted only when UseIndex is set; otherwise provider order is kept.
			if (oOptions.UseIndex)
			{
				oProcs.Sort();
			}

			return oProcs.GetItems();
		}
	}
}
