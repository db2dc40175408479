/*
 * Reads database metadata for a connection and cuts it down to what the caller asked for:
 * procedure and function parameters, functions, indexes, catalogs, schemas, primary keys and
 * foreign keys. Each reader turns its name arguments into MetaFilter values, then picks one of
 * three routes from the driver options. The driver can filter the names itself, or everything is
 * fetched and filtered locally, or literal names are resolved and missing parts are enumerated and
 * queried one by one. Results gather in a collection, filters the driver did not apply go to the
 * collection's Q, and the array is returned. Driver errors pass through HandleMetadataException,
 * which decides from the connection's reporting policy whether to rethrow or to log and continue.
 */
using System;
using System.Data.Common;
using System.Threading;


using EvdeFen.Sql;

namespace SqlNormalization {
    public partial class DataConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, ILogSink {

        internal sealed partial class MetadataProxy : ProxyIDataAccess, IRelationalDataAccess {
            /// <summary>
            /// Connection that created this proxy, kept next to the base class state.
            /// </summary>
            private DataConnection owner;

            /// <summary>
            /// The base constructor receives the connection first and the data access second, the
            /// reverse of this constructor's parameter order.
            /// </summary>
            public MetadataProxy(IDataAccess a, DataConnection s) : base(s, a) {
                owner = s;
            }
        }

