/*
 * Shared logic for the view providers: subclasses fill the paired ViewNames and ViewQueries arrays
 * in Load and apply changes in ApplyChange, while this class answers lookups from those arrays.
 * Each of the three lookups calls Load first. ResolveTable swaps a table naming a view for a
 * nested query built from the view's SQL, and GetColumnInfos runs that SQL once per view to learn
 * its columns, keeping them in ColumnCache at the view's index. CreateView, AlterView and DropView
 * map to ApplyChange with the three mode values.
 */
using System;
using System.Collections.Generic;

using EvdeFen.Sql;

namespace SqlNormalization {
    internal abstract class ViewProviderBase : ViewStore {
        protected internal const ErrorSource ViewErrorSource = (ErrorSource)12;

        /// <summary>
        /// Entry i of ViewNames goes with entry i of ViewQueries and of ColumnCache; a ColumnCache
        /// slot stays null until that view's columns are first read.
        /// </summary>
        protected internal string[] ViewNames;
        protected internal string[] ViewQueries;
        protected internal ColumnInfo[][] ColumnCache;
        protected internal DataConnection Context;
        protected internal string Schema;
        protected internal bool Enabled;

        protected internal static readonly int ModeCreate = 0;
        protected internal static readonly int ModeAlter = 1;
        protected internal static readonly int ModeDrop = 2;

        protected internal abstract void Load();

        protected internal abstract bool ApplyChange(int mode, string name, SqlQueryStatement query);

        public ViewProviderBase(DataConnection context) : 
                base() {
            this.Context = context;
        }

        public override void SetSchemaName(string schema) {
            Schema = schema;
        }

        /// <summary>
        /// The kind argument is not consulted; the loaded names come back as they are.
        /// </summary>
        public override string[] GetNamesOfKind(string kind) {
            this.Load();
            return this.ViewNames;
        }

        /// <summary>
        /// Returns null when the table is null or empty, when the schema fails IsKeyMatch against
        /// Schema, or when QJ gives a negative index for the table.
        /// </summary>
        public override ColumnInfo[] GetColumnInfos(string catalog, string schema, string table) {
            this.Load();
            bool s = !StringHelper.IsNullOrEmpty(table);
            if (!s) {
                return null;
            }

            s = StringHelper.IsKeyMatch(schema, Schema);
            if (!s) {
                return null;
            }

            int f = StringHelper.QJ(this.ViewNames, table);
            s = f >= 0;
            if (!s) {
                return null;
            }

            // The cache is sized to the number of views on first need, and each slot is filled
            // once; stored copies keep the catalog, schema and table of the call that built them.
            s = ColumnCache == null;
            if (s) {
                ColumnCache = new ColumnInfo[this.ViewNames.Length][];
            }

            ColumnInfo[] h = ColumnCache[f];
            s = h == null;
            if (s) {
                ColumnInfo[] k = GetViewColumns(ViewQueries[f]);

                h = new ColumnInfo[k.Length];
                // When ChangeNotifier.bys is set, catalog, schema, table and each column alias
                // pass through StringHelper.fc first.
                bool normalizeCase = this.Context.ChangeNotifier.bys;
                s = !normalizeCase;
                if (!s) {
                    catalog = StringHelper.fc(catalog);
                    schema = StringHelper.fc(schema);
                    table = StringHelper.fc(table);
                }

                for (int n = 0; n < k.Length; n++) {
                    ColumnInfo o = k[n];
                    string p = o.GetColumnAlias();
                    s = !normalizeCase;
                    if (!s) {
                        p = StringHelper.fc(p);
                    }

                    // The view column's alias fills both name arguments, and ordinal, types, sizes
                    // and flags come from the view's metadata.
                    h[n] = ColumnInfo.CreateFrom(o, o.GetOrdinal(), catalog, schema, table, table, p, p, o.GetDataType(), o.GetBinaryDataType(), o.GetColumnSize(), o.GetPrecision(), o.GetScale(), o.GetIsDbGenerated(), o.GetIsOwnedByDB(), o.GetIsHidden(), o.GetIsNullable(), o.GetIsReadonly(), o.GetIsKey(), o.GetIsAutoIncrement(), o.GetDescription(), o.GetReference());
                }

                ColumnCache[f] = h;
            }

            return h;
        }

