/*
 * Runs a stored procedure call and prepares its parameters. LoadParameters pulls parameter
 * metadata for the procedure, chooses an overload, and pairs each parameter expression in the
 * parsed call with its metadata entry. It keeps four aligned collections, and the four public
 * getters fill them lazily. NormalizeStatement can rewrite SP or EXEC syntax into a CALL statement
 * built from those parameters. OpenResultSet binds the parameters and then runs one of two paths:
 * a script path for a fixed list of procedure names, or the data-access path. After a configured
 * create-schema procedure it also resets the schema cache.
 */
using EvdeFen.Sql;
using System;
using System.Collections.Generic;

namespace SqlNormalization
{
    internal class StoredProcedureQuery : StatementBase
    {
        /// <summary>
        /// Full metadata for the chosen overload, including parameter types outside 1, 2 and 4. Any
        /// "*" entry of type 1 is removed. Set first in LoadParameters, so a non-null value means
        /// loading is done.
        /// </summary>
        protected internal ProcedureParameterCollection ParameterInfos;
        /// <summary>
        /// Only the metadata entries with type 1, 2 or 4, in metadata order. Positional binding
        /// indexes into this list.
        /// </summary>
        protected internal ProcedureParameterCollection ProcedureParameters;
        /// <summary>
        /// Metadata entries matched to the call's parameter expressions. Index i pairs with
        /// BoundValues[i], and FindBoundParameter and NormalizeStatement both depend on that
        /// pairing.
        /// </summary>
        protected internal ProcedureParameterCollection BoundParameters;
        protected internal ItemCollection<SqlValueExpression> BoundValues;
        /// <summary>
        /// Cached by GetProcedureTable, so the name is parsed once per instance.
        /// </summary>
        private SqlTable procedureTable;
        private bool initialized;
        protected internal bool HasWildcard;
        /// <summary>
        /// -1 means not computed yet. 0 means a name in LicenseProcedures (script path). 1 means a
        /// normal procedure.
        /// </summary>
        private int procedureKind;
        private bool skipMetadata;

        public StoredProcedureQuery()
        {
            this.procedureKind = -1;
            this.skipMetadata = false;
            this.initialized = false;
        }

        /// <summary>
        /// Returns ParameterInfos, loading metadata on first use. The other three getters follow
        /// the same pattern, and because LoadParameters sets all four collections, one load serves
        /// them all.
        /// </summary>
        public ProcedureParameterCollection IsCancelledState()
        {
            if (this.ParameterInfos == null)
                this.LoadParameters();
            return this.ParameterInfos;
        }

        public ProcedureParameterCollection GetExecutionFlags()
        {
            if (this.ProcedureParameters == null)
                this.LoadParameters();
            return this.ProcedureParameters;
        }

        public ProcedureParameterCollection GetBoundParameterInfos()
        {
            if (this.BoundParameters == null)
                this.LoadParameters();
            return this.BoundParameters;
        }

        public ItemCollection<SqlValueExpression> GetAttempt()
        {
            if (this.BoundValues == null)
                this.LoadParameters();
            return this.BoundValues;
        }

        public bool IsWildcard()
        {
            return this.HasWildcard;
        }

        /// <summary>
        /// Binding has to run before execution so that parameter names match the metadata names the
        /// data source expects.
        /// </summary>
        public override IResultSet OpenResultSet()
        {
            this.BindParameters2();
            IResultSet resultSet;
            if (0 == this.GetProcedureKind())
            {
                resultSet = this.ExecuteScriptProcedure();
            }
            else
            {
                IDataAccess source = this.GetDataAccess();
                // The statement is built only once and reused on later executions unless the
                // prepared query is missing.
                if (this.CurrentStatement == null || this.PreparedQuery == null)
                {
                    SQLQuery query = new SQLQuery(this.Parser, base.GetAttempt(), (string)null, (string)null);
                    this.CurrentStatement = this.CreateStatement2(source, query);
                    if (this.CurrentStatement is DataStatementBase)
                        ((DataStatementBase)this.CurrentStatement).SetHandle(this);
                }
                // The settings map may be null, so an empty one is installed before the two
                // entries below are written into it.
                KeyedMap<string, object> settings = this.CurrentStatement.GetQuery().GetSettings();
                this.CurrentStatement.GetQuery().SetSettings(settings == null ? new KeyedMap<string, object>() : settings);
                this.CurrentStatement.GetQuery().GetSettings().v("SpName", (object)this.GetProcedureTable());
                this.CurrentStatement.GetQuery().GetSettings().v("DataMetadata", (object)this.GetMetadata());
                // A null result means the data source could not find the procedure, which is
                // reported as a "not found" error using the original SQL text.
                resultSet = source.ExecuteQuery(this.CurrentStatement, this.Parameters, base.GetExecutionFlags());
                if (resultSet == null)
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The \"{0}\" Stored Procedure is not found.", new object[1]
                    {
                        (object) this.Parser.GetOriginal()
                    });
            }
            // The cache reset is best-effort. A failure is logged and swallowed, so the
            // procedure's result set is still returned.
            if (this.IsCreateSchemaProcedure())
            {
                try
                {
                    this.ResetSchemaCache();
                }
                catch (Exception ex)
                {
                    this.Connection.bl(3, LogModule.MetaCache, "Resetting cache in CREATE SCHEMA procedure is failed. Error: " + StringHelper.GetMessage(ex), new object[0]);
                }
            }
            return resultSet;
        }

