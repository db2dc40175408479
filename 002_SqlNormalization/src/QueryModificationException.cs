/*
 * An exception carrying a kind value and an arbitrary payload for callers to inspect. Its text
 * names only the kind, never the payload.
 */
using System;

namespace SqlNormalization {
    internal partial class QueryModificationException : Exception {
        private QueryModificationException.aH kind;
        private object payload;
        public QueryModificationException(QueryModificationException.aH errorKind, object value) {
            kind = errorKind;
            payload = value;
        }
        public QueryModificationException.aH GetErrorKind() { return kind; }
        public object GetPayload() { return payload; }
        public override string ToString() { return "Internal query modification error: " + kind; }
    }
}
