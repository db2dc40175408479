/*
 * Provides a statement logger that accepts every tracing call and does nothing, and returns an
 * empty string from GetSummary. It can stand wherever a logger is required without producing
 * output. A shared instance is available through GetInstance, although the public constructor
 * still allows separate instances to be created.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class NullTraceWriter : IStatementLogger {
        /// <summary>
        /// Returns the same object on every call, created when the class is initialised.
        /// </summary>
        public static NullTraceWriter GetInstance() {
  
            return instance;
        }

        public void BeginStatement(IDataStatement query, string location_hint, bool batch, int numRows) {
  
            

            

        }

        public void BeginQuery(IDataStatement query, string location_hint) {
  
            

            

        }


        public void BeginIndexedStatement(IDataStatement query, string location_hint, int batchIdx) {
  
            

            

        }


        public void BeginQuery(SqlStatement stmt, string location_hint) {
  
            

            

        }

        public void BeginRawQuery(string location_hint) {
  
            

            

        }

        public void EndOperation(System.Exception error, IResultSet result) {
  
            

            

        }

        public void LogOperation(string id_hint, LogLevel type) {
  
            

            

        }

        public void LogOperation(int slice, string pHint) {
  
            

            

        }

        public void LogEvaluation(IQueryEvaluationResult qle, OperationRank lvl) {
  
            

            

        }

        public void LogParameters(IDataStatement stmt) {
  
            

            

        }

        public void Flush() {
  
            

            

        }

        /// <summary>
        /// An empty string, not null.
        /// </summary>
        public string GetSummary() {
            return "";
        }

        public void ReleaseOutput() {
  
            

            

        }

        public NullTraceWriter() {  }

        private static NullTraceWriter instance = new NullTraceWriter();
    }
}