        /// <summary>
        /// In pass-through mode, EXECUTE is added as an option under ConnectionPermissions.S on top
        /// of the base behaviour.
        /// </summary>
        public override void ApplyPassThrough()
        {
            base.ApplyPassThrough();
            if (!this.AllowPassThrough)
                return;
            this.SetOption(ConnectionPermissions.S, "EXECUTE");
        }

        public override void NormalizeStatement()
        {
            // Pass-through statements are sent unchanged, so no rewriting or renaming happens
            // here.
            if (this.IsPassThrough())
                return;
            SqlCallSPStatement callSpStatement1 = (SqlCallSPStatement) null;
            // The rewrite depends on the statement type. SP syntax is rebuilt from the bound query
            // parameters, and EXEC syntax is rebuilt from its own columns. Both take their
            // parameter order from the metadata.
            if (this.Connection.Dh(DbOptions.RebuildSPIntoCall, false) && this.Parser.GetStatementType() == StatementType.SP)
                callSpStatement1 = StoredProcedureQuery.BuildCallStatement(this.Connection.po(), this.GetProcedureTable(), this.IsCancelledState(), this.Parameters);
            else if (this.Connection.Dh(DbOptions.RebuildExecIntoCall, false) && this.Parser.GetStatementType() == StatementType.EXEC)
                callSpStatement1 = StoredProcedureQuery.BuildCallFromExec(this.Connection.po(), this.GetProcedureTable(), this.IsCancelledState(), this.Parser.GetExec());
            if (callSpStatement1 != null)
            {
                // The original text is kept, but the parser now carries the CALL statement. An
                // already-created statement is pointed at the new parser so it runs the rewritten
                // form.
                this.Parser = new SqlParser(this.Parser.GetOriginal(), (SqlStatement)callSpStatement1, StatementType.CALL);
                if (this.CurrentStatement != null)
                    this.CurrentStatement.GetQuery().SetQuery(this.Parser);
            }
            this.GetConnection();
            SqlStatement statement = this.Parser.GetStatement();
            if (!(statement is SqlCallSPStatement))
                return;
            ProcedureParameterCollection boundParameters = this.GetBoundParameterInfos();
            ItemCollection<SqlValueExpression> boundValues = this.GetAttempt();
            SqlCollection<SqlValueExpression> parameterList = this.Parser.GetStatement().GetParameterList();
            // Each parameter expression that was bound to metadata is replaced by a clone named
            // after the metadata parameter with an "@" prefix. For example, a bound name "id"
            // becomes "@id", and "@id" stays as is.
            for (int index = 0; index < parameterList.Size(); ++index)
            {
                SqlValueExpression sqlValueExpression = parameterList.Get(index);
                int num = boundValues.IndexOf(sqlValueExpression);
                if (num > -1)
                {
                    string s = boundParameters.ParameterNameAt(num);
                    if (s.StartsWith("@"))
                        parameterList.Set(index, sqlValueExpression.Clone(s));
                    else
                        parameterList.Set(index, sqlValueExpression.Clone("@" + s));
                }
            }
        }

        /// <summary>
        /// Script procedures (kind 0) are never retried. All other procedures use the base retry
        /// count.
        /// </summary>
        public override int GetRetryCount()
        {
            if (0 == this.GetProcedureKind())
                return 0;
            return base.GetRetryCount();
        }

