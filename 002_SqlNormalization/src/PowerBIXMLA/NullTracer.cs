namespace SqlNormalization.PowerBIXMLA {
    using System;

    /// <summary>
    /// Does nothing. It's here for internal use only. Do not use.
    /// </summary>
    internal class NullTracer : XrY {

        /// <summary>
        /// Returns one shared instance created at type load; the type has no state, so sharing it
        /// is harmless.
        /// </summary>
        public static NullTracer I() {
            return instance;
        }

        public NullTracer() {
        }

        public void WK(EvdeFen.Sql.IDataStatement statement, string description, bool newQuery, int index) {
        }

        public void Ji(EvdeFen.Sql.IDataStatement statement, string description) {
        }

        public void Gc(EvdeFen.Sql.IDataStatement statement, string description, int index) {
        }

        public void Ji(EvdeFen.Sql.SqlStatement query, string description) {
        }

        public void ox(string description) {
        }

        public void Js(Exception ex, EvdeFen.Sql.IResultSet rs) {
        }

        public void Jy(string message, XrQ type) {
        }

        public void Jy(int slice, string message) {
        }

        public void Je(EvdeFen.Sql.IQueryEvaluationResult result, EvdeFen.Sql.OperationRank rank) {
        }

        public void oA(EvdeFen.Sql.IDataStatement statement) {
        }

        public void PW() {
        }

        public string PG() {
            return "";
        }

        public void Pd() {
        }

        private static NullTracer instance = new NullTracer();
    }
}
