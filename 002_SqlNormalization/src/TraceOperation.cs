/*
 * Represents one traced operation as a node in a stack, holding its id, label and statement plus a
 * link to the operation that was current when it started. Push returns a new child linked to this
 * node, and Pop returns the parent. A caller therefore replaces its current reference with the
 * result of each call.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class TraceOperation {
        public TraceOperation(SqlStatement query, string location_hint, int ord) : this(query, location_hint, null, ord) { }

        private TraceOperation(SqlStatement query, string location_hint, TraceOperation parent, int ord) {
            this.query = query;
            this.location_hint = location_hint;
            this.parent = parent;
            this.ord = ord;
        }

        public int GetId() {
  
            return ord;
        }

        public string GetIdText() {
            return StringHelper.nQ(ord);
        }

        public string GetLabel() {
            return location_hint;
        }

        public TraceOperation GetParent() {
  
            return parent;
        }

        public TraceOperation Push(SqlStatement query, string location_hint, int ord) {
            return new TraceOperation(query, location_hint, this, ord);
        }

        /// <summary>
        /// Returns null for a root operation, leaving the caller with no current operation.
        /// </summary>
        public TraceOperation Pop() {
            return parent;
        }

        /// <summary>
        /// Produces the id text, then ": [label]", then a new tab-indented line with "(query): "
        /// and the statement text; an empty label or statement text is left out.
        /// </summary>
        public override string ToString() {
            string queryS = query != null ? query.ToString() : "";

            string ret = GetIdText();

            if (!StringHelper.IsNullOrEmpty(location_hint)) {
                ret = ret + ": [" + location_hint + "]";
            }

            if (!StringHelper.IsNullOrEmpty(queryS)) {
                ret = ret + "\r\n\t(query): " + queryS;
            }


            return ret;
        }

        private int ord;
        private string location_hint;
        private SqlStatement query;
        private TraceOperation parent;
    }
}
