/*
 * Reads user defined views from an arbitrary target object through a ProxyBase set up with the
 * names listViews and getView, and offers them read-only: ApplyChange returns false, so create,
 * alter and drop report no change.
 */
using System.Collections.Generic;

using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class ReflectiveViewProvider : ViewProviderBase {
        private ProxyBase proxy;
        private object target;
        /// <summary>
        /// Enabled, which the base IsHidden returns, is set only when a target is given.
        /// </summary>
        public ReflectiveViewProvider(DataConnection connection, object target) : 
                base(connection) {
            this.target = target;
            bool e = this.target == null;
            if (!e) {
                this.Enabled = true;
            }
        }

        /// <summary>
        /// Slot 0 is set up with listViews and no parameter types, slot 1 with getView and one
        /// string; u is then called with the slot index. A slot 0 result that is not a
        /// List&lt;string&gt; yields empty arrays, and a null slot 1 result is stored as an empty
        /// query.
        /// </summary>
        protected internal override void Load() {
            bool h = ViewNames == null;
            if (!h) {
                return;
            }

            this.proxy = new ProxyBase(this.target, 2);
            this.proxy.L(0, "listViews", new System.Type[0]);
            ProxyBase n = this.proxy;
            int o = 1;
            string p = "getView";
            System.Type[] k = new System.Type[1];
            k[0] = typeof(string);
            n.L(o, p, k);
            object a = this.proxy.u(0, new object[0]);
            h = !(a is List<string>);
            if (!h) {
                List<string> d = (List<string>) a;
                ViewNames = d.ToArray();
                ViewQueries = new string[ViewNames.Length];
                for (int e = 0; e < ViewNames.Length; e++) {
                    ProxyBase q = this.proxy;
                    int s = 1;
                    object[] m = new object[1];
                    m[0] = ViewNames[e];
                    object f = q.u(s, m);
                    h = !(f == null);
                    if (!h) {
                        ViewQueries[e] = "";
                    } else {
                        ViewQueries[e] = (string)f;
                    }
                }

                this.ValidateViewNames();
                return;
            }

            ViewNames = new string[0];
            ViewQueries = new string[0];
        }

        protected internal override bool ApplyChange(int mode, string name, SqlQueryStatement query) {
            return false;
        }
    }
}
