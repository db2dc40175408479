/*
 * Walks a parsed statement and replaces references to user defined views with the nested queries
 * each ViewStore's ResolveTable returns. Rewrite resets the changed flag, runs Modify and reports
 * whether any table or join was replaced. In detect-only mode tables are left as they were and
 * WasModified tells whether a view was found.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class ViewQueryRewriter : SqlModifier {
        private ItemCollection<ViewStore> viewStores;
        private bool changed = false;
        private bool detectOnly = false;
        private bool detected = false;
        private bool anySchema = false;
        public ViewQueryRewriter(bool detectOnly, bool anySchema) : 
                base() {
            this.detectOnly = detectOnly;
            this.anySchema = anySchema;
        }

        public bool Rewrite(ItemCollection<ViewStore> stores, SqlParser parser) {
            this.viewStores = stores;
            this.changed = false;
            this.Modify(parser);
            return this.changed;
        }

        public bool WasModified() {
            return this.detected;
        }

        /// <summary>
        /// Nested join and nested query tables go straight to the base visit. Any other table
        /// passes through every store in order, each receiving the previous result; a new reference
        /// marks the statement changed.
        /// </summary>
        protected override SqlTable Visit(SqlTable table) {
            bool h = table.IsNestedJoinTable() || table.IsNestedQueryTable();
            if (h) {
                return base.Visit(table);
            }

            SqlTable c = table;
            ItemEnumerator<ViewStore> k = this.viewStores.GetItemEnumerator();
            try {
                while (k.MoveNext()) {
                    ViewStore d = k.Current;
                    c = d.ResolveTable(c, this.anySchema);
                }
            } finally {
                h = k == null;
                if (!h) {
                    ((IDisposable)k).Dispose();
                }
            }

            h = c == table;
            if (!h) {
                this.changed = true;
            }

            // A join that comes back as a new object makes the table be rebuilt around it, copying
            // every other part.
            h = table.HasJoin();
            if (h) {
                SqlJoin e = table.GetJoin();
                SqlJoin f = this.Visit(e);
                h = e == f;
                if (!h) {
                    this.changed = true;
                    c = SqlTable.CreateBuilder(c.GetCatalog(), c.GetSchema(), c.GetName()).SetAlias(c.GetAlias()).SetJoin(f).SetNestedJoin(c.GetNestedJoin()).SetQuery(c.GetQuery()).SetTableValueFunction(c.GetTableValueFunction()).SetCrossApply(c.GetCrossApply()).SetPivot(c.GetPivot()).Build();
                }
            }

            // In detect-only mode the finding goes into detected and the original table is
            // returned, leaving the statement unaltered.
            h = !this.detectOnly;
            if (!h) {
                this.detected = this.changed;
                return table;
            }

            return c;
        }

        /// <summary>
        /// Only general columns are checked, against their own table or else the statement's table.
        /// If the stores turn that into a nested query table, the column is rebound to a table
        /// named by its alias, keeping a wildcard a wildcard. These replacements do not set
        /// changed.
        /// </summary>
        protected override SqlColumn Visit(SqlColumn column) {
            bool h = !(column is SqlGeneralColumn);
            if (!h) {
                SqlTable c = null;
                h = column.GetTable() == null;
                if (!h) {
                    c = column.GetTable();
                } else {
                    c = this._statement.GetTable();
                }

                h = c == null;
                if (!h) {
                    SqlTable d = c;
                    ItemEnumerator<ViewStore> k = this.viewStores.GetItemEnumerator();
                    try {
                        while (k.MoveNext()) {
                            ViewStore e = k.Current;
                            c = e.ResolveTable(c, this.anySchema);
                        }
                    } finally {
                        h = k == null;
                        if (!h) {
                            ((IDisposable)k).Dispose();
                        }
                    }

                    h = d == c || !c.IsNestedQueryTable();
                    if (!h) {
                        string f = c.GetAlias();
                        SqlTable g = SqlTable.CreateBuilder(f).Build();
                        h = !(column is SqlWildcardColumn);
                        if (!h) {
                            return new SqlWildcardColumn(g);
                        }

                        return new SqlGeneralColumn(g, column.GetColumnName(), column.GetAlias(), column.GetValueExpr(), column.HasAlias());
                    }
                }
            }

            return base.Visit(column);
        }
    }
}