        /// <summary>
        /// One-shot initialization guard. The finally block sets the flag even when the
        /// pass-through check returns early, so later calls return at once.
        /// </summary>
        protected internal void GetConnection()
        {
            if (this.initialized)
                return;
            try
            {
                if (this.IsPassThrough())
                    return;
            }
            finally
            {
                this.initialized = true;
            }
        }

        /// <summary>
        /// Resolves the procedure's catalog, schema and name. The result is cached, and every other
        /// method reads the procedure name from here.
        /// </summary>
        protected internal virtual SqlTable GetProcedureTable()
        {
            if (this.procedureTable != null)
                return this.procedureTable;
            SqlTable sqlTable;
            // When the parser recognised a callable statement, the table comes from it. Otherwise
            // the original text is parsed for a name, using one of two parsers chosen by the
            // UseStoredProcedureIdentifiers check.
            if (this.Parser.GetCallable() != null)
            {
                sqlTable = this.Parser.GetStatement().GetTable();
            }
            else
            {
                string original = this.Parser.GetOriginal();
                try
                {
                    if (this.Connection.EL(DbOptions.UseStoredProcedureIdentifiers))
                    {
                        ItemCollection<string> ret = SqlTableParser.x(new SqlTokenizer(original));
                        sqlTable = SqlTableParser.t(ret);
                    }
                    else
                    {
                        SqlTable ret = SqlTableParser.L(new SqlTokenizer(original));
                        // Only catalog, schema and name are copied into a fresh table object.
                        sqlTable = SqlTable.CreateBuilder(ret.GetCatalog(), ret.GetSchema(), ret.GetName()).Build();
                    }
                }
                catch (Exception)
                {
                    // If parsing fails for any reason, the whole original text becomes the
                    // procedure name, so this method does not throw on unparsable text.
                    sqlTable = SqlTable.CreateBuilder(original).Build();
                }
            }
            return this.procedureTable = sqlTable;
        }

        /// <summary>
        /// Renames each query parameter to its metadata name, then binds values into the parsed
        /// statement. Names starting with "?" are looked up among the bound metadata. Other names
        /// are matched against the call's parameter expressions, which requires a parsed statement.
        /// </summary>
        protected internal virtual void BindParameters2()
        {
            if (this.IsPassThrough())
                return;
            SqlStatement statement = this.Parser.GetStatement();
            if (this.Parameters != null)
            {
                for (int index = 0; index < this.Parameters.Size(); ++index)
                {
                    QueryParameter queryParameter = this.Parameters.Get(index);
                    // A null entry stops binding with an error that reports its index.
                    if (queryParameter == null)
                        throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unable to bind the parameter: {0}.", (object)index);
                    string name = queryParameter.GetName();
                    SpParameterInfo SpParameterInfo;
                    if (name != null && name.StartsWith("?"))
                        SpParameterInfo = this.FindMetadataParameter(name, 1);
                    else if (statement != null)
                        SpParameterInfo = this.FindBoundParameter(name, 0);
                    else
                        SpParameterInfo = (SpParameterInfo)null;
                    // If no match is found, the query parameter keeps its own name.
                    if (SpParameterInfo != null)
                        queryParameter.SetName(SpParameterInfo.GetParameterName());
                }
                if (this.Parser.GetStatement() != null)
                    this.BindParameterValues(this.Parser, this.Parameters, this.Connection.wM());
            }
        }

        /// <summary>
        /// Searches all metadata (ParameterInfos), including non-input types, so the caller can
        /// reject or filter by type afterwards. Returns the first match or null.
        /// </summary>
        protected internal SpParameterInfo FindParameterByName(string name, int mode)
        {
            ProcedureParameterCollection parameterInfos = this.IsCancelledState();
            for (int index = 0; index < parameterInfos.GetCount(); ++index)
            {
                SpParameterInfo SpParameterInfo = ((ColumnCollectionBase<SpParameterInfo>)parameterInfos).GetItemAt(index);
                if (StringHelper.W(SpParameterInfo.GetParameterName(), 0, name, mode))
                    return SpParameterInfo;
            }
            return (SpParameterInfo)null;
        }

