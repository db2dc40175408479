/*
 * Translates a SQL SELECT into an XMLA execute command, or passes a raw MDX statement through, and
 * returns its rows page by page. ExecuteQuery is called once per page request: the iterator and
 * retry state kept in the statement's statestore cache decide whether a call resumes an open
 * result, reruns from a saved retry state, or builds a new command. Building a new command
 * resolves catalog and schema, looks up members when there are criteria, translates through
 * MdxQueryBuilder, and pairs column aliases with level unique names. CreateIterator starts the
 * command, and FetchPages reads up to dvx counted rows per call and hands the next start row to
 * the paging host.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Xml.XPath;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class QueryExecutor : SchemaOperationBase, AuthRequest, BatchBase
    {
        /// <summary>
        /// Kept both on the instance and in the statestore cache under iterator; ExecuteQuery
        /// restores it from the cache on each call.
        /// </summary>
        private IPropertyEnumerator iterator;

        public string GetCatalogPrefix()
        {
            return "";
        }

        public void Execute(IDocumentStore context)
        {
            Initialize(context);
            XmlaConnectionConfigurator.ApplyConnectionProperties(context, this.Properties, Connection);
            ExecuteQuery(context);
        }

        public void ExecuteQuery(IDocumentStore context)
        {
            int behavior = (int)context.jo("behavior");
            // When behavior equals 2, schemaOnly is set: that writes schemaonly=true here and a
            // __EVDEFEN_LIMIT of 0 further down.
            bool schemaOnly = behavior == 2;
            if (schemaOnly)
            {
                this.Properties.ME("schemaonly", "true");
            }
            SqlParser sqlParser = (SqlParser)context.jo("query");
            ConcurrentStatementCache cache = (ConcurrentStatementCache)context.jo("statestore");
            // Either cache entry may be null; holder is checked here, and retryState decides the
            // rerun branch below.
            ParameterBinder2 retryState = (ParameterBinder2)cache.Get("retrystate");
            DisposableHolder holder = (DisposableHolder)cache.Get("iterator");
            if (holder != null)
            {
                this.iterator = holder.Resource;
            }
            this.isPassThrough = ConnectionHelpers.ShouldPassThrough(Connection, (IDataStatement)context.jo("statement"));
            // With an iterator present and rows@next empty from context.jk, the call returns
            // without reading any rows.
            if (this.iterator != null && StringHelper.IsNullOrEmpty(context.jk("rows@next")))
            {
                return;
            }
            // Resuming case: while pb is true, reading continues at the row number StringHelper.fk
            // gives for rows@next. rowLimit is refreshed from the LIMIT only for translated
            // queries, and this branch always returns.
            if (this.iterator != null)
            {
                if (this.iterator.pb())
                {
                    SessionPending = false;
                    if (!this.isPassThrough)
                    {
                        this.rowLimit = sqlParser.GetSelect().GetLimit();
                    }
                    this.FetchPages(cache, (IPagingHost)context.jo("pageprovider"), retryState, StringHelper.fk(context.jk("rows@next")));
                }
                return;
            }
            else if (retryState != null)
            {
                retryState.WriteParameters(this.Properties);
                this.CreateIterator(context);
                this.FetchPages(cache, (IPagingHost)context.jo("pageprovider"), retryState, 0);
                return;
            }
            bool runQuery = true;
            string mdx = null;
            string catalog = null;
            CatalogCache catalogs = CatalogCache.GetOrLoad(context, this.Properties, true);
            // Pass-through: the original text is sent as MDX with parameters renamed by
            // NameParameters, and each parameter's name and value go to Properties.qX at its
            // index. schemawithresults is set and member-name mapping is turned off.
            if (this.isPassThrough)
            {
                catalog = this.GetCatalogName4(context);
                mdx = sqlParser.GetOriginal();
                QueryParameterCollection queryParameterCollection = (QueryParameterCollection)context.jo("parameters");
                if (queryParameterCollection != null)
                {
                    mdx = ConnectionHelpers.NameParameters(mdx, queryParameterCollection);
                    for (int i = 0; i < queryParameterCollection.Size(); i++)
                    {
                        QueryParameter queryParameter = queryParameterCollection.Get(i);
                        this.Properties.qX("paramname", queryParameter.GetName(), i);
                        this.Properties.qX("paramvalue", queryParameter.GetValueAsString(), i);
                    }
                }
                this.mapMemberNames = false;
                this.Properties.ME("schemawithresults", "true");
            }
            else
            {
                // The translated path accepts only SELECT; any other statement type throws
                // SqlException.
                if (sqlParser.GetStatementType() != StatementType.SELECT)
                {
                    throw ErrorFactory.CreateException("SqlException", "Only SELECT statements are currently supported.", new object[0]);
                }
                SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)sqlParser.GetStatement();
                catalog = sqlSelectStatement.GetTable().GetCatalog();
                string schema = sqlSelectStatement.GetTable().GetSchema();
                // A table with no catalog falls back to GetCatalogName4. If catalog or schema is
                // still empty, GetViews is queried and its first row supplies both, and an empty
                // result throws.
                if (StringHelper.IsNullOrEmpty(catalog))
                {
                    catalog = this.GetCatalogName4(context);
                }
                XmlaEndpointHelper.AddServerProperties(catalogs, catalog, this.Properties);
                if (StringHelper.IsNullOrEmpty(catalog) || StringHelper.IsNullOrEmpty(schema))
                {
                    TableInfo[] views;
                    try
                    {
                        views = this.Connection.GetViews(catalog, schema, sqlSelectStatement.GetTableName());
                    }
                    catch (CodedException)
                    {
                        throw;
                    }
                    catch (Exception ex)
                    {
                        throw DriverErrors.ToOmException(ex);
                    }
                    if (views.Length == 0)
                    {
                        throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, 0, "Could not determine catalog and schema for " + sqlSelectStatement.GetTable().GetFullName()));
                    }
                    catalog = views[0].GetCatalogName();
                    schema = views[0].GetSchemaName();
                }
                // Server properties are added again because the view lookup may have replaced the
                // catalog.
                XmlaEndpointHelper.AddServerProperties(catalogs, catalog, this.Properties);
                ItemCollection<SqlExpression> expressions = new ItemCollection<SqlExpression>();
                ItemCollection<LevelMembers> levelMembers = new ItemCollection<LevelMembers>();
                // When there are criteria, members are looked up first; if none come back and the
                // query reports no filters, runQuery turns false and no MDX is sent.
                if (sqlSelectStatement.GetCriteria() != null)
                {
                    SchemaOperationBase.CopySessionId(this.Properties, this.Connection);
                    if (catalog != null)
                    {
                        this.Properties.ME("catalog", catalogs.GetCaption(catalog));
                        XmlaEndpointHelper.AddWorkspaceObjectId(catalogs.GetDescription(catalog), this.Properties);
                    }
                    MemberSchemaQuery memberQuery = new MemberSchemaQuery();
                    levelMembers = memberQuery.QueryMembers(context, expressions, this.Properties, catalogs.GetCaption(catalog));
                    this.Properties.jC("command_statement");
                    if (levelMembers.GetCount() == 0 && !memberQuery.HasFilters())
                    {
                        runQuery = false;
                    }
                }
                bool hasNoRows = false;
                if (runQuery)
                {
                    MdxQueryBuilder.ValidateStatement(sqlParser.GetStatement());
                    MdxQueryBuilder queryBuilder = new MdxQueryBuilder(sqlSelectStatement, this.Connection, levelMembers);
                    queryBuilder.Translate(schema, schemaOnly);
                    mdx = queryBuilder.GetMdx();
                    hasNoRows = queryBuilder.HasNoRows();
                    // When the builder reports no rows, the method returns right after the
                    // context.Np().jC and Na calls, without creating an iterator.
                    if (hasNoRows)
                    {
                        context.Np().jC("*");
                        context.Na();
                        return;
                    }
                    else if (!StringHelper.IsNullOrEmpty(mdx))
                    {
                        SqlTable sqlTable = sqlSelectStatement.GetTable();
                        KeyedMap<string, string> uniqueNames = new KeyedMap<string, string>();
                        this.uniqueNameMapping = new KeyedMap<string, string>();
                        // Walks the FROM table and then each joined table; for example, FROM A
                        // JOIN B visits A and then B. A table missing catalog or schema is rebuilt
                        // with the statement's values, keeping alias, join, nested join, query and
                        // table-valued function, so that its columns can be looked up.
                        while (sqlTable != null)
                        {
                            if (StringHelper.IsNullOrEmpty(sqlTable.GetCatalog()) || StringHelper.IsNullOrEmpty(sqlTable.GetSchema()))
                            {
                                string tableCatalog = StringHelper.NullToEmpty(sqlTable.GetCatalog(), catalog);
                                XmlaEndpointHelper.AddServerProperties(catalogs, tableCatalog, this.Properties);
                                string tableSchema = StringHelper.NullToEmpty(sqlTable.GetSchema(), schema);
                                sqlTable = SqlTable.CreateBuilder(tableCatalog, tableSchema, sqlTable.GetName()).SetAlias(sqlTable.GetAlias()).SetJoin(sqlTable.GetJoin()).SetNestedJoin(sqlTable.GetNestedJoin()).SetQuery(sqlTable.GetQuery()).SetTableValueFunction(sqlTable.GetTableValueFunction()).Build();
                            }
                            QueryExecutor.BuildUniqueNameMapping(uniqueNames, sqlTable, this.Connection, sqlSelectStatement, this.uniqueNameMapping);
                            if (sqlTable.GetJoin() != null)
                            {
                                sqlTable = sqlTable.GetJoin().GetTable();
                            }
                            else
                            {
                                sqlTable = null;
                            }
                        }
                        // uniqueNames goes to the context under unique_name_mapping;
                        // uniqueNameMapping stays on the instance for ProcessRow.
                        context.Xj("unique_name_mapping", uniqueNames);
                    }
                }
            }
            // On the pass-through path retryState is still null here, because a non-null retry
            // state returned earlier.
            if (runQuery && !StringHelper.IsNullOrEmpty(mdx))
            {
                SchemaOperationBase.CopySessionId(this.Properties, this.Connection);
                if (catalog != null)
                {
                    this.Properties.ME("catalog", catalogs.GetCaption(catalog));
                    XmlaEndpointHelper.AddWorkspaceObjectId(catalogs.GetDescription(catalog), this.Properties);
                }
                this.Properties.ME("command_statement", mdx);
                this.Properties.ME("_pagesize", Convert.ToString(dvx));
                // For translated queries the offset is parameter 0 and the limit parameter 1.
                // Schema-only forces a limit of 0, and otherwise a limit of 0 or less adds no
                // limit parameter; for example, OFFSET -5 LIMIT 10 sends 0 and 10. The retry state
                // records these values for a later rerun.
                if (!this.isPassThrough)
                {
                    int offset = Math.Max(sqlParser.GetSelect().GetOffset(), 0);
                    int limit = sqlParser.GetSelect().GetLimit();
                    this.Properties.qX("paramname", "__EVDEFEN_OFFSET", 0);
                    this.Properties.qX("paramvalue", Convert.ToString(offset), 0);
                    if (schemaOnly)
                    {
                        this.Properties.qX("paramname", "__EVDEFEN_LIMIT", 1);
                        this.Properties.qX("paramvalue", "0", 1);
                    }
                    else if (limit > 0)
                    {
                        this.Properties.qX("paramname", "__EVDEFEN_LIMIT", 1);
                        this.Properties.qX("paramvalue", Convert.ToString(limit), 1);
                    }
                    retryState = new ParameterBinder2(this.Properties, offset, limit);
                }
                this.mapMemberNames = false;
                this.CreateIterator(context);
                this.FetchPages(cache, (IPagingHost)context.jo("pageprovider"), retryState, 0);
            }
        }

        /// <summary>
        /// Handles the columns of one table. Aliases are qualified as tableAlias.columnAlias in
        /// join queries, for example t.Sales, and are bare column aliases otherwise.
        /// </summary>
        private static void BuildUniqueNameMapping(KeyedMap<string, string> uniqueNames, SqlTable table, IDataConnection connection, SqlSelectStatement statement, KeyedMap<string, string> aliasMapping)
        {
            ColumnCollection columns = ConnectionHelpers.CreateColumnSet(connection, table.GetCatalog(), table.GetSchema(), table.GetName());
            using (SqlCollectionEnum<SqlColumn> enumerator = statement.GetColumns().GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    SqlColumn sqlColumn = enumerator.Current;
                    if (sqlColumn is SqlGeneralColumn)
                    {
                        SqlTable sqlTable = table;
                        if (sqlColumn.GetTable() != null)
                        {
                            sqlTable = statement.GetResolvedTable(sqlColumn.GetTableName());
                        }
                        // Only columns whose resolved table has this table's name are handled;
                        // columns of other joined tables wait for their own pass.
                        if (table.GetName().Equals(sqlTable.GetName()))
                        {
                            ColumnInfo columnInfo = columns.ColumnByName(sqlColumn.GetColumnName());
                            string levelUniqueName = columnInfo.GetExtraInfo("other:leveluniquename");
                            // When uniqueNames already holds this level, the column's alias and
                            // the value uniqueNames.v gives for that level go to aliasMapping.v.
                            // Otherwise the key passed to uniqueNames.v is [Measures].[alias] if
                            // ExposeMemberKeys is on and the column has a key property, and the
                            // level unique name if not.
                            if (uniqueNames.ContainsKey(levelUniqueName))
                            {
                                aliasMapping.v((!statement.IsJoinQuery()) ? sqlColumn.GetAlias() : (table.GetAlias() + "." + sqlColumn.GetAlias()), uniqueNames.v(levelUniqueName));
                            }
                            else if (StringHelper.Qc(connection.GetConnectionProperty("ExposeMemberKeys"), false) && columnInfo.GetExtraInfo("other:keyproperty") != null)
                            {
                                uniqueNames.v("[Measures].[" + sqlColumn.GetAlias() + "]", (!statement.IsJoinQuery()) ? sqlColumn.GetAlias() : (table.GetAlias() + "." + sqlColumn.GetAlias()));
                            }
                            else
                            {
                                uniqueNames.v(columnInfo.GetExtraInfo("other:leveluniquename"), (!statement.IsJoinQuery()) ? sqlColumn.GetAlias() : (table.GetAlias() + "." + sqlColumn.GetAlias()));
                            }
                        }
                    }
                    else if (sqlColumn is SqlFormulaColumn)
                    {
                        // Formula columns always pair [Measures].[alias] with the bare alias, even
                        // in join queries.
                        uniqueNames.v("[Measures].[" + sqlColumn.GetAlias() + "]", sqlColumn.GetAlias());
                    }
                }
            }
        }

        /// <summary>
        /// RestoreSession runs for every item. Only while mapMemberNames is true, an item whose
        /// level and lower-cased caption already appear in memberNames has its MEMBER_UNIQUE_NAME
        /// passed to the inner map for that caption. A null caption is looked up as null.
        /// </summary>
        public void MapMemberUniqueName(IPropertyBag item)
        {
            RestoreSession(item);
            if (this.mapMemberNames)
            {
                string key = item.jl("LEVEL_UNIQUE_NAME");
                string caption = item.jl("MEMBER_CAPTION");
                if (caption != null)
                {
                    caption = caption.ToLower();
                }
                if (this.memberNames.ContainsKey(key) && this.memberNames.v(key).ContainsKey(caption))
                {
                    this.memberNames.v(key).v(caption, item.jl("MEMBER_UNIQUE_NAME"));
                }
            }
        }

        /// <summary>
        /// Only rows for which state.NF() is true restore the session and apply the alias mapping.
        /// For each alias, values.I of the lower-cased target name is passed to values.H with the
        /// lower-cased alias. The map is then cleared, so the mapping runs for the first such row
        /// only.
        /// </summary>
        private void ProcessRow(IPropertyBag state)
        {
            if (state.NF())
            {
                this.RestoreSession(state);
                if (this.uniqueNameMapping != null && this.uniqueNameMapping.S() > 0)
                {
                    PropertyBag values = (PropertyBag)state.NZ();
                    IValueHolder keys = this.uniqueNameMapping.f();
                    while (keys.pr())
                    {
                        string alias = (string)keys.pE();
                        string uniqueName = this.uniqueNameMapping.v(alias);
                        values.H(alias.ToLower(), values.I(uniqueName.ToLower()));
                    }
                    this.uniqueNameMapping.Clear();
                }
            }
            // SessionPending is reset for every row, whether or not it qualified above.
            SessionPending = false;
        }

        /// <summary>
        /// The iterator is stored in the statestore cache inside a DisposableHolder, which lets the
        /// next ExecuteQuery call resume it; jZ receives five times dvx.
        /// </summary>
        private void CreateIterator(IDocumentStore context)
        {
            this.iterator = this.Context.XU(new ExecuteCommand(), this.Properties);
            this.iterator.jZ(dvx * 5);
            this.iterator.Ub(this.Timeout);
            this.iterator.Uk(1);
            ConcurrentStatementCache cache = (ConcurrentStatementCache)context.jo("statestore");
            cache.Store("iterator", new DisposableHolder(this.iterator));
        }

        /// <summary>
        /// Reads until pb turns false, dvx counted rows have been read, or rowLimit is reached, and
        /// only rows whose NF is true count. When a full page is read and more rows are allowed,
        /// the next start row goes to pagingHost.oZ. For example, with dvx 100 and startRow 200,
        /// rowLimit 0 passes 300, while rowLimit 300 passes nothing because 300 is not above 300.
        /// </summary>
        public void FetchPages(ConcurrentStatementCache cache, IPagingHost pagingHost, ParameterBinder2 retryState, int startRow)
        {
            int count = 0;
            try
            {
                while (this.iterator.pb() && count < dvx)
                {
                    this.ProcessRow(this.iterator.pw());
                    if (this.iterator.pw().NF())
                    {
                        count++;
                        if (count == dvx && (this.rowLimit < 1 || (this.rowLimit > 0 && this.rowLimit > startRow + count)))
                        {
                            pagingHost.oZ(Convert.ToString(startRow + count));
                        }
                    }
                    this.iterator.jh(this.Context);
                    // startRow carries the rows already returned, so the stop happens exactly at
                    // rowLimit counted from the query's first row.
                    if (this.rowLimit > 0 && this.rowLimit == startRow + count)
                    {
                        break;
                    }
                }
                // The retry state is stored only from the first page, where startRow is 0.
                if (startRow == 0 && retryState != null)
                {
                    cache.Store("retrystate", retryState);
                }
            }
            catch (CodedException ex)
            {
                this.iterator.pq();
                cache.Remove("iterator");
                this.ClearSession();
                if (retryState == null && startRow > 0 && DriverErrors.HasRetryBehavior(ex))
                {
                    throw DriverErrors.Refine(ex, new ErrorRecord(ErrorSource.DATA_SOURCE, 0, "Received error from service, and could not retry due to UseMDX=true. Error: " + StringHelper.GetMessage(ex)));
                }
                if (retryState != null)
                {
                    retryState.SetCurrentOffset(startRow);
                }
                throw;
            }
        }

        /// <summary>
        /// Starts true, but both query paths set it to false before the iterator is created.
        /// </summary>
        private bool mapMemberNames = true;

        private bool isPassThrough = false;

        /// <summary>
        /// 0 means no limit in the paging checks; it is assigned only in the resuming branch of
        /// ExecuteQuery, from the statement's LIMIT.
        /// </summary>
        private int rowLimit = 0;

        private KeyedMap<string, KeyedMap<string, string>> memberNames = null;

        /// <summary>
        /// Pairs of alias and target name for ProcessRow; it stays null until a translated query
        /// builds it.
        /// </summary>
        private KeyedMap<string, string> uniqueNameMapping = null;
    }
}
