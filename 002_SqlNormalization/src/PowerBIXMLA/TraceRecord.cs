namespace SqlNormalization.PowerBIXMLA {
    using EvdeFen.Sql;

    /// <summary>
    /// Represents a node in a linked list of operation tracing records.
    /// </summary>
    internal sealed class TraceRecord {

        public TraceRecord(SqlStatement query, string description, int number)
            : this(query, description, null, number) {
        }

        public int q() {
            return number;
        }

        public string g() {
            return mc.Re(number);
        }

        public string L() {
            return description;
        }

        public TraceRecord H() {
            return parent;
        }

        /// <summary>
        /// Creates a child whose parent is this record; this record itself is not changed.
        /// </summary>
        public TraceRecord g(SqlStatement query, string description, int number) {
            return new TraceRecord(query, description, this, number);
        }

        /// <summary>
        /// Same as H; used when popping the current operation.
        /// </summary>
        public TraceRecord a() {
            return parent;
        }

        /// <summary>
        /// Returns the number, then the description in brackets and the query text only when each
        /// is non-empty, for example "5: [Fetch]".
        /// </summary>
        public override string ToString() {
            string queryText = (query != null) ? query.ToString() : "";
            string text = this.g();
            if(!mc.PR(description)) {
                text = text + ": [" + description + "]";
            }

            if(!mc.PR(queryText)) {
                text = text + "\r\n\t(query): " + queryText;
            }

            return text;
        }

        private TraceRecord(SqlStatement query, string description, TraceRecord parent, int number) {
            this.query = query;
            this.description = description;
            this.parent = parent;
            this.number = number;
        }

        private int number;

        private string description;

        private SqlStatement query;

        private TraceRecord parent;
    }
}