        /// <summary>
        /// Matches the name against the call's parameter expressions. It then returns the
        /// BoundParameters entry at the same index, which relies on BoundValues and BoundParameters
        /// being aligned.
        /// </summary>
        protected internal SpParameterInfo FindBoundParameter(string name, int mode)
        {
            ItemCollection<SqlValueExpression> boundValues = this.GetAttempt();
            for (int index = 0; index < boundValues.GetCount(); ++index)
            {
                SqlValueExpression sqlValueExpression = boundValues.ItemAt(index);
                if (StringHelper.W(sqlValueExpression.GetParameterName(), 1, name, mode))
                {
                    ProcedureParameterCollection boundParameters = this.GetBoundParameterInfos();
                    // This bound check returns null instead of throwing when the two lists differ
                    // in length.
                    if (index < boundParameters.GetCount())
                        return ((ColumnCollectionBase<SpParameterInfo>)boundParameters).GetItemAt(index);
                }
            }
            return (SpParameterInfo)null;
        }

        /// <summary>
        /// Like FindParameterByName, but this one is limited to parameters actually bound to the
        /// call.
        /// </summary>
        protected internal SpParameterInfo FindMetadataParameter(string name, int mode)
        {
            ProcedureParameterCollection boundParameters = this.GetBoundParameterInfos();
            for (int index = 0; index < boundParameters.GetCount(); ++index)
            {
                SpParameterInfo SpParameterInfo = ((ColumnCollectionBase<SpParameterInfo>)boundParameters).GetItemAt(index);
                if (StringHelper.W(SpParameterInfo.GetParameterName(), 0, name, mode))
                    return SpParameterInfo;
            }
            return (SpParameterInfo)null;
        }

