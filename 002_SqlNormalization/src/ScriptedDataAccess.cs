/*
 * Serves catalog metadata and query execution from script definitions held in the cache returned
 * by GetRequestFactory, layered over an optional next data access in a chain. Table scripts end in
 * .rsd and procedure scripts in .rsb. GetMetadataFlags picks which script sources are read. The
 * lookups turn script entries into TableInfo, ColumnInfo, SpInfo and SpParameterInfo records, then
 * append the next layer's results; tables and the full column scan skip duplicates by lower-cased
 * dotted keys. ExecuteQuery finds a query's script info, stores it in the query settings under
 * "@scriptinfo", checks and binds parameters, and builds the result set through the base class;
 * otherwise it hands the query to next or throws.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class ScriptedDataAccess : BaseDataAccess2, IRelationalDataAccess, IQueryEvaluation, ITableVisitor {

		/// <summary>
		/// Info keys that PopulateColumns already maps into ColumnInfo fields, so they are skipped
		/// when the remaining "info:" entries are copied into extra properties. It stays null until
		/// EnsureReservedInfoKeys fills it, so IsReservedInfoKey must only run after that call.
		/// </summary>
		private static String[] SP_TABLE_COLS;

		/// <summary>
		/// Both flags are fixed at construction. When true, GetWebServiceMetadata and
		/// GetInternalTables may place a table that has no catalog (or schema) of its own under the
		/// requested name instead of the connection's name.
		/// </summary>
		private Boolean supportsMultipleCatalogs;
		private Boolean supportsMultipleSchemas;

        /// <summary>
        /// The connection is cast to ConnectionBase both for the base constructor and for the two
        /// Dh calls, so a connection of any other type fails here with an invalid cast.
        /// </summary>
        public ScriptedDataAccess(IDataConnection connection, IDataAccess parent) : base((ConnectionBase)connection, parent) {
			supportsMultipleCatalogs = ((ConnectionBase)connection).Dh(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
			supportsMultipleSchemas = ((ConnectionBase)connection).Dh(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false);
		}

		/// <summary>
		/// With no next layer this layer reports auto-commit on, and the setters and transaction
		/// calls below do nothing.
		/// </summary>
		public override bool GetAutoCommit() {
			if (this.next != null) {
				return this.next.GetAutoCommit();
			}
			return true;
		}

		public override void SetAutoCommit(bool autocommit) {
			if (this.next != null) {
				this.next.SetAutoCommit(autocommit);
			}
		}	
		
		public override void BeginTransaction() {
			if (this.next != null) {
				this.next.BeginTransaction();
			}
		}
		
		public override void CommitTransaction() {
			if (this.next != null) {
				this.next.CommitTransaction();
			}
		}
		
		public override void RollbackTransaction() {
			if (this.next != null) {
				this.next.RollbackTransaction();
			}
		}

      	/// <summary>
      	/// Returns -1 when there is no next layer to ask.
      	/// </summary>
      	public override int GetIsolationLevel() {
			if (this.next != null) {
				return this.next.GetIsolationLevel();
			}
			return -1;
		}

      	public override void SetIsolationLevel(int isolation) {
			if (this.next != null) {
				this.next.SetIsolationLevel(isolation);
			}
      	}

      	/// <summary>
      	/// Has no work in this layer and is not passed on to next.
      	/// </summary>
      	public override void Reset() {
        }

      	/// <summary>
      	/// Unlike the table and column lookups, catalogs and schemas come only from next. Without
      	/// next the call throws an invalid object name error naming "Catalog", or "Schema" in
      	/// GetSchemas below.
      	/// </summary>
      	public override CatalogInfo[] GetCatalogs() {
			CatalogInfo[] catalogs = null;
			if (this.next != null) {
				catalogs = this.next.GetCatalogs();
			} else {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "Invalid object name '{0}'.", "Catalog");
			}
			return catalogs;
      	}

      	public override SchemaInfo[] GetSchemas(String catalog) {
			SchemaInfo[] schemas = null;
			if (this.next != null) {
				schemas = this.next.GetSchemas(catalog);
			} else {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "Invalid object name '{0}'.", "Schema");
			}
			return schemas;
      	}

    	/// <summary>
    	/// Goes straight to next only when connection.pw().B() is true and next exists. In every
    	/// other case the script-based listing runs, and that listing appends next's tables itself.
    	/// </summary>
    	public override TableInfo[] GetTables(String catalog, String schema, String table, String[] tabletypes) {
			TableInfo[] tables = null;
			if (this.connection.pw().B() && this.next != null) {
				tables = this.next.GetTables(catalog, schema, table, tabletypes);
			} else {
				tables = GetWebServiceMetadata(catalog, schema, table, tabletypes);
			}
			return tables;
      	}

    	/// <summary>
    	/// Builds columns from .rsd script outputs and then merges in next's columns. A null table
    	/// scans every table script; a named table reads only "&lt;table&gt;.rsd" and, on a match,
    	/// returns its columns without consulting next. If neither path returns early, next's
    	/// columns are returned, or an empty array.
    	/// </summary>
    	public override ColumnInfo[] GetColumns(String catalog, String schema, String table, String column) {
			if (this.connection.pw().B() && this.next != null) {
				return this.next.GetColumns(catalog, schema, table, column);
			}
			// An empty GenerateSchemaFiles property, or a true result from Dj for
			// _ignore_generateschemafiles, forces "Never". The Qg check against "Never" then
			// decides whether GetSchemaFiles is used at all.
			String genSchemaFiles = this.connection.GetConnectionProperty("GenerateSchemaFiles");
			Boolean optIgnoreGen = this.connection.Dj("_ignore_generateschemafiles", false);
			if (StringHelper.IsNullOrEmpty(genSchemaFiles) || optIgnoreGen) {
				genSchemaFiles = "Never";
			}
			Boolean ignoreGen = false;
			if (!StringHelper.Qg("Never", genSchemaFiles)) {
				// When GetSchemaFiles().d() is non-null, v() is called now and ignoreGen records
				// that the matching u() call in the finally block must run. That call runs even if
				// the lookup throws or returns early.
				if (this.GetSchemaFiles().d() != null) {
					this.GetSchemaFiles().v();
					ignoreGen = true;
				}
			}

			// cachedCols stays null unless a script path creates it, and the merge after the try
			// block treats null or empty as "no script columns". mapCols is only built in the
			// all-tables branch.
			String cachedCatalog = null;
			String cachedSchema = null;
			ItemCollection<ColumnInfo> cachedCols = null;
			KeyedMap<String, ColumnInfo> mapCols = null;
			try {
				// GetMetadataFlags decides which script sources the cache lookups below search.
				int sourceFlag = GetMetadataFlags();
				if (table == null) { 
					// The all-tables scan runs only when StringHelper.Qh returns an index above -1
					// for "Columns" in the QueryFullMetadata option array. Otherwise cachedCols
					// stays null and only next's columns are returned.
					if (StringHelper.Qh((string[])this.connection.GetDbOption(DbOptions.QueryFullMetadata), "Columns") > -1) {
						CacheStore srcCache = GetRequestFactory();
						cachedCols = new ItemCollection<ColumnInfo>();
						IList<IPropertyBag> mList = srcCache.W();
						// The enumerator is disposed in the finally below, so an exception from
						// any script lookup still releases it.
						IEnumerator<IPropertyBag> subSourceFiles1 = mList.GetEnumerator();
						try {
							while (subSourceFiles1.MoveNext()) {
								IPropertyBag _subSource1 = subSourceFiles1.Current;
								String filename = _subSource1.jl("rsb:filename");
								// Entries whose filename fails the QQ check for ".rsd" are
								// skipped, leaving only table scripts in this scan.
								if (!StringHelper.QQ(filename, ".rsd", true)) continue;
								// get source schemas
								ObjectDescriptor metaCacheEntry = srcCache.e(filename, sourceFlag);
								// Skips a missing cache entry or one whose Kind text marks it
								// internal. Row 0 of the outputs is then read as the table-level
								// entry that carries catalog, schema and table name.
								if (metaCacheEntry == null || IsInternalMetaCache(metaCacheEntry)) continue;
								IList<IPropertyBag> metaz = srcCache.f(metaCacheEntry);
								if (metaz == null || !(metaz.Count > 0)) continue;
								// An "other:isinternal" value on the first entry also excludes the
								// script, even when the entry's Kind text carries no internal
								// marker.
								if (StringHelper.Qc(metaz[0].jl("other:isinternal"), false)) continue;
								cachedCatalog = metaz[0].jl("other:catalog");
								cachedSchema = metaz[0].jl("other:schema");
								String tableName = metaz[0].jl("info:name");
								// cached catalog and schema match the requested ones, or none are requested
								if ((StringHelper.IsNullOrEmpty(catalog) || StringHelper.IsNullOrEmpty(cachedCatalog) || StringHelper.IsKeyMatch(catalog, cachedCatalog)) && (StringHelper.IsNullOrEmpty(schema) || StringHelper.IsNullOrEmpty(cachedSchema) || StringHelper.IsKeyMatch(schema, cachedSchema))) { 
									// cachedCols keeps growing across scripts. An empty requested
									// or cached catalog counts as a match, so a request for
									// "Sales" includes a script with no catalog.
									PopulateColumns(cachedCatalog, cachedSchema, tableName, metaz, cachedCols);
									if (cachedCols.GetCount() > 0) {
										// mapCols is rebuilt from all accumulated columns after
										// each matching script, keyed by GetColumnKey. Any later
										// column from next with the same
										// catalog.schema.table.column key is dropped.
										mapCols = new KeyedMap<String, ColumnInfo>();
										foreach (var col in cachedCols) {
											mapCols.v(GetColumnKey(col), col);
										}
									}
								}
							}
						} finally {
							if (subSourceFiles1 != null) subSourceFiles1.Dispose();
						}
					}
				} else {
					// A named table looks up exactly "<table>.rsd", for example "Orders.rsd";
					// there is no pattern matching on the name.
					SqlTextBuilder _query = new SqlTextBuilder();
					_query.Append(table).Append(".").Append("rsd");
					CacheStore srcCache = GetRequestFactory();
					ObjectDescriptor metaCacheEntry = srcCache.e(_query.ToString(), sourceFlag);
					if (metaCacheEntry != null && !IsInternalMetaCache(metaCacheEntry)) { 
						IList<IPropertyBag> metaz = srcCache.f(metaCacheEntry);
						if (metaz != null && metaz.Count > 0) {
							if (!StringHelper.Qc(metaz[0].jl("other:isinternal"), false)) {
								cachedCatalog = metaz[0].jl("other:catalog");
								cachedSchema = metaz[0].jl("other:schema");
								// A script without its own schema takes the requested one, which
								// also makes the schema half of the check below pass.
								if (StringHelper.IsNullOrEmpty(cachedSchema)) {
									cachedSchema = schema;
								}
								// cached catalog and schema match the requested ones
								if ((StringHelper.IsNullOrEmpty(catalog) || StringHelper.IsNullOrEmpty(cachedCatalog) || StringHelper.IsKeyMatch(catalog, cachedCatalog)) && (StringHelper.IsNullOrEmpty(schema) || StringHelper.IsNullOrEmpty(cachedSchema) || StringHelper.IsKeyMatch(schema, cachedSchema))) {
									cachedCols = new ItemCollection<ColumnInfo>();
									PopulateColumns(cachedCatalog, cachedSchema, table, metaz, cachedCols);

									// Returning here skips next entirely, but the finally block
									// still makes the GetSchemaFiles().u() call. The column
									// argument plays no part in the script path: every script
									// column is returned. A missing, internal or non-matching
									// script falls through to next.
									return cachedCols.ToArray();
								}
							}
						}
					}
				}
			} finally {
				if (ignoreGen) {
					this.GetSchemaFiles().u();
				}
			}
			ColumnInfo[] childCols = null;
			if (this.next != null) {
				childCols = this.next.GetColumns(catalog, schema, table, column);
			}
			// Non-empty cachedCols here comes only from the all-tables scan, where mapCols was
			// built alongside it. Script columns come first and next's columns follow.
			if (cachedCols != null && cachedCols.GetCount() > 0) {
				
				if (childCols != null && childCols.Length > 0) {
					foreach (var col in childCols) {
						if (mapCols != null) {
							if (!mapCols.ContainsKey(GetColumnKey(col))) {
								cachedCols.Add(col);
							}
						} else {
							cachedCols.Add(col);
						}
					}
				}
				return cachedCols.ToArray();
			}
			// Never returns null: an absent next layer or a null child result becomes an empty
			// array.
			return childCols == null ? new ColumnInfo[0]: childCols;
      	}

      	/// <summary>
      	/// Keys come only from next. Without next the result is null, whereas GetIndexes and
      	/// GetFunctions below return empty arrays.
      	/// </summary>
      	public override PrimaryKeyInfo[] GetPrimaryKeys(String catalog, String schema, String table) {
			if (this.next != null) {
				return this.next.GetPrimaryKeys(catalog, schema, table);
			} else {
				return null; 
			}
      	}

      	public override ForeignKeyInfo[] GetForeignKeys(String catalog, String schema, String table, int direction) {
			if (this.next != null) {
				return this.next.GetForeignKeys(catalog, schema, table, direction);
			} else {
				return null; 
			}
      	}

      	public override IndexInfo[] GetIndexes(String catalog, String schema, String table) {
			if (this.next != null) {
				return this.next.GetIndexes(catalog, schema, table);
			} else {
				return new IndexInfo[0];
			}
      	}

		/// <summary>
		/// Lists .rsb procedure scripts as SpInfo records unless this.context.wj().n() is true,
		/// then appends every procedure from next without a duplicate check. A script whose cache
		/// entry Position equals CacheStore.E is named by its definition's S with spaces removed,
		/// for example "Get Orders" becomes "GetOrders". Any other script is named by its file name
		/// without extension.
		/// </summary>
		public override SpInfo[] GetProcedures(String catalog, String schema, String proc) {
			ProcedureCollection procedures = new ProcedureCollection();
			if (!this.context.wj().n()) {
				CacheStore sourceSchemaCache = GetRequestFactory();
				IList<IPropertyBag> sourceFiles = sourceSchemaCache.W();
				int sourceFlag = GetMetadataFlags();
				Boolean useCatAndSche = connection.Dh(EvdeFen.Sql.DbOptions.UseInputCatAndScheInProcedures, false);
				// Filled on the first script that reaches the mapped-schema branch and reused for
				// the rest, since the mapping depends only on catalog and schema.
				SchemaInfo[] allSchemas = null;

				foreach(IPropertyBag subSource in sourceFiles) {
					String filename = subSource.jl("rsb:filename");
					if (StringHelper.QQ(filename, ".rsb", true)) {
						ObjectDescriptor metaCacheEntry = sourceSchemaCache.e(filename, sourceFlag);
						if (metaCacheEntry != null) {
							TableDefinitionWriter metaCacheDocument = sourceSchemaCache.d(metaCacheEntry);
							ScriptDefinition rsb = metaCacheDocument.dlv.H();
							if (rsb != null) {
								String sp = null;
								if (CacheStore.E == metaCacheEntry.Position) {
									sp = rsb.S.Replace(" ", "");
								} else {
									sp = GetFileName(filename);
								}
								// Each procedure carries an IsEvdeFenProvided pair and, when the
								// script has a StoredProcedureType annotation, that value too.
								Boolean isHidden = IsRsHidden(rsb);
								ItemCollection<String> spProperties = new ItemCollection<String>();
								BaseDataAccess2.AddPair(spProperties, "IsEvdeFenProvided", "true");
								String spType = GetAnnotation(rsb, "StoredProcedureType");
								if (!StringHelper.IsNullOrEmpty(spType)) {
									BaseDataAccess2.AddPair(spProperties, "StoredProcedureType", spType);
								}
								// Scans output entries for a wildcard. The first "output" entry
								// named "*" adds WildcardOutput=true and ends the scan; entries
								// whose info:type passes StringSlicer.O against "summary" are
								// passed over.
								IList<IPropertyBag> outputs = sourceSchemaCache.f(metaCacheEntry);
								foreach (IPropertyBag col in outputs) {
									String scope = col.jl("info:type");
									if (scope != null && StringSlicer.O(scope, "summary")) {
										continue;
									}
									if (StringHelper.IsKeyMatch(scope, "output") && "*".Equals(col.jl("info:name"))) {
										BaseDataAccess2.AddPair(spProperties, "WildcardOutput", "true");
										break;
									}
								}
								Boolean cacheCatAndSche = true;
								// When a specific procedure is requested, other procedures are
								// still visited but are not added in the mapped-schema branch.
								// The useCatAndSche branch below applies the same filter.
								if (!(proc == null || StringHelper.IsKeyMatch(proc, sp))) { 
									cacheCatAndSche = false;
								}
								// An empty script description becomes null in the SpInfo.
								String description = StringHelper.IsNullOrEmpty(rsb.o) ? null : rsb.o;
								
								// With useCatAndSche set and both catalog and schema non-empty,
								// the requested names are used as given and GetMappedSchemas is
								// not consulted; continue skips the mapped branch.
								if (useCatAndSche && !StringHelper.IsNullOrEmpty(catalog) && !StringHelper.IsNullOrEmpty(schema)) {
									if (cacheCatAndSche)
									procedures.AddItem(new SpInfo(catalog, schema, sp,
										"PROCEDURE", isHidden, description, spProperties));
									continue;
								}
								
								// only show the procedure under all available catalog & schema mapping per entries in sp files.
								if (allSchemas == null)
									allSchemas = GetMappedSchemas(catalog, schema);
								// Each procedure is added once per mapped schema, so two mapped
								// schemas yield two SpInfo entries with the same name, and an
								// empty mapping lists nothing for it.
								foreach (SchemaInfo schemaInfo in allSchemas) {
									String cal = schemaInfo.GetCatalogName();
									String sch = schemaInfo.GetSchemaName();
									if (cacheCatAndSche) {
										procedures.AddItem(new SpInfo(cal, sch, sp, "PROCEDURE", isHidden, description, spProperties));
									}
								}
							}
						} 
					}
				}
				// Only the script procedures are sorted. Next's procedures are appended afterwards
				// in their own order.
				procedures.Sort();
			}

			ItemCollection<SpInfo> results = procedures.GetItems();
			SpInfo[] finalResults;
			SpInfo[] childResults = null;
			if (this.next != null) {
				childResults = this.next.GetProcedures(catalog, schema, proc);
			}
			if (childResults != null && childResults.Length > 0) {
				foreach( SpInfo sp in childResults) {
					results.Add(sp);
				}
			}

			finalResults = results.ToArrayOf(typeof(SpInfo));

			return finalResults;
      	}

      	/// <summary>
      	/// Resolves parameters in three steps. When ColumnFactory.H(proc) is true,
      	/// "&lt;proc&gt;.rsb" is looked up with the CacheStore.E flag alone and returned at once if
      	/// it has outputs. Otherwise a null proc scans every .rsb script under every mapped schema,
      	/// while a named proc looks up "&lt;proc&gt;.rsb" with the configured flags and returns
      	/// early on success. Anything reaching the end is merged with next's parameters, script
      	/// parameters first.
      	/// </summary>
      	public override SpParameterInfo[] GetProcedureParameters(String catalog, String schema, String proc) {
			ItemCollection<IPropertyBag> outputMetaz = null;
			ItemCollection<SpParameterInfo> finalList = new ItemCollection<SpParameterInfo>();

			CacheStore sourceSchemaCache = GetRequestFactory();
			if (ColumnFactory.H(proc)) {
				SqlTextBuilder _query = new SqlTextBuilder();
				_query.Append(proc).Append(".").Append("rsb");
				ObjectDescriptor metaCacheEntry = sourceSchemaCache.e(_query.ToString(), CacheStore.E);
				if (metaCacheEntry != null) {
					outputMetaz = sourceSchemaCache.f(metaCacheEntry);
					if (outputMetaz != null) {
						AddProcedureParameters(catalog, schema, proc, outputMetaz, finalList);

						return finalList.ToArrayOf(typeof(SpParameterInfo));
					}
				}
			}
			int sourceFlag = GetMetadataFlags();
			if (proc == null) { 
				IList<IPropertyBag> sourceFiles = sourceSchemaCache.W();
				
				foreach(IPropertyBag subSource in sourceFiles) {
					String filename = subSource.jl("rsb:filename");
					if (!StringHelper.QQ(filename, ".rsb", true)) continue;
					
					ObjectDescriptor metaCacheEntry = sourceSchemaCache.e(filename, sourceFlag);
					if (metaCacheEntry != null) {
						TableDefinitionWriter metaCacheDocument = sourceSchemaCache.d(metaCacheEntry);
						ScriptDefinition rsb = metaCacheDocument.dlv.H();
						// A script whose definition is missing gets an empty name here and is not
						// treated as hidden below.
						String procedureName = rsb != null ? rsb.S : "";
						// Naming follows GetProcedures: the definition name without spaces for
						// CacheStore.E entries, the file name without extension otherwise.
						if (CacheStore.E == metaCacheEntry.Position) {
							procedureName = procedureName.Replace(" ", "");
						} else {
							procedureName = GetFileName(filename);
						}
						// Hidden procedures contribute no parameters to the full listing.
						if (rsb != null && IsRsHidden(rsb)) continue; //Abort parsing file. Procedure is hidden
						outputMetaz = sourceSchemaCache.f(metaCacheEntry);
						// Called again for each script file here, unlike GetProcedures, which
						// reuses one result. Each script's parameters are added once per mapped
						// schema, so ordinals restart for every schema.
						SchemaInfo[] allSchemas = GetMappedSchemas(catalog, schema);
						if (outputMetaz != null) {
							foreach (SchemaInfo schemaInfo in allSchemas) {
								String cal = schemaInfo.GetCatalogName();
								String sch = schemaInfo.GetSchemaName();
								AddProcedureParameters(cal, sch, procedureName, outputMetaz, finalList);
							}
						}
					}
				}
			} else {
				SqlTextBuilder query = new SqlTextBuilder();
				query.Append(proc).Append(".").Append("rsb");
				ObjectDescriptor metaCacheEntry = sourceSchemaCache.e(query.ToString(), sourceFlag);
				if (metaCacheEntry != null) {
					outputMetaz = sourceSchemaCache.f(metaCacheEntry);
					if (outputMetaz != null) {
						AddProcedureParameters(catalog, schema, proc, outputMetaz, finalList);

						// A named procedure found in the scripts returns without next's
						// parameters.
						return finalList.ToArray();
					}
				}
			}

			SpParameterInfo[] childResults = null;
			if (this.next != null) {
				childResults = this.next.GetProcedureParameters(catalog, schema, proc);
			}
			// finalList is never null. When the scan produced parameters, every child parameter is
			// appended after them without a duplicate check.
			if (finalList != null && finalList.GetCount() > 0) {
				
				if (childResults != null && childResults.Length > 0) {
					foreach (var param in childResults) {
						finalList.Add(param);
					}
				}
				return finalList.ToArrayOf(typeof(SpParameterInfo));
			}
			// An empty scan result hands back next's array as is, or an empty array when there is
			// no next layer.
			return childResults == null ? new SpParameterInfo[0]: childResults;
      	}

      	/// <summary>
      	/// Functions come only from next; without it the result is an empty array.
      	/// </summary>
      	public override SpInfo[] GetFunctions(String catalog, String schema, String func){
			if (this.next != null) {
				return this.next.GetFunctions(catalog, schema, func);
			} else { 
				return new SpInfo[0]; 
			}
      	}

      	public override SpParameterInfo[] GetFunctionParameters(String catalog, String schema, String func) {
			if (this.next != null) {
				return this.next.GetFunctionParameters(catalog, schema, func);
			} else { 
				return new SpParameterInfo[0];
			}
      	}
		
		/// <summary>
		/// Runs a query through its script when GetScriptInfoFromCache finds one, else defers to
		/// next. Statement parameters are bound up front only when
		/// OptionFlags.HasOptionTwo(timeout) or connection.pF() holds and Dj("AllowUserVariables",
		/// false) returns false.
		/// </summary>
		public override IResultSet ExecuteQuery(IDataStatement ds, QueryParameterCollection returnParams, int timeout) {
      		SQLQuery query = ds.GetQuery();
        	SqlParser parser = query.GetQuery();
			IResultSet result = null;
			if (OptionFlags.HasOptionTwo(timeout) || this.connection.pF()) {
				if (!this.connection.Dj("AllowUserVariables", false)) {
					ConnectionHelpers.BindStatementParameters(parser, returnParams, this.connection.wM());
				}
			}
			// mcd is the script info bag. ParseHttpMethods turns its rsb:methods text into flags
			// that CheckTableUpdatability checks the parsed statement against, so the call can
			// throw before anything runs.
			IPropertyBag mcd = GetScriptInfoFromCache(query);
			if (mcd != null) {
				int methods = this.ParseHttpMethods(mcd.jl("rsb:methods"));
				this.CheckTableUpdatability(parser, methods);
				
				String infotype = mcd.jl("info:scripttype");
				Boolean executeStd = true;
				// A table script (info:scripttype "rsd") with non-empty rsb:methods skips the
				// standard path. Its "set:" entries are copied into the query settings, and with
				// executeStd false control drops to next or to the null-result branch below.
				if (StringHelper.IsKeyMatch("rsd", infotype)) {
					String customMethods = mcd.jl("rsb:methods");
					if (customMethods != null && customMethods.Length > 0) {
						try { 
							KeyedMap<String, Object> settings = query.GetSettings();
							// Each "set:name" key is stored under the text after its first colon.
							// A key with several values stores a string array, so "set:fields"
							// with values "a" and "b" becomes settings["fields"] = {"a", "b"}.
							foreach (String settingInfo in mcd.jp("set:*")) {
								String setting = settingInfo;
								int pos = setting.IndexOf(":");
								if (pos != -1) {
									setting = setting.Substring(pos + 1);
								}
								Object valObj;
								int size = mcd.jN(settingInfo);
								if (size > 1) {
									string[] values = new String[size];
									for (int i = 0; i < size; i++) {
										values[i] = mcd.Mi(settingInfo, i);
									}
									valObj = values;
								} else {
									valObj = mcd.jl(settingInfo);
								}
								settings.v(setting, valObj);
							}
						} catch (Exception) {}
						// Errors while copying settings are swallowed, and executeStd is still
						// cleared.
						executeStd = false;
					}
				}
				
				if (executeStd) {
					PropertyBag validateProc = null;
					
					// The validated parameter bag is built one of three ways. Pass-through queries
					// that do not need raw execution get an empty bag. Command type 4 or
					// stored-procedure statements are checked against the procedure's declared
					// parameters and bound with BindParameters. Anything else goes through
					// QueryParameterBuilder.
					if (ConnectionHelpers.IsPassThroughQuery(this.connection, query) && !ConnectionHelpers.RequiresRawExecution(query, this.connection)) {
						validateProc = new PropertyBag();
					} else if (query.GetCommandType() == 4 || parser.IsStoredProcedure()) {
						ProcedureParameterCollection operations = null;
						if (ds is DataStatementBase) {
							StatementBase handle = ((DataStatementBase)ds).GetHandle();
							if (handle != null && handle is StoredProcedureQuery) { 
								operations = ((StoredProcedureQuery)handle).GetExecutionFlags();
								// Checking runs only when the statement handle is a
								// StoredProcedureQuery and Dj("ValidateStoredProcedureParameters",
								// true) is true. In other cases operations stays null and
								// BindParameters receives null.
								if (this.connection.Dj("ValidateStoredProcedureParameters", true)) {
									ScriptedDataAccess.ValidateProcedureParameters(operations, (StoredProcedureQuery)((DataStatementBase)ds).GetHandle(), returnParams);
								}
							}
						}
						validateProc = BindParameters(query, returnParams, operations);
					} else {
						QueryParameterBuilder vpTable = null;
						// Both branches build the same kind of builder; loose criteria is switched
						// on only when the RequiresInputArgs check is false.
						if (this.connection.Dh(DbOptions.RequiresInputArgs, false)) {
							vpTable = new QueryParameterBuilder(this.connection);
						} else {
							vpTable = new QueryParameterBuilder(this.connection);
							vpTable.SetLooseCriteria(true);
						}
						validateProc= vpTable.BuildParameters(query, returnParams);
					}
					// The script file name stored in info:scriptname, such as "Orders.rsd", is
					// what the base class is given to run.
					return base.CreateResultSet(ds, query, returnParams, timeout, mcd.jl("info:scriptname"), validateProc);
				}
			}
			// Reached when there is no script info or the script path was skipped. Without next, a
			// raw-execution query with validation on fails as an invalid stored procedure. A query
			// with no script info fails as an invalid table, or with an RSB "table is invalid"
			// error when no target name resolves. A skipped script path returns null.
			if (this.next != null) {
				result = this.next.ExecuteQuery(ds, returnParams, timeout);
			} else {
				if (ConnectionHelpers.RequiresRawExecution(query, this.connection) && this.connection.Dj("ValidateStoredProcedureParameters", true)) {
					int cmdType = query.GetCommandType();
					String cmd = GetTargetName(query, cmdType);
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "<{0}> is not a valid stored procedure.", cmd);
				} else if (mcd == null) {
					String table = GetTargetName(query, query.GetCommandType());
					if (StringHelper.IsNullOrEmpty(table)) {
						throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "The table is invalid.");
					}
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "<{0}> is not a valid table.", table);
				} else {
					result = null;
				}
			}

			return result;
		}

		public override void TestConnection() {
			if (this.next != null) {
				this.next.TestConnection();
			}
		}

		public override void Connect() {
			if (this.next != null) {
				this.next.Connect();
			}
		}

		public override void Disconnect() {
			if (this.next != null) {
				this.next.Disconnect();
			}
		}

		//////////////////////////////////////////////////
		// Interface IQueryEvaluation
		//////////////////////////////////////////////////
		public IQueryEvaluationResult CanExecute(SQLQuery query) {
			// Wraps the bare query in a DataStatementBase so both overloads share the check below.
			return CanExecute(new DataStatementBase(this.connection, query));
		}

		public IQueryEvaluationResult CanExecute(IDataStatement query) {
			IPropertyBag mcd = GetScriptInfoFromCache(query.GetQuery());
			// Pseudo-table scripts, marked by "other:ispseudotable", answer with ResultInfo.None
			// without asking the connection's evaluator. All other queries are passed to that
			// evaluator.
			if (mcd != null && StringHelper.Qc(mcd.jl("other:ispseudotable"), false)) {
				return new QueryEvaluationResult(ResultInfo.None);
			}
			IQueryEvaluation eval = this.connection.GetQueryEvaluation();
			return eval.CanExecute(query);
		}

		public IQueryEvaluationResult CanExecuteCUD(SQLQuery query) {
			IQueryEvaluation eval = this.connection.GetQueryEvaluation();
			// A missing evaluator answers ResultInfo.None.
			return eval != null ? eval.CanExecuteCUD(query) : new QueryEvaluationResult(ResultInfo.None);
		}

		//////////////////////////////////////////////////
		// Interface IRelationalDataAccess
		//////////////////////////////////////////////////
		
		public IResultSet GetRelationalCatalogs(String match) {
			// Relational lookups are available only when next implements IRelationalDataAccess;
			// otherwise the result is null.
			if (this.next is IRelationalDataAccess ) {
				return ((IRelationalDataAccess) this.next).GetRelationalCatalogs(match);
			} else {
				return null;
			}			
		}

		public IResultSet GetRelationalUsers(String match) {
			if (this.next is IRelationalDataAccess ) {
				return ((IRelationalDataAccess) this.next).GetRelationalUsers(match);
			} else {
				return null;
			}
		}

		public void ChangeCatalog(String catalog) {
			if (this.next is IRelationalDataAccess ) {
				((IRelationalDataAccess) this.next).ChangeCatalog(catalog);
			}
		}

		/// <summary>
		/// Table visitor callbacks with no action in this layer; among them only Begin does work.
		/// </summary>
		public void NotifyTable(TableInfo ti) {
		}

		public void NotifyColumns(SqlTable table, ColumnInfo[] columns) {
		}

		/// <summary>
		/// Runs the "ClearCache.rsb" script from the CacheStore.E source with an empty input bag
		/// when that script exists. With no such script Begin does nothing.
		/// </summary>
		public void Begin() {
			CacheStore schemaCache = this.GetRequestFactory();
			ObjectDescriptor metaCacheEntry = schemaCache.e("ClearCache.rsb", CacheStore.E);
			if (metaCacheEntry != null) {
				PropertyBag _initQuery = new PropertyBag();
				ResultBatch folder = new ResultBatch();
				IDocumentStore dataSource = schemaCache.G(StatementRequest.A("ClearCache", _initQuery), folder);
				schemaCache.c(dataSource, metaCacheEntry);
			}
		}

		public void End() {
		}

		public void NotifyTableVisited(SqlTable table) { 
		}

		/// <summary>
		/// Hook for subclasses: a non-null result replaces the target name when
		/// GetScriptInfoFromCache picks the script file. This class returns null, so the target
		/// name is used.
		/// </summary>
		protected internal virtual String GetTableSourceName(SqlTable table) {
			return null;
		}

		/// <summary>
		/// Internal entries are found by a substring search of the Kind text for
		/// other:isinternal="true". An empty Kind is never internal.
		/// </summary>
		private Boolean IsInternalMetaCache(ObjectDescriptor metaCacheEntry) {
			if (StringHelper.IsNullOrEmpty(metaCacheEntry.Kind)) {
				return false;
			} else {
				return metaCacheEntry.Kind.Contains("other:isinternal=\"true\"");
			}
		}

		private IPropertyBag GetScriptInfoFromCache(SQLQuery query) {
			IPropertyBag metaCacheDocument = null;
			KeyedMap<String, Object> settings = query.GetSettings();
			if (settings != null && settings.ContainsKey("@scriptinfo")) { 
				metaCacheDocument = (IPropertyBag) settings.v("@scriptinfo");
			} else {
				SqlParser parser = query.GetQuery();
				int commandType = query.GetCommandType();
				String fromTable = null;
				if (parser.GetStatement() != null) {
					fromTable = GetTableSourceName(parser.GetStatement().GetTable());
				}
				String tableName = (fromTable != null ? fromTable : GetTargetName(query, commandType));
				// sp is true for command type 1 that is not a stored-procedure statement and
				// selects the table script "<name>.rsd"; everything else looks up "<name>.rsb".
				// For example, target "Orders" with command type 1 gives "Orders.rsd".
				Boolean sp = commandType == 1 && !parser.IsStoredProcedure();
				
				String subSourceFile = tableName + "." + (sp ? "rsd" : "rsb");
				CacheStore sourceSchemaCache = this.GetRequestFactory();
				ObjectDescriptor metaCacheEntry = sourceSchemaCache.e(subSourceFile, GetMetadataFlags());
				if (metaCacheEntry != null) {
					// Table scripts get a full info bag from BuildScriptInfo; procedure scripts
					// get the fresh bag from BulkCopyRequestFactory.P().
					if (sp) {
						TableDefinitionWriter metaCacheDocumentTemp = sourceSchemaCache.d(metaCacheEntry);
						if (metaCacheDocumentTemp != null) {
							metaCacheDocument = ScriptedDataAccess.BuildScriptInfo(metaCacheDocumentTemp);
						}
					} else {
						metaCacheDocument = BulkCopyRequestFactory.P();
					}
					// A script catalog or schema that differs from the one written in the
					// statement's table discards the match. An empty value on either side counts
					// as a match, so a script with no catalog is kept for a "Sales" table.
					if (!(StringHelper.IsNullOrEmpty(metaCacheDocument.jl("other:catalog")) || StringHelper.IsNullOrEmpty(parser.GetStatement().GetTable().GetCatalog()) || StringHelper.IsKeyMatch(metaCacheDocument.jl("other:catalog"), parser.GetStatement().GetTable().GetCatalog()))) {
						metaCacheDocument = null;
					}
					else if (!(StringHelper.IsNullOrEmpty(metaCacheDocument.jl("other:schema")) || StringHelper.IsNullOrEmpty(parser.GetStatement().GetTable().GetSchema()) || StringHelper.IsKeyMatch(metaCacheDocument.jl("other:schema"), parser.GetStatement().GetTable().GetSchema()))) {
						metaCacheDocument = null;
					}
				}
				if (metaCacheDocument != null) {
					// Records which script file and type were resolved, so ExecuteQuery can choose
					// the table-script path and name the script for the base class.
					metaCacheDocument.ME("info:scriptname", subSourceFile);
					metaCacheDocument.ME("info:scripttype", (sp ? "rsd" : "rsb"));
					if (settings == null) {
						settings = new KeyedMap<String, Object>();
						query.SetSettings(settings);
					}
					settings.v("@scriptinfo", metaCacheDocument);
				}
			}
			return metaCacheDocument;
		}

		/// <summary>
		/// Converts a script's entries into ColumnInfo records appended to columns, with ordinals
		/// from 0. A SUMMARY entry sets the version and the view flag for later entries. OUTPUT and
		/// DATA entries become columns, INPUT entries become pseudo columns, and every other type
		/// is skipped.
		/// </summary>
		private void PopulateColumns(String catalog, String schema, String table, IList<IPropertyBag> outputMetaz, IList<ColumnInfo> columns) {
			int ordinal = 0;
			// Stays -1 until a SUMMARY entry is seen. A version of 20 or more switches type
			// normalization from normalizer.bg to normalizer.bq. The version is read from entry 0,
			// not from the summary entry itself.
			int parentJoinKeyChildDataTypeVersion = -1;
			Boolean normalizeschema = connection.Dj("Normalizeschema", false);
			ProviderHost normalizer = connection.pJ();
			Boolean isView = false;
			for (int i = 0; i < outputMetaz.Count; i++) {
				String isArray = "false";
				IPropertyBag nsm = outputMetaz[i];
				Boolean isPseudoColumn = false;
				// Upper-casing makes the type comparisons below case-insensitive, so "output" and
				// "Output" both match.
				String colType = nsm.jl("info:type").ToUpper();
				if (colType.Equals("SUMMARY")) {
					parentJoinKeyChildDataTypeVersion = StringHelper.ParseInt(outputMetaz[0].jl("other:version"), -1);
					// A SUMMARY whose info:methods resolve to VIEW makes every later column
					// read-only. ResolveTableType throws on a method list it rejects, and that
					// error escapes from here.
					if (StringHelper.IsKeyMatch("VIEW", ResolveTableType(nsm.jl("info:methods")))) {
						isView = true;
					}
					continue;
				}
				if (!(colType.Equals("OUTPUT") || colType.Equals("DATA"))) {
					if (colType.Equals("INPUT"))
						isPseudoColumn = true;
					else
						continue;
				}
				String colName = nsm.jl("info:name");
				// Entries whose name passes StringSlicer.O against "rows@next" are not columns.
				if (StringSlicer.O(colName, "rows@next")) {
					continue;
				}
				// A trailing '#' marks an array: "tags#" becomes column "tags" with IsArray=true.
				if (colName.EndsWith("#")) { 
					colName = colName.Substring(0, colName.Length-1);
					isArray = "true";
				}
				String colDataType = nsm.jl("info:datatype");
				if (StringHelper.IsNullOrEmpty(colDataType)) {
					colDataType = "string";
				}
				String refs = nsm.jl("info:references");
				Boolean hasRefs = StringHelper.IsNullOrEmpty(refs) ? false : true;
				Boolean isKey = StringHelper.Qc(nsm.jl("info:iskey"), false);
				Boolean isReadOnly = isView || StringHelper.Qc(nsm.jl("info:isreadonly"), false);
				// Nullability defaults to the opposite of the key flag, so a key column with no
				// info:isnullable is non-nullable.
				Boolean isNullable = StringHelper.Qc(nsm.jl("info:isnullable"), !isKey);
				Boolean isGenerated = StringHelper.Qc(nsm.jl("info:isdbgenerated"), false);
				String description = nsm.jl("info:description");
				if (description == null || description.Length <= 0) { 
					description = colName; 
				}
				// normalize the type and read column info from schema
				String kdfdata = FilterIgnoredTypes(colDataType);
				// longvarchar columns take defaultLongVarCharColumnSize. Otherwise the
				// info:columnsize text is parsed with -1 as the fallback, so "255" gives 255 and a
				// missing size gives -1.
				String origColSize = nsm.jl("info:columnsize");
				int passCharSize = (StringHelper.IsKeyMatch("longvarchar", colDataType) ? defaultLongVarCharColumnSize : (origColSize == null ? -1 : StringHelper.ParseInt(origColSize, -1)));
				ResultDataType normalizedCol; 
				int mappedKDSType; 
				int columnSize;
				int precision;
				int scale;
				// A null FilterIgnoredTypes result turns the column into a string. Its size comes
				// from normalizer.bo using the original type's normalized size and scale,
				// precision and scale become 0, and mappedKDSType is forced to 16. Otherwise the
				// filtered type drives ColumnFactory.e, and the normalized size, precision and
				// scale are used unchanged.
				if (kdfdata == null) {	
					mappedKDSType = ColumnFactory.e(colDataType);
					try {
						if (parentJoinKeyChildDataTypeVersion >= 20) {
							normalizedCol = normalizer.bq(mappedKDSType, passCharSize, nsm.jl("info:precision"), nsm.jl("info:scale"), isKey || hasRefs);
						} else {
							normalizedCol = normalizer.bg(mappedKDSType, passCharSize, nsm.jl("info:precision"), nsm.jl("info:scale"), isKey || hasRefs);
						}
					} catch (Exception e) {
						// Normalization errors are rethrown through
						// DriverErrors.ToOmExceptionFromSource with the RSB error source.
						throw DriverErrors.ToOmExceptionFromSource(e, ErrorSource.RSB);
					}
					precision = 0;
					scale = 0;
					kdfdata = "string";
					columnSize = normalizer.bo(mappedKDSType, normalizedCol.ColumnSize, normalizedCol.Scale, kdfdata, isKey || hasRefs);
					mappedKDSType = 16;
				} else {
					mappedKDSType = ColumnFactory.e(kdfdata);
					try {
						if (parentJoinKeyChildDataTypeVersion >= 20) {
							normalizedCol = normalizer.bq(mappedKDSType, passCharSize, nsm.jl("info:precision"), nsm.jl("info:scale"), isKey || hasRefs);
						} else {
							normalizedCol = normalizer.bg(mappedKDSType, passCharSize, nsm.jl("info:precision"), nsm.jl("info:scale"), isKey || hasRefs);
						}
					} catch (Exception e) {
						throw DriverErrors.ToOmExceptionFromSource(e, ErrorSource.RSB);
					}
					columnSize = normalizedCol.ColumnSize;
					precision = normalizedCol.Precision;
					scale = normalizedCol.Scale;
				}
				// With Normalizeschema on, an entry with a non-empty info:normalized for which
				// StringHelper.Qc(value, true) is false is dropped. Because ordinal only advances
				// when a column is added, ordinals stay contiguous.
				if (normalizeschema) {	
					String normalized = nsm.jl("info:normalized");
					if (!StringHelper.IsNullOrEmpty(normalized) && !StringHelper.Qc(normalized, true)) {
						continue;
					}
				}

				// When connection.CR() is true, names are upper-cased after the array suffix has
				// been removed.
				if (connection.CR()) {
					
					colName = colName.ToUpper();
				}

				ItemCollection<String> infoProp = new ItemCollection<String>();
				BaseDataAccess2.AddPair(infoProp, "IsArray", isArray);
				BaseDataAccess2.AddPair(infoProp, "info:type", colType);
				if (isPseudoColumn) {
					BaseDataAccess2.AddPair(infoProp, "IsPseudoColumn", "true");
				}
				String infoOther=nsm.jl("info:other");
				if (infoOther != null) {
					BaseDataAccess2.AddPair(infoProp, "other", infoOther);
				}
				String infoAlias=nsm.jl("info:alias");
				if (infoAlias != null) {
					BaseDataAccess2.AddPair(infoProp, "alias", infoAlias);
				}
				String infoRequired=nsm.jl("info:required");
				if (infoRequired != null) {
					BaseDataAccess2.AddPair(infoProp, "required", infoRequired);
				}
				// Fills SP_TABLE_COLS on first use so IsReservedInfoKey has a list. Other "info:"
				// keys are copied under their full key, including info:other, info:alias and
				// info:required, which were already added under short names. Multi-valued keys are
				// joined with commas, so values "a" and "b" give "a,b".
				ScriptedDataAccess.EnsureReservedInfoKeys();
				foreach (String key in nsm.jp("info:*")) {
					if (ScriptedDataAccess.IsReservedInfoKey(key)) {
						continue;
					}
					int size = nsm.jN(key);
					string val;
					if (size > 1) {
						StringBuilder delimited = new StringBuilder();
						for (int j = 0; j < size; j++) {
							if (delimited.Length > 0) {
								delimited.Append(",");
							}
							delimited.Append(nsm.Mi(key, j));
						}
						val = delimited.ToString();
					} else {
						val = nsm.jl(key);
					}
					BaseDataAccess2.AddPair(infoProp, key, val);
				}
				// Every "other:" key is copied under its full name with only its single value.
				foreach (String key in nsm.jp("other:*")) {
					BaseDataAccess2.AddPair(infoProp, key, nsm.jl(key));
				}
				// An empty catalog or schema is replaced with the connection's name. The
				// parameters themselves are reassigned, so later columns reuse the replacement.
				if (StringHelper.IsNullOrEmpty(catalog)) {
					catalog = this.connection.GetCatalogName();
				}
				if (StringHelper.IsNullOrEmpty(schema)) {
					schema = this.connection.GetSchemaName();
				}
				int colJavaType = ColumnFactory.K(kdfdata);
				// readOnly is passed true only for key columns that are read-only, while
				// isReadOnly is passed separately regardless of the key flag.
				Boolean readOnly = isKey ? isReadOnly : false;
				columns.Add(new ColumnInfo(ordinal++, catalog, schema, table, colName, mappedKDSType, colJavaType, columnSize, precision, scale, isGenerated, readOnly, false, isNullable, isReadOnly, isKey, false, description, refs, infoProp));
			}
			
		}

		/// <summary>
		/// Drops both directory and extension, so "scripts/Orders.rsd" gives "Orders".
		/// </summary>
		private String GetFileName(String fullPath) {
			return Path.GetFileNameWithoutExtension(fullPath);
		}

		/// <summary>
		/// Scans every key of rsb.f. The last key matching "IsHidden" decides the result through
		/// StringHelper.Qc with false as default, so no such key means not hidden.
		/// </summary>
		private Boolean IsRsHidden(ScriptDefinition rsb) {
			Boolean outval = false;

			if (rsb.f != null && rsb.f.P() > 0) {
				IValueHolder entries = rsb.f.y();
				while(entries.pr()) {
					String key = (String)entries.pE();
					String val = (String)rsb.f.I(key);
					if (StringHelper.IsKeyMatch("IsHidden", key)) {
						outval = StringHelper.Qc(val, false);
					}
				}
			}
			return outval;
		} 

		/// <summary>
		/// Returns the value of the first key matching annotation by IsKeyMatch, or null when none
		/// matches or rsb.f is null or empty.
		/// </summary>
		private String GetAnnotation(ScriptDefinition rsb, String annotation) {
			String outval = null;
			if (rsb.f != null && rsb.f.P() > 0) {
				IValueHolder entries = rsb.f.y();
				while (entries.pr()) {
					String key = (String)entries.pE();
					if (StringHelper.IsKeyMatch(annotation, key)) {
						outval = (String)rsb.f.I(key);
						break;
					}
				}
			}
			return outval;
		}

		/// <summary>
		/// Turns a procedure script's entries into SpParameterInfo records appended to finalList,
		/// numbered from 0 on each call. A summary entry renames the procedure for all later
		/// entries to its info:title passed through StringHelper.Qy with " " and "". The proc
		/// argument therefore names parameters only until such an entry appears.
		/// </summary>
		protected internal void AddProcedureParameters(String catalog, String schema, String proc, IList<IPropertyBag> outputMetaz, IList<SpParameterInfo> finalList) {
			String sp = proc;
			int ordinal = 0;
			for (int i = 0; i < outputMetaz.Count; i++) {
				IPropertyBag nsm = outputMetaz[i];
				String scope = nsm.jl("info:type");
				if (scope != null && StringSlicer.O(scope, "summary")) {
					sp = StringHelper.Qy(nsm.jl("info:title"), " ", "");
				} else {
					String pName = nsm.jl("info:name");
					String pType = nsm.jl("info:datatype");
					String pDescription = nsm.jl("info:description");
					String isArray = "false";
					// Parameters default to nullable, not required and not sensitive. Size
					// defaults to the text "2000" when info:columnsize is empty.
					Boolean isNullable = StringHelper.Qc(nsm.jl("info:isnullable"), true);
					Boolean isRequired = StringHelper.Qc(nsm.jl("info:required"), false);
					Boolean sensitive = StringHelper.Qc(nsm.jl("info:issensitive"), false);
					if (pName.EndsWith("#")) { 
						pName = pName.Substring(0, pName.Length-1);
						isArray = "true";
					}
					String sizeStr = nsm.jl("info:columnsize");
					if (sizeStr == null || sizeStr.Length <= 0) { 
						sizeStr = "2000"; 
					}
					String direction;
					// Entries whose type passes the Qg check against "input" become IN parameters.
					// Others take other:paramType when it is set, else RESULT_COLUMN.
					if (StringHelper.Qg(scope, "input")) {
						direction = "IN";
					} else {
						String paramType = nsm.jl("other:paramType");
						direction = StringHelper.IsNullOrEmpty(paramType) ? "RESULT_COLUMN" : paramType;
					}
					ItemCollection<String> spProperties = new ItemCollection<String>();
					BaseDataAccess2.AddPair(spProperties, "IsArray", isArray);
					BaseDataAccess2.AddPair(spProperties, "IsEvdeFenProvided", "true");
					
					
					String streamInput = nsm.jl("info:streaminput");
					if (!StringHelper.IsNullOrEmpty(streamInput)) { 
						BaseDataAccess2.AddPair(spProperties, "StreamInput", streamInput);
					}
					
					String streamOutput = nsm.jl("info:streamoutput");
					if (!StringHelper.IsNullOrEmpty(streamOutput)) { 
						BaseDataAccess2.AddPair(spProperties, "StreamOutput", streamOutput);
					}
					
					if (StringHelper.IsKeyMatch("output", scope)) {
						BaseDataAccess2.AddPair(spProperties, "IsResultOutput", "true");
					}
					// A parameter named "*" carries IsHidden=true.
					if (pName.Equals("*")) {
						BaseDataAccess2.AddPair(spProperties, "IsHidden", "true");
					}
					// Allowed values are read from keys "info:value#1" through
					// "info:value#<count>" and joined with commas after convert.W(0). For example,
					// count 3 with values A, B and C gives "A,B,C".
					int count = nsm.jN("info:value");
					if (count > 0) {
						SqlTextBuilder convert = new SqlTextBuilder();
						convert.W(0);
						for (int j = 1; j <= count; j++) {
							if (j > 1) {
								convert.Append(",");
							}
							convert.Append(nsm.jl("info:value#" + j.ToString()));
						}
						BaseDataAccess2.AddPair(spProperties, "values", convert.ToString());
					}

					String defVal = nsm.jl("info:default");
					if (defVal != null) {
						BaseDataAccess2.AddPair(spProperties, "default", defVal);
					}

					foreach (String key in nsm.jp("other:*")) {
						BaseDataAccess2.AddPair(spProperties, key, nsm.jl(key));
					}

					//Ensure catalog/schema are passed correctly.
					if (StringHelper.IsNullOrEmpty(catalog) || !this.connection.Dh(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false)) {
						// The catalog is also replaced when the multiple-catalogs option is off,
						// even if one was requested. As with the schema below, the reassigned
						// value carries over to later parameters.
						catalog = this.connection.GetCatalogName();
					}

					if (StringHelper.IsNullOrEmpty(schema) || !this.connection.Dh(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false)) {
						schema = this.connection.GetSchemaName();
					}

					// ordinal advances only for real parameters, so summary entries leave no gaps.
					finalList.Add(ColumnFactory.B(catalog, schema, sp, pName, direction, isNullable, isRequired, sensitive, pType, sizeStr, null, pDescription, ordinal++, spProperties));
				}
			}
		}

		/// <summary>
		/// Lists .rsd table scripts as TableInfo records, then adds the GetInternalTables rows when
		/// CacheStore.E is among the flags, then appends next's tables. All three groups are
		/// deduplicated by ComputeVirtualTableKey, keeping the first record for a key.
		/// </summary>
		private TableInfo[] GetWebServiceMetadata(String catalog, String schema, String table, String[] tabletypes) {
			CacheStore sourceSchemaCache = GetRequestFactory();
			int sourceFlag = GetMetadataFlags();
			// Clears the CacheStore.E bit so the script scan leaves those sources out; that bit is
			// handled by the GetInternalTables merge below. For example, flags l|E|D scan l|D.
			int scriptFlags = sourceFlag & (~CacheStore.E);
			IList<IPropertyBag> sourceFiles = sourceSchemaCache.J(scriptFlags);
			KeyedMap<String, TableInfo> allTabs = new KeyedMap<String, TableInfo>();
			TableCollection tableResult = new TableCollection();

			foreach(IPropertyBag subSource1 in sourceFiles) {
				String filename = subSource1.jl("rsb:filename");
				if (!StringHelper.QQ(filename, ".rsd", true)) {
					continue;
				}

				ObjectDescriptor metaCacheEntry = sourceSchemaCache.e(filename, scriptFlags);
				if (metaCacheEntry == null || IsInternalMetaCache(metaCacheEntry)) {
					continue;
				}

				TableDefinitionWriter metaCacheDocument = sourceSchemaCache.d(metaCacheEntry);
				ScriptDefinition rsd = metaCacheDocument.dlv.H();
				if (rsd != null) {
					String tn = null;
					if (CacheStore.E == metaCacheEntry.Position) {
						tn = rsd.S.Replace(" ", "");
					} else {
						tn = GetFileName(filename);
					}
					Boolean ishidden = false;
					ItemCollection<String> tableProperties = new ItemCollection<String>();
					String tablecatalog = null;
					String tableschema = null;
					String methods = null;
					
					// A definition with an isinternal key is dropped. IsHidden, catalog, schema
					// and tabletype keys are taken out, and every other key is stored as
					// "other:<key>" in the table properties.
					if (rsd.f != null && rsd.f.P() > 0) {
						if (rsd.f.ContainsKey("isinternal")) {
							continue;
						}
						IValueHolder entries = rsd.f.y();
						while (entries.pr()) {
							String key = (String)entries.pE();
							String val = (String)rsd.f.I(key);
							if (StringHelper.IsKeyMatch("IsHidden", key)) {
								ishidden = StringHelper.Qc(val, false);
							} else if (StringHelper.IsKeyMatch("catalog", key)) {
								tablecatalog = val;
							} else if (StringHelper.IsKeyMatch("schema", key)) {
								tableschema = val;
							} else if (StringHelper.IsKeyMatch("tabletype", key)) {
								methods = val; 
							} else {
								BaseDataAccess2.AddPair(tableProperties, "other:" + key, val);
							}
						}
					}
					// Tables whose entry Position is CacheStore.l carry their entry's Catalog as a
					// Location property.
					if (CacheStore.l == metaCacheEntry.Position) {
						BaseDataAccess2.AddPair(tableProperties, "Location", metaCacheEntry.Catalog);
					}
					// With no tabletype annotation, the type is derived from the script's method
					// list by ResolveTableType.
					if (StringHelper.IsNullOrEmpty(methods)) {
						methods = ResolveTableType(rsd.dmz);
					}
					// The type filter and the name filter run before catalog and schema are
					// resolved. A null tabletypes or table accepts everything.
					if (tabletypes != null) {
						if (!StringHelper.QB(tabletypes, methods)) {
							continue;
						}
					}
					if (!(table == null || StringHelper.IsKeyMatch(table, tn))) {
						continue;
					}
					// GET is for listing the records. POST for adding a record. PUT for updating a record. DELETE for removing a record
					int methodFlags = this.ParseHttpMethods(rsd.dmz);
					// Bits 2, 4 and 8 of the method flags add IsInsertable, IsUpdateable and
					// IsDeletable pairs, so flags 6 mark a table insertable and updateable.
					if ((methodFlags & 2) != 0) {
						tableProperties.Add("IsInsertable");
						tableProperties.Add("true");
					}
					if ((methodFlags & 4) != 0) {
						tableProperties.Add("IsUpdateable");
						tableProperties.Add("true");
					}
					if ((methodFlags & 8) != 0) {
						tableProperties.Add("IsDeletable");
						tableProperties.Add("true");
					}
					String dataFormat = StringHelper.IsNullOrEmpty(rsd.dna) ? null : rsd.dna;
					String description = StringHelper.IsNullOrEmpty(rsd.o) ? "" : rsd.o;
					// tableName holds the resolved table type and is passed as the fourth
					// TableInfo argument, after tn.
					String tableName = methods;
					String cat = null;
					String sch = null;
					String effcat = this.connection.GetCatalogName();
					String effsch = this.connection.GetSchemaName();
					// The catalog is resolved in this order: the script's own catalog, then the
					// requested catalog if supportsMultipleCatalogs, then the connection's
					// catalog. The schema follows the same order.
					if (!StringHelper.IsNullOrEmpty(tablecatalog)) {
						cat = tablecatalog;
					} else {
						if (supportsMultipleCatalogs && !StringHelper.IsNullOrEmpty(catalog)) {
							cat = catalog;
						} else {
							cat = effcat;
						}
					}
					if (!StringHelper.IsNullOrEmpty(tableschema)) {
						sch = tableschema;
					} else {
						if (supportsMultipleSchemas && !StringHelper.IsNullOrEmpty(schema)) {
							sch = schema;
						} else {
							sch = effsch;
						}
					}
					
					// After resolution, a non-empty request must match by IsKeyMatch. A script
					// declaring catalog "A" is dropped from a request for "B" even when multiple
					// catalogs are supported.
					if (!StringHelper.IsNullOrEmpty(catalog) && !StringHelper.IsKeyMatch(cat, catalog)) {
						continue;
					}
					if (!StringHelper.IsNullOrEmpty(schema) && !StringHelper.IsKeyMatch(sch, schema)) {
						continue;
					}
					TableInfo ti = new TableInfo(cat, sch, tn, tableName, dataFormat, description, ishidden, tableProperties);
					allTabs.v(ComputeVirtualTableKey(ti), ti);
					tableResult.AddItem(ti);
				}
			}

			//Merge internal/user tables with table protocol tables.
			if ((sourceFlag & CacheStore.E) != 0) {
				// Internal tables whose key already came from a script are skipped. Script tables
				// therefore win over internal tables, and both win over next's tables.
				TableInfo[] internTabs = GetInternalTables(catalog, schema, table, tabletypes);
				if (internTabs != null) {
					foreach( TableInfo intTab in internTabs) {
						if (!allTabs.ContainsKey(ComputeVirtualTableKey(intTab))) {
							tableResult.AddItem(intTab);
							allTabs.v(ComputeVirtualTableKey(intTab), intTab);
						}
					}
				}
			}
			
			// Sorting covers script and internal tables only; next's tables are appended after
			// them unsorted.
			tableResult.Sort();
			ItemCollection<TableInfo> results = tableResult.GetItems();

			TableInfo[] childResults = null;
			if (this.next != null) {
				childResults = this.next.GetTables(catalog, schema, table, tabletypes);
			}
			if (childResults != null && childResults.Length > 0) {
				foreach ( TableInfo ti in childResults) {
					if (!allTabs.ContainsKey(ComputeVirtualTableKey(ti))) {
						results.Add(ti);
						allTabs.v(ComputeVirtualTableKey(ti), ti);
					}
				}
			}
			return results.ToArrayOf(typeof(TableInfo));
		}

		/// <summary>
		/// Builds standard tables from the rows of GetSchemaScope().v(). Element 0 of a row is
		/// passed fourth to TableInfo and checked against tabletypes; the rest are key/value pairs
		/// read two at a time. In a row {"X", "title", "Orders", "other:catalog", "Main"}, table
		/// Orders gets catalog Main.
		/// </summary>
		private TableInfo[] GetInternalTables(String catalog, String schema, String table, String[] tabletypes) {
			
			TableCollection internResults = new TableCollection();
			String dbCat = this.connection.GetCatalogName();
			String dbSchema = this.connection.GetSchemaName();
			List<String[]> tabenum = this.GetSchemaScope().v();
			foreach (String[] subTabenum1 in tabenum) {
				String tn = subTabenum1[0];
				String tabTable = null;
				String tabType = null;
				String tabDesc = null;
				String tabProp = "";
				String tabDesc2 = "";
				Boolean isHidden = false;
				Boolean isInternal = false;
				List<String> tableProperties = new List<String>();
				tableProperties.Add("IsStandardTable");
				tableProperties.Add("true");
				// title gives the table name, prop the fifth argument, desc or description the
				// sixth, other:catalog fills tabType and other:schema fills tabDesc. Each "other:"
				// key is copied into the properties, but an other:isinternal key stops reading
				// before that copy, and a true value drops the table.
				for (int i = 1; i < subTabenum1.Length; i += 2) {
					String key = subTabenum1[i];
					String value = subTabenum1[i + 1];
					if (StringHelper.IsKeyMatch(key, "title")) {
						tabTable = value;
					} else if (StringHelper.IsKeyMatch(key, "prop")) {
						tabProp = value;
					} else if (StringHelper.IsKeyMatch(key, "desc")) {
						tabDesc2 = value;
					} else if (StringHelper.IsKeyMatch(key, "description")) {
						tabDesc2 = value;
					} else if (StringHelper.IsKeyMatch(key, "other:catalog")) {
						tabType = value;
					} else if (StringHelper.IsKeyMatch(key, "other:schema")) {
						tabDesc = value;
					} else if (StringHelper.IsKeyMatch(key, "other:ishidden")) {
						isHidden = StringHelper.QD(value, false);
					} else if (StringHelper.IsKeyMatch(key, "other:isinternal")) {
						isInternal = StringHelper.QD(value, false);
						break;
					}
					if (StringHelper.StartsWithPrefix(key, "other:", true)) {
						tableProperties.Add(key);
						tableProperties.Add(value);
					}
				}
				if (isInternal) {
					continue;
				}
				// Missing catalog and schema fall back exactly as for script tables.
				if (StringHelper.IsNullOrEmpty(tabType)) {
					if (supportsMultipleCatalogs && !StringHelper.IsNullOrEmpty(catalog)) {
						tabType = catalog;
					} else {
						tabType = dbCat;
					}
				}
				if (StringHelper.IsNullOrEmpty(tabDesc)) {
					if (supportsMultipleSchemas && !StringHelper.IsNullOrEmpty(schema)) {
						tabDesc = schema;
					} else {
						tabDesc = dbSchema;
					}
				}
				
				// Unlike the script scan, these filters compare the requested table with the title
				// and tabletypes with element 0.
				if (!(StringHelper.IsNullOrEmpty(catalog) || StringHelper.IsKeyMatch(tabType, catalog))) {
					continue;
				}
				if (!(StringHelper.IsNullOrEmpty(schema) || StringHelper.IsKeyMatch(tabDesc, schema))) {
					continue;
				}
				if (!(table == null || StringHelper.IsKeyMatch(tabTable, table))) {
					continue;
				}
				if (!(tabletypes == null || StringHelper.QB(tabletypes, tn))) {
					continue;
				}
				internResults.AddItem(new TableInfo(tabType, tabDesc, tabTable, tn, tabProp, tabDesc2, isHidden, tableProperties));
			}
			return internResults.A();
		}

		/// <summary>
		/// Joins the non-empty parts with dots and lower-cases the result. Catalog "Main", no
		/// schema, table "Orders" and column "Id" give "main.orders.id", so columns differing only
		/// in case share a key.
		/// </summary>
		private static String GetColumnKey(ColumnInfo column) {
			StringBuilder outVal = new StringBuilder();
			if (!StringHelper.IsNullOrEmpty(column.GetCatalogName())) {
				outVal.Append(column.GetCatalogName() + ".");
			}
			if (!StringHelper.IsNullOrEmpty(column.GetSchemaName())) {
				outVal.Append(column.GetSchemaName() + ".");
			}
			if (!StringHelper.IsNullOrEmpty(column.GetTableName())) {
				outVal.Append(column.GetTableName() + ".");
			}
			if (!StringHelper.IsNullOrEmpty(column.GetColumnName())) {
				outVal.Append(column.GetColumnName());
			}
			return outVal.ToString().ToLower();
		}
		
		/// <summary>
		/// Same shape as GetColumnKey, except that an InternalTableName extra-info value replaces
		/// the table name in the key.
		/// </summary>
		private static String ComputeVirtualTableKey(TableInfo tableInfo) {
			StringBuilder outVal = new StringBuilder();
			if (!StringHelper.IsNullOrEmpty(tableInfo.GetCatalogName())) {
				outVal.Append(tableInfo.GetCatalogName() + ".");
			}
			if (!StringHelper.IsNullOrEmpty(tableInfo.GetSchemaName())) {
				outVal.Append(tableInfo.GetSchemaName() + ".");
			}
			String tableName = tableInfo.GetExtraInfo("InternalTableName");
			if (tableName == null) {
				tableName = tableInfo.GetTableName();
			}
			outVal.Append(tableName);
			return outVal.ToString().ToLower();
		}

		/// <summary>
		/// An empty method list gives TABLE. A comma list is split by StringHelper.Qt, and each
		/// entry is tested in turn with StringSlicer.O against GET, GETDELETED, POST, MERGE and
		/// DELETE; a MERGE match sets the PUT flag. The list must set GET, and it resolves to TABLE
		/// if POST, PUT or DELETE is set, else VIEW. A single value must pass the GET test and
		/// gives VIEW.
		/// </summary>
		private static String ResolveTableType(String methods) {
			if (StringHelper.IsNullOrEmpty(methods)) {
				return "TABLE"; //Defaulting to table.
			} else if (methods.Contains(",")) {
				Boolean GET = false, GETDELETED = false, POST = false, PUT = false, DELETE = false;
				string[] methodList = StringHelper.Qt(methods, true, ", ");
				for (int i = 0; i < methodList.Length; i++) {
					String method = methodList[i];

					if (StringSlicer.O(method, "GET")) {
						GET = true;
					} else if (StringSlicer.O(method, "GETDELETED")) {
						GETDELETED = true;
					} else if (StringSlicer.O(method, "POST")) {
						POST = true;
					} else if (StringSlicer.O(method, "MERGE")) {
						PUT = true;
					} else if (StringSlicer.O(method, "DELETE")) {
						DELETE = true;
					}
				}

				if (!GET) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "Invalid method {0} found in the script.", methods);
				}
				Boolean pseudoTable =  POST || PUT || DELETE;
				return pseudoTable ? "TABLE" : "VIEW";
			} else if (StringSlicer.O(methods, "GET")) {
				return "VIEW";
			} else {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "Invalid method {0} found in the script.", methods);
			}
		}
	
		/// <summary>
		/// An empty EnabledScriptTypes enables l, E and D. Otherwise FILE, BUILDIN and CUSTOMIZED
		/// entries found by QJ add l, E and D respectively, so "FILE,CUSTOMIZED" gives l|D.
		/// MetadataSources "User" overrides all of this with D|l, dropping E.
		/// </summary>
		private int GetMetadataFlags() {
			String metaSourceTypes = this.connection.GetConnectionProperty("EnabledScriptTypes");
			int result;
			if (StringHelper.IsNullOrEmpty(metaSourceTypes)) {
				result = CacheStore.l | CacheStore.E | CacheStore.D;
			} else {
				String[] mainSource = StringHelper.SplitList(metaSourceTypes, ",");
				result = 0;
				if (StringHelper.QJ(mainSource, "FILE") > -1) {
					result = result | CacheStore.l;
				}
				if (StringHelper.QJ(mainSource, "BUILDIN") > -1) {
					result = result | CacheStore.E;
				}
				if (StringHelper.QJ(mainSource, "CUSTOMIZED") > -1) {
					result = result | CacheStore.D;
				}
			}
			String tableOpt = this.connection.GetConnectionProperty("MetadataSources"); 
			if (StringHelper.IsKeyMatch(tableOpt, "User")) {
				result = CacheStore.D | CacheStore.l;
			}
			return result;
		}

		/// <summary>
		/// Reads SP_TABLE_COLS directly, so EnsureReservedInfoKeys must have run first.
		/// </summary>
		private static Boolean IsReservedInfoKey(String infoKey) {
			for (int i = 0; i < SP_TABLE_COLS.Length; i++) {		
				if (StringHelper.IsKeyMatch(SP_TABLE_COLS[i], infoKey)) {
					return true;
				}
			}
			return false;
		}

		private static void EnsureReservedInfoKeys() {
			if (SP_TABLE_COLS == null) {
				SP_TABLE_COLS = new String[]{"info:type", "info:name", "info:datatype", "info:iskey", "info:isreadonly", "info:isnullable", "info:description", "info:columnsize", "info:scale", "info:references"};
			}
		}

		/// <summary>
		/// Flattens a script definition into a fresh bag. It stores rsb:opname, rsb:methods,
		/// rsb:properties and rsb:description, each annotation as "other:&lt;key&gt;", and each
		/// attr/value pair found in value elements inside group elements as "set:&lt;attr&gt;". A
		/// pair needs a non-empty attr and a non-null value, and when several attr or value
		/// attributes appear the last one wins.
		/// </summary>
		private static IPropertyBag BuildScriptInfo(TableDefinitionWriter scriptConfig) {
			IPropertyBag metaCacheDocument = BulkCopyRequestFactory.P();
			ScriptDefinition rsb = scriptConfig.dlv.H();
			if (rsb != null) {
				metaCacheDocument.ME("rsb:opname", rsb.dnb);
				metaCacheDocument.ME("rsb:methods", rsb.dmz);
				metaCacheDocument.ME("rsb:properties", rsb.dna);
				metaCacheDocument.ME("rsb:description", rsb.o);
				if (rsb.f != null && rsb.f.P() > 0) {
					IValueHolder entries = rsb.f.y();
					while(entries.pr()) {
						String metaInfo1 = (String)entries.pE();
						metaCacheDocument.ME("other:" + metaInfo1, (String)rsb.f.I(metaInfo1));
					}
				}
			}
			if (scriptConfig.a != null) {
				for (int i = 0; i < scriptConfig.a.Q(); i++) {
					NodeInfo result = scriptConfig.a.K(i);
					if (result != null && result.djs is ScriptGroupElement) {
						for (int j = 0; j < result.Q(); j++) {
							NodeInfo result2 = result.K(j);
							if (result2 != null && result2.djs is ScriptValueElement) {
								String attrName = null;
								String attrValue = null;
								foreach (Object compObj in result2.djm) {
									if (compObj is ScriptAttribute) {
										ScriptAttribute attr = (ScriptAttribute) compObj;
										if (StringHelper.IsKeyMatch("attr", attr.u())) {
											attrName = attr.L();
										} else if (StringHelper.IsKeyMatch("value", attr.u())) {
											attrValue = attr.L();
										}
									}
								}
								if (!StringHelper.IsNullOrEmpty(attrName) && attrValue != null) {
									metaCacheDocument.ME("set:" +  attrName, attrValue);
								}
							}
						}
					}
				}
			}
			return metaCacheDocument;
		}

		/// <summary>
		/// Returns the catalog/schema pairs that script procedures are listed under, chosen by
		/// which EL checks hold. With both options, every schema of every catalog is returned; with
		/// catalogs only, each catalog paired with the connection's schema; with schemas only, the
		/// schemas of the connection's catalog; with neither, the connection's catalog and schema
		/// if they match. A null catalog or schema accepts all.
		/// </summary>
		private SchemaInfo[] GetMappedSchemas(String catalog, String schema) {
			ItemCollection<SchemaInfo> schemas = new ItemCollection<SchemaInfo>();
			String defCat = this.connection.GetCatalogName();
			String defSchema = this.connection.GetSchemaName();
			if (this.connection.EL(DbOptions.SupportsMultipleCatalogs) && this.connection.EL(DbOptions.SupportsMultipleSchemas)) {
				CatalogInfo[] catalogs = this.connection.GetCatalogs();
				// A null catalog list still runs one pass with cat null, asking GetSchemas(null),
				// and schemas without a catalog keep null.
				int catalogSize = catalogs == null ? 1 : catalogs.Length;
				for (int ctloop = 0; ctloop < catalogSize; ctloop++) {
					String cat = null;
					if (catalogs != null) {
						cat = catalogs[ctloop].GetCatalogName();
						if (catalog != null && !StringHelper.IsKeyMatch(catalog, cat)) {
							continue;
						}
					}
					SchemaInfo[] sisVar = this.connection.GetSchemas(cat);
					for (int cloop = 0; sisVar != null && cloop < sisVar.Length; cloop++) {
						SchemaInfo si = sisVar[cloop];
						if (schema != null && !StringHelper.IsKeyMatch(schema, si.GetSchemaName())) {
							continue;
						}
						if (si.GetCatalogName() == null) {
							si = SchemaInfo.CreateFrom(si, cat, si.GetSchemaName());
						}
						schemas.Add(si);
					}
				}
			} else if (this.connection.EL(DbOptions.SupportsMultipleCatalogs)) {
				CatalogInfo[] catalogList = this.connection.GetCatalogs();
				if (catalogList != null && catalogList.Length > 0) {
					foreach(CatalogInfo catalogInfo in catalogList) {
						if (catalog != null && !StringHelper.IsKeyMatch(catalog, catalogInfo.GetCatalogName())) {
							continue;
						}
						// A requested schema other than the connection's schema removes every
						// catalog, since only defSchema is offered in this branch.
						if (schema != null && !StringHelper.IsKeyMatch(schema, defSchema)) {
							continue;
						}
						schemas.Add(new SchemaInfo(catalogInfo.GetCatalogName(), defSchema, null));
					}
				}
			} else if (this.connection.EL(DbOptions.SupportsMultipleSchemas)) {
				SchemaInfo[] sisVar = this.connection.GetSchemas(defCat);
				for (int cloop = 0; sisVar != null && cloop < sisVar.Length; cloop++) {
					SchemaInfo si = sisVar[cloop];
					if (catalog != null && !StringHelper.IsKeyMatch(catalog, defCat)) {
						continue;
					}
					if (si.GetCatalogName() == null) {
						si = SchemaInfo.CreateFrom(si, defCat, si.GetSchemaName());
					}
					if (schema != null && !StringHelper.IsKeyMatch(schema, si.GetSchemaName())) {
						continue;
					}
					schemas.Add(si);
				}
			} else { 
				if ((catalog == null || StringHelper.IsKeyMatch(catalog, defCat)) && (schema == null || StringHelper.IsKeyMatch(schema, defSchema))) { 
					schemas.Add(new SchemaInfo(defCat, defSchema, null));
				}
			}
			return schemas.ToArray();
		}

		/// <summary>
		/// Finds the first parameter of type 1 or 2 whose name matches the raw form of column from
		/// SqlUtilities.GetRawParameterName. Parameters of other types are never matched, and -1
		/// means none.
		/// </summary>
		private static int GetProcedureParameter(IList<SpParameterInfo> parameters, String column) {
			column = SqlUtilities.GetRawParameterName(column);
			for (int i = 0; i < parameters.Count; i++) {
				SpParameterInfo param = parameters[i];
				if (param.GetParamType() != 1 && param.GetParamType() != 2) {
					continue;
				}
				if (StringHelper.IsKeyMatch(param.GetParameterName(), column)) {
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Returns the index of the next parameter of type 1 or 2 at or after start, or -1.
		/// </summary>
		private static int GetNextProcedureParameter(IList<SpParameterInfo> parameters, int start) {
			for (int i = start; i < parameters.Count; i++) {
				SpParameterInfo param = parameters[i];
				if (param.GetParamType() != 1 && param.GetParamType() != 2) {
					continue;
				}
				return i;
			}
			return -1;
		}

		/// <summary>
		/// Throws for the first remaining parameter of type 1 or 2 that is required, is not an
		/// array and has no default. Callers pass only the parameters that no argument consumed.
		/// </summary>
		private static void CheckRequiredParameters(String name, IList<SpParameterInfo> parameters) {
			for (int i = 0; i < parameters.Count; i++) {
				SpParameterInfo param = parameters[i];
				if (param.GetParamType() != 1 && param.GetParamType() != 2) {
					continue;
				}				
				if (StringHelper.Qc(param.GetExtraInfo("IsArray"), false)) {
					continue;
				}
				if (param.GetIsRequired() && param.GetExtraInfo("default") == null) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "The parameter [{0}] is required to have a value in order to execute [{1}].",  param.GetParameterName(), name);
				}
			}
		}

		/// <summary>
		/// Matches each named argument to a declared parameter by name and removes it from a
		/// working copy, then requires what is left to be optional. Array parameters are never
		/// removed, so they can take several arguments. With strict on, a name found in neither the
		/// remaining nor the used list throws; a repeated name passes because it is found in
		/// usedParams. An argument without a name throws the mixing error.
		/// </summary>
		private static void ValidateNamedParameters<T>(String name, ProcedureParameterCollection parameters, IList<T> columns, Boolean strict) where T : class {
			ItemCollection<SpParameterInfo> tempParameters = new ItemCollection<SpParameterInfo>((IEnumerable<SpParameterInfo>)parameters.GetItems());
			ItemCollection<SpParameterInfo> usedParams = new ItemCollection<SpParameterInfo>();
			if (columns == null) {
				columns = new ItemCollection<T>();
			}
			for (int i = 0; i < columns.Count; i++) {
				T column = columns[i];
				String colName = null;
				if (column is SqlColumn) {
					colName = (column as SqlColumn).GetColumnName();
				} else if (column is QueryParameter) {
					colName = (column as QueryParameter).GetName();
				}
				if (StringHelper.IsNullOrEmpty(colName)) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Cannot mix named and positional EXEC parameters");
				}
				int pos = ScriptedDataAccess.GetProcedureParameter(tempParameters, colName);
				if (pos < 0) {
					if (strict) {
						if (ScriptedDataAccess.GetProcedureParameter(usedParams, colName) < 0) {	
							throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "The parameter '{0}' does not exist.",  colName);		
						}
					}
				} else {
					if (!StringHelper.Qc(tempParameters.ItemAt(pos).GetExtraInfo("IsArray"), false)) {
						usedParams.Add(tempParameters.ItemAt(pos));
						tempParameters.RemoveAtPosition(pos);
					}
				}
			}
			ScriptedDataAccess.CheckRequiredParameters(name, tempParameters);
		}

		/// <summary>
		/// Consumes declared parameters in order, one per argument. With parameters (a, b#, c) and
		/// three arguments: a is removed and the search stays at 0, b# is an array so it stays and
		/// the search moves to 1, and c is removed, leaving only b#, which the required check
		/// skips. Running out of parameters throws only with strict on, naming the argument or its
		/// 0-based position. With rejectNamed on, any named argument throws.
		/// </summary>
		private static void ValidatePositionalParameters<T>(String name, ProcedureParameterCollection parameters, IList<T> columns, Boolean strict, Boolean rejectNamed) where T : class {
			ItemCollection<SpParameterInfo> tempParameters = new ItemCollection<SpParameterInfo>((IEnumerable<SpParameterInfo>)parameters.GetItems());
			int ordColIdx = 0;
			int currParamIdx = 0;	
			if (columns == null) {
			    columns = new ItemCollection<T>();
			}
			for (int i = 0; i < columns.Count; i++) {
				T column = columns[i];
				String colName = null;
				if (column is SqlColumn) {
					colName = (column as SqlColumn).GetColumnName();
				} else if (column is SqlValueExpression) {
					colName = (column as SqlValueExpression).GetParameterName();
				} else if (column is QueryParameter) {
					colName = (column as QueryParameter).GetName();
				}
				
				if (rejectNamed && !StringHelper.IsNullOrEmpty(colName)) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Cannot mix named and positional EXEC parameters");
				}
				int tempParamIdx = ScriptedDataAccess.GetNextProcedureParameter(tempParameters, currParamIdx);
				if (tempParamIdx < 0) {
					if (strict) {
						String displayName = colName == null ? ("" + ordColIdx) : colName;
						throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "The parameter '{0}' does not exist.",  displayName);		
					}
				} else {
					if (!StringHelper.Qc(tempParameters.ItemAt(tempParamIdx).GetExtraInfo("IsArray"), false)) {
						tempParameters.RemoveAtPosition(tempParamIdx);
						currParamIdx = tempParamIdx;
					} else {
						currParamIdx = tempParamIdx + 1;
					}
				}
				ordColIdx++;
			}
			ScriptedDataAccess.CheckRequiredParameters(name, tempParameters);
		}

		/// <summary>
		/// First rejects a parameter list that spans more than one schema name, each compared with
		/// the first, and reports the statement's table name or the original text. EXEC statements
		/// are checked as named unless the first column's name is empty, and CALL statements as
		/// positional with names allowed. Other statements look at the first query parameter's
		/// name, and no parameters counts as named. Strictness is on unless the procedure is a
		/// wildcard.
		/// </summary>
		private static void ValidateProcedureParameters(ProcedureParameterCollection params1, StoredProcedureQuery op1, QueryParameterCollection qp1) {
			EvdeFen.Sql.SqlStatement stmt = op1.GetParser().GetStatement();
			String firstParamSchema = params1.GetCount() > 0 ? params1.GetItemAt(0).GetSchemaName() : null;
			foreach (var param in params1.GetItems()) {
				if (!StringHelper.IsKeyMatch(firstParamSchema, param.GetSchemaName())) { 
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CLIENT, "Ambiguous stored procedure reference found in multiple schemas, please specify schema name for procedure [{0}].", stmt == null ? op1.GetParser().GetOriginal() : stmt.GetTableName()); 
				}
			}

			if (stmt is EvdeFen.Sql.SqlExecStatement) {
				SqlCollection<SqlColumn> calling_Columns = stmt.GetColumns();
				var isColumnNameEmpty = false;
				// An EXEC with no columns counts as named, so only the required-parameter check
				// applies to it.
				if(calling_Columns.Size() > 0){
					isColumnNameEmpty = StringHelper.IsNullOrEmpty(calling_Columns.Get(0).GetColumnName());
				}
				if(!isColumnNameEmpty){
					ScriptedDataAccess.ValidateNamedParameters<SqlColumn>(stmt.GetTableName(), params1, calling_Columns, !op1.IsWildcard());
				}else{
					ScriptedDataAccess.ValidatePositionalParameters<SqlColumn>(stmt.GetTableName(), params1, calling_Columns, !op1.IsWildcard(), true);
				}
			} else if ((stmt is EvdeFen.Sql.SqlCallSPStatement)) {
				SqlCollection<SqlValueExpression> sp_column_list = stmt.GetParameterList();
				ScriptedDataAccess.ValidatePositionalParameters<SqlValueExpression>(stmt.GetTableName(), params1, sp_column_list, !op1.IsWildcard(), false);
			} else {
				var isNamed = true;
				if (qp1 != null && qp1.Size() > 0) {
					isNamed = !StringHelper.IsNullOrEmpty(qp1.Get(0).GetName());
				}
				if (isNamed) {
					ScriptedDataAccess.ValidateNamedParameters<QueryParameter>(op1.GetParser().GetOriginal(), params1, qp1, !op1.IsWildcard());
				} else {
					ScriptedDataAccess.ValidatePositionalParameters<QueryParameter>(op1.GetParser().GetOriginal(), params1, qp1, !op1.IsWildcard(), true);
				}
			}
		}	
	}
}
