/*
 * Abstract data-access layer that turns parsed SQL into requests through a lazily built
 * CacheStore, picks a paging reader from connection options, and wraps that reader in a result set
 * whose column metadata comes from schema rows, the SELECT list or a GETDELETED column list.
 * Statement creation, preparation and cancellation go first to the optional next IDataAccess in
 * the chain. CreateResultSet computes an operation code and builds a reader through
 * CreatePagedResultSet or a StatementChainReader, then hands it to WrapResultSet, which registers
 * the instance as next-page watcher so OnNextPage can push page tokens into the inner cursor.
 * BindParameters converts stored-procedure arguments into a PropertyBag, and array values are
 * spread over name#1, name#2 keys. Ignored types, schema scope, schema-file lock and request
 * factory are each resolved once and cached in fields.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
  /// <summary>
  /// The abstract members are the per-provider transaction, metadata, query and connection
  /// operations; the concrete members are shared request, parameter-binding and result-wrapping
  /// logic.
  /// </summary>
  internal abstract class BaseDataAccess2 : IDataAccess, INextPageWatcher {
    /// <summary>
    /// Built on the first GetSchemaScope call and reused for the lifetime of the instance.
    /// </summary>
    private ScriptRegistry scriptRegistry;

    /// <summary>
    /// Optional next access layer; CreateStatement, PrepareQuery and CancelQuery defer to it first
    /// and fall back or do nothing when it is null.
    /// </summary>
    protected internal IDataAccess next;

    /// <summary>
    /// Original connection object, kept because the lazily built CacheStore is created from it
    /// rather than from the DataConnection.
    /// </summary>
    protected internal ConnectionBase context;

    /// <summary>
    /// Replaceable through SetConnection, whose cast throws InvalidCastException for an argument
    /// that is not a DataConnection.
    /// </summary>
    protected internal DataConnection connection;

    protected internal int defaultLongVarCharColumnSize;

    /// <summary>
    /// Null until GetSchemaFiles first runs, then cached.
    /// </summary>
    internal NamedLock schemaFiles;

#region Methods

    public abstract bool GetAutoCommit();

    public abstract void SetAutoCommit(bool param0);

    public abstract void BeginTransaction();

    public abstract void CommitTransaction();

    public abstract void RollbackTransaction();

    public abstract int GetIsolationLevel();

    public abstract void SetIsolationLevel(int param0);

    public abstract void Reset();

    public abstract CatalogInfo[] GetCatalogs();

    public abstract SchemaInfo[] GetSchemas(string param0);

    public abstract TableInfo[] GetTables(string param0, string param1, string param2, string[] param3);

    public abstract ColumnInfo[] GetColumns(string param0, string param1, string param2, string param3);

    public abstract PrimaryKeyInfo[] GetPrimaryKeys(string param0, string param1, string param2);

    public abstract ForeignKeyInfo[] GetForeignKeys(string param0, string param1, string param2, int param3);

    public abstract IndexInfo[] GetIndexes(string param0, string param1, string param2);

    public abstract SpInfo[] GetProcedures(string param0, string param1, string param2);

    public abstract SpParameterInfo[] GetProcedureParameters(string param0, string param1, string param2);

    public abstract SpInfo[] GetFunctions(string param0, string param1, string param2);

    public abstract SpParameterInfo[] GetFunctionParameters(string param0, string param1, string param2);

    public abstract IResultSet ExecuteQuery(IDataStatement param0, QueryParameterCollection param1, int param2);

    public abstract void TestConnection();

    public abstract void Connect();

    public abstract void Disconnect();

#endregion Methods

#region Other

/// <summary>
/// Null means the ignoretypes property has not been read yet; after the first FilterIgnoredTypes
/// call it stays non-null, possibly empty.
/// </summary>
private ItemCollection<string> ignoredTypes = null;

/// <summary>
/// Created by the first GetRequestFactory call; every request built in this class goes through this
/// one instance.
/// </summary>
private CacheStore cacheStore = null;

protected internal BaseDataAccess2 (ConnectionBase connection, IDataAccess adodaccess) {
			this.context = connection;
      this.connection = connection.GetConnection();
			// The second argument, int.MaxValue (0x7fffffff), is the fallback column size.
			this.defaultLongVarCharColumnSize = connection.GetIntProperty ("defaultlongvarcharcolumnsize", 0x7fffffff);
			this.next = adodaccess;
		}

public virtual void SetConnection(IDataConnection p0) {
			this.connection = (DataConnection) p0;
		}

public IDataAccess GetNext() {
			return this.next;
		}

/// <summary>
/// The next layer may supply its own statement; a null answer, or no next layer, falls back to a
/// DataStatementBase over the current connection.
/// </summary>
public virtual IDataStatement CreateStatement(SQLQuery p0) {
			IDataStatement result = null;
			if (this.next != null) {
				result = this.next.CreateStatement (p0);
			}
			if (result == null) {
				result = new DataStatementBase (this.connection, p0);
			}
			return result;
		}

/// <summary>
/// Preparation exists only in the next layer; without one the result is null.
/// </summary>
public virtual PreparedResult PrepareQuery(IDataStatement p0) {
			PreparedResult a;

		if (this.next != null) {
			a = this.next.PrepareQuery (p0);
		}
		else {
			a = (PreparedResult) null;
		}
			return a;
		}

/// <summary>
/// Called through the watcher registered in WrapResultSet; only PagedResultSet3 payloads are
/// handled and any other object is ignored.
/// </summary>
public virtual void OnNextPage(object x) {
			PagedResultSet3 tt;
			IPageReader pRs;
			IPropertyBag jSONValue;

		if (x is PagedResultSet3) {
			tt = (PagedResultSet3) x;

			pRs = tt.GetPageSource ( );

		// Without a page source there is no token to forward, so the inner cursor is left
		// unchanged.
		if (pRs != null) {
			jSONValue = BulkCopyRequestFactory.P ( );

			// The value of pRs.Tk() goes under NextPageToken and the bag becomes the inner result
			// set's row data; the cast throws InvalidCastException if the inner result set is not
			// a CursorResultSet.
			jSONValue.ME ("NextPageToken", pRs.Tk ( ));

				((CursorResultSet) tt.GetInnerRS ( )).SetRowData (jSONValue);

			}

		}

		}

/// <summary>
/// Page-end notifications need no handling here.
/// </summary>
public void OnPageEnd(PageInfo x) {
		}

public ItemCollection <IPropertyBag> LoadMetadataRecords(string sfullPath, bool prefetchSchema)
    {
			PropertyBag jHM;

			string uri;

			StatementRequest eJR;

			CacheStore jGK;

			ResultBatch dJa;

			ObjectDescriptor hr;

			IDocumentStore req;

			ItemCollection<IPropertyBag> u;
			bool dor;

			jHM = new PropertyBag ();

			jHM.H ("@info", "1");

			uri = this.ResolveSchemaPath (sfullPath, (prefetchSchema));

			eJR = StatementRequest.A (uri, jHM);
			
			jGK = this.GetRequestFactory ();

			dJa = new ResultBatch ();

			hr = jGK.A ((string) eJR.L ( ));

       // When jGK.A yields null for eJR.L(), no store is created and the batch is read without any
       // request having been run.
       dor = hr == null;
       if (!dor) {
				req = jGK.G (eJR, dJa);

				jGK.c (req, hr);

			}

			u = dJa.TakeResults ( );

			return u;
		}

public IDataConnection GetConnection() {
      return this.connection;
		}

public void CancelQuery(IDataStatement p0) {
			if (this.next != null) {
				this.next.CancelQuery (p0);
			}
		}

/// <summary>
/// Resolved once per instance; depending on defaultSchemaFiles.d(), the cached lock is either a new
/// one named from the FileLockLocation property plus GenerateSchemaFiles or the shared static lock.
/// </summary>
protected internal NamedLock GetSchemaFiles() {
			NamedLock result;

			if (this.schemaFiles == null) {
				if (BaseDataAccess2.defaultSchemaFiles.d() != null) {
					this.schemaFiles = new NamedLock(1,this.connection.GetConnectionProperty ( "FileLockLocation") + "GenerateSchemaFiles");
				} else {
					this.schemaFiles = BaseDataAccess2.defaultSchemaFiles;
				}
			}
			result = this.schemaFiles;
			return result;
		}

/// <summary>
/// A name containing a dot is used as given; otherwise .rsd is appended when prefetchSchema is true
/// and .rsb when false, e.g. location "loc" and "Orders" with true give "loc/Orders.rsd".
/// </summary>
protected internal string ResolveSchemaPath(string sfullPath, bool prefetchSchema) {
      string a;

			if (sfullPath.IndexOf ('.') >= 0) {
				a = BaseDataAccess2.CombinePath(this.connection.GetQualifiedLocation(), sfullPath);
			} else {
				a = BaseDataAccess2.CombinePath (this.connection.GetQualifiedLocation ( ), sfullPath) + (prefetchSchema ? ".rsd" : ".rsb");
			}

			return a;
		}

protected internal ObjectDescriptor LookupMetadata(string path, int dataSize) {
			return this.GetRequestFactory().e (path, dataSize);
		}

/// <summary>
/// Command type 4 takes the procedure-call path: the name comes from a CALL, then an EXEC, then the
/// SpName setting, in that order, with an empty string when none applies.
/// </summary>
protected internal static string GetTargetName(SQLQuery query, int sqlCmdType) {
			SqlParser sqlp = query.GetQuery();
			string str;

			if (sqlCmdType == 4) {
				if (sqlp.GetCallable() != null) {
					str = sqlp.GetCallable().GetSPName();
				} else if (sqlp.GetExec() != null) {
					str = sqlp.GetExec().GetTableName();
				} else if (query.GetSettings() != null && query.GetSettings().ContainsKey("SpName")) {
					// The value v returns for SpName is cast to SqlTable; only names with at least
					// three parts are accepted, and shorter ones give an empty string.
					SqlTable tbl = (SqlTable)query.GetSettings().v("SpName");
					if (tbl.GetParts().Length >= 3) {
						str = tbl.GetName();
					} else {
						str = "";
					}
				} else {
					str = "";
				}
			}
			else if (sqlp.GetStatement() != null) {
				// Other command types use the parsed statement's table name, or an empty string
				// when nothing was parsed.
				str = sqlp.GetStatement().GetTableName();
			} else {
				str = "";
			}
			return str;
		}

/// <summary>
/// Returns null for a type listed in the ignoretypes property and the input unchanged otherwise;
/// the property is read and lowercased once, so later property changes are not seen.
/// </summary>
protected internal string FilterIgnoredTypes(string x) {
      string y = x;

			if (this.ignoredTypes == null) {
				this.ignoredTypes = new ItemCollection <string> ( );

				string c1333 = this.connection.GetConnectionProperty("ignoretypes");

				// A null or empty property leaves the list empty, so every type passes through.
				if (c1333 != null && !(c1333.Equals(""))) {
					c1333 = c1333.ToLower();
					try {
						string[] array = StringHelper.uV(c1333, ',');
						for (int i = 0; i < array.Length; i++) {
							this.ignoredTypes.Add(array[i]);
						}
					}
					catch (Exception ex) {
						// Any failure while splitting the property is rethrown as a driver error
						// that quotes the lowercased value.
						throw DriverExceptionFactory.WrapDriverException(ErrorSource.Server, ex, "Incorrect value for the connection property Ignore Types. It must be a comma-separated string of types. The following value was provided: [{0}].", c1333);
					}
				}
			}
			if (this.ignoredTypes.GetCount() > 0) {
				// A * entry ignores every type; otherwise the lowercased input must equal an
				// entry, so matching ignores case. x must be non-null whenever the list has
				// entries.
				if (this.ignoredTypes.Contains("*") || this.ignoredTypes.Contains((string)x.ToLower())) {
					y = null;
				}
			}
			return y;
		}

/// <summary>
/// Without multiple-schema support, or with an empty schema name, a fixed default catalog name is
/// used; the registry is then cached for later calls.
/// </summary>
protected internal ScriptRegistry GetSchemaScope() {
			string schema;

			if (this.scriptRegistry == null) {
	if (!this.connection.GetDbOptionFlag(DbOptions.SupportsMultipleSchemas)) {
		schema = "PowerBIXMLA";
	} else {
		schema = this.connection.GetSchemaName();
		if (StringHelper.IsNullOrEmpty(schema)) {
			schema = "PowerBIXMLA";
		}
	}
				this.scriptRegistry = ScriptRegistry.ForCatalog(schema);
			}
			return this.scriptRegistry;
		}

/// <summary>
/// Produces an empty bag unless the query is a procedure call (command type 4 or a parser-detected
/// stored procedure). Otherwise it resolves the target table, ensures parameter metadata and adds
/// one converted entry per argument.
/// </summary>
protected internal PropertyBag BindParameters(SQLQuery p0, QueryParameterCollection p1, ProcedureParameterCollection p2) {
			SqlParser sqlp = p0.GetQuery();
			PropertyBag p3 = new PropertyBag();

			if (p0.GetCommandType() == 4 || sqlp.IsStoredProcedure()) {
				SqlTable tbl = null;
				// CALL or EXEC syntax already carries the table; otherwise the original text is
				// tokenized to find it.
				if (sqlp.GetCallable() != null || sqlp.GetExec() != null) {
					tbl = sqlp.GetStatement().GetTable();
				} else {
					SqlTable tmp = null;
					string qtxt = sqlp.GetOriginal();
					try {
						tmp = SqlTableParser.L(new SqlTokenizer(qtxt));
					}
					catch (Exception) {
			tbl = SqlTable.CreateBuilder(qtxt).Build();
					}

					if (tbl == null) {
						tbl = SqlTable.CreateBuilder(tmp.GetCatalog(), tmp.GetSchema(), tmp.GetName()).Build();
					}
				}
				// Missing parameter metadata is fetched from the connection; a failure is logged
				// at level 0 and rethrown wrapped with its message.
				if (p2 == null) {
					try {
						SpParameterInfo[] args = this.connection.GetProcedureParameters(tbl.GetCatalog(), tbl.GetSchema(), tbl.GetName());
						p2 = new ProcedureParameterCollection(args);
					}
					catch (Exception ex) {
						this.connection.GetLogger().Log(0,  (ILogModule) LogModule.InfoGeneral, ex);
						throw DriverExceptionFactory.WrapDriverException(ErrorSource.Server, ex, "Getting ProcedureParameters failed. Error:{0}", StringHelper.GetMessage(ex));
					}
				}
				ValueConverter2 c142;

				c142 = this.connection.GetViewCommands ( );

				ValueConverter2 m162;

				m162 = this.connection.GetTableCommands ( );

				// A parsed statement supplies the arguments; without one, the supplied query
				// parameters do.
				if (p0.GetQuery().GetStatement() != null) {
					if (p0.GetQuery().GetStatementType() == StatementType.EXEC) {
						SqlCollection<SqlColumn> cols = p0.GetQuery().GetStatement().GetColumns();
						for (int c = 0; c < cols.Size(); c++) {
							SqlColumn col = cols.Get(c);
							object val = ((SqlValueExpression) col.GetValueExpr()).GetParameterValue();
							string p5 = col.GetColumnName();
							SpParameterInfo m143;

							// Named arguments are matched by name after StringHelper.pE with '@';
							// unnamed ones by position, e.g. the third value uses ParameterAt(2).
							if (p5 != null) {
								p5 = StringHelper.pE(p5, '@');
								m143 = this.FindParameter(p2, p5);
							} else {
								m143 = p2.ParameterAt(c);
							}

							this.AddNamedParameter(p3, p5, val, m143, c142, m162);
						}
					} else if (p0.GetQuery().GetStatementType() == StatementType.CALL) {
						SqlCollection<SqlValueExpression> exprs = p0.GetQuery().GetStatement().GetParameterList();
						for (int c = 0; c < exprs.Size(); c++) {
							SqlValueExpression expr = exprs.Get(c);
							object val = expr.GetParameterValue();
							string p5;
							SpParameterInfo col;
							// Parameter markers are matched by name; literal values are evaluated
							// to strings and matched by position.
							if (expr.IsParameter()) {
								p5 = expr.GetParameterName();
								if (p5 != null) {
									p5 = StringHelper.pE(p5, '@');
								}
								col = this.FindParameter(p2, p5);
							} else {
								val = expr.Evaluate().GetValueAsString((String) null);
								col = p2.ParameterAt(c);
							}
							// An unmatched argument is an error naming the parameter or, for a
							// literal, its zero-based position.
							if (col == null) {
								if (expr.IsParameter()) {
									throw DriverExceptionFactory.CreateDriverException(ErrorSource.Server, "The parameter '{0}' does not exist.", expr.GetParameterName());
								}
								throw DriverExceptionFactory.CreateDriverException(ErrorSource.Server, "The parameter '{0}' does not exist.", c);
							}
							this.AddParameter(p3, val, col, c142, m162);
						}
					} else {
						// Only EXEC and CALL statements can supply procedure arguments.
						throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Retrieving SP args is failed. Query: " + p0.GetQuery().GetOriginal());
					}
				} else if (p1 != null) {
      using (SqlCollectionEnum<QueryParameter> enumerator = 
						p1.GetEnumerator()) {
					while (enumerator.MoveNext()) {
						QueryParameter qp = enumerator.Current;
						string pname = qp.GetName();
						// Names like ids#2, as produced for array values by AddNamedParameter, are
						// matched on the part before #; a # in the first position is not split
						// off.
						int j = pname.IndexOf("#");
						SpParameterInfo col;
						if (j > 0) {
							col = this.FindParameter(p2, qp.GetName().Substring(0, j));
						} else {
							col = this.FindParameter(p2, qp.GetName());
						}
						object val = qp.GetOriginalValue();
						this.AddNamedParameter(p3, pname, val, col, c142, m162);
					}
					}
				}
			}
			return p3;
		}

/// <summary>
/// Combines recognised method names into bit flags: get 1, post 2, merge 4, delete 8, getdeleted
/// 16. For example, an array holding get and delete gives 9; unrecognised entries add nothing and a
/// null array gives 0.
/// </summary>
protected internal int ParseHttpMethods(string commaSeparattedStr) {
			string[] splitComponents = StringHelper.u(commaSeparattedStr, true, ",", true);
			int result = 0;
			if (splitComponents != null) {
				string[] array = splitComponents;
				for (int i = 0; i < array.Length; i++) {
					string reqName = array[i];
					if (StringHelper.IsKeyMatch(reqName, "get")) {
						result |= 1;
					} else if (StringHelper.IsKeyMatch(reqName, "post")) {
						result |= 2;
					} else if (StringHelper.IsKeyMatch(reqName, "merge")) {
						result |= 4;
					} else if (StringHelper.IsKeyMatch(reqName, "delete")) {
						result |= 8;
					} else if (StringHelper.IsKeyMatch(reqName, "getdeleted")) {
						result |= 16;
					}
				}
			}
			return result;
		}

protected internal void CheckTableUpdatability(SqlParser p0, int p1) {
			IStatementFormatter p2 = (IStatementFormatter)this.connection.GetDbOptionValue(DbOptions.TableCapabilityErrorCustomizer);
			string str = (p2 == null) ? null : p2.l(this.connection, p0, p0.GetStatementType());
			// A p1 of exactly 1 rejects every INSERT, UPSERT, UPDATE or DELETE with the view
			// message before any bit check.
			if (p0.GetInsert() != null || p0.GetUpsert() != null || p0.GetUpdate() != null || p0.GetDelete() != null) {
				if (p1 == 1) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, this.AppendDetail("Views cannot be updated.", str));
				}
			}
			// Zero skips every further check, including the customizer message.
			if (p1 == 0) {
				return;
			}
			// Bits 0x2, 0x4 and 0x8 permit INSERT, UPDATE and DELETE; only the first matching
			// statement kind is checked, and UPSERT has no bit of its own here.
			if (p0.GetInsert() != null) {
				if ((p1 & 0x2) == 0) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.Server, this.AppendDetail("Unable to perform '{0}' operation on '{1}' table.", str), "INSERT", p0.GetStatement().GetTableName());
				}
			} else if (p0.GetUpdate() != null) {
				if ((p1 & 0x4) == 0) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.Server, this.AppendDetail("Unable to perform '{0}' operation on '{1}' table.", str), "UPDATE", p0.GetStatement().GetTableName());
				}
			} else if (p0.GetDelete() != null && (p1 & 0x8) == 0) {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.Server, this.AppendDetail("Unable to perform '{0}' operation on '{1}' table.", str), "DELETE", p0.GetStatement().GetTableName());
			}
			// A non-null customizer text makes a statement that passed the bit checks fail as
			// well, naming the statement type.
			if (str != null) {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.Server, this.AppendDetail("Unable to perform '{0}' operation on '{1}' table.", str), ConnectionHelpers.GetStatementTypeName(p0.GetStatementType()), p0.GetStatement().GetTableName());
			}
		}

/// <summary>
/// Joins a message and an optional detail with exactly one space when the detail lacks a leading
/// one: "A" and "B" give "A B", and "A" and " B" give "A B".
/// </summary>
private string AppendDetail(string p0, string p1) {
			string result;
			if (StringHelper.IsNullOrEmpty(p1)) {
				result = p0;
			}
			else {
				if (p1.StartsWith(" ")) {
					result = p0 + p1;
				}
				else {
					result = p0 + " " + p1;
				}
			}
			return result;
		}

protected virtual IResultSet CreateResultSet(IDataStatement p0, SQLQuery p1, QueryParameterCollection p2, int p3, string p4, PropertyBag p5) {
			int p6 = 0;
			int commandType = p1.GetCommandType();
			SqlParser query = p1.GetQuery();
			
			// Procedure calls keep code 0; otherwise UPDATE or MERGE map to 2, INSERT or UPSERT to
			// 1, DELETE to 3 and GETDELETED to 4, and other statements stay 0.
			if (commandType != 4 && !query.IsStoredProcedure()) {
				if (query.GetStatementType() == StatementType.UPDATE || query.GetStatementType() == StatementType.MERGE) {
					p6 = 2;
				} else if (query.GetStatementType() == StatementType.INSERT || query.GetStatementType() == StatementType.UPSERT) {
					p6 = 1;
				} else if (query.GetStatementType() == StatementType.DELETE) {
					p6 = 3;
				} else if (query.GetStatementType() == StatementType.GETDELETED) {
					p6 = 4;
				}
			}

			IPageReader uD = null;
			try {
				ColumnCollection ef = this.connection.GetApiCallColumns();
				// Columns listed by GetApiCallColumns are removed from the query before the reader
				// is built.
				SQLQuery query2 = ConnectionHelpers.StripMatchedColumns(p1,ef);
				// The QuerySlicer option names a type instantiated on each call; a null or empty
				// array from its r method keeps the single-query path.
				System.Type pFType = (System.Type)(this.connection.GetDbOption(DbOptions.QuerySlicer));
				IQueryRewriter c1859 = (pFType != (System.Type)null) ? ((IQueryRewriter)System.Activator.CreateInstance(pFType)) : null;
				if (c1859 == null) {
					uD = this.CreatePagedResultSet(p0, query2, p2, p3, p6, p4, p5);
				} else {
					SQLQuery[] c1879;

					c1879 = c1859.r ( this.connection, query2);

					bool p1981;

					p1981 = (c1879 != null) && (c1879 . Length > 0);

      bool q91;
      q91 = !p1981;
      if (q91) {
						uD = this.CreatePagedResultSet(p0, query2, p2, p3, p6, p4, p5);
					} else {
						// Several sliced queries are read in turn by one StatementChainReader that
						// shares the parameters, operation code and properties.
						uD = new StatementChainReader(this, p0, c1879, p2, p3, p6, p4, p5);
					}
				}
				return this.WrapResultSet(p1, p3, uD);
			}
			catch (Exception) {
				if (uD != null) {
					uD.oF();
				}
				throw;
			}
		}

/// <summary>
/// Turns a reader into a result set: picks the rows, counts affected rows, chooses a
/// column-metadata resolver, and wraps everything with paging and the next-page watcher.
/// </summary>
protected internal IResultSet WrapResultSet(SQLQuery p0, int p1, IPageReader p2) {
			SqlParser parser = p0.GetQuery();
			bool isDataOpsQuery = false;

			// Raw execution returns the multiple-result reader directly, except over a
			// BufferedPageReader, which continues below with schema rows filtered from its data.
			if (ConnectionHelpers.RequiresRawExecution(p0, this.connection)) {
				MultipleResultSetReader rs = new MultipleResultSetReader(this.connection, p2, p0);

				rs.OpenFirstResult();
					if (p2 is BufferedPageReader) {
						isDataOpsQuery = true;
					}
					else {
						return rs;
					}
			}

			// A null table becomes DUMMY, so tbl is non-null from here on.
			SqlTable tbl = BaseDataAccess2.GetResultTable(parser, p0.GetCommandType());
			int p3 = -1;
			if (tbl == null) {
				tbl = SqlTable.CreateBuilder("DUMMY").Build();
			}

			ItemCollection<IPropertyBag> columns = null;
			IRowSource prop = null;
			// ReaderBase readers may expose a row source through Tg when oZ is true; Tb rows are
			// taken only from a BufferedPageReader with no row source and a null Tq, while other
			// readers always give Tb.
			if (p2 is ReaderBase) {
				if (p2.oZ()) {
					prop = ((ReaderBase) p2).Tg();
				}
				if (prop == null && p2.Tq() == null && p2 is BufferedPageReader) {
					columns = p2.Tb();
				}
			}
			else {
				columns = p2.Tb();
			}
			// A non-null Tq replaces the rows with an empty list, and INSERT, UPDATE or DELETE
			// statements then report 0 affected rows instead of -1.
			Exception p4 = p2.Tq();
			if (p4 != null) {
				columns = new ItemCollection <IPropertyBag> ();

				if (parser.GetStatement() != null) {
					if (parser.GetUpdate() != null || parser.GetInsert() != null || parser.GetDelete() != null) {
						p3 = 0;
					}
				}
			}
			IQueryExecutor tracker = this.CreateAffectedRowsTracker();
			// Queries with a SELECT clause are answered from the linked cache; the reader then
			// gets oF and is not used further.
			CursorResultSet cursor = this.TryCreateCachedResult(p0, tbl, tracker);
			if (cursor != null) {
				p2.oF ( );
				return cursor;
			}
			ItemCollection <IPropertyBag> schemaRows = p2.TD ( );

			// Only rows with a non-empty @isschema value count as schema rows for data-ops
			// queries.
			if (isDataOpsQuery) {
				ItemCollection<IPropertyBag> tmp = p2.Tb ();
				schemaRows = new ItemCollection <IPropertyBag> ();
				for(int i1 = 0; i1 < tmp.GetCount(); i1++) {
					if (!StringHelper.IsNullOrEmpty(tmp.ItemAt(i1).jl("@isschema"))) {
						schemaRows.Add(tmp.ItemAt(i1));
					}
				}
			}

			// Affected rows come from the tracker only for non-empty rows; otherwise p3 keeps -1
			// or the 0 set above.
			if (columns != null && columns.GetCount() > 0) {
				p3 = tracker.ReadAffectedRows(this.connection, p0, columns);
			}

			KeyedMap<string, ColumnCollection> fetcher = null;
			bool c2250;

			c2250 = this.connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.FlexibleSchema, false);

			ColumnResolver c2265 = null;
			SqlQueryStatement c2248 = null;
			// Schema rows take precedence; then a SELECT, expanding * against cached columns; then
			// GETDELETED.
			if (schemaRows != null && schemaRows.GetCount() > 0) {
				EvdeFen.Sql.ColumnInfo[] ciList = ColumnResolver3.ReadColumns(this.connection, tbl.GetName(), schemaRows);
				c2248 = ColumnResolver3.BuildQuery(ciList, tbl, false, parser.GetStatement());
				c2265 = new ColumnInfoResolver(c2248.GetColumns(), ciList);
			} else if (parser.GetSelect() != null) {
				fetcher = this.connection.ExecuteStatementCache(parser.GetStatement());
				if (parser.GetSelect().IsAsteriskQuery()) {
					c2248 = WildcardExpander.RewriteStatementWithFilter(parser, fetcher, null, this.connection.GetPseudoColumns()).GetSelect();
				} else {
					c2248 = parser.GetSelect();
				}
				c2265 = new ColumnMetadataResolver(this.connection, c2248, fetcher, c2250);
			} else if (parser.GetGetDeleted() != null) {
				// GETDELETED always uses flexible schema.
				c2250 = true;

				fetcher = this.connection.ExecuteStatementCache(parser.GetStatement());

				SqlTextBuilder buf = new SqlTextBuilder();
				String cols;
				// Each element built from the first row's DELETEBY value becomes a bracketed
				// column, e.g. Id and Name on table Orders give SELECT [Id], [Name] FROM [Orders].
				if (columns != null && columns.GetCount() > 0) {
					cols = columns.ItemAt(0).jl("DELETEBY");
					if (!StringHelper.IsNullOrEmpty(cols)) {
						string[] c1159 = StringHelper.IsKeyMatch(cols, true, ',');

						for (int i = 0; i < c1159.Length; i++) {
							string name = c1159[i];
							if (buf.P() > 0) {
								buf.Append(", ");
							}
							buf.Append("[").Append(name).Append("]");
						}
					}
				}
				string tableName = tbl.GetName();
				if (buf.P() > 0) {
					c2248 = (SqlParser.Parse("SELECT " + buf.ToString() + " FROM [" + tableName + "]")).GetSelect();
				} else {
					// Without a DELETEBY list, the columns cached under the lowercased table name
					// define the select.
					c2248 = ColumnResolver3.CreateParserWithContext(fetcher.v(tableName.ToLower()), tableName, true, parser.GetStatement()).GetSelect();
				}
				c2265 = new ColumnMetadataResolver(this.connection, c2248, fetcher, c2250);
			} else {
				// Any other statement yields no rows: they are saved under the batch id and an
				// empty result carrying only the affected count is returned.
				this.SaveRows(tbl, columns, p3, p0.GetBatchId());
				p2.oF ( );
				MappedResultSet empty = new MappedResultSet(this.connection, null, null);
				empty.SetRowsAffected(p3);
				empty.BuildColumnInfo(new SqlCollection<SqlColumn>());
				return empty;
			}

			if (prop != null) {
				cursor = new WrappedCursorResultSet(this.connection, c2248, prop);
			} else {
				MappedResultSet mapped = new MappedResultSet(this.connection, c2248, columns);
				bool c1254;

				  // Join naming defaults to unqualified column names with table aliases as
				  // prefixes; qualification applies only to join queries.
				  c1254 = this.connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.ADOOpsFullColumnNameForJoins, false);
				bool c1263;

				  c1263 = this.connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.ADOOpsTableAliasAsPrefix, true);

				mapped.SetTableQualified( c1254);
				mapped.SetUseAlias(c1263);
				mapped.SetQualifyNames(parser.GetStatement() != null && parser.GetStatement().IsJoinQuery());
				cursor = mapped;
			}
									cursor.SetMetadataProvider( c2265);
									cursor.SetRowsAffected(p3);
									cursor.L(this.connection.GetConnectionProperty("ignoretypeerrors"));
									cursor.Initialize(fetcher);
			int pageItemCount = -1;
			// When HasOptionSixteen(p1) holds, paging is limited by MaxCachePageCount, default 5;
			// otherwise the count is -1.
			if (OptionFlags.HasOptionSixteen(p1)) {
				pageItemCount = this.connection.GetDbOptionInt(DbOptions.MaxCachePageCount, 5);
			}
			IResultSet ret = new ResultSetBuilder(this.connection, cursor).WithPaging(p2, pageItemCount).GetResultSet();
			// Registering this instance lets OnNextPage forward page tokens into the cursor.
			ret.AddNextPageWatcher(this);
			return ret;
		}

/// <summary>
/// Returns null unless the statement has a SELECT clause; then the affected count is computed, the
/// last result table's rows are saved under the batch id, and an empty mapped result carries the
/// count.
/// </summary>
private MappedResultSet TryCreateCachedResult(SQLQuery p0, SqlTable p1, IQueryExecutor p2) {
			if (p0 != null && p0.GetQuery() != null && ConnectionHelpers.HasSelectClause(p0.GetQuery().GetStatement())) {
				MappedResultSet c17 = new MappedResultSet(this.connection, null, null);
				int num = p2.CountAffectedRows(this.connection, p0);
				c17.SetRowsAffected(num);
				CachedDataAccess c123 = this.connection.GetLinkedCache().G();
				BatchTable c1238 = c123.S(BulkRowsTable.LastResultTable, false);
				this.SaveRows(p1, c1238.W(), num, p0.GetBatchId());
				return c17;
			}
			return null;
		}

/// <summary>
/// For command type 4, only a three-part name from the original text yields its last name; every
/// other miss gives DUMMY, while a parsed statement's table is returned as is.
/// </summary>
private static SqlTable GetResultTable(SqlParser p0, int p1) {
			if (p1 == 4) {
				SqlTokenizer p2 = new SqlTokenizer(p0.GetOriginal());
				SqlTable sqlTable = SqlTableParser.L(p2);
				if (sqlTable.GetParts().Length >= 3) {
					string name = sqlTable.GetName();
					return SqlTable.CreateBuilder(name).Build();
				}
			} else if (p0.GetStatement() != null) {
				return p0.GetStatement().GetTable();
			}
			return SqlTable.CreateBuilder("DUMMY").Build();
		}

private void SaveRows(SqlTable p0, ItemCollection <IPropertyBag> p1, int p2, string p3) {
			CacheSession insertfile = this.connection.GetCacheSession();
			insertfile.L(p0, p3, p1, p2);
		}

/// <summary>
/// Builds the request, store and cursor, then runs it through RetryingRequest before reading rows.
/// </summary>
protected internal ItemCollection <IPropertyBag> ExecuteRequest(IDataStatement p0, SQLQuery p1, QueryParameterCollection p2, int p3, object flags, PropertyBag p5, int p6, AuthMode p7) {
			ResultBatch p8 = new ResultBatch();
			StatementRequest p9 = new StatementRequest(p0, p1, p2, p3, flags, p6, p7, p5);
			IDocumentStore p10 = this.GetRequestFactory().G(p9, p8);
			IResultCursor p11 = this.CreateRequestCall(p10, flags, p5);
			RetryingRequest p12 = new RetryingRequest(this.connection, p11);
			p12.Execute ( );
			ItemCollection <CodedException> list = p12.GetErrors();
			// Only the first collected error is thrown; the rest are discarded.
			if (list.GetCount() > 0) {
				throw list.ItemAt(0);
			}
			// Rows are read only after the retrying execution reported no errors.
			return p11.ExecuteQuery ( );
		}

/// <summary>
/// Only null falls back to the connection's catalog; an empty string is passed through.
/// </summary>
protected internal string GetCatalogOrDefault(string p0) {
			string result;
			if (p0 == null) {
				result = this.connection.GetCatalogName();
			}
			else {
				result = p0;
			}
			return result;
		}

/// <summary>
/// Only null falls back to the connection's schema; an empty string is passed through.
/// </summary>
protected internal string GetSchemaOrDefault(string p0) {
			string result;
			if (p0 == null) {
				result = this.connection.GetSchemaName();
			}
			else {
				result = p0;
			}
			return result;
		}

protected internal static string CombinePath(string p0, string p1) {
			if (p0.EndsWith("/")) {
				p0 = StringSlicer.n(p0, 0, p0.Length - 1);
			}
			if (p0.EndsWith("db.rsc")) {
				p0 = StringSlicer.n(p0, 0, p0.Length - "db.rsc".Length);
			}
			// A p1 starting with / is appended directly, an empty prefix returns p1 alone, and
			// otherwise one slash is inserted, e.g. "a" and "b.rsd" give "a/b.rsd".
			if (p1.StartsWith("/")) {
				return p0 + p1;
			}
			if (StringHelper.IsNullOrEmpty(p0)) {
				return p1;
			}
			return p0 + "/" + p1;
		}

/// <summary>
/// Keeps a flat key-value list, keys at even indexes: an existing key has its value replaced, a new
/// key appends two items, and a pair with both parts empty is skipped.
/// </summary>
protected internal static void AddPair(ItemCollection<string> p0, string p1, string p2) {
			if (StringHelper.IsNullOrEmpty(p1) && StringHelper.IsNullOrEmpty(p2)) {
				return;
			}
			if (p0 == null) {
				p0 = new ItemCollection <string> ();
			}
			int num = BaseDataAccess2.FindPairIndex(p0, p1);
			if (num > -1) {
				p0.SetAt(num + 1, p2);
			}
			else {
				p0.Add(p1);
				p0.Add(p2);
			}
		}

/// <summary>
/// Scans only even indexes and compares ignoring case, e.g. ["A","1","b","2"] with "B" returns 2;
/// -1 means absent.
/// </summary>
protected internal static int FindPairIndex(ItemCollection<string> p0, string p1) {
			int num = p0.GetCount();
			for (int i = 0; i < num; i += 2) {
				string text = p0.ItemAt(i);
				if (p1.Equals(text, StringComparison.OrdinalIgnoreCase)) {
					return i;
				}
			}
			return -1;
		}

public virtual IResultCursor CreateRequestCall(IDocumentStore p0, object p1, PropertyBag p2) {
			return new ProviderIterator(this.GetRequestFactory(), p0, p1, p2);
		}

internal virtual IResultCursor CreateCall(IDocumentStore p0, object p1, SQLQuery p2, PropertyBag p3, IRequestHandler p4) {
			IResultCursor result;
			// UseNewHttpApi defaults to false, which selects QueryIterator.
			if (this.connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.UseNewHttpApi, false)) {
				result = new NewApiHttpCall(this.GetRequestFactory(), p0, p1, p3, p4);
			}
			else {
				result = new QueryIterator(this.GetRequestFactory(), p0, p1, p3, p2, p4);
			}
			return result;
		}

internal IPageReader CreateResultSource(int p0, StatementRequest p1) {
			// The sequential flag builds a server-paged source with no ResultBatch; otherwise a
			// client-paged source collects into a fresh batch.
			if ((p0 & PagingMode.FlagSequential) > 0) {
				IDocumentStore p2 = this.GetRequestFactory().G(p1, null);
				return new ServerPagedSource(this, this.connection, p2, p1.W(), p1.P(), p1.I(), p1.L(), p1.S());
			}
			ResultBatch p3 = new ResultBatch();
			IDocumentStore p4 = this.GetRequestFactory().G(p1, p3);
			return new ClientPagedSource(this, this.connection, p4, p1.W(), p1.P(), p1.I(), p1.L(), p1.S());
		}

/// <summary>
/// A configured PageProviderFactory type wins; otherwise PagingMode flags are tested in order:
/// prefetch, client paging, buffered, then the sequential check in CreateResultSource.
/// </summary>
public IPageReader CreatePagedResultSet(IDataStatement p0, SQLQuery p1, QueryParameterCollection p2, int p3, int p4, string p5, PropertyBag p6) {
			StatementRequest p7 = new StatementRequest(p0, p1, p2, p3, p5, p4, (AuthMode)2, p6);

			IPageReader result;
			try {
				System.Type pageProviderFactory = (Type) this.connection.GetDbOptionValue(EvdeFen.Sql.DbOptions.PageProviderFactory);
				IExecutor c2618 = ((pageProviderFactory != null) ? ((IExecutor)System.Activator.CreateInstance(pageProviderFactory)) : null);
				if (c2618 != null) {
					IDocumentStore p9 = this.GetRequestFactory().G(p7, new ResultBatch());
					result = c2618.M(this, this.connection, p9, p7.W(), p7.P(), p7.I(), p7.L(), p7.S());
					return result;
				}
			}
			catch (System.Exception p8) {
				// Failures from the factory or its M are swallowed, falling back to the built-in
				// modes, unless IsFatalForMetadata2 marks them; those are rethrown through
				// ToOmException.
				if (DriverErrors.IsFatalForMetadata2(p8)) {
					throw DriverErrors.ToOmException(p8);
				}
			}
			PagingMode c2151 = (PagingMode)this.connection.GetDbOptionObject(EvdeFen.Sql.DbOptions.PagingMode, PagingMode.NoneMode);
			int c2163 = c2151.ResolveFlags(this.connection, p0);
			if ((c2163 & PagingMode.FlagPrefetch) > 0) {
				ResultBatch p10 = new ResultBatch();
				IDocumentStore p11 = this.GetRequestFactory().G(p7, p10);
				return new BufferedPageReader(this, this.connection, p11, p7.W(), p7.P(), p7.I(), p7.L(), p7.S());
			}
			if ((c2163 & PagingMode.FlagClientPaging) > 0) {
				// Client paging combines a client-paged and a server-paged source, built on
				// separate stores for the same request, in a DuplicateFilteringReader.
				PageProviderBase c13 = (PageProviderBase)this.CreateResultSource(PagingMode.FlagNone, p7);

				IDocumentStore p13 = this.GetRequestFactory().G(p7, null);
				PageProviderBase c204 = new ServerPagedSource(this, this.connection, p13, p7.W(), p7.P(), p7.I(), p7.L(), p7.S());

				return new DuplicateFilteringReader ( this.connection, c13, c204);
			}
			if ((c2163 & PagingMode.FlagBuffered) > 0) {
				ResultBatch p14 = new ResultBatch();
				IDocumentStore p15 = this.GetRequestFactory().G(p7, p14);
				// Buffered raw execution needs a ClientPagedSource so WrapResultSet can open
				// multiple results; other buffered queries use PagedDataReader.
				if (ConnectionHelpers.RequiresRawExecution(p1, this.connection)) {
					return new ClientPagedSource(this, this.connection, p15, p7.W(), p7.P(), p7.I(), p7.L(), p7.S());
				}
				return new PagedDataReader(this, this.connection, p15, p7.W(), p7.P(), p7.I(), p7.L(), p7.S());
			}
			return this.CreateResultSource(c2163, p7);
		}

/// <summary>
/// A configured AffectedRowsTracker type is used when it can be instantiated; any failure is
/// ignored and ResultRowCounter is used instead.
/// </summary>
private IQueryExecutor CreateAffectedRowsTracker() {
			IQueryExecutor result;
			try {
				System.Type fK = (System.Type)this.connection.GetDbOptionValue(EvdeFen.Sql.DbOptions.AffectedRowsTracker);
				if (fK != (System.Type)null) {
					result = (IQueryExecutor)System.Activator.CreateInstance(fK);
					return result;
				}
			}
			catch (System.Exception) {
			}
			result = new ResultRowCounter();
			return result;
		}

public CacheStore GetRequestFactory() {
			if (this.cacheStore == null) {
				this.cacheStore = new CacheStore(this.context, this);
			}
			return this.cacheStore;
		}

private void AddParameter(PropertyBag p0, object p1, SpParameterInfo p2, ValueConverter2 p3, ValueConverter2 p4) {
			this.AddNamedParameter(p0, (string)null, p1, p2, p3, p4);
		}

private void AddNamedParameter(PropertyBag p0, string p1, object p2, SpParameterInfo p3, ValueConverter2 p4, ValueConverter2 p5) {
			// Null values add no entry, so the parameter is left out rather than sent empty.
			if (p2 == null) {
				return;
			}
			string empty = null;
			// Without metadata the value uses data type 16 and scale 0, and the explicit name p1
			// is kept.
			int num = 16;
			string p6 = p1;
			int num2 = 0;
			if (p3 != null) {
				num = p3.GetDataType();
				num2 = p3.GetScale();
				if (p1 == null) {
					p6 = p3.GetParameterName();
				}
			}
			if (p2 is string) {
				// Strings of data type 6, 7, 8 or 15 are converted by p5 and reformatted by p4; a
				// null conversion keeps the original text.
				if (7 == num || 8 == num || 15 == num || 6 == num) {
					try {
						object obj = p5.ConvertToObject(p2, num, num2);
						if (obj != null) {
							empty = p4.ConvertToString(obj);
						} else {
							empty = (string)p2;
						}
					}
					catch (Exception) {
						throw;
					}
				} else {
					empty = (string)p2;
				}
				p0.H(p6, empty);
			} else if (p2 is IPropertyBag) {
				IPropertyBag jSON = (IPropertyBag)p2;
				// A property-bag value is spread over keys p6#1, p6#2 and onward, one per index
				// below jN("array_value"); three items named ids give ids#1 to ids#3.
				int length = jSON.jN("array_value");
				for (int i = 0; i < length; i++) {
					p0.H(p6 + "#" + (i + 1), jSON.Mi("array_value", i));
				}
			} else if (p2 is ByteStream || p2 is IByteSink) {
				p0.H(p6, p2);
			} else {
				empty = p4.ConvertToString(p2);
				p0.H(p6, empty);
			}
		}

/// <summary>
/// Null means no parameter of that name; BindParameters treats it as missing metadata, or as an
/// error for CALL arguments.
/// </summary>
private SpParameterInfo FindParameter(ProcedureParameterCollection p0, string p1) {
			int p2 = p0.IndexOfParameter(p1);
			return (p2 > -1) ? p0.GetItemAt(p2) : null;
		}

#endregion Other
    /// <summary>
    /// One shared lock named GenerateSchemaFiles, used by every instance whose GetSchemaFiles takes
    /// the static branch.
    /// </summary>
    public static NamedLock defaultSchemaFiles = new NamedLock(1, "GenerateSchemaFiles");
  }
}