        /// <summary>
        /// True when the procedure name matches an entry in the CreateSchemaProcedures option. Each
        /// entry is compared after a trailing ".rsb" is removed, so "x.rsb" in the option matches
        /// procedure "x".
        /// </summary>
        private bool IsCreateSchemaProcedure()
        {
            string[] strArray = (string[])this.Session.GetDbOption(DbOptions.CreateSchemaProcedures);
            if (strArray != null)
            {
                SqlTable spTable = this.GetProcedureTable();
                if (spTable != null && spTable.GetName() != null)
                {
                    for (int index = 0; index < strArray.Length; ++index)
                    {
                        if (StringHelper.IsKeyMatch(spTable.GetName(), StoredProcedureQuery.TrimScriptExtension(strArray[index])))
                            return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Computed once. The default is 1, and the kind becomes 0 if the procedure name matches
        /// any LicenseProcedures entry.
        /// </summary>
        private int GetProcedureKind()
        {
            if (-1 == this.procedureKind)
            {
                this.procedureKind = 1;
                SqlTable sqlTable = this.GetProcedureTable();
                if (sqlTable != null)
                {
                    foreach (string strB in StoredProcedureQuery.LicenseProcedures)
                    {
                        if (StringHelper.IsKeyMatch(strB, sqlTable.GetName()))
                            this.procedureKind = 0;
                    }
                }
            }
            return this.procedureKind;
        }

        /// <summary>
        /// Script path. It looks up "&lt;name&gt;.rsb" in the CacheStore and fails if no descriptor
        /// is found. It passes the parameters as lowercase-name to string-value pairs, and returns
        /// an empty result set with no columns.
        /// </summary>
        private IResultSet ExecuteScriptProcedure()
        {
            SqlTable sqlTable = this.GetProcedureTable();
            CacheStore store = new CacheStore(this.Connection, (IStatement)null);
            ObjectDescriptor rsb = store.e(sqlTable.GetName() + ".rsb", CacheStore.E);
            if (rsb == null)
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The procedure '{0}' does not exist.", (object)sqlTable.GetName());
            PropertyBag values = new PropertyBag();
            if (this.Parameters != null)
            {
                int num = this.Parameters.Size();
                for (int index = 0; index < num; ++index)
                {
                    QueryParameter queryParameter = this.Parameters.Get(index);
                    // Keys are lowercased, so parameters whose names differ only in case share one
                    // entry.
                    values.H(queryParameter.GetName().ToLower(), queryParameter.GetValueAsString());
                }
            }
            ResultBatch batch = new ResultBatch();
            IDocumentStore document = store.G(StatementRequest.A(sqlTable.GetName(), values), batch);
            store.c(document, rsb);
            return new ResultSetBuilder(this.Connection, (IStatement)null).WithColumns(new ColumnInfo[0], new ItemList2<DataTypeList>()).GetResultSet();
        }

        /// <summary>
        /// Fills ParameterInfos, ProcedureParameters, BoundParameters and BoundValues. In
        /// pass-through mode the bound metadata comes from the prepared result and the other three
        /// collections are left empty. Otherwise it reads procedure metadata, picks an overload,
        /// and pairs each call parameter with metadata either by position or by name.
        /// </summary>
        protected internal virtual void LoadParameters()
        {
            this.GetConnection();

            // Loading has already happened. This check stops the lazy getters from reloading.
            if (this.ParameterInfos != null)
                return;

            if (this.IsPassThrough())
            {
                this.BoundParameters = new ProcedureParameterCollection();
                int num1 = 1;
                if (this.GetPreparedResult() != null)
                {
                    foreach (PreparedParameterInfo preparedParameterInfo in this.GetPreparedResult().GetParameters())
                    {
                        // Ordinals start at 1 and follow the order of the prepared parameters.
                        SpParameterInfo SpParameterInfo = new SpParameterInfo(num1++, preparedParameterInfo.Name, "", "", "", preparedParameterInfo.Name, preparedParameterInfo.Mode, preparedParameterInfo.Type, preparedParameterInfo.Size, preparedParameterInfo.Precision, preparedParameterInfo.Scale, preparedParameterInfo.IsNullable, false, (string)null, (string)null, (IList<string>)null);
                        this.BoundParameters.AddItem(SpParameterInfo);
                    }
                }

                this.ParameterInfos = new ProcedureParameterCollection();
                this.ProcedureParameters = new ProcedureParameterCollection();
                this.BoundValues = new ItemCollection<SqlValueExpression>();
            }
            else
            {
                try
                {
                    SqlTable sqlTable = this.GetProcedureTable();
                    string strCatalog = sqlTable.GetCatalog();
                    string strSchema = sqlTable.GetSchema();
                    string strName = sqlTable.GetName();

                    if (!this.skipMetadata)
                    {
                        this.ParameterInfos = new ProcedureParameterCollection(this.GetMetadata().GetProcedureParameterMetadata(strCatalog, strSchema, strName));
                        // This step has to come before filtering, because overloads are grouped by
                        // specific name across all metadata rows.
                        this.ParameterInfos = this.SelectOverload(this.ParameterInfos);
                        this.ProcedureParameters = new ProcedureParameterCollection();
                        if (this.ParameterInfos != null)
                        {
                            foreach (SpParameterInfo SpParameterInfo in this.ParameterInfos.H())
                            {
                                // A "*" parameter of type 1 is not a real argument. It sets
                                // HasWildcard and is dropped from ParameterInfos, so it is never
                                // bound.
                                if ("*".Equals(SpParameterInfo.GetParameterName()) && SpParameterInfo.GetParamType() == 1)
                                {
                                    this.HasWildcard = true;
                                    this.ParameterInfos.RemoveItem(SpParameterInfo);
                                }
                                else if (SpParameterInfo.GetParamType() == 1 || SpParameterInfo.GetParamType() == 4 || SpParameterInfo.GetParamType() == 2)
                                {
                                    this.ProcedureParameters.AddItem(SpParameterInfo);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any metadata failure is converted to a driver exception tagged with the
                    // statement error source.
                    throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.STMT);
                }

                // EXEC statements skip this pairing, because their columns are handled by
                // BuildCallFromExec instead.
                if (this.Parser != null && this.Parser.GetStatement() != null && this.Parser.GetStatementType() != StatementType.EXEC)
                {
                    int named = this.ProcedureParameters.GetCount();
                    SqlCollection<SqlValueExpression> parameterList = this.Parser.GetStatement().GetParameterList();
                    this.BoundParameters = new ProcedureParameterCollection();
                    this.BoundValues = new ItemCollection<SqlValueExpression>(named);
                    bool flag = false;
                    // Positional mode is used when the call has no parameters or any anonymous
                    // parameter. Otherwise every parameter is matched by name.
                    if (parameterList.Count == 0)
                    {
                        flag = true;
                    }
                    else
                    {
                        for (int index = 0; index < parameterList.Count; ++index)
                        {
                            if (parameterList.Get(index).IsAnonymousParameter())
                            {
                                flag = true;
                                break;
                            }
                        }
                    }
                    if (flag)
                    {
                        // Positional mode walks the metadata list. Slot i is bound only if the
                        // call's expression i is a parameter, so literals take a slot but are not
                        // bound. Missing trailing slots must be optional or have a default. For
                        // example, with 3 metadata entries and "(?, 5)", only the first is bound,
                        // and the third must not be required.
                        for (int index = 0; index < named; ++index)
                        {
                            if (index < parameterList.Size())
                            {
                                SqlValueExpression sqlValueExpression = parameterList.Get(index);
                                if (sqlValueExpression != null && sqlValueExpression.IsParameter())
                                {
                                    SpParameterInfo paramInfoAt = ((ColumnCollectionBase<SpParameterInfo>)this.ProcedureParameters).GetItemAt(index);
                                    this.BoundParameters.AddItem(paramInfoAt);
                                    this.BoundValues.Add(sqlValueExpression);
                                }
                            }
                            else
                            {
                                SpParameterInfo namedParamInfoAt = ((ColumnCollectionBase<SpParameterInfo>)this.ProcedureParameters).GetItemAt(index);
                                if (namedParamInfoAt.GetIsRequired() && namedParamInfoAt.GetExtraInfo("default") == null)
                                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The number of parameters specified does not match the number of required parameters to execute this procedure.", new object[0]);
                            }
                        }
                    }
                    else
                    {
                        for (int index = 0; index < parameterList.Count; ++index)
                        {
                            SqlValueExpression sqlValueExpression = parameterList.Get(index);
                            if (sqlValueExpression != null && sqlValueExpression.IsParameter())
                            {
                                // Named mode: an unknown name is an error. A known name is bound
                                // only if its type is 1, 2 or 4, and other types are skipped
                                // without error.
                                SpParameterInfo spParameterInfo = this.FindParameterByName(sqlValueExpression.GetParameterName(), 1);
                                if (spParameterInfo == null)
                                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Unable to bind the parameter: {0}.", (object)sqlValueExpression.GetParameterName());
                                switch (spParameterInfo.GetParamType())
                                {
                                    case 1:
                                    case 2:
                                    case 4:
                                        this.BoundParameters.AddItem(spParameterInfo);
                                        this.BoundValues.Add(sqlValueExpression);
                                        continue;
                                    default:
                                        continue;
                                }
                            }
                        }
                    }
                }
                else
                {
                    // For EXEC, all input-type metadata counts as bound, but no expressions are
                    // paired, so FindBoundParameter finds nothing.
                    this.BoundParameters = this.ProcedureParameters;
                    this.BoundValues = new ItemCollection<SqlValueExpression>();
                }
            }
        }

        /// <summary>
        /// Pass-through needs both the AllowQueryPassThroughForSP check and the "QueryPassthrough"
        /// check to be true.
        /// </summary>
        private bool IsPassThrough()
        {
            return this.Connection.Dh(DbOptions.AllowQueryPassThroughForSP, false) && this.Connection.Dj("QueryPassthrough", false);
        }

        /// <summary>
        /// Groups consecutive metadata rows by specific name into overloads. Rows of type 0, 5 or 3
        /// are left out of the group but still start or continue it. With one group, the input is
        /// returned unchanged. Otherwise the first overload whose size equals the call's parameter
        /// count is chosen. For example, rows A(1), A(4), B(1) form [A, A] and [B], and a
        /// one-argument call picks B.
        /// </summary>
        private ProcedureParameterCollection SelectOverload(ProcedureParameterCollection parameterInfos)
        {
            ItemCollection<SpParameterInfo> allParameters = parameterInfos.GetItems();
            ItemCollection<ItemCollection<SpParameterInfo>> overloads = new ItemCollection<ItemCollection<SpParameterInfo>>();
            ItemCollection<SpParameterInfo> currentOverload = (ItemCollection<SpParameterInfo>)null;
            string str = (string)null;
            for (int index = 0; index < allParameters.GetCount(); ++index)
            {
                SpParameterInfo SpParameterInfo = allParameters.ItemAt(index);
                bool flag = SpParameterInfo.GetParamType() == 0 || SpParameterInfo.GetParamType() == 5 || SpParameterInfo.GetParamType() == 3;
                if (index > 0 && StringHelper.IsKeyMatch(str, SpParameterInfo.GetSpecificName()))
                {
                    if (!flag)
                        currentOverload.Add(SpParameterInfo);
                }
                else
                {
                    str = SpParameterInfo.GetSpecificName();
                    currentOverload = new ItemCollection<SpParameterInfo>(allParameters.GetCount());
                    if (!flag)
                        currentOverload.Add(SpParameterInfo);
                    overloads.Add(currentOverload);
                }
            }
            // Returning the original collection here keeps rows of types 0, 5 and 3 for the
            // single-overload case.
            if (overloads.GetCount() <= 1)
                return parameterInfos;
            SqlCollection<SqlValueExpression> parameterList = this.Parser.GetStatement().GetParameterList();
            for (int index = 0; index < overloads.GetCount(); ++index)
            {
                ItemCollection<SpParameterInfo> overload = overloads.ItemAt(index);
                if (parameterList.Size() == overload.GetCount())
                    return new ProcedureParameterCollection(overload.ToArray());
            }
            // No overload has a matching arity, so the call cannot be resolved.
            throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The number of parameters specified does not match the number of required parameters to execute this procedure.", new object[0]);
        }

        private static string TrimScriptExtension(string name)
        {
            // name.Length - 4 is the length of ".rsb". For example, "proc.rsb" gives "proc".
            if (StringHelper.QQ(name, ".rsb", true))
                return StringSlicer.n(name, 0, name.Length - 4);
            return name;
        }

        /// <summary>
        /// Builds a CALL from query parameters. Each non-null parameter becomes an expression keyed
        /// by its lowercased name. BuildCallFromMap then orders them by metadata and fills any gaps
        /// with NULL. A null collection produces a call with all inputs set to NULL.
        /// </summary>
        public static SqlCallSPStatement BuildCallStatement(
          Dialect dialect,
          SqlTable table,
          ProcedureParameterCollection parameterInfos,
          QueryParameterCollection parameters)
        {
            KeyedMap<string, SqlValueExpression> values = new KeyedMap<string, SqlValueExpression>();
            if (parameters == null)
                return StoredProcedureQuery.BuildCallFromMap(dialect, table, parameterInfos, values);
            SqlCollectionEnum<QueryParameter> queryParameterCollectionEnum = parameters.GetEnumerator();
            try
            {
                while (queryParameterCollectionEnum.MoveNext())
                {
                    QueryParameter current = queryParameterCollectionEnum.Current;
                    if (current == null)
                        continue;
                    string name = current.GetName();
                    values.v(name.ToLower(), new SqlValueExpression(name));
                }
            }
            finally
            {
                ((IDisposable)queryParameterCollectionEnum)?.Dispose();
            }
            return StoredProcedureQuery.BuildCallFromMap(dialect, table, parameterInfos, values);
        }

        public static SqlCallSPStatement BuildCallFromExec(
          Dialect dialect,
          SqlTable table,
          ProcedureParameterCollection parameterInfos,
          SqlExecStatement execStatement)
        {
            SqlCollection<SqlColumn> columns = execStatement.GetColumns();
            bool flag = false;
            if (columns.Size() == 0)
            {
                flag = true;
            }
            else
            {
                SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)columns.Get(0);
                flag = StringHelper.IsNullOrEmpty(sqlGeneralColumn.GetColumnName());
            }
            if (flag)
                return StoredProcedureQuery.BuildPositionalCall(dialect, table, parameterInfos, columns);
            KeyedMap<string, SqlValueExpression> values = new KeyedMap<string, SqlValueExpression>();
            SqlCollectionEnum<SqlColumn> sqlCollectionEnum = columns.GetEnumerator();
            try
            {
                while (sqlCollectionEnum.MoveNext())
                {
                    SqlColumn current = sqlCollectionEnum.Current;
                    // Once the first column is named, any unnamed column is rejected as mixing
                    // named and positional styles.
                    if (StringHelper.IsNullOrEmpty(current.GetColumnName()))
                        throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Error converting EXEC query to CALL syntax: {0}", (object)"Cannot mix named and positional EXEC parameters");
                    string name = current.GetColumnName().ToLower();
                    if (name.StartsWith("@"))
                        name = StringSlicer.n(name, 1);
                    SqlValueExpression sqlValueExpression = (SqlValueExpression)current.GetValueExpr();
                    values.v(name, sqlValueExpression);
                }
            }
            finally
            {
                ((IDisposable)sqlCollectionEnum)?.Dispose();
            }
            return StoredProcedureQuery.BuildCallFromMap(dialect, table, parameterInfos, values);
        }

        /// <summary>
        /// Builds the parameter list in metadata order using only input types 1, 2 and 4. Each slot
        /// takes the expression whose key equals the lowercased metadata name, or a NULL literal if
        /// there is none. Entries whose names match no metadata parameter are dropped.
        /// </summary>
        private static SqlCallSPStatement BuildCallFromMap(
          Dialect dialect,
          SqlTable table,
          ProcedureParameterCollection parameterInfos,
          KeyedMap<string, SqlValueExpression> values)
        {
            SqlCallSPStatement callSpStatement = new SqlCallSPStatement(dialect);
            callSpStatement.SetTable(table);
            callSpStatement.SetTableName(table.GetName());
            SqlCollection<SqlValueExpression> sqlCollection = new SqlCollection<SqlValueExpression>();
            for (int index = 0; index < parameterInfos.GetCount(); ++index)
            {
                if (!StoredProcedureQuery.IsInputParameter(parameterInfos.ParameterAt(index)))
                    continue;
                string key = parameterInfos.ParameterNameAt(index).ToLower();
                if (values.ContainsKey(key))
                    sqlCollection.Add(values.v(key));
                else
                    sqlCollection.Add(new SqlValueExpression(SqlValue.GetNullValueInstance()));
            }
            callSpStatement.SetParameterList(sqlCollection);
            return callSpStatement;
        }

        /// <summary>
        /// Maps EXEC values to input parameters by position. Extra values beyond the input count
        /// are ignored, and missing ones are padded with NULL. For example, 3 inputs with 2 values
        /// gives the 2 values plus one NULL. A named column is rejected only while input slots
        /// remain.
        /// </summary>
        private static SqlCallSPStatement BuildPositionalCall(
          Dialect dialect,
          SqlTable table,
          ProcedureParameterCollection parameterInfos,
          SqlCollection<SqlColumn> columns)
        {
            SqlCallSPStatement callSpStatement = new SqlCallSPStatement(dialect);
            callSpStatement.SetTable(table);
            callSpStatement.SetTableName(table.GetName());
            int num1 = 0;
            for (int index = 0; index < parameterInfos.GetCount(); ++index)
            {
                if (StoredProcedureQuery.IsInputParameter(parameterInfos.ParameterAt(index)))
                    ++num1;
            }
            SqlCollection<SqlValueExpression> sqlCollection = new SqlCollection<SqlValueExpression>();
            SqlCollectionEnum<SqlColumn> sqlCollectionEnum = columns.GetEnumerator();
            try
            {
                while (sqlCollectionEnum.MoveNext())
                {
                    SqlColumn current = sqlCollectionEnum.Current;
                    if (num1 != 0)
                    {
                        --num1;
                        if (!StringHelper.IsNullOrEmpty(current.GetColumnName()))
                            throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Error converting EXEC query to CALL syntax: {0}", (object)"Cannot mix named and positional EXEC parameters");
                        SqlValueExpression sqlValueExpression = (SqlValueExpression)current.GetValueExpr();
                        sqlCollection.Add(sqlValueExpression);
                    }
                }
            }
            finally
            {
                ((IDisposable)sqlCollectionEnum)?.Dispose();
            }
            for (; num1 > 0; --num1)
                sqlCollection.Add(new SqlValueExpression(SqlValue.GetNullValueInstance()));
            callSpStatement.SetParameterList(sqlCollection);
            return callSpStatement;
        }

        /// <summary>
        /// Types 1, 2 and 4 are the ones that receive a value in the call. The same set is used in
        /// LoadParameters.
        /// </summary>
        private static bool IsInputParameter(SpParameterInfo parameterInfo)
        {
            return parameterInfo.GetParamType() == 1 || parameterInfo.GetParamType() == 4 || parameterInfo.GetParamType() == 2;
        }

        /// <summary>
        /// Procedures matching these names, compared with IsKeyMatch, run through
        /// ExecuteScriptProcedure instead of the data source.
        /// </summary>
        private static string[] LicenseProcedures = new string[2]
        {
            "sys_installtriallicense",
            "sys_activatelicense"
        };
    }
}
