/*
 * Writes a readable trace of nested SQL operations to standard output. Each Begin call pushes a
 * TraceOperation onto the stack held in current, numbered from a running counter. EndOperation
 * writes the closing line and pops that operation. Log calls made in between annotate whatever
 * operation is current and write nothing when none is. All output goes through Write while
 * syncRoot is held. The stream is opened lazily when a root operation starts, and ReleaseOutput
 * drops it.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class TraceWriter : IStatementLogger {
        public void BeginStatement(IDataStatement query, string location_hint, bool batch, int numRows) {
            StartOperation(query, null, location_hint);
        }

        public void BeginQuery(IDataStatement query, string location_hint) {
            StartOperation(query, null, location_hint);
        }

        public void BeginIndexedStatement(IDataStatement query, string location_hint, int batchIdx) {
            // The label becomes the hint followed by " (#", the batch index text and ")".
            StartOperation(query, null, location_hint + " (#" + StringHelper.nQ(batchIdx) + ")");
        }

        public void BeginQuery(SqlStatement stmt, string location_hint) {
            StartOperation(null, stmt, location_hint);
        }

        public void BeginRawQuery(string location_hint) {
            StartOperation(null, null, location_hint);
        }

        public void EndOperation(System.Exception error, IResultSet result) {
  
            lock (syncRoot) {
                if (current == null) {
                    return;
                }

                // Only a successful operation with a result set can be dumped; the inner error
                // check repeats this condition.
                if (!(result == null || error != null)) {
                    if (error == null) {
                        var nestlevel = current.GetId();

                        // Schema and rows are written only for the operation numbered
                        // tracedOperation; all other operations get just the end line.
                        if (nestlevel == tracedOperation) {
                            ColumnInfo[] newMetadata = result.GetMetadata();
                            WriteSchema(newMetadata);

                            WriteResultSet(result);
                        }
                    }
                }

                // Written before popping, so the end line still names the finishing operation and
                // its parent.
                WriteEnd(error);

                current = current.Pop();
            }
        }

        public void LogOperation(string id_hint, LogLevel type) {
  
            // -1 marks that no slice applies; the slice number appears only for the eC level.
            WriteHint(id_hint, type, -1);
        }

        public void LogOperation(int slice, string pHint) {
  
            // Always logged at the eC level, which prefixes the hint with "(Slice n)".
            WriteHint(pHint, LogLevel.eC, slice);
        }

        public void LogEvaluation(IQueryEvaluationResult qle, OperationRank lvl) {
  
            lock (syncRoot) {
                if (current == null) {
                    return;
                }

                Write("Current operation " + current.GetIdText() + ":\r\n\t" + "~ Evaluation result\r\nPushing level: " + lvl);

                KeyedMap<OperationRank, ItemCollection<object>> unsupported = qle.GetUnsupportedOperations();
                // Without a rank map, the flat list of unsupported elements is written instead.
                if (unsupported == null) {
                    Write("\r\nUnsupported");
                    WriteElements(qle.GetUnsupportedElements());
                } else {
                    WriteUnsupported(unsupported);
                }

                Write("\r\n\r\n");
            }
        }

        public void LogParameters(IDataStatement stmt) {
  
            // Parameters are read before the lock is taken; a null or empty list writes nothing at
            // all.
            var parameters = stmt.GetQueryParameters();

            if (parameters == null || parameters.Size() == 0) {
                return;
            }

            lock (syncRoot) {
                if (current == null) {
                    return;
                }

                // Writes "name = value" pairs separated by commas; a null parameter still gets its
                // comma but no text.
                Write("Current operation " + current.GetIdText() + ":\r\n\t~ Pushed parameters: ");
                for (int i = 0; i < parameters.Size(); i++) {
                    var param = parameters.Get(i);

                    if (i > 0) {
                        Write(",");
                    }

                    if (param != null) {
                        Write(param.GetName() + " = " + param.GetValueAsString());
                    }
                }

                Write("\r\n\r\n");
            }
        }

        public void Flush() {
  

            

        }

        public string GetSummary() {
            return "";
        }

        /// <summary>
        /// Only drops the reference; StartOperation opens standard output again when it next starts
        /// a root operation.
        /// </summary>
        public void ReleaseOutput() {
  
            lock (syncRoot) {
                stream = null;
            }
        }

        /// <summary>
        /// Static, so every TraceWriter instance serialises on the same lock.
        /// </summary>
        private static readonly object syncRoot = new object();

        private TraceOperation current;
        /// <summary>
        /// Last id handed out; it is pre-incremented, so the first operation gets id 1.
        /// </summary>
        private int currop;
        /// <summary>
        /// Id of the operation whose schema and rows EndOperation writes.
        /// </summary>
        private int tracedOperation;
        private System.IO.Stream stream;

        /// <summary>
        /// When only an IDataStatement is given, its SqlStatement is looked up through
        /// GetQuery().GetQuery().GetStatement(), and a null at any step leaves stmt null. An
        /// explicit stmt argument is kept as is.
        /// </summary>
        private void StartOperation(IDataStatement query, SqlStatement stmt, string location_hint) {
            if (!(stmt != null || query == null)) {
                var sqlQuery = query.GetQuery();
                var parser = sqlQuery == null ? null : sqlQuery.GetQuery();
                var s = parser == null ? null : parser.GetStatement();
                stmt = s;
            }

            lock (syncRoot) {

                // A null current means a root operation, which also opens the stream if needed;
                // otherwise the new operation becomes a child of the current one.
                if (current == null) {
                    if (stream == null) {
                        stream = System.Console.OpenStandardOutput();
                    }
                    current = new TraceOperation(stmt, location_hint, ++currop);
                } else {
                    current = current.Push(stmt, location_hint, ++currop);
                }

                Write("\r\nNew operation " + current + "\r\n");
            }
        }

        /// <summary>
        /// Has no lock of its own and needs stream to be set; each caller in this class holds
        /// syncRoot when calling it.
        /// </summary>
        private void Write(string msg) {
            byte[] data = StringHelper.pe(msg);
            stream.Write(data, 0, data.Length);
        }

        private void WriteHint(string id_hint, LogLevel t, int pHint) {
  
            // Null or empty hints return before locking, so the later null check always passes.
            if (StringHelper.IsNullOrEmpty(id_hint)) {
                return;
            }

            lock (syncRoot) {
                if (current == null) {
                    return;
                }

                if (id_hint != null) {
                    string pref;

                    if (t.Equals(LogLevel.f) || t.Equals(LogLevel.UA)) {
                        pref = "~";
                    } else if (t.Equals(LogLevel.I)) {
                        pref = "*";
                    } else if (t.Equals(LogLevel.B)) {
                        pref = "(!!!)";
                    } else if (t.Equals(LogLevel.eC)) {
                        pref = "(Slice " + pHint + ")";
                    } else {
                        pref = "";
                    }

                    string id = StringHelper.FormatString("{0} {1}", pref, id_hint);

                    Write("Current operation " + current.GetIdText() + ":\r\n\t" + id + "\r\n");
                }
            }
        }

        private void WriteElements(ItemCollection<object> uee) {
            SqlBuilder builder;

            if (uee == null || uee.GetCount() == 0) {
                return;
            }

            builder = SqlBuilder.CreateBuilder();

            Write("\telements:\r\n");
            // An element that appears more than once in the collection is written only the first
            // time.
            var shown = new System.Collections.Generic.HashSet<object>();
            {
                var iterator = uee.GetItemEnumerator();
                try {
                    while (iterator.MoveNext()) {
                        object el = iterator.get_Current();
                        if (shown.Contains(el)) {
                            continue;
                        }

                        shown.Add(el);

                        if (el is SqlCriteria) {
                            Write("\t\tSqlCriteria: " + builder.BuildExpr((SqlCriteria) el));
                        } else if (el is SqlCondition) {
                            Write("\t\tSqlCondition: " + builder.BuildExpr((SqlCondition) el));
                        } else if (el is SqlColumn) {
                            Write("\t\tSqlColumn: " + builder.BuildExpr((SqlColumn) el));
                        } else if (el is SqlTable) {
                            Write("\t\tSqlTable: " + builder.BuildTable((SqlTable) el));
                        } else if (el == QueryEvaluator.WhereKey) {
                            Write("\t\tWHERE (partial only)");
                        } else if (el == QueryEvaluator.ReservedKey) {
                            Write("\t\tGROUP BY (partial)");
                        } else if (el is SqlJoin) {
                            Write("\t\tSqlJoin: " + builder.BuildExpr(((SqlJoin) el).GetCondition()));
                        } else {
                            Write("\t\t " + el);
                        }

                        Write("\r\n");
                    }
                } finally {
                    if (iterator != null) {
                        ((System.IDisposable) iterator).Dispose();
                    }
                }
            }
        }

        private void WriteUnsupported(KeyedMap<OperationRank, ItemCollection<object>> unsupported) {
            if (unsupported == null || unsupported.S() == 0) {
                return;
            }

            // For each rank the loop yields, a heading naming the rank is written, followed by the
            // elements stored for it.
            var keys = unsupported.f();
            while (keys.pr()) {
                OperationRank rank = (OperationRank) keys.pE();

                Write("\r\nUnsupported '" + rank + "'");

                WriteElements(unsupported.v(rank));
            }
        }

        private void WriteSchema(ColumnInfo[] md) {
  
            lock (syncRoot) {
                if (current == null) {
                    return;
                }

                // The header is numbered #00000 and lists each column as "|
                // table(tableAlias).column(columnAlias)"; for example, column id of table orders
                // aliased o gives "| orders(o).id(id) ".
                Write("Current operation " + current.GetIdText() + ":\r\n\t" + "~ Intermediate schema\r\n" + "<!--\r\n(header)");
                string header = string.Format("#{0:d5} ", 0);
                for (int i = 0; i < md.Length; i++) {
                    header = string.Format("{0}| {1}.{2} ",
                        header,
                        md[i].GetTableName() + "(" + md[i].GetTableAlias() + ")",
                        md[i].GetColumnName() + "(" + md[i].GetColumnAlias() + ")");
                }

                Write("\r\n" + header);
                Write("\r\n-->\r\n\r\n");
            }
        }

        private void WriteResultSet(IResultSet rs) {
  
            // Rows are numbered from #00001, with values separated by "|" and null shown as
            // <NULL>. Reading calls Next until it returns false, so tracing leaves the cursor past
            // the last row.
            lock (syncRoot) {
                if (current == null) {
                    return;
                }

                ColumnInfo[] md = rs.GetMetadata();

                Write("Current operation " + current.GetIdText() + ":\r\n\t" + "~ Intermediate result set\r\n" + "<!--");
                try {
                    int row = 0;

                    while (rs.Next()) {
                        string rowS = string.Format("#{0:d5} ", ++row);

                        for (int i = 0; i < md.Length; i++) {
                            object obj = rs.GetValue(i);
                            rowS = string.Format("{0}|{1}", rowS, obj == null ? "<NULL>" : obj);
                        }

                        Write("\r\n" + rowS);
                    }
                } catch (System.Exception ex) {
                    // A read failure is rethrown as a driver error, and the finally block still
                    // closes the comment block opened above.
                    throw DriverErrors.Refine(ex,
                        new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                            "[Tracing info] Getting result set while tracing has been interrupted by exception."));
                } finally {
                    Write("\r\n-->\r\n\r\n");
                }
            }
        }

        private void WriteEnd(System.Exception error) {
            if (current == null) {
                return;
            }

            var prev = current.GetParent();
            // A root operation names "parent IDataAccess" as the place control returns to.
            string prevhint = prev == null ? "parent IDataAccess" : prev.GetIdText();

            if (error == null) {
                Write("Ended operation " + current.GetIdText() + " (return to " + prevhint + "): " + current.GetLabel());
            } else {
                // Falls back to the exception's ToString when Message is null.
                Write("Exception " + (error.Message == null ? error.ToString() : error.Message) +
                  " while ending operation " + current.GetIdText() + " (return to " + prevhint + "): " + current.GetLabel());
            }

            Write("\r\n");
        }
    }
}
