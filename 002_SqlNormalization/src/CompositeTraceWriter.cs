/*
 * Fans each tracing call out to two statement loggers. The primary QueryTracer is called first,
 * and the secondary TraceWriter is called only when it is set, with the same arguments in the same
 * order. A null secondary therefore turns the class into a plain pass-through. GetSummary is the
 * one call that is not forwarded and reports the primary's summary alone.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class CompositeTraceWriter : IStatementLogger {
        public void BeginStatement(IDataStatement query, string location_hint, bool batch, int numRows) {
            // Primary runs before the secondary here and in every method below, so an exception
            // from primary stops the call before it reaches the secondary.
            primary.BeginStatement(query, location_hint, batch, numRows);

            if (secondary != null) {
                secondary.BeginStatement(query, location_hint, batch, numRows);
            }
        }

        public void BeginQuery(IDataStatement query, string location_hint) {
            primary.BeginQuery(query, location_hint);

            if (secondary != null) {
                secondary.BeginQuery(query, location_hint);
            }
        }

        public void BeginIndexedStatement(IDataStatement query, string location_hint, int batchIdx) {
            primary.BeginIndexedStatement(query, location_hint, batchIdx);

            if (secondary != null) {
                secondary.BeginIndexedStatement(query, location_hint, batchIdx);
            }
        }

        public void BeginQuery(SqlStatement stmt, string location_hint) {
            primary.BeginQuery(stmt, location_hint);

            if (secondary != null) {
                secondary.BeginQuery(stmt, location_hint);
            }
        }

        public void BeginRawQuery(string location_hint) {
            primary.BeginRawQuery(location_hint);

            if (secondary != null) {
                secondary.BeginRawQuery(location_hint);
            }
        }

        public void EndOperation(System.Exception error, IResultSet result) {
            primary.EndOperation(error, result);

            if (secondary != null) {
                secondary.EndOperation(error, result);
            }
        }

        public void LogOperation(string id_hint, LogLevel type) {
            primary.LogOperation(id_hint, type);

            if (secondary != null) {
                secondary.LogOperation(id_hint, type);
            }
        }

        public void LogOperation(int slice, string pHint) {
            primary.LogOperation(slice, pHint);

            if (secondary != null) {
                secondary.LogOperation(slice, pHint);
            }
        }

        public void LogEvaluation(IQueryEvaluationResult qle, OperationRank lvl) {
            primary.LogEvaluation(qle, lvl);

            if (secondary != null) {
                secondary.LogEvaluation(qle, lvl);
            }
        }

        public void LogParameters(IDataStatement stmt) {
            primary.LogParameters(stmt);

            if (secondary != null) {
                secondary.LogParameters(stmt);
            }
        }

        public void Flush() {
            primary.Flush();

            if (secondary != null) {
                secondary.Flush();
            }
        }

        /// <summary>
        /// Only the primary contributes to the summary; the secondary's text is not included.
        /// </summary>
        public string GetSummary() {
            return primary.GetSummary();
        }

        public void ReleaseOutput() {
            primary.ReleaseOutput();

            if (secondary != null) {
                secondary.ReleaseOutput();
            }
        }

        /// <summary>
        /// Dereferenced without a null check in every method.
        /// </summary>
        private QueryTracer primary;
        /// <summary>
        /// Optional second target; each forwarding method checks it for null first.
        /// </summary>
        private TraceWriter secondary;
    }
}