        /// <summary>
        /// Returns the same reference unless anySchema is set or the schema matches, and the name
        /// is a view. A view Sales becomes a table NESTED_QUERYSales whose query is the parsed
        /// SELECT, keeping alias, joins, table valued function, cross apply and pivot.
        /// </summary>
        public override SqlTable ResolveTable(SqlTable table, bool anySchema) {
            this.Load();
            bool m = anySchema || StringHelper.IsKeyMatch(table.GetSchema(), Schema);
            if (!m) {
                return table;
            }

            int e = StringHelper.QJ(this.ViewNames, table.GetName());
            m = e >= 0;
            if (!m) {
                return table;
            }

            string f = ViewQueries[e];
            SqlParser h = this.ParseViewQuery(f);
            return SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), "NESTED_QUERY" + table.GetName()).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(h.GetSelect()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
        }

        public override bool IsHidden() {
            return Enabled;
        }

        public override bool CreateView(string name, SqlQueryStatement query) {
            return this.ApplyChange(ModeCreate, name, query);
        }

        public override bool AlterView(string name, SqlQueryStatement query) {
            return this.ApplyChange(ModeAlter, name, query);
        }

        public override bool DropView(string name) {
            return this.ApplyChange(ModeDrop, name, null);
        }

        /// <summary>
        /// Names compare under the current culture ignoring case, so Sales and SALES raise a
        /// METADATA error; null names are skipped.
        /// </summary>
        protected internal void ValidateViewNames() {
            bool h = ViewNames == null;
            if (!h) {
                var a = new OrderedStoreBase<string, string>((IComparer<string>)StringComparer.CurrentCultureIgnoreCase);

                for (int d = 0; d < ViewNames.Length; d++) {
                    string e = ViewNames[d];
                    h = e == null;
                    if (!h) {
                        h = a.ContainsKey(e);
                        if (h) {
                            string m = "Invalid User Defined View configuration. There are multiple views with the name: {0}";
                            object[] k = new object[1];
                            k[0] = e;
                            string f = ExceptionMessageBuilder.d(m, k);
                            throw DriverErrors.CreateWrapped(new ErrorRecord(ErrorSource.METADATA, 0, f), null);
                        }

                        a.oX(e, e);
                    }
                }
            }
        }

        public void Reset() {
        }

        /// <summary>
        /// A detect-only ViewQueryRewriter over this store alone first refuses a query that refers
        /// to another view of the same store. The query then runs as a SelectCommand with execution
        /// flags 2 and no parameters, and its metadata is read before the finally block closes the
        /// result set and then the statement.
        /// </summary>
        private ColumnInfo[] GetViewColumns(string query) {
            IResultSet d = null;
            SelectCommand e = null;
            SqlParser f = this.ParseViewQuery(query);
            ItemCollection<ViewStore> h = new ItemCollection<ViewStore>();
            h.Add(this);
            ViewQueryRewriter k = new ViewQueryRewriter(true, false);
            k.Rewrite(h, f);
            bool o = !k.WasModified();
            if (!o) {
                string s = "The query \"{0}\" is an invalid user defined view's query. The query contains other user defined views.";
                object[] p = new object[1];
                p[0] = query;
                throw DriverExceptionFactory.CreateDriverException(ViewErrorSource, s, p);
            }

            try {
                e = new SelectCommand();
                e.SetConnection(this.Context);
                e.SetParser(f);
                e.SetAttempt(1);
                e.ResolveTable();
                e.SetExecutionFlags(2);
                d = e.Execute(new QueryParameterCollection());
                return d.GetMetadata();
            } catch (CodedException m) {
                string x = "Retrieving view columns failed.";
                object[] p = new object[1];
                p[0] = m;
                throw DriverExceptionFactory.CreateDriverException(ViewErrorSource, x, p);
            } finally {
                o = d == null;
                if (!o) {
                    d.Close();
                }

                o = e == null;
                if (!o) {
                    e.CloseStatement();
                }
            }
        }

        /// <summary>
        /// A null query, a failed parse and a statement without a SELECT each raise their own
        /// driver error.
        /// </summary>
        private SqlParser ParseViewQuery(string query) {
            bool f = !(query == null);
            if (!f) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The defined query is null.", new object[0]);
            }

            SqlParser d = SqlParser.Parse(query);
            f = d.failedParseException == null;
            if (!f) {
                string k = "Invalid view query. Query:{0}, Error:{1}";
                object[] m = new object[2];
                m[0] = d.GetOriginal();
                m[1] = StringHelper.GetMessage(d.failedParseException);
                throw DriverExceptionFactory.CreateDriverException(ViewErrorSource, k, m);
            }

            f = d.GetSelect() == null;
            if (f) {
                string q = "The view query must be a select query. Query:{0}.";
                object[] o = new object[1];
                o[0] = d.GetOriginal();
                throw DriverExceptionFactory.CreateDriverException(ViewErrorSource, q, o);
            }

            return d;
        }
    }
}
