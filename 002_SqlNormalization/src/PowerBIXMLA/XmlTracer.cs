namespace SqlNormalization.PowerBIXMLA {
    using System;
    using System.Collections.Generic;
    using System.IO;

    using EvdeFen.Sql;

    /// <summary>
    /// Supports tracing into XML, written to a file or kept in memory.
    /// </summary>
    internal class XmlTracer : XrY {

        /// <summary>
        /// An empty or null path keeps the XML in memory; otherwise the XML is written to that
        /// file.
        /// </summary>
        public XmlTracer(string path)
            : base() {
            filePath = path;
        }

        public void WK(IDataStatement statement, string description, bool newQuery, int instance) {
            beginOperation(statement, null, description, new string[] {"instance", "new_query"}, new string[] {mc.Re(instance), mc.RY(newQuery)});
        }

        public void Ji(IDataStatement statement, string description) {
            beginOperation(statement, null, description);
        }

        public void Gc(IDataStatement statement, string description, int index) {
            beginOperation(statement, null, description, new string[] {"slice"}, new string[] {mc.Re(index)});
        }

        public void Ji(SqlStatement query, string description) {
            beginOperation(null, query, description);
        }

        public void ox(string description) {
            beginOperation(null, null, description);
        }

        /// <summary>
        /// Closes the current op element, writing an exception child first when the failure has a
        /// non-empty message.
        /// </summary>
        public void Js(Exception ex, IResultSet rs) {
            lock(SyncRoot) {
                if(current == null) return;

                bool hasResult = (rs != null && ex == null);
                if(hasResult) {
                    if(current.q() == resultOperation) {
                        writeResultSet(rs);
                    }

                }
                else {
                    if(ex != null) {
                        string message = mc.ui(ex);
                        if(!mc.PR(message)) {
                            writer.L("exception", "");
                            writer.U("type", "", ex.ToString());
                            writer.mU(message);
                            writer.EG();
                        }

                    }
                }

                // This closes the op element opened in beginOperation, so each begin needs exactly
                // one matching call here.
                writer.EG();
                current = current.a();
                // Once the root operation ends, later operations are labelled as happening while
                // the result is read.
                if(current == null) {
                    readingResult = true;
                }
            }
        }

        public void Jy(string message, XrQ type) {
            writeMessage(message, type, -1);
        }

        public void Jy(int slice, string message) {
            writeMessage(message, XrQ.p, slice);
        }

        /// <summary>
        /// Called without the lock and without checking writer or current, so it assumes an
        /// operation is already open.
        /// </summary>
        public void Je(IQueryEvaluationResult result, OperationRank rank) {
            writer.L("Evaluation_Result", "");
            writer.O("Pushing_Level", "", rank.ToString());
            string elementName = "Unsupported_Elements";
            Xmm<OperationRank, lDT<object>> operations = result.GetUnsupportedOperations();
            if(operations == null) {
                lDT<object> elements = result.GetUnsupportedElements();
                // With no groups and no elements, only an Evaluation_Result element holding
                // Pushing_Level is written.
                if(elements == null) {
                    writer.EG();
                    return;
                }

                writer.L(elementName, "");
                writeElements(elements);
                writer.EG();
            }
            else {
                Ulc ranks = operations.n();
                while(ranks.tu()) {
                    OperationRank operationRank = (OperationRank)ranks.tM();
                    writer.L(elementName, "");
                    writer.U("rank", "", operationRank.ToString());
                    writeElements(operations.X(operationRank));
                    writer.EG();
                }
            }

            writer.EG();
        }

        public void oA(IDataStatement statement) {
            QueryParameterCollection parameters = statement.GetQueryParameters();
            bool empty = (parameters == null || parameters.Size() == 0);
            if(empty) return;

            lock(SyncRoot) {
                try {
                    writer.L("Parameters", "");
                    SqlCollectionEnum<QueryParameter> enumerator = parameters.GetEnumerator();
                    try {
                        while(enumerator.MoveNext()) {
                            QueryParameter parameter = enumerator.Current;
                            writer.L("Parameter", "");
                            // The finally blocks keep elements balanced even when reading a
                            // parameter throws.
                            try {
                                writer.O("Name", "", parameter.GetName());
                                writer.O("Value", "", parameter.GetValueAsString());
                            }
                            finally {
                                writer.EG();
                            }

                        }
                    }
                    finally {
                        if(enumerator != null) {
                            ((IDisposable)enumerator).Dispose();
                        }

                    }

                }
                finally {
                    writer.EG();
                }

            }
        }

        /// <summary>
        /// Marks that following operations belong to query execution, until the root operation ends
        /// again.
        /// </summary>
        public void PW() {
            readingResult = false;
        }

        /// <summary>
        /// Closes one more element before reading the XML back; a read failure from the file yields
        /// an empty string.
        /// </summary>
        public string PG() {
            string result = "";
            lock(SyncRoot) {
                if(writer == null) return result;

                writer.EG();
                if(!mc.PR(filePath)) {
                    try {
                        result = mc.v(filePath);
                    }
                    catch(Exception) {
                    }

                }
                else {
                    result = writer.Y();
                }
            }

            return result;
        }

        public void Pd() {
            lock(SyncRoot) {
                if(writer != null) {
                    writer.Dispose();
                    writer = null;
                }
            }
        }

        /// <summary>
        /// Deletes any existing file, then opens it so other readers can share it while tracing
        /// continues.
        /// </summary>
        private void initialize() {
            writer = new TwQ();
            writer.mL("IncludeXMLDeclaration=false");
            if(!mc.PR(filePath)) {
                mc.Rf(filePath);
                writer.mL("CloseStream=true");
                writer.mx((Stream)(XSZ)new UXw(filePath, true, FileShare.ReadWrite));
            }
        }

        private void pushOperation(SqlStatement query, string description) {
            if(current != null) {
                current = current.g(query, description, ++counter);
            }
            else {
                current = new TraceRecord(query, description, ++counter);
            }
        }

        private static SqlStatement getStatement(IDataStatement statement) {
            SQLQuery sqlQuery = statement.GetQuery();
            SqlParser parser = ((sqlQuery == null) ? null : sqlQuery.GetQuery());
            return ((parser == null) ? null : parser.GetStatement());
        }

        private void writeOperationAttributes(string description) {
            writer.U("id", "", mc.Re(counter));
            writer.U("desc", "", description);
            writer.U("api_context", "", readingResult ? "reading result" : "query execution");
        }

        private void beginOperation(IDataStatement statement, SqlStatement query, string description) {
            beginOperation(statement, query, description, new string[0], new string[0]);
        }

        /// <summary>
        /// Starts the document on first use with a tracing root element, then opens an op element
        /// carrying the generic and extra attributes.
        /// </summary>
        private void beginOperation(IDataStatement statement, SqlStatement query, string description, string[] names, string[] values) {
            bool hasQuery = (query != null || statement == null);
            if(!hasQuery) {
                query = getStatement(statement);
            }

            lock(SyncRoot) {
                if(writer == null) {
                    this.initialize();
                    // New documents begin in the query execution context.
                    this.PW();
                    writer.L("tracing", "");
                }

                pushOperation(query, description);
                writer.L("op", "");
                writeOperationAttributes(description);
                // names and values are parallel arrays; values must be at least as long as names.
                for(int index = 0;(index < names.Length);index++) {
                    writer.U(names[index], "", values[index]);
                }

                if(query != null) {
                    writer.O("query", "", query.ToString());
                }

            }
        }

        private void writeMessage(string message, XrQ type, int slice) {
            if(mc.PR(message)) return;

            lock(SyncRoot) {
                if(writer == null) return;

                // Slice messages get their own element with an ordinal attribute; message types
                // not listed below are dropped.
                if(type == XrQ.p) {
                    writer.L("slice", "");
                    writer.U("ordinal", "", mc.Re(slice));
                    writer.mU(message);
                    writer.EG();
                    return;
                }

                string elementName = null;
                if(type == XrQ.v || type == XrQ.o) {
                    elementName = "info";
                }
                else {
                    if(type == XrQ.s) {
                        elementName = "action";
                    }
                    else {
                        if(type == XrQ.G) {
                            elementName = "warning";
                        }
                    }
                }

                if(elementName != null) {
                    writer.O(elementName, "", message);
                }

            }
        }

        private void writeSchema(ColumnInfo[] columns) {
            try {
                writer.L("Schema", "");
                for(int index = 0;(index < columns.Length);index++) {
                    ColumnInfo column = columns[index];
                    writer.L("Column", "");
                    try {
                        writer.O("TableName", "", column.GetTableName());
                        writer.O("TableAlias", "", column.GetTableAlias());
                        writer.O("ColumnName", "", column.GetColumnName());
                        writer.O("ColumnAlias", "", column.GetColumnAlias());
                    }
                    finally {
                        writer.EG();
                    }

                }

            }
            finally {
                writer.EG();
            }

        }

        /// <summary>
        /// Writes only the schema inside ResultSet; no rows are read from the result set here.
        /// </summary>
        private void writeResultSet(IResultSet rs) {
            ColumnInfo[] columns = rs.GetMetadata();
            try {
                writer.L("ResultSet", "");
                this.writeSchema(columns);
            }
            catch(Exception ex) {
                throw DD.k(ex, new ErrorRecord(0x60001, "[Tracing info] Getting result set while tracing has been interrupted by exception."));
            }
            finally {
                writer.EG();
            }

        }

        /// <summary>
        /// Unlike the console version, elements of unknown kind are skipped, and a null list is not
        /// guarded against.
        /// </summary>
        private void writeElements(lDT<object> elements) {
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            HashSet<object> seen = new HashSet<object>();
            Ulr<object> enumerator = elements.H();
            try {
                while(enumerator.MoveNext()) {
                    object element = enumerator.Current;
                    if(seen.Contains(element)) continue;

                    seen.Add(element);
                    string clause = null;
                    if(element is SqlExpression) {
                        clause = builder.BuildExpr((SqlExpression)element);
                    }
                    else {
                        if(element is SqlTable) {
                            clause = builder.BuildTable((SqlTable)element);
                        }
                        else {
                            if(element == (object)Zw.s) {
                                clause = "WHERE (partial only)";
                            }
                            else {
                                if(element == (object)Zw.y) {
                                    clause = "GROUP BY (partial)";
                                }
                                else {
                                    if(element is SqlJoin) {
                                        clause = builder.BuildExpr(((SqlJoin)element).GetCondition());
                                    }
                                }
                            }
                        }
                    }

                    if(clause != null) {
                        writer.L("element", "");
                        writer.O("SQL_Clause", "", clause);
                        writer.O("Object", "", element.ToString());
                        writer.EG();
                    }

                }
            }
            finally {
                if(enumerator != null) {
                    ((IDisposable)enumerator).Dispose();
                }
            }
        }

        private TwQ writer;

        private TraceRecord current;

        private int counter;

        private readonly int resultOperation;

        private readonly string filePath;

        private bool readingResult;

        private static readonly object SyncRoot = new object();

    }
}
