/*
 * Keeps user defined views for one connection at a configured location, loading them lazily and
 * rewriting the whole set on every create, alter or drop. GetInstance shares one provider per
 * connection through the registry from GetResultCache. Load fills the paired ViewNames and
 * ViewQueries arrays from a uuL built on the location and rejects duplicate names. ApplyChange
 * calls Load, checks the change with IndexOfView, passes each remaining view to a uuz, then calls
 * ClearCache so the next read reloads.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class JsonViewProvider : ViewProviderBase, IReleasable {
        /// <summary>
        /// An instance already held under JSONViewsInstance is returned as is, so the location
        /// given on later calls for the same connection is not used; otherwise a new provider is
        /// built and passed to qX under that key.
        /// </summary>
        public static JsonViewProvider GetInstance(DataConnection connection, string location) {
            IHandlerRegistry e = connection.GetResultCache();
            JsonViewProvider f = (JsonViewProvider) e.Get("JSONViewsInstance");
            bool k = f == null;
            if (!k) {
                return f;
            }

            f = new JsonViewProvider(connection, location);
            e.qX("JSONViewsInstance", f);
            return f;
        }
        private string location;
        private bool configured;
        /// <summary>
        /// configured takes the result of StringHelper.W on the location; IsHidden reports it, and
        /// Load makes the same call to choose between reading the location and using empty arrays.
        /// </summary>
        public JsonViewProvider(DataConnection connection, string location) : 
                base(connection) {
            this.location = location;
            bool e = StringHelper.W(location);
            if (e) {
                this.configured = true;
            } else {
                this.configured = false;
            }
        }

        public override bool IsHidden() {
            return this.configured;
        }

        /// <summary>
        /// Runs only while ViewNames is null, so one load serves all calls until ClearCache. Any
        /// exception from y is rethrown as a METADATA error with code 0 and the original message.
        /// Each loop step appends to both collections, keeping ViewNames[i] paired with
        /// ViewQueries[i].
        /// </summary>
        protected internal override void Load() {
            bool h = ViewNames == null;
            if (h) {
                bool k = StringHelper.W(this.location);
                if (k) {
                    uuL a = new uuL(this.location, this.Context.GetLogger());
                    try {
                        a.y();
                    } catch (Exception d) {
                        throw DriverErrors.CreateWrapped(new ErrorRecord(ErrorSource.METADATA, 0, StringHelper.GetMessage(d)), d);
                    }

                    ItemCollection<string> e = new ItemCollection<string>();
                    ItemCollection<string> f = new ItemCollection<string>();
                    while (a.L()) {
                        e.Add(a.u());
                        f.Add(a.m());
                    }

                    ViewNames = e.ToArrayOf(typeof(string)) as string[];
                    ViewQueries = f.ToArrayOf(typeof(string)) as string[];
                    this.ValidateViewNames();
                    return;
                }

                // Empty arrays rather than null, so later calls skip the load.
                ViewNames = new string[0];
                ViewQueries = new string[0];
            }
        }

        /// <summary>
        /// Load runs first so IndexOfView sees current names. CREATE fails if the name exists,
        /// ALTER and DROP fail if it does not; other mode values get no check. DROP passes a null
        /// query, so text stays null.
        /// </summary>
        protected internal override bool ApplyChange(int mode, string name, SqlQueryStatement query) {
            this.Load();
            int f = IndexOfView(name);
            bool k = mode == ViewProviderBase.ModeCreate;
            if (k) {
                k = f != -1;
                if (k) {
                    string m = "CREATE LOCAL VIEW failed. The local view already exists. View: {0}";
                    object[] n = new object[1];
                    n[0] = name;
                    throw DriverExceptionFactory.CreateDriverException(ViewErrorSource, m, n);
                }
            } else {
                k = mode == ViewProviderBase.ModeAlter;
                if (k) {
                    k = f != -1;
                    if (!k) {
                        string p = "ALTER LOCAL VIEW failed. The local view does not exist. View: {0}";
                        object[] q = new object[1];
                        q[0] = name;
                        throw DriverExceptionFactory.CreateDriverException(ViewErrorSource, p, q);
                    }
                } else {
                    k = mode == ViewProviderBase.ModeDrop;
                    if (k) {
                        k = f != -1;
                        if (!k) {
                            string t = "DROP LOCAL VIEW failed. The local view does not exist. View: {0}";
                            object[] v = new object[1];
                            v[0] = name;
                            throw DriverExceptionFactory.CreateDriverException(ViewErrorSource, t, v);
                        }
                    }
                }
            }

            uuz h = null;
            try {
                string text = null;
                k = query != null;
                if (k) {
                    SqlBuilder m = SqlBuilder.CreateBuilder();
                    text = m.Build((SqlStatement) query);
                }

                // Every view is passed to h.S in its current order except the target, which goes
                // with the new text on ALTER and is left out on DROP; CREATE adds the new view
                // last. For views A, B, C, altering B sends A, new B, C; dropping B sends A and C.
                h = new uuz(this.location, this.Context.GetLogger());
                h.d();
                for (int n = 0; n < ViewNames.Length; n++) {
                    k = f != n;
                    if (k) {
                        h.S(ViewNames[n], ViewQueries[n]);
                    } else {
                        k = mode == ViewProviderBase.ModeAlter;
                        if (k) {
                            h.S(ViewNames[n], text);
                        }
                    }
                }

                k = mode == ViewProviderBase.ModeCreate;
                if (k) {
                    h.S(name, text);
                }
            } finally {
                k = h == null;
                if (!k) {
                    h.W();
                }
            }

            // The loaded arrays are not patched; clearing them forces a reload, and the column
            // cache, indexed like ViewNames, goes with them.
            this.ClearCache();
            return true;
        }

        /// <summary>
        /// Index of the first name IsKeyMatch pairs with the given one, or -1 when none matches or
        /// nothing is loaded.
        /// </summary>
        private int IndexOfView(string name) {
            bool f = ViewNames == null;
            if (!f) {
                for (int d = 0; d < ViewNames.Length; d++) {
                    f = StringHelper.IsKeyMatch(name, ViewNames[d]);
                    if (f) {
                        return d;
                    }
                }
            }

            return -1;
        }

        private void ClearCache() {
            this.ViewNames = null;
            this.ViewQueries = null;
            this.ColumnCache = null;
        }
    }
}
