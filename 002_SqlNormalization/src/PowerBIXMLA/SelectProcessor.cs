using System;
using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA{
    /// <summary>
    /// SqlProcessor implementation for SELECT statement type.
    /// </summary>
    internal class SelectProcessor : Uck, oJ, lUr{
        private XZw rowIterator;
        private bool trackUniqueNames = true;
        private bool isNativeQuery = false;
        private int rowLimit = 0;
        private Xmm<string, Xmm<string, string>> memberUniqueNames = new Xmm<string, Xmm<string, string>>();
        private Xmm<string, string> columnAliases = null;

        public string dx() {
            return "";
        }

        public void ss(XoG context) {
            U(context);
            Ukk.g(context, czy, czz);  
            I(context);
        }

        public void I(XoG context) {
            int behavior = (int) context.cM("behavior");
            bool schemaOnly = behavior == 2;

            if (schemaOnly == true) {
                czy.sV("schemaonly", "true");
            }

            SqlParser parser = (SqlParser)context.cM("query");
            lDv state = (lDv) context.cM("statestore");

            UkG oldState = (UkG)(object)state.yA("retrystate");

            lrl currIterator = (lrl)(object) state.yA("iterator");
            if(currIterator != null) {
                rowIterator = currIterator.X;
            }

            isNativeQuery = Sv.b(czz, (IDataStatement) context.cM("statement"));

            if (rowIterator != null && mc.PR(context.cr("rows@next"))) {
                return;
            }
            
            if(rowIterator != null) {
                if (rowIterator.tW()) {
                    // Continue with the next page of the current results.
                    base.J = false;
                    if (isNativeQuery == false) {
                        rowLimit = parser.GetSelect().GetLimit();
                    }
                    C(state, (lFF) context.cM("pageprovider"), oldState, mc.RB(context.cr("rows@next")));
                }
            } else {

                // Process a retry.
                if (oldState != null) {
                    oldState.g(czy);
                    CreateIterator(context);
                    C(state, (lFF)context.cM("pageprovider"), oldState, 0);
                    return;
                }

                bool executeQuery = true;
                string query = null;
                string cat= null;
                UkE catalogs = UkE.k(context, czy, true);

                if (isNativeQuery == true) {
                    cat = C(context);
                    query = parser.GetOriginal();

                    QueryParameterCollection parameters = (QueryParameterCollection) context.cM("parameters");
                    if (parameters != null) {
                        query = Sv.q(query, parameters);

                        // Process the query parameters.
                        for (int index = 0; index < parameters.Size(); ++index) {
                            QueryParameter parameter = parameters.Get(index);
                            czy.dJ("paramname", parameter.GetName(), index);
                            czy.dJ("paramvalue", parameter.GetValueAsString(), index);
                        }
                    }

                    // Cache Record stores selected columns in original order which can 
                    // cause UnsafeRowExceptions due to the provider returning columns in
                    // ordinal order.
                    trackUniqueNames = false;
                    czy.sV("schemawithresults", "true");
                } else {
                    // Process the parse.
                    if (parser.GetStatementType() != StatementType.SELECT) {
                        throw Uko.q("SqlException", "Only SELECT statements are currently supported.");
                    }

                    SqlSelectStatement select = (SqlSelectStatement) parser.GetStatement();

                    //Power BI mode with an XMLA driver allows to connect through either a server or workspace
                    //When connected to a workspace the catalog will be the name of the workspace.
                    cat = select.GetTable().GetCatalog();
                    string sch = select.GetTable().GetSchema();

                    if (mc.PR(cat)) {
                        cat = C(context);
                    }

                    Ukc.S(catalogs, cat, czy);

                    if (mc.PR(cat) || mc.PR(sch)) {
                        TableInfo[] views;
                        try {
                            views = czz.GetViews(cat, sch, select.GetTableName());
                        } catch (wN) {
                            throw;
                        } catch (Exception ex) {
                            throw DD.O(ex);
                        }
                        if (views.Length == 0) {
                            throw DD.g(new ErrorRecord(ErrorSource.DATA_SOURCE, 0, "Could not determine catalog and schema for " + select.GetTable().GetFullName()));
                        }
                        cat = views[0].GetCatalogName();
                        sch = views[0].GetSchemaName();
                    }

                    Ukc.S(catalogs, cat, czy);
                    
                    lDT<SqlExpression> criteriaCustomErrorHandling = new lDT<SqlExpression>();
                    lDT<Ukp> criteriaColumns = new lDT<Ukp>();

                    if (select.GetCriteria() != null) {
                        Uck.q(czy, czz);

                        if (cat != null) {
                            czy.sV("catalog", catalogs.a((cat)));
                            Ukc.L(catalogs.T((cat)), czy);
                        }

                        UkJ criteriaProcessor = new UkJ();
                        criteriaColumns = criteriaProcessor.g(context, criteriaCustomErrorHandling, czy, catalogs.a((cat)));

                        czy.cx("command_statement");
                        if (criteriaColumns.rM() == 0 && !criteriaProcessor.g()) {
                            executeQuery = false;
                        }
                    }

                    bool hasConversionToDaxFailed = false;
                    if (executeQuery) {
                        UkT.S(parser.GetStatement());
                        UkT converter = new UkT(select, czz, criteriaColumns);
                        converter.m(sch, schemaOnly);
                        query = converter.D();
                        hasConversionToDaxFailed = converter.E();

                        if (hasConversionToDaxFailed) {
                            context.Pl().cx("*");
                            context.Pc();
                            return;
                        }

                        if (!mc.PR(query)) {
                            var tableInfo = select.GetTable();
                            Xmm<string, string> uniqueNameMapping = new Xmm<string, string>();

                            while (tableInfo != null) {
                                if (mc.PR(tableInfo.GetCatalog()) || mc.PR(tableInfo.GetSchema())) {
                                    string tableCatalog = mc.rU(tableInfo.GetCatalog(), cat);
                                    Ukc.S(catalogs, tableCatalog, czy);
                                    string tableSchema = mc.rU(tableInfo.GetSchema(), sch);
                                    tableInfo = SqlTable.CreateBuilder(tableCatalog, tableSchema, tableInfo.GetName()).SetAlias(tableInfo.GetAlias()).SetJoin(tableInfo.GetJoin()).SetNestedJoin(tableInfo.GetNestedJoin()).SetQuery(tableInfo.GetQuery()).SetTableValueFunction(tableInfo.GetTableValueFunction()).Build();
                                }

                                // One alias map for all joined tables: it is made new while no unique name is mapped yet, at the first table.
                                columnAliases = uniqueNameMapping.j() == 0 ? new Xmm<string, string>() : columnAliases;
                                MapUniqueNames(uniqueNameMapping, tableInfo, czz, select, columnAliases);

                                if (tableInfo.GetJoin() != null) {
                                    tableInfo = tableInfo.GetJoin().GetTable();
                                } else {
                                    tableInfo = null;
                                }
                            }

                            context.iu("unique_name_mapping", uniqueNameMapping);
                        }
                    }
                }

                if (executeQuery && !mc.PR(query)) {
                    Uck.q(czy, czz);
                    
                    if (cat != null) {
                        czy.sV("catalog", catalogs.a(cat));
                        Ukc.L(catalogs.T(cat), czy);
                    }

                    czy.sV("command_statement", query);
                    czy.sV("_pagesize", ""+s);
                   
                    if (isNativeQuery == false) {
                        int offset = Math.Max(parser.GetSelect().GetOffset(), 0);
                        int limit = parser.GetSelect().GetLimit();
                        
                        czy.dJ("paramname", "__EVDEFEN_OFFSET", 0);
                        czy.dJ("paramvalue", ""+offset, 0);

                        if (schemaOnly == true) {
                            czy.dJ("paramname", "__EVDEFEN_LIMIT", 1);
                            czy.dJ("paramvalue", "0", 1);
                        } else if (limit > 0) {
                            czy.dJ("paramname", "__EVDEFEN_LIMIT", 1);
                            czy.dJ("paramvalue", ""+limit, 1);
                        }
                        oldState = new UkG(czy, offset, limit);
                    }

                    // Power BI does not include support for returning results in
                    // any column order other than ordinal order.
                    trackUniqueNames = false;
                    CreateIterator(context);

                    // Execute and serve results.
                    C(state, (lFF) context.cM("pageprovider"), oldState, 0);
                }
            }
        }

        private static void MapUniqueNames(Xmm<string, string> mapping, SqlTable table, IDataConnection connection, SqlSelectStatement select, Xmm<string, string> aliases) {
            lAB tableColumns = Sv.I(connection, table.GetCatalog(), table.GetSchema(), table.GetName());
            foreach (SqlColumn column in select.GetColumns()) {
                if (column is SqlGeneralColumn) {
                    SqlTable resolvedTable = table;
                    if (column.GetTable() != null) {
                        resolvedTable = select.GetResolvedTable(column.GetTableName());
                    }

                    if (table.GetName().Equals(resolvedTable.GetName())) {
                        ColumnInfo columnInfo = tableColumns.f(column.GetColumnName());
                        string extraInfo = columnInfo.GetExtraInfo("other:leveluniquename");
                        if (mapping.ContainsKey(extraInfo)) {
                            aliases.j(select.IsJoinQuery() ? (table.GetAlias() + ("." + column.GetAlias())) : column.GetAlias(), mapping.X(extraInfo));
                        } else if (mc.rT(connection.GetConnectionProperty("ExposeMemberKeys"), false) && (columnInfo.GetExtraInfo("other:keyproperty") != null)) {
                            mapping.j("[Measures].[" + column.GetAlias() + "]", select.IsJoinQuery() ? (table.GetAlias() + ("." + column.GetAlias())) : column.GetAlias());
                        }
                        else {
                            mapping.j(columnInfo.GetExtraInfo("other:leveluniquename"), select.IsJoinQuery() ? (table.GetAlias() + ("." + column.GetAlias())) : column.GetAlias());
                        }
                    }
                } else if (column is SqlFormulaColumn) {
                    mapping.j("[Measures].[" + column.GetAlias() + "]", column.GetAlias());
                }
            }
        }

        /// <summary>
        /// Processes schema information results to track the unique name/caption to catalog/schema/table names
        /// </summary>
        public void ed(XZY record) {
            S(record);

            if (trackUniqueNames == true) {
                string levelUniqueName = record.cc("LEVEL_UNIQUE_NAME");
                string memberCaption = record.cc("MEMBER_CAPTION");
                if (memberCaption != null) {
                    memberCaption = memberCaption.ToLower();
                }

                if (memberUniqueNames.ContainsKey(levelUniqueName) && memberUniqueNames.X(levelUniqueName).ContainsKey(memberCaption)) {
                    memberUniqueNames.X(levelUniqueName).j(memberCaption, record.cc("MEMBER_UNIQUE_NAME"));
                }
            }
        }

        private void ProcessRecord(XZY record) {
            if (record.Pz()) {
                S(record);

                if (columnAliases != null && columnAliases.j() > 0) {
                    // Copy the mapped column values over to their aliases.
                    UlH values = (UlH) (object) record.tB();
                    Ulc aliases = columnAliases.n();
                    while (aliases.tu()) {
                        string alias = (string) aliases.tM();
                        string name = columnAliases.X(alias);
                        values.S(alias.ToLower(), values.j(name.ToLower()));
                    }

                    columnAliases.Clear();
                }
            }

            base.J = false;
        }

        private void CreateIterator(XoG context) {
            rowIterator = czx.iP((oJ) new UkZ(), czy);
            rowIterator.hV(s * 5);
            rowIterator.hJ(y);
            rowIterator.hr(1);
            lDv stateStore = (lDv) context.cM("statestore");
            stateStore.di("iterator", new lrl(rowIterator));
        }

        /// <summary>
        /// Fetches a page of records and keeps the pagination/retry state.
        /// </summary>
        public void C(lDv a, lFF c, UkG d, int e) {
            int fetched = 0;

            try {
                // Fetch a data page.
                while (rowIterator.tW() && fetched < s) {
                    // Process records tracking the unique name/caption to catalog/schema/table names
                    ProcessRecord(rowIterator.td());

                    if (rowIterator.td().Pz()) {
                        ++fetched;
                        if (fetched == s) {
                            if (rowLimit < 1 || (rowLimit > 0 && rowLimit > e + fetched)) {
                                // The current file has more records to process.
                                // Remember where we are in the result set.
                                c.rA("" + (e + fetched));
                            }
                        }
                    }
                    rowIterator.hG(czx);

                    if (rowLimit > 0 && rowLimit == e + fetched) {
                        // Stop fetching records when we hit a user-limit.
                        break;
                    }
                }

                if (e == 0 && d != null) {
                    // Remember the retry state of the current page.
                    a.di("retrystate", d);
                }
            } catch (wN error) {
                // Assume the error occurred while fetching from an external endpoint.
                // Stop buffering, however buffered results could be directly iterated over.
                rowIterator.tV();

                // Force stop iteration over current results.
                a.yK("iterator");
                ly();

                // Determine if a retry is possible.
                if (e > 0 && d == null && DD.E(error)) {
                    // Throw an error that the user should expect.
                    throw DD.k((System.Exception) error, new ErrorRecord(ErrorSource.DATA_SOURCE, 0, "Received error from service, and could not retry due to UseMDX=true. Error: " + mc.ui(error)));
                } else {
                    if (d != null) {
                        d.a(e);
                    }

                    throw;
                }
            }
        }
    }
}
