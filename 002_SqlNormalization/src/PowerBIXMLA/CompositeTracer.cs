namespace SqlNormalization.PowerBIXMLA {
    using System;

    using EvdeFen.Sql;

    /// <summary>
    /// Dispatches the calls to all contained traces.
    /// </summary>
    internal class CompositeTracer : XrY {

        public CompositeTracer(XmlTracer xmlTracer, ConsoleTracer consoleTracer) {
            this.xmlTracer = xmlTracer;
            this.consoleTracer = consoleTracer;
        }

        public void WK(IDataStatement statement, string description, bool newQuery, int instance) {
            xmlTracer.WK(statement, description, newQuery, instance);
            if(consoleTracer != null) {
                consoleTracer.WK(statement, description, newQuery, instance);
            }
        }

        public void Ji(IDataStatement statement, string description) {
            xmlTracer.Ji(statement, description);
            if(consoleTracer != null) {
                consoleTracer.Ji(statement, description);
            }
        }

        public void Gc(IDataStatement statement, string description, int index) {
            xmlTracer.Gc(statement, description, index);
            if(consoleTracer != null) {
                consoleTracer.Gc(statement, description, index);
            }
        }

        public void Ji(SqlStatement query, string description) {
            xmlTracer.Ji(query, description);
            if(consoleTracer != null) {
                consoleTracer.Ji(query, description);
            }
        }

        public void ox(string description) {
            xmlTracer.ox(description);
            if(consoleTracer != null) {
                consoleTracer.ox(description);
            }
        }

        public void Js(Exception ex, IResultSet rs) {
            xmlTracer.Js(ex, rs);
            if(consoleTracer != null) {
                consoleTracer.Js(ex, rs);
            }
        }

        public void Jy(string message, XrQ type) {
            xmlTracer.Jy(message, type);
            if(consoleTracer != null) {
                consoleTracer.Jy(message, type);
            }
        }

        public void Jy(int slice, string message) {
            xmlTracer.Jy(slice, message);
            if(consoleTracer != null) {
                consoleTracer.Jy(slice, message);
            }
        }

        public void Je(IQueryEvaluationResult result, OperationRank rank) {
            xmlTracer.Je(result, rank);
            if(consoleTracer != null) {
                consoleTracer.Je(result, rank);
            }
        }

        public void oA(IDataStatement statement) {
            xmlTracer.oA(statement);
            if(consoleTracer != null) {
                consoleTracer.oA(statement);
            }
        }

        public void PW() {
            xmlTracer.PW();
            if(consoleTracer != null) {
                consoleTracer.PW();
            }
        }

        /// <summary>
        /// Only the XML tracer can return captured output, so the console result is never
        /// requested.
        /// </summary>
        public string PG() {
            return xmlTracer.PG();
        }

        public void Pd() {
            xmlTracer.Pd();
            if(consoleTracer != null) {
                consoleTracer.Pd();
            }
        }

        private XmlTracer xmlTracer;

        private ConsoleTracer consoleTracer;

    }

}
