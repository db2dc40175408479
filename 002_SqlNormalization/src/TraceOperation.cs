/*
 * Represents one traced operation as an unchanging node in a parent-linked stack. Push returns a
 * new child whose parent is the receiver, and Pop returns that parent without changing anything,
 * so the caller must keep the returned reference as the new top.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class TraceOperation {
        /// <summary>
        /// Public construction always creates a root with no parent; child nodes come only from
        /// Push.
        /// </summary>
        public TraceOperation(SqlStatement query, string location_hint, int ord) : this(query, location_hint, null, ord) { }

        private TraceOperation(SqlStatement query, string location_hint, TraceOperation parent, int ord) {
            this.query = query;
            this.location_hint = location_hint;
            this.parent = parent;
            this.ord = ord;
        }

        public int GetId() {
  
            int ret = ord;

            

            return ret;
        }

        public string GetIdText() {
            string ret = StringHelper.nQ(ord);

            

            return ret;
        }

        public string GetLabel() {
            string ret = location_hint;

            

            return ret;
        }

        public TraceOperation GetParent() {
  
            TraceOperation ret = parent;

            

            return ret;
        }

        public TraceOperation Push(SqlStatement query, string location_hint, int ord) {
            TraceOperation ret = new TraceOperation(query, location_hint, this, ord);

            

            return ret;
        }

        public TraceOperation Pop() {
            TraceOperation ret = parent;

            

            return ret;
        }

        /// <summary>
        /// Produces the id text, then ': [hint]', then a tab-indented '(query): ' line; the hint
        /// part and the query part are each left out when empty.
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