        /// <summary>
        /// Returns procedure parameters for the catalog, schema and procedure name arguments. The
        /// GroupFlags members steer enumeration, strictness and which parameter rows are dropped at
        /// the end.
        /// </summary>
        internal SpParameterInfo[] ReadProcedureParameters(string a, string s, string ac, GroupFlags ae) {
            IDataAccess af = GetDataAccess();
            // All three filters are built with the same ae.IsComputed argument, so they treat
            // their patterns alike.
            MetaFilter ak = MetaFilter.S(a, "CatalogName", ae.IsComputed);
            MetaFilter al = MetaFilter.S(s, "SchemaName", ae.IsComputed);
            MetaFilter am = MetaFilter.S(ac, "ProcedureName", ae.IsComputed);
            ProcedureParameterCollection ao = new ProcedureParameterCollection();
            ItemCollection<MetaFilter> ap = new ItemCollection<MetaFilter>();
            // Route one: the driver applies the name arguments itself, so no local name filters
            // are collected.
            if (GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false)) {
                ao.B(af.GetProcedureParameters(a, s, ac));
            } else if (IndexOfValue((string[])GetDbOption(DbOptions.QueryFullMetadata), "SPParameters") > -1) {
                // When ColumnFactory.y accepts the procedure name, parameters come only from the
                // relational access, and only if the metadata cache holds an entry keyed as the
                // name plus ".rsb". Otherwise nothing is added.
                if (ColumnFactory.y(ac)) {
                    CacheStore aq = GetMetadataSource();
                    ObjectDescriptor ax = aq.A(ac + ".rsb");
                    if (ax != null) {
                        ao.B(GetRelationalDataAccess().GetProcedureParameters(a, s, ac));
                    }
                } else {
                    // Every procedure's parameters are read, then every filter with a non-zero Q
                    // is kept for local matching.
                    ao.B(af.GetProcedureParameters(null, null, null));
                    if (ak.Q != 0) {
                        ap.Add(ak);
                    }
                    if (al.Q != 0) {
                        ap.Add(al);
                    }
                    if (am.Q != 0) {
                        ap.Add(am);
                    }
                }
            } else {
                // Route three: only filters whose Q equals 1 pass their X value to the driver. Any
                // other filter passes null and is matched locally afterwards.
                string bf = ak.Q == 1 ? ak.X : null;
                string bk = al.Q == 1 ? al.X : null;
                string bm = am.Q == 1 ? am.X : null;
                // When IsRealDb is true, the session defaults and the enumeration below are both
                // skipped.
                bool bo = ConnectionSettings.IsRealDb();
                bool bq = GetDbOptionBool(DbOptions.SupportsMultipleCatalogs, false);
                // A missing catalog falls back to the connection's current catalog, but only when
                // the driver supports several catalogs. An empty current name leaves it null.
                if (bf == null && bq && !bo) {
                    string br = GetCatalogName();
                    if (!StringHelper.IsNullOrEmpty(br)) {
                        bf = br;
                    }
                }
                bool bx = GetDbOptionBool(DbOptions.SupportsMultipleSchemas, false);
                if (bk == null && bx && !bo) {
                    string ca = GetSchemaName();
                    if (!StringHelper.IsNullOrEmpty(ca)) {
                        bk = ca;
                    }
                }
                // cc, cd and ce mark name parts that are still unknown and would need enumeration;
                // catalog and schema count only when the driver supports several of them. Example:
                // catalog "sales", no schema and no name, both multi options and
                // ExpandCatalogSchemas on, and no current schema, so cd and ce are true.
                bool cb = GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true);
                bool cc = bf == null && cb && bq;
                bool cd = bk == null && cb && bx;
                bool ce = bm == null && cb;
                // Enumeration also needs ae.IsNullable and no cached "rsb" entry matching the
                // names. Otherwise one driver call is made with the possibly null names.
                if (ae.IsNullable && (ce || cc || cd) && !bo && FindResourceEntry(bf, bk, bm, "rsb") == null) {
                    // cf configures GetProcedures3. IsCached follows ae.IsSorted, the same flag
                    // that makes fatal errors rethrow below.
                    JoinFlags cf = new JoinFlags();
                    cf.IncludeNulls = GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true);
                    cf.IncludeCount = ae.IsUnique;
                    cf.UseIndex = false;
                    cf.IsCached = ae.IsSorted;
                    EvdeFen.Sql.SpInfo[] cg = GetProcedures3(bf, bk, bm, cf);
                    if (cg != null) {
                        foreach (EvdeFen.Sql.SpInfo ch in cg) {
                            // Each procedure is read in its own try, so one failing procedure does
                            // not stop the others.
                            try {
                                ao.B(af.GetProcedureParameters(ch.GetCatalogName(),
                                  ch.GetSchemaName(), ch.GetProcedureName()));
                            } catch (Exception ci) {
                                // throw rethrows the original exception when it is fatal and
                                // ae.IsSorted is set, or when the policy asks for it. Otherwise
                                // HandleMetadataException has logged it and the loop moves on.
                                bool cj = SqlNormalization.DriverErrors.IsFatalForMetadata2(ci) && ae.IsSorted;
                                if (cj || HandleMetadataException(this, ci)) {
                                    throw;
                                } ;
                            }
                        }
                    }
                } else {
                    ao.B(af.GetProcedureParameters(bf, bk, bm));
                }
                // Only filters that IsConcreteFilter accepts are added here, since a value whose Q
                // is 1 was already sent to the driver.
                if (IsConcreteFilter(ak)) {
                    ap.Add(ak);
                }
                if (IsConcreteFilter(al)) {
                    ap.Add(al);
                }
                if (IsConcreteFilter(am)) {
                    ap.Add(am);
                }
            }
            // These trailing filters apply on every route: a Direction filter with value "3"
            // unless ae.IsPrimary, one with "5" unless ae.IsIndexed, and a ColumnName "*" filter
            // unless ae.IsReadOnly.
            if (!ae.IsPrimary) {
                MetaFilter ck = new MetaFilter(6, "3", null, "Direction");
                if (IsConcreteFilter(ck)) {
                    ap.Add(ck);
                }
            }
            if (!ae.IsIndexed) {
                MetaFilter cl = new MetaFilter(6, "5", null, "Direction");
                ap.Add(cl);
            }
            if (!ae.IsReadOnly) {
                MetaFilter cm = new MetaFilter(6, "*", null, "ColumnName");
                ap.Add(cm);
            }
            // Filters are applied to the gathered rows before H produces the returned array.
            ao.Q(ap);
            return ao.H();
        }

        /// <summary>
        /// Returns functions for the catalog, schema and function name arguments, using the same
        /// three routes as ReadProcedureParameters.
        /// </summary>
        internal SpInfo[] ReadProcedures(string a, string s, string ac, ColumnFlags ae) {
            IDataAccess af = GetDataAccess();
            MetaFilter ak = MetaFilter.S(a, "CatalogName", ae.IsHidden);
            MetaFilter al = MetaFilter.S(s, "SchemaName", ae.IsHidden);
            MetaFilter am = MetaFilter.S(ac, "FunctionName", ae.IsHidden);
            ProcedureCollection ao = new ProcedureCollection();
            ItemCollection<MetaFilter> ap = new ItemCollection<MetaFilter>();
            if (GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false)) {
                ao.B(af.GetFunctions(a, s, ac));
            } else if (IndexOfValue((string[])GetDbOption(DbOptions.QueryFullMetadata),
                         "Functions") > -1) {
                // Full-metadata route for the "Functions" entry of QueryFullMetadata: fetch all
                // functions, then keep every filter whose Q is non-zero.
                ao.B(af.GetFunctions(null, null, null));
                if (ak.Q != 0) {
                    ap.Add(ak);
                }
                if (al.Q != 0) {
                    ap.Add(al);
                }
                if (am.Q != 0) {
                    ap.Add(am);
                }
            } else {
                string aq = ak.Q == 1 ? ak.X : null;
                string ax = al.Q == 1 ? al.X : null;
                // On this route the function name never reaches the driver: bf stays null in both
                // calls, and the name filter am is added to the local filters in every case.
                string bf = null;
                // With ae.IsVisible, schemas are listed first through ReadSchemas, without
                // user-defined views and with ae.IsLocked as its strictness. Functions are then
                // read per schema, and the raw a and s arguments, not the resolved literals, go to
                // ReadSchemas.
                if (ae.IsVisible) {
                    SchemaInfo[] bk = ReadSchemas(a, s, false, ae.IsLocked);
                    foreach (SchemaInfo bm in bk) {
                        try {
                            ao.B(af.GetFunctions(bm.GetCatalogName(),
                              bm.GetSchemaName(), bf));
                        } catch (Exception bo) {
                            // A fatal error rethrows only when ae.IsLocked is set. Other failures
                            // go to the reporting policy, and the loop continues with the next
                            // schema.
                            bool bq = SqlNormalization.DriverErrors.IsFatalForMetadata2(bo) && ae.IsLocked;
                            if (bq || HandleMetadataException(this, bo)) {
                                throw;
                            } ;
                        }
                    }
                } else {
                    ao.B(af.GetFunctions(aq, ax, bf));
                }
                if (IsConcreteFilter(ak)) {
                    ap.Add(ak);
                }
                if (IsConcreteFilter(al)) {
                    ap.Add(al);
                }
                ap.Add(am);
            }
            // Unless ae.IsEditable is set, one more filter of kind 1001 on FunctionName is added,
            // with no value.
            if (!ae.IsEditable) {
                ap.Add(new MetaFilter(1001, null, null, "FunctionName"));
            }
            ao.Q(ap);
            // u runs after the filters only when ae.IsRequired is set, and d builds the returned
            // array.
            if (ae.IsRequired) {
                ao.u();
            }
            return ao.d();
        }

        /// <summary>
        /// Returns function parameters. It works like ReadProcedureParameters but is driven by
        /// TableFlags and by the "FunctionParameters" entry of QueryFullMetadata.
        /// </summary>
        internal SpParameterInfo[] ReadFunctionParameters(string a, string s, string ac, TableFlags ae) {
            IDataAccess af = GetDataAccess();
            MetaFilter ak = MetaFilter.S(a, "CatalogName", ae.IsDeleted);
            MetaFilter al = MetaFilter.S(s, "SchemaName", ae.IsDeleted);
            MetaFilter am = MetaFilter.S(ac, "FunctionName", ae.IsDeleted);
            ProcedureParameterCollection ao = new ProcedureParameterCollection();
            ItemCollection<MetaFilter> ap = new ItemCollection<MetaFilter>();
            if (GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false)) {
                ao.B(af.GetFunctionParameters(a, s, ac));
            } else if (IndexOfValue((string[])GetDbOption(DbOptions.QueryFullMetadata),
                         "FunctionParameters") > -1) {
                ao.B(af.GetFunctionParameters(null, null, null));
                if (ak.Q != 0) {
                    ap.Add(ak);
                }
                if (al.Q != 0) {
                    ap.Add(al);
                }
                if (am.Q != 0) {
                    ap.Add(am);
                }
            } else {
                string aq = ak.Q == 1 ? ak.X : null;
                string ax = al.Q == 1 ? al.X : null;
                string bf = am.Q == 1 ? am.X : null;
                // Enumeration happens only when the function name is not a literal, ae.IsActive is
                // set and ExpandCatalogSchemas is on. Unlike procedure parameters, there is no
                // session default for catalog or schema.
                if (bf == null && ae.IsActive && GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true)) {
                    // These flags make ReadProcedures list functions: IsVisible turns on
                    // per-schema listing, IsEditable comes from ae.IsEnabled and IsRequired is
                    // off. IsLocked carries ae.IsDirty as the strictness for fatal errors.
                    ColumnFlags bk = new ColumnFlags();
                    bk.IsVisible = GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true);
                    bk.IsEditable = ae.IsEnabled;
                    bk.IsRequired = false;
                    bk.IsLocked = ae.IsDirty;
                    // The literal catalog and schema, or null, are passed with a null function
                    // name, so every function in scope is listed and then queried one by one.
                    SpInfo[] bm = this.ReadProcedures(aq, ax, bf, bk);
                    if (bm != null) {
                        foreach (SpInfo bo in bm) {
                            try {
                                ao.B(af.GetFunctionParameters(bo.GetCatalogName(),
                                  bo.GetSchemaName(), bo.GetProcedureName()));
                            } catch (Exception bq) {
                                bool br = SqlNormalization.DriverErrors.IsFatalForMetadata2(bq) && ae.IsDirty;
                                if (br || HandleMetadataException(this, bq)) {
                                    throw;
                                } ;
                            }
                        }
                    }
                } else {
                    ao.B(af.GetFunctionParameters(aq, ax, bf));
                }
                if (IsConcreteFilter(ak)) {
                    ap.Add(ak);
                }
                if (IsConcreteFilter(al)) {
                    ap.Add(al);
                }
                if (IsConcreteFilter(am)) {
                    ap.Add(am);
                }
            }
            // A ColumnType filter with value "3" is added on every route, after the name filters.
            MetaFilter bx = new MetaFilter(6, "3", null, "ColumnType");
            ap.Add(bx);
            ao.Q(ap);
            return ao.H();
        }

        /// <summary>
        /// Returns indexes for the catalog, schema and table arguments. Wherever the driver returns
        /// null, ConnectionHelpers.GetIndexInfos is asked for the same names instead.
        /// </summary>
        internal EvdeFen.Sql.IndexInfo[] ReadIndexes(string a, string s, string ac, ExtendedTableFlags ae) {
            MetaFilter af = MetaFilter.S(a, "CatalogName", ae.IsBusy);
            MetaFilter ak = MetaFilter.S(s, "SchemaName", ae.IsBusy);
            MetaFilter al = MetaFilter.S(ac, "TableName", ae.IsBusy);
            // Literal names are taken up front because only the non-driver route below uses them.
            string am = af.Q == 1 ? af.X : null;
            string ao = ak.Q == 1 ? ak.X : null;
            string ap = al.Q == 1 ? al.X : null;
            IndexCollection aq = new IndexCollection();
            ItemCollection<MetaFilter> ax = new ItemCollection<MetaFilter>();
            IDataAccess bf = GetDataAccess();
            // Driver-filtered route: the raw arguments go to the driver and no local filters are
            // added, so Q later gets an empty list.
            if (GetDbOptionBool(DbOptions.SupportMetaQueryFilter, false)) {
                EvdeFen.Sql.IndexInfo[] bk = bf.GetIndexes(a, s, ac);
                if (bk == null) {
                    bk = ConnectionHelpers.GetIndexInfos(this, a, s, ac);
                }
                aq.B(bk);
            } else {
                // Without a literal table name and with ae.IsOpen set, tables and then views
                // matching the arguments are listed, and each one's indexes are read.
                if (ap == null && ae.IsOpen) {
                    // bm is shared by both listing calls. ShowWarnings carries ae.IsFailed, the
                    // same flag that makes fatal errors rethrow.
                    ExecutionFlags bm = new ExecutionFlags();
                    bm.EnableStreaming = GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true);
                    bm.TrimValues = ae.IsClosed;
                    bm.LogQueries = false;
                    bm.ReadOnly = true;
                    bm.ShowWarnings = ae.IsFailed;
                    EvdeFen.Sql.TableInfo[] bo = null;
                    // Tables and views are listed in separate try blocks, so a failure in one
                    // still leaves the other list. A failure that is not rethrown leaves that
                    // array null.
                    try {
                        bo = GetTableInfos(a, s, ac, bm);
                    } catch (Exception bq) {
                        bool br = SqlNormalization.DriverErrors.IsFatalForMetadata2(bq) && ae.IsFailed;
                        if (br || HandleMetadataException(this, bq)) {
                            throw;
                        } ;
                    }
                    EvdeFen.Sql.TableInfo[] bx = null;
                    try {
                        bx = GetViews2(a, s, ac, bm);
                    } catch (Exception bq) {
                        bool br = SqlNormalization.DriverErrors.IsFatalForMetadata2(bq) && ae.IsFailed;
                        if (br || HandleMetadataException(this, bq)) {
                            throw;
                        } ;
                    }
                    // One loop walks both arrays: positions below ca come from tables and the rest
                    // from views. Example: 3 tables and 2 views give cd 5, and cc 3 reads bx[0].
                    int ca = bo == null ? 0 : bo.Length;
                    int cb = bx == null ? 0 : bx.Length;
                    for (int cc = 0, cd = ca + cb; cc < cd; cc++) {
                        // Each table's lookup has its own try, so a failing table is logged and
                        // skipped when the policy allows it.
                        try {
                            EvdeFen.Sql.TableInfo ce = cc < ca ? bo[cc] : bx[cc - ca];
                            EvdeFen.Sql.IndexInfo[] bk = bf.GetIndexes(ce.GetCatalogName(), ce.GetSchemaName(), ce.GetTableName());
                            if (bk == null) {
                                bk = ConnectionHelpers.GetIndexInfos(this, ce.GetCatalogName(), ce.GetSchemaName(), ce.GetTableName());
                            }
                            aq.B(bk);
                        } catch (Exception bq) {
                            bool br = SqlNormalization.DriverErrors.IsFatalForMetadata2(bq) && ae.IsFailed;
                            if (br || HandleMetadataException(this, bq)) {
                                throw;
                            } ;
                        }
                    }
                } else {
                    EvdeFen.Sql.IndexInfo[] bk = bf.GetIndexes(am, ao, ap);
                    if (bk == null) {
                        bk = ConnectionHelpers.GetIndexInfos(this, am, ao, ap);
                    }
                    aq.B(bk);
                }
                {
                    if (IsConcreteFilter(af)) {
                        ax.Add(af);
                    }
                    if (IsConcreteFilter(ak)) {
                        ax.Add(ak);
                    }
                    if (IsConcreteFilter(al)) {
                        ax.Add(al);
                    }
                }
            }


            aq.Q(ax);
            // u runs only when ae.IsPending is set, after the filters, and c builds the returned
            // array.
            if (ae.IsPending) {
                aq.u();
            }
            return aq.c();
        }

        /// <summary>
        /// Returns the catalogs matching the pattern a. When s is set, fatal driver errors rethrow
        /// regardless of policy.
        /// </summary>
        private CatalogInfo[] ReadCatalogs(string a, bool s) {
            MetaFilter ac = MetaFilter.S(a, "CatalogName", true);
            string ae = ac.Q == 1 ? ac.X : null;
            CatalogCollection af = new CatalogCollection();
            bool ak = GetDbOptionBool(DbOptions.SupportsMultipleCatalogs, false);
            // A non-literal catalog is looked up in order when the driver supports several
            // catalogs: first the connection property named by the CatalogProperty option, then
            // the "catalog" property. Otherwise the connection's current catalog is used.
            if (ae == null) {
                if (ak) {

                    {
                        if (!StringHelper.IsNullOrEmpty(
                            GetConnectionProperty(GetDbOptionText(DbOptions.CatalogProperty))))
                        {
                            ae = GetConnectionProperty(GetDbOptionText(DbOptions.CatalogProperty));
                        } else if (!StringHelper.IsNullOrEmpty(
                            GetConnectionProperty(
                            "catalog")))
                        {
                            ae = GetConnectionProperty("catalog");
                        }
                    }
                } else {
                    ae = GetCatalogName();
                }
            }
            try {
                // All catalogs are listed, each copied with just its name, only when several
                // catalogs are supported and no name was resolved. Otherwise one entry holds the
                // resolved name.
                if (ak) {
                    if (ae == null) {
                        CatalogInfo[] al = GetCatalogs();
                        for (int am = 0; am < al.Length; am++) {
                            af.n(new CatalogInfo(al[am].GetCatalogName(), null));
                        }
                    } else {
                        af.n(new CatalogInfo(ae, null));
                    }
                } else {
                    af.n(new CatalogInfo(ae, null));
                }
                // The filter is applied only when no name was resolved, that is, when the list
                // came from enumeration.
                if (ae == null) {
                    ItemCollection<MetaFilter> ao = new ItemCollection<MetaFilter>();
                    if (ac.Q != 0) {
                        ao.Add(ac);
                    }
                    if (ao.GetCount() > 0) {
                        af.Q(ao);
                    }
                }
            } catch (Exception ap) {
                // Errors are rethrown wrapped by ToOmExceptionFromSource with the METADATA source,
                // unlike the readers above, which rethrow the original exception.
                bool aq = SqlNormalization.DriverErrors.IsFatalForMetadata2(ap) && s;
                if (aq || HandleMetadataException(this, ap)) {
                    throw SqlNormalization.DriverErrors.ToOmExceptionFromSource(ap, ErrorSource.METADATA);
                } ;
            }
            return af.v();
        }

        /// <summary>
        /// Returns schemas as catalog and schema pairs. ac turns on merging of user-defined views,
        /// and ae makes fatal errors rethrow.
        /// </summary>
        private SchemaInfo[] ReadSchemas(string a, string s, bool ac, bool ae) {
            MetaFilter af = MetaFilter.S(a, "CatalogName", true);
            MetaFilter ak = MetaFilter.S(s, "SchemaName", true);
            string al = af.Q == 1 ? af.X : null;
            string am = ak.Q == 1 ? ak.X : null;
            CatalogInfo[] ao = null;
            SchemaCollection ap = new SchemaCollection();
            bool aq = GetDbOptionBool(DbOptions.SupportsMultipleCatalogs, false);
            bool ax = GetDbOptionBool(DbOptions.SupportsMultipleSchemas, false);
            // Catalog and schema are resolved the same way as in ReadCatalogs: the literal
            // pattern, then the option-named property, then the fixed "catalog" or "schema"
            // property. Without multi-catalog or multi-schema support the current name is used.
            if (al == null) {
                if (aq) {
                    {
                        if (!StringHelper.IsNullOrEmpty(
                            GetConnectionProperty(GetDbOptionText(DbOptions.CatalogProperty))))
                        {
                            al = GetConnectionProperty(GetDbOptionText(DbOptions.CatalogProperty));
                        } else if (!StringHelper.IsNullOrEmpty(
                            GetConnectionProperty(
                            "catalog")))
                        {
                            al = GetConnectionProperty("catalog");
                        }
                    }
                } else {
                    al = GetCatalogName();
                }
            }
            if (am == null) {
                if (ax) {
                    {
                        if (!StringHelper.IsNullOrEmpty(
                            GetConnectionProperty(GetDbOptionText(DbOptions.SchemaProperty))))
                        {
                            am = GetConnectionProperty(GetDbOptionText(DbOptions.SchemaProperty));
                        } else if (!StringHelper.IsNullOrEmpty(
                            GetConnectionProperty(
                            "schema")))
                        {
                            am = GetConnectionProperty("schema");
                        }
                    }
                } else {
                    am = GetSchemaName();
                }
            }
            try {
                // Four cases follow, by driver support. With both, a fully known pair becomes one
                // entry; otherwise P lists schemas for the catalog, and a known schema name
                // narrows them by IsKeyMatch.
                if (aq && ax) {
                    SchemaInfo[] bf;
                    if (al != null && am != null) {
                        bf = new SchemaInfo[] { new SchemaInfo(al, am, null) };
                    } else {
                        bf = this.P(al, ae);
                    }
                    if (bf != null) {
                        foreach (SchemaInfo bk in bf) {
                            if (am != null && !StringHelper.IsKeyMatch(bk.GetSchemaName(), am)) {
                                continue ;
                            } ;
                            ap.n(bk);
                        }
                    }
                } else if (aq && !ax) {
                    if (al == null) {
                        ao = GetCatalogs();
                        if (ao != null) {
                            for (int bo = 0; ao != null
                                && bo < ao.Length; bo++) {
                                ap.n(new SchemaInfo(ao[bo].GetCatalogName(),
                                      am, null));
                            }
                        }
                    } else {
                        ap.n(new SchemaInfo(al, am, null));
                    }
                } else if (!aq && ax) {
                    if (am == null) {
                        SchemaInfo[] bf = this.P(null, ae);
                        if (bf != null) {
                            foreach (SchemaInfo bk in bf) {
                                ap.n(bk);
                            }
                        }
                    } else {
                        ap.n(new SchemaInfo(al, am, null));
                    }
                } else {
                    ap.n(new SchemaInfo(al, am, null));
                }
                // User-defined views are merged only when ac is set, IsRealDb is false and a views
                // path is configured.
                if (ac && !ConnectionSettings.IsRealDb() && !StringHelper.IsNullOrEmpty(GetUserDefinedViewsPath())) {
                    UserViewProxy bq = new UserViewProxy(this, null);
                    // A store object in the "UserDefinedViewsStore" property is registered first,
                    // then the JSON provider for the views path.
                    if (GetPropertyValue("UserDefinedViewsStore") != null) {
                        object br = GetPropertyValue("UserDefinedViewsStore");
                        bq.RegisterHandler(new ReflectiveViewProvider(this, br));
                    }
                    bq.RegisterHandler(JsonViewProvider.GetInstance(this, GetUserDefinedViewsPath()));
                    if (bq.HasActiveHandler()) {
                        SchemaInfo[] bx = bq.BuildSchemas();
                        // A built schema is added only if no entry has the same catalog and schema
                        // yet, so on duplicates the earlier entry is kept.
                        foreach (SchemaInfo bk in bx) {
                            if (ap.IndexOfSchema(bk.GetCatalogName(), bk.GetSchemaName()) == -1) {
                                ap.n(bk);
                            }
                        }
                    }
                }
                // Filters are applied only when the catalog or the schema was not resolved. A
                // resolved catalog and schema already narrowed the list while it was being built.
                if (al == null || am == null) {
                    ItemCollection<MetaFilter> bx = new ItemCollection<MetaFilter>();
                    if (af.Q != 0) {
                        bx.Add(af);
                    }
                    if (ak.Q != 0) {
                        bx.Add(ak);
                    }
                    if (bx.GetCount() > 0) {
                        ap.Q(bx);
                    }
                }
            } catch (Exception ca) {
                bool cb = SqlNormalization.DriverErrors.IsFatalForMetadata2(ca) && ae;
                if (cb || HandleMetadataException(this, ca)) {
                    throw SqlNormalization.DriverErrors.ToOmExceptionFromSource(ca, ErrorSource.METADATA);
                } ;
            }
            return ap.H();
        }

        /// <summary>
        /// Creates the shared DataAccessCache on first use and returns the same instance on every
        /// later call.
        /// </summary>
        private DataAccessCache GetDataAccessFactory() {
            if (OptionsInstance == null) {
                OptionsInstance = new DataAccessCache(this);
            }
            return OptionsInstance;
        }

        /// <summary>
        /// Default access includes user views, since mode true leaves the runtime flags unchanged.
        /// </summary>
        private EvdeFen.Sql.IDataAccess GetDataAccess() {
            return GetDataAccessForMode(true);
        }

        private EvdeFen.Sql.IDataAccess GetDataAccessForMode(bool a) {
            DataAccessCache s = GetDataAccessFactory();
            long ac = s.RuntimeFlags;
            // With a false mode the UserViewsFlag bit is flipped by XOR: cleared if RuntimeFlags
            // has it, set if not.
            if (!a) {
                ac ^= DataAccessCache.UserViewsFlag;
            }
            return s.GetAccess(ac);
        }

        /// <summary>
        /// Uses the same lazy creation as GetDataAccessFactory, but builds access from BuildFlags
        /// instead of RuntimeFlags.
        /// </summary>
        private EvdeFen.Sql.IDataAccess GetRelationalDataAccess() {
            if (OptionsInstance == null) {
                OptionsInstance = new DataAccessCache(this);
            }
            return OptionsInstance.GetAccess(OptionsInstance.BuildFlags);
        }

        /// <summary>
        /// Keeps only columns whose GetIsKey is true, in the order GetColumnSetFiltered returned
        /// them.
        /// </summary>
        private EvdeFen.Sql.ColumnInfo[] ReadPrimaryKeyColumns(string a, string s, string ac) {
            ColumnCollection ae = this.GetColumnSetFiltered(a, s, ac, true);
            ColumnCollection af = new ColumnCollection();
            foreach (EvdeFen.Sql.ColumnInfo ak in ae.L()) {
                if (ak.GetIsKey()) {
                    af.AddItem(ak);
                }
            }
            return af.L();
        }

        /// <summary>
        /// Derives foreign keys from column metadata: every column with a non-empty reference is
        /// parsed by ConnectionHelpers.ParseForeignKeys. ae sets ForceRefresh and also makes fatal
        /// errors rethrow.
        /// </summary>
        private ForeignKeyInfo[] ReadForeignKeys(string a, string s, string ac, bool ae) {
            EvdeFen.Sql.ColumnInfo[] af = null;
            try {
                ConnectionFlags ak = new ConnectionFlags();
                ak.UseCache = true;
                ak.ValidateInput = false;
                ak.TrackChanges = true;
                ak.ForceRefresh = ae;
                af = GetColumns2(a, s, ac, ak);
            } catch (Exception al) {
                bool am = SqlNormalization.DriverErrors.IsFatalForMetadata2(al) && ae;
                if (am || HandleMetadataException(this, al)) {
                    throw;
                } ;
            }
            if (af == null) {
                return ColumnFactory.w;
            }
            ForeignKeyCollection ao = null;
            // One PropertyBag is shared across all ParseForeignKeys calls in this loop.
            PropertyBag ap = new PropertyBag();
            for (int aq = 0; aq < af.Length; aq++) {
                EvdeFen.Sql.ColumnInfo ax = af[aq];
                if (!StringHelper.IsNullOrEmpty(ax.GetReference())) {
                    // The collection is created only at the first referencing column, so a table
                    // with no references returns ColumnFactory.w rather than the array of an empty
                    // collection.
                    if (ao == null) {
                        ao = new ForeignKeyCollection();
                    }
                    ao.B(ConnectionHelpers.ParseForeignKeys(ax, ap));
                }
            }
            if (ao == null) {
                return ColumnFactory.w;
            }
            return ao.G();
        }

        /// <summary>
        /// True when any one of the listed ColumnRestriction members is set.
        /// </summary>
        private static bool HasAnyFlag(ColumnRestriction a) {
            return a.b || a.K || a.r || a.c || a.o || a.G || a.N || a.L
                || a.L || a.e || a.U;
        }

        /// <summary>
        /// Creates the metadata cache on first use; later calls reuse it.
        /// </summary>
        private CacheStore GetMetadataSource() {
            if (ColumnCacheInstance == null) {
                ColumnCacheInstance = new CacheStore(this, null);
            }
            return ColumnCacheInstance;
        }

        /// <summary>
        /// Parses the full connection string. Any exception yields a default QueryOptions, so this
        /// method does not throw from parsing.
        /// </summary>
        public QueryOptions GetServerInfo() {
            QueryOptions a;
            try {
                a = QueryOptions.H(this.GetFullConnectionString(), null, null);
            } catch (Exception) {
                a = new QueryOptions();
            }
            return a;
        }

        /// <summary>
        /// Looks up a cached entry by object name and extension and checks it against the given
        /// catalog, schema and name. Example: name "orders" with extension "rsb" looks up
        /// "orders.rsb".
        /// </summary>
        private ObjectDescriptor FindResourceEntry(string a, string s, string ac, string ae) {
            // A null name has no key to look up, so the result is null.
            if (ac == null) {
                return null;
            }
            CacheStore af = GetMetadataSource();
            ObjectDescriptor ak = af.A(ac + "." + ae);
            if (ak == null) {
                return null;
            }
            // Only the first property bag from f is checked. If there is none, the result is null.
            ItemCollection<IPropertyBag> al = af.f(ak);
            if (al.GetCount() <= 0) {
                return null;
            }
            IPropertyBag am = al.ItemAt(0);
            string ao = am.jl("other:catalog");
            // Catalog and schema are compared only when both the argument and the stored value are
            // non-null; a null on either side passes.
            if (a != null && ao != null && !StringHelper.IsKeyMatch(a, ao)) {
                return null;
            }
            string ap = am.jl("other:schema");
            if (s != null && ap != null && !StringHelper.IsKeyMatch(s, ap)) {
                return null;
            }
            string aq = am.jl("info:name");
            // The stored name must always match the requested one.
            if (!StringHelper.IsKeyMatch(ac, aq)) {
                return null;
            }
            return ak;
        }

        /// <summary>
        /// Builds a new collection of fresh ColumnInfo copies. A null input gives an empty
        /// collection.
        /// </summary>
        private static ColumnCollection CopyColumns(ColumnCollection a) {
            ItemCollection<EvdeFen.Sql.ColumnInfo> s = new ItemCollection<EvdeFen.Sql.ColumnInfo>();
            if (a != null) {
                for (int ac = 0; ac < a.GetCount(); ac++) {
                    EvdeFen.Sql.ColumnInfo ae = a.GetItemAt(ac);
                    // Each copy takes its position in the source as its index and gets 0 and a
                    // fixed set of boolean flags. It keeps the names, aliases, type, size,
                    // precision, scale and description.
                    EvdeFen.Sql.ColumnInfo af = EvdeFen.Sql.ColumnInfo.CreateFrom(ae,
                                              ac, ae.GetCatalogName(),
                                              ae.GetSchemaName(),
                                              ae.GetTableName(),
                                              ae.GetTableAlias(),
                                              ae.GetColumnName(),
                                              ae.GetColumnAlias(),
                                              ae.GetDataType(), 0,
                                              ae.GetColumnSize(),
                                              ae.GetPrecision(), ae.GetScale(),
                                              false, false, false, true, false,
                                              false, false, ae.GetDescription(),
                                              null);
                    s.Add(af);
                }
            }
            return new ColumnCollection(s.ToArray());
        }

        /// <summary>
        /// Keys are lowercased first, so keys that differ only in case share one entry. A null
        /// value removes the key; any other value goes to H with the key.
        /// </summary>
        private static void SetOrRemoveEntry(PropertyBag a, string s, string ac) {
            string ae = s.ToLower();
            if (ac == null) {
                if (a.ContainsKey((object)ae)) {
                    a.Remove(ae);
                }
            } else {
                a.H(ae, ac);
            }
        }

        /// <summary>
        /// Interlocked.Increment keeps the counter correct across threads. Each call returns the
        /// incremented value as a decimal string.
        /// </summary>
        internal static string NextUniqueId() {
            return "" + Interlocked.Increment(ref instanceCounter);
        }

        /// <summary>
        /// Returns the index of the first entry matching s by IsKeyMatch, or -1 for a null array or
        /// no match.
        /// </summary>
        private static int IndexOfValue(string[] a, string s) {
            if (a != null) {
                for (int ac = 0; ac < a.Length; ac++)
                    if (StringHelper.IsKeyMatch(a[ac], s)) {
                        return ac;
                    }
            }
            return -1;
        }

        /// <summary>
        /// Accepts Q values 2 through 6. Filters with 0, 1 or any other value are not added where
        /// this check guards the adding.
        /// </summary>
        private static bool IsConcreteFilter(MetaFilter a) {
            return a.Q == 4 || a.Q == 2 || a.Q == 3 || a.Q == 5 || a.Q == 6;
        }

        /// <summary>
        /// Returns true when the caller must rethrow. ThrowFatal rethrows only fatal errors,
        /// ThrowAll rethrows every error, and any other policy rethrows none. Every error that is
        /// not rethrown is logged before false is returned.
        /// </summary>
        public static bool HandleMetadataException(ConnectionBase a, Exception s) {
            ExceptionPolicy ac = ConnectionHelpers.GetReportMetadataLevel((EvdeFen.Sql.IDataConnection)a);
            bool ae;
            switch (ac) {
                case ExceptionPolicy.ThrowFatal:
                    ae = SqlNormalization.DriverErrors.IsFatalForMetadata2(s);
                    break;;
                case ExceptionPolicy.ThrowAll:
                    ae = true;
                    break;;
                default:
                    ae = false;
                    break;;
            }
            if (!ae) {
                a.LogMessage(1, LogModule.SqlTransaction, ErrorFormatter.K(s));
            }
            return ae;
        }

        /// <summary>
        /// Runs validation only when CreateProfileList returns profiles; a null or empty list
        /// returns at once.
        /// </summary>
        public void ValidateConnectionProperties() {
            ItemCollection<ValidationContext> a = this.CreateProfileList();
            if (a == null || a.GetCount() == 0) {
                return ;
            }
            // The runner gets the connection properties, the profiles and the procedure commands.
            // TypeCache and then the property-to-rules map are passed to v before e is called, and
            // a non-null result from e is thrown.
            ValidationRunner s = new ValidationRunner(this.connectionProperties, a, this.GetProcCommands());
            s.v(TypeCache);
            KeyedMap<string, IFactory[]> ac = (KeyedMap<string, IFactory[]>)this.GetDbOptionObject(DbOptions.ConnectionPropertyToValidationRulesMap, null);
            s.v(ac);
            CodedException ae = s.e();
            if (ae != null) {
                throw ae;
            }
        }

        /// <summary>
        /// Warns about a property only when its value is a string, IndexOfKey finds the key, and
        /// the value differs from the knownKeys entry at offset FirstIndex.
        /// </summary>
        private void CheckDeprecatedProperty(string a, object s) {
            if (s is string) {
                int ac = SqlNormalization.ConnectionSettings2.IndexOfKey(a);
                if (ac >= 0) {
                    string ae = SqlNormalization.ConnectionSettings2.knownKeys[ac + SqlNormalization.ConnectionSettings2.FirstIndex];
                    if (!StringHelper.IsKeyMatch(ae, (string)s)) {
                        // The message names the property and the data source name, and gives the
                        // knownKeys entry at offset DefaultLimit as its explanation.
                        this.LogMessage(1, LogModule.InfoConnect,
                                 "Warning: The property {0} has been deprecated, and will be removed in future versions of {1}. To make sure this connection keeps working, please unset this property. Explanation: {2}"
                        , a, SqlNormalization.ConnectionSettings2.DataSourceName, SqlNormalization.ConnectionSettings2.knownKeys[ac + SqlNormalization.ConnectionSettings2.DefaultLimit]);
                    }
                }
            }
        }
    }
}
