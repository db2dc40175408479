namespace SqlNormalization.PowerBIXMLA {
    using EvdeFen.Sql;
    using System;
    using System.Collections.Generic;
    using System.IO;

    /// <summary>
    /// Supports tracing into the <c>Console</c>.
    /// </summary>
    internal class ConsoleTracer : XrY {

        /// <summary>
        /// Opens a nested console operation; newQuery and instance are accepted but not written,
        /// unlike the XML tracer which records them as attributes.
        /// </summary>
        public void WK(IDataStatement statement, string description, bool newQuery, int instance) {
            openTraceOp(statement, null, description);
        }

        public void Ji(IDataStatement statement, string description) {
            openTraceOp(statement, null, description);
        }

        public void Gc(IDataStatement statement, string description, int index) {
            // The index is appended to the description, so "Fetch" with index 3 is traced as
            // "Fetch (#3)".
            openTraceOp(statement, null, description + " (#" + mc.Re(index) + ")");
        }

        public void Ji(SqlStatement query, string description) {
            openTraceOp(null, query, description);
        }

        public void ox(string description) {
            openTraceOp(null, null, description);
        }

        /// <summary>
        /// Closes the innermost open operation and returns to its parent; does nothing when no
        /// operation is open.
        /// </summary>
        public void Js(Exception ex, IResultSet rs) {
            lock(SyncRoot) {
                if(current == null) return;

                // Rows are dumped only on success; an exception suppresses the schema and rows but
                // the operation is still ended below.
                bool hasResult = (rs != null && ex == null);
                if(hasResult) {
                    // Only the operation whose number equals resultOperation gets its schema and
                    // rows written; the field is never assigned in this class, so it keeps its
                    // default of 0, and numbering starts at 1.
                    if(current.q() == resultOperation) {
                        ColumnInfo[] columns = rs.GetMetadata();
                        writeSchema(columns);
                        // Reading rows advances the result set, so this consumes rows the caller
                        // would otherwise read.
                        writeResultSet(rs);
                    }
                }

                // The end line must be written before moving to the parent, because it names both
                // the current operation and its parent.
                endOperation(ex);
                current = current.a();
            }
        }

        public void Jy(string message, XrQ type) {
            writeMessage(message, type, -1);
        }

        public void Jy(int slice, string message) {
            writeMessage(message, XrQ.p, slice);
        }

        /// <summary>
        /// Writes which query parts could not be pushed to the server, grouped by rank when the
        /// result provides ranks.
        /// </summary>
        public void Je(IQueryEvaluationResult result, OperationRank rank) {
            lock(SyncRoot) {
                if(current == null) return;

                write(mc.WW("Current operation {0}:\r\n\t{1}", new string[] {current.g(), "~ Evaluation result\r\nPushing level: " + rank}));
                Xmm<OperationRank, lDT<object>> operations = result.GetUnsupportedOperations();
                // Without ranked groups the flat element list is written under a single
                // "Unsupported" heading.
                if(operations == null) {
                    write("\r\nUnsupported");
                    writeElements(result.GetUnsupportedElements());
                }
                else {
                    writeUnsupported(operations);
                }

                write("\r\n\r\n");
            }
        }

        /// <summary>
        /// Parameters are read before taking the lock; an empty or null collection writes nothing,
        /// not even a header.
        /// </summary>
        public void oA(IDataStatement statement) {
            QueryParameterCollection parameters = statement.GetQueryParameters();
            bool empty = (parameters == null || parameters.Size() == 0);
            if(empty) return;

            lock(SyncRoot) {
                if(current == null) return;

                write(mc.WW("Current operation {0}:\r\n\t{1}", new string[] {current.g(), "~ Pushed parameters: "}));
                for(int index = 0;(index < parameters.Size());index++) {
                    QueryParameter parameter = parameters.Get(index);
                    // Separates parameters with commas; a null entry still gets a comma, so
                    // positions stay visible.
                    if(index > 0) {
                        write(",");
                    }

                    if(parameter != null) {
                        write((parameter.GetName() + " = " + parameter.GetValueAsString()));
                    }
                }

                write("\r\n\r\n");
            }
        }

        public void PW() {
        }

        /// <summary>
        /// Console output cannot be read back, so this always returns an empty string.
        /// </summary>
        public string PG() {
            return "";
        }

        /// <summary>
        /// Drops the stream reference without closing it; the next operation opened from an empty
        /// chain reopens standard output.
        /// </summary>
        public void Pd() {
            lock(SyncRoot) {
                output = null;
            }
        }

        /// <summary>
        /// Resolves the statement's query text outside the lock, then pushes a new operation as a
        /// child of the current one, or as a root.
        /// </summary>
        private void openTraceOp(IDataStatement statement, SqlStatement query, string description) {
            SQLQuery sqlQuery;
            SqlParser parser;
            // An explicit query wins; with neither query nor statement the operation is traced
            // with no query text.
            bool hasQuery = (query != null || statement == null);
            if(!hasQuery) {
                sqlQuery = statement.GetQuery();
                parser = ((sqlQuery == null) ? null : sqlQuery.GetQuery());
                query = ((parser == null) ? null : parser.GetStatement());
            }

            lock(SyncRoot) {
                if(current == null) {
                    if(output == null) {
                        output = Console.OpenStandardOutput();
                    }

                    // The counter is shared across roots and children, so operation numbers are
                    // unique and increasing for this tracer's lifetime.
                    current = new TraceRecord(query, description, ++counter);
                }
                else {
                    current = current.g(query, description, ++counter);
                }

                write("\r\nNew operation " + current + "\r\n");
            }
        }

        /// <summary>
        /// Callers must hold SyncRoot and must have an open stream; write does no locking or null
        /// check of its own.
        /// </summary>
        private void write(string text) {
            byte[] bytes = mc.uc(text);
            output.Write(bytes, 0, bytes.Length);
        }

        private void writeMessage(string message, XrQ type, int slice) {
            // Null or empty messages are dropped before locking.
            if(mc.PR(message)) return;

            lock(SyncRoot) {
                if(current == null) return;

                if(message != null) {
                    string prefix = "";
                    // Message types map to prefixes: info types to "~", action to "*", warning to
                    // "(!!!)", slice to "(Slice n)"; other types get no prefix.
                    if(type == XrQ.v || type == XrQ.o) {
                        prefix = "~";
                    }
                    else {
                        if(type == XrQ.s) {
                            prefix = "*";
                        }
                        else {
                            if(type == XrQ.G) {
                                prefix = "(!!!)";
                            }
                            else {
                                if(type == XrQ.p) {
                                    prefix = "(Slice " + slice + ")";
                                }
                            }
                        }
                    }

                    string line = mc.WW("{0} {1}", new string[] {prefix, message});
                    write(mc.WW("Current operation {0}:\r\n\t{1}", new string[] {current.g(), line}) + "\r\n");
                }

            }
        }

        /// <summary>
        /// Duplicate elements are written once, on first occurrence; entries end without a
        /// separator and rely on the trailing line break.
        /// </summary>
        private void writeElements(lDT<object> elements) {
            bool empty = (elements == null || elements.rM() == 0);
            if(empty) return;

            SqlBuilder builder = SqlBuilder.CreateBuilder();
            write("\telements:\r\n");
            HashSet<object> seen = new HashSet<object>();
            Ulr<object> enumerator = elements.H();
            try {
                while(enumerator.MoveNext()) {
                    object element = enumerator.Current;
                    if(seen.Contains(element)) continue;

                    seen.Add(element);
                    if(element is SqlCriteria) {
                        write(("\t\tSqlCriteria: " + builder.BuildExpr((SqlCriteria)element)));
                    }
                    else {
                        if(element is SqlCondition) {
                            write(("\t\tSqlCondition: " + builder.BuildExpr((SqlCondition)element)));
                        }
                        else {
                            if(element is SqlColumn) {
                                write(("\t\tSqlColumn: " + builder.BuildExpr((SqlColumn)element)));
                            }
                            else {
                                if(element is SqlTable) {
                                    write(("\t\tSqlTable: " + builder.BuildTable((SqlTable)element)));
                                }
                                else {
                                    // These markers are matched by reference, not by type, because
                                    // they stand for partial clauses rather than SQL objects.
                                    if(element == (object)Zw.s) {
                                        write("\t\tWHERE (partial only)");
                                    }
                                    else {
                                        if(element == (object)Zw.y) {
                                            write("\t\tGROUP BY (partial)");
                                        }
                                        else {
                                            if(element is SqlJoin) {
                                                write(("\t\tSqlJoin: " + builder.BuildExpr(((SqlJoin)element).GetCondition())));
                                            }
                                            else {
                                                // Unrecognised elements fall back to their ToString
                                                // text.
                                                write(("\t\t " + element));
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    write("\r\n");
                }
            }
            finally {
                if(enumerator != null) {
                    ((IDisposable)enumerator).Dispose();
                }

            }

        }

        private void writeUnsupported(Xmm<OperationRank, lDT<object>> operations) {
            bool empty = (operations == null || operations.j() == 0);
            if(empty) return;

            Ulc ranks = operations.n();
            while(ranks.tu()) {
                OperationRank rank = (OperationRank)ranks.tM();
                write("\r\nUnsupported '" + rank + "'");
                writeElements(operations.X(rank));
            }
        }

        /// <summary>
        /// The header is numbered row #00000 so it lines up with data rows, which start at #00001.
        /// </summary>
        private void writeSchema(ColumnInfo[] columns) {
            lock(SyncRoot) {
                if(current == null) return;

                write(mc.WW("Current operation {0}:\r\n\t{1}", new string[] {current.g(), "~ Intermediate schema\r\n<!--\r\n(header)"}));
                string line = string.Format("#{0:d5} ", 0);
                for(int index = 0;(index < columns.Length);index++) {
                    // Each column reads as table(alias).column(alias), for example "T(t).C(c)".
                    line = string.Format("{0}| {1}.{2} ", line, columns[index].GetTableName() + "(" + columns[index].GetTableAlias() + ")", columns[index].GetColumnName() + "(" + columns[index].GetColumnAlias() + ")");
                }

                write("\r\n" + line);
                write("\r\n-->\r\n\r\n");
            }
        }

        private void writeResultSet(IResultSet rs) {
            lock(SyncRoot) {
                if(current == null) return;

                ColumnInfo[] columns = rs.GetMetadata();
                write(mc.WW("Current operation {0}:\r\n\t{1}", new string[] {current.g(), "~ Intermediate result set\r\n<!--"}));
                try {
                    try {
                        // Row numbers are one-based and padded to five digits, so the first row is
                        // "#00001".
                        for(int row = 0;(rs.Next());row++) {
                            string line = string.Format("#{0:d5} ", (row + 1));
                            for(int column = 0;(column < columns.Length);column++) {
                                object value = rs.GetValue(column);
                                line = string.Format("{0}|{1}", line, ((value == null) ? "<NULL>" : value));
                            }

                            write(("\r\n" + line));
                        }
                    }
                    catch(Exception ex) {
                        // Any failure while reading rows is rethrown wrapped in a tracing error
                        // record; the finally block still closes the comment block.
                        throw DD.k(ex, new ErrorRecord(0x60001, "[Tracing info] Getting result set while tracing has been interrupted by exception."));
                    }
                }
                finally {
                    write("\r\n-->\r\n\r\n");
                }
            }
        }

        /// <summary>
        /// Callers must hold SyncRoot; the root operation reports its parent as "parent
        /// IDataAccess".
        /// </summary>
        private void endOperation(Exception ex) {
            if(current == null) return;

            TraceRecord parent = current.H();
            string parentName = ((parent == null) ? "parent IDataAccess" : parent.g());
            if(ex == null) {
                write(mc.WW("Ended operation {0} (return to {1}): {2}", new string[] {current.g(), parentName, current.L()}));
            }
            else {
                // Falls back to the full exception text when the exception has no message.
                write(mc.WW("Exception {0} while ending operation {1} (return to {2}): {3}", new string[] {((ex.Message == null) ? ex.ToString() : ex.Message), current.g(), parentName, current.L()}));
            }

            write("\r\n");
        }

        private TraceRecord current;

        private int counter;

        private int resultOperation;

        private Stream output;

        /// <summary>
        /// The lock is static, so all console tracer instances serialise on one object and share
        /// one critical section.
        /// </summary>
        private static readonly object SyncRoot = new object();
    }
}
