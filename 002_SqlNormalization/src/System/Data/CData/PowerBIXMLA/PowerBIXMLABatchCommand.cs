/*
 * Collects rows of parameter values for one parameterized statement and runs them as a batch
 * against the connection's data layer. The constructor checks the connection, builds the statement
 * and reads the batch size. SetParameterValue fills a per-row parameter collection by position,
 * and AddBatch hands that collection to BatchGroups, which splits rows into groups of at most the
 * batch size. ExectueBatch feeds each group to a batch operation manager, runs it, and joins the
 * per-row results into one array. Afterwards the grouped rows and the name map are dropped, so the
 * next row rebuilds the map from the statement.
 */
using SqlNormalization;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.PowerBIXMLA {
    public class PowerBIXMLABatchCommand : IDisposable {
        private PowerBIXMLACommand _command;
        private PowerBIXMLAConnection _providerpowerbixmlaConnection;
        /// <summary>
        /// Values of the row being built; replaced, not cleared, after each AddBatch because the
        /// finished collection object is kept inside a BatchGroup.
        /// </summary>
        private global::EvdeFen.Sql.QueryParameterCollection _parameterCollection = new global::EvdeFen.Sql.QueryParameterCollection();
        private global::EvdeFen.Sql.IBatchOperationMgr _batchOperationMgr;
        /// <summary>
        /// Created lazily by the first AddBatch; emptied after each execution.
        /// </summary>
        private PowerBIXMLABatchCommand.BatchGroups _batchGroups;
        private StatementBase _adoStatement;
        /// <summary>
        /// -1 means no timeout has been set, so none is pushed to the statement.
        /// </summary>
        private int _commandTimeout = -1;
        private PowerBIXMLATransaction transaction = null;
        /// <summary>
        /// Parameter name (without a leading '@') to its position in the statement's parameter
        /// list; null until the first SetParameterValue and again after each execution.
        /// </summary>
        private Hashtable _paramMap;
        private KeyedMap<string, string> _contextVariables = new KeyedMap<string, string>();
        /// <summary>
        /// Maximum rows per group; 0 means all rows go into a single group.
        /// </summary>
        private int _batchSize = 0;

        public PowerBIXMLABatchCommand(PowerBIXMLACommand command) {
            _command = command;
            _providerpowerbixmlaConnection = command.Connection;

            // The connection is checked before the statement is built, so a missing or closed
            // connection fails here rather than at execution.
            VerifyConnectionPresentAndOpen();
            InitializeStatement();
            DataConnection connection = _providerpowerbixmlaConnection.n();

            // The batch size is read only when the source does not resolve it itself; otherwise it
            // stays 0 and no splitting happens.
            bool bManaged = connection.GetDbOptionBool(global::EvdeFen.Sql.DbOptions.SourceResolvesBatchSize, false);
            if (!bManaged) {
                _batchSize = connection.GetIntProperty("BatchSize", 0);
            }
        }

        ~PowerBIXMLABatchCommand() {
            try {
                Dispose(true);
            } catch { }
        }

        public int CommandTimeout {
            get {
                return _commandTimeout;
            }
            set {
                // A statement that already exists gets the new timeout at once; a later-built
                // statement receives it in InitializeStatement.
                _commandTimeout = value;
                if (_adoStatement != null)
                    _adoStatement.SetTimeout(_commandTimeout);
            }
        }

        public void SetContextVariable(string variableName, string variableValue) {
            // Names are lowercased. The variables reach the statement only when
            // InitializeStatement runs, which happens in the constructor and when the name map is
            // rebuilt by the first SetParameterValue after construction or execution.
            _contextVariables.Add(variableName.ToLower(), variableValue);
        }

        protected DbTransaction DbTransaction {
            set {
                Transaction = ((PowerBIXMLATransaction)value);
            }
            get {
                return Transaction;
            }
        }

        public PowerBIXMLATransaction Transaction {
            get {
                return transaction;
            }
            set {
                transaction = value;
            }
        }

        public void SetParameterValue(string paramName, object paramValue, DbType paramType) {
            InitializeParamMap();
            int dbtype = (int)paramType;
            // For DbType.Object the type code is taken from the runtime type of the value; a null
            // value keeps the Object code.
            if (paramType == DbType.Object && paramValue != null)
                dbtype = (int)ConnectionHelpers.GetDbType(paramValue.GetType());
            if (paramValue is DateTime) {
                DateTime dt = (DateTime)paramValue;
                if (_providerpowerbixmlaConnection != null) {
                    bool requireUTC = _providerpowerbixmlaConnection.n().ChangeNotifier.H;
                    // When the connection's flag is set, non-UTC times are converted to UTC; when
                    // it is clear, UTC times are converted to local. Local or unspecified kinds
                    // are left alone in the second case.
                    if (requireUTC && (dt.Kind == DateTimeKind.Utc == false))
                        dt = dt.ToUniversalTime();
                    else if (requireUTC == false && dt.Kind == DateTimeKind.Utc)
                        dt = dt.ToLocalTime();
                }
                paramValue = new DateValue(dt);
            }
            else if (paramValue is TimeSpan) {
                TimeSpan ts = (TimeSpan)paramValue;
                // The span's ticks are offset by a ColumnFactory constant to form a DateTime,
                // which is then marked to serialize as a time.
                DateTime t = new DateTime(ts.Ticks + ColumnFactory.cet);

                paramValue = new DateValue(t);
                ((DateValue)paramValue).MI((int)DateValue.SerializeType.Time);
            }
            else if (paramValue is byte[])
                paramValue = new ByteStream(new System.IO.MemoryStream((byte[])paramValue));
            else if (paramValue is System.IO.Stream)
                paramValue = new ByteStream((System.IO.Stream)paramValue);
            else if (paramValue == DBNull.Value)
                paramValue = null;
            // An explicit DateTime, Date or Time type overrides the serialization mode, including
            // the Time mode set just above for a TimeSpan.
            if (paramValue is DateValue) {
                if (DbType.DateTime == paramType)
                    ((DateValue)paramValue).MI((int)DateValue.SerializeType.Raw);
                else if (DbType.Date == paramType)
                    ((DateValue)paramValue).MI((int)DateValue.SerializeType.Date);
                else if (DbType.Time == paramType)
                    ((DateValue)paramValue).MI((int)DateValue.SerializeType.Time);
            }

            // The parameter keeps the name exactly as given; only the lookup key below drops the
            // '@'.
            global::EvdeFen.Sql.QueryParameter qp = new global::EvdeFen.Sql.QueryParameter(paramName, dbtype, paramValue);

            if (!StringHelper.IsNullOrEmpty(paramName))
                paramName = paramName[0] == '@' ? paramName.Substring(1) : paramName;

            if (_paramMap.Contains(paramName)) {
                int index = (int)_paramMap[paramName];
                // Pads with nulls when the mapped index lies beyond the current size, such as
                // after AddBatch has replaced the collection with an empty one because the map was
                // empty.
                for (; _parameterCollection.Size() <= index; ) {
                    _parameterCollection.Add(null);
                }
                _parameterCollection.Set(index, qp);
            } else
                _parameterCollection.Add(qp);
        }

        /// <summary>
        /// Ends the current row: its collection is stored in the batch groups and a new one is
        /// started.
        /// </summary>
        public void AddBatch() {
            if (_batchGroups == null)
                _batchGroups = new BatchGroups(_batchSize);
            try {

                _batchGroups.AddParameters(_parameterCollection);
            } finally {
                // Runs in finally so a fresh collection is in place even if storing the row fails.
                // Pre-filling with one null per mapped name lets SetParameterValue use Set by
                // index on the next row.
                if (_paramMap != null && _paramMap.Count > 0) {
                    int count = _paramMap.Count;
                    _parameterCollection = new global::EvdeFen.Sql.QueryParameterCollection(count);
                    for (int i = 0; i < count; ++i) {
                        _parameterCollection.Add(null);
                    }
                } else {
                    _parameterCollection = new global::EvdeFen.Sql.QueryParameterCollection();
                }
            }
        }

        /// <summary>
        /// Returns one count per added row, in the order the rows were added. Groups and rows are
        /// removed from their lists as they are consumed, so the same rows cannot be executed
        /// twice.
        /// </summary>
        public int[] ExectueBatch() {
            VerifyConnectionPresentAndOpen();
            InitializeBatch();
            // With a batch size of 3 and 7 rows the groups hold 3, 3 and 1 rows, giving 3 * 2 + 1
            // = 7 slots.
            int[] result = new int[_batchGroups.GetTotalCount()];
            Exception bug = null;
            int resultIndex = 0;
            bool first = true;
            LinkedList<BatchGroup> batchGroups = _batchGroups.GetBatchGroups();
            try {
                while (batchGroups.Count > 0) {
                    BatchGroup batchGroup = batchGroups.First.Value;
                    LinkedList<global::EvdeFen.Sql.QueryParameterCollection> parameterCollections = batchGroup.GetParameterCollections();
                    int batchGroupSize = parameterCollections.Count;
                    while (parameterCollections.Count > 0) {
                        // Every row of the group is queued against the same statement and parser.
                        _batchOperationMgr.AddBatch(_adoStatement.CurrentStatement, _adoStatement.GetParser(), parameterCollections.First.Value);
                        parameterCollections.RemoveFirst();
                    }
                    batchGroups.RemoveFirst();

                    if (_batchOperationMgr is BatchOperationManager)
                        ((BatchOperationManager)_batchOperationMgr).SetParameterizeValues(first);
                    int[] returns = _batchOperationMgr.ExecuteBatch();
                    // Per-row errors do not stop the loop; when several rows fail, the last error
                    // reported is the one kept and thrown after all groups have run.
                    for (int i = 0; i < returns.Length; ++i) {
                        Exception batchErr = _batchOperationMgr.GetBatchError(i);
                        if (batchErr != null)
                            bug = batchErr;
                    }
                    _batchOperationMgr.ClearBatch();
                    Array.Copy(returns, 0, result, resultIndex, returns.Length);
                    // The index advances by the group's row count, not by the length of the
                    // returned array.
                    resultIndex += batchGroupSize;
                    first = false;
                }
            } catch (Exception e) {
                // Exceptions whose inner exception is a DbException pass through unchanged; all
                // others are wrapped with the batch failure message.
                if (e.InnerException is DbException)
                    throw;
                throw OEu.I(ExceptionMessageBuilder.d("Execute batch command failed.", new object[] { e.ToString() }), e);
            } finally {
                // Runs on success and on failure, so a failed execution also discards the queued
                // rows and the name map.
                OnExecuted();
            }

            if (bug != null)
                throw OEu.I(ExceptionMessageBuilder.d("Execute batch command failed.", new object[] { bug.ToString() }), bug);
            return result;
        }

        public void Dispose() {
            Dispose(true);
        }

        /// <summary>
        /// Errors from Close are swallowed so disposal and the finalizer never throw; the finalizer
        /// is suppressed once disposal has run.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            try {
                Close();
            } catch { }
            GC.SuppressFinalize(this);
        }

        public void Close() {
            // Closes the statement and drops both the grouped rows and the row being built; the
            // batch manager and the name map are left as they are.
            if (_adoStatement != null)
                _adoStatement.CloseStatement();

            if (_batchGroups != null)
                _batchGroups.Clear();
            if (_parameterCollection != null)
                _parameterCollection.Clear();
        }

        private void VerifyConnectionPresentAndOpen() {
            if (_providerpowerbixmlaConnection == null || _providerpowerbixmlaConnection.n() == null)
                throw OEu.B("You must specify a connection object before executing the command.");

            DataConnection connection = _providerpowerbixmlaConnection.n();
            // A connection whose IsCachingActive is false is treated as closed.
            if (!connection.IsCachingActive())
                throw OEu.B("Cannot execute a command on a closed connection.");
        }

        /// <summary>
        /// Builds the statement on first use, rebuilds it when the command text no longer matches
        /// the parsed original, and otherwise only rebinds it to the current connection. In every
        /// case the context variables are reapplied.
        /// </summary>
        private void InitializeStatement() {
            IParameterResolver factory = _providerpowerbixmlaConnection.f();
            DataConnection connection = _providerpowerbixmlaConnection.n();
            String statementStr = _command.CommandText;
            if (_adoStatement == null) {
                // Initialize
                _adoStatement = factory.DT(connection, (int)ColumnFactory.StatementLevel.Database, statementStr);
                if (_commandTimeout != -1)
                    _adoStatement.SetTimeout(_commandTimeout);
            } else {
                // Query changed, need to recreate statement.
                if (statementStr != null && statementStr.Equals(_adoStatement.GetParser().GetOriginal()) == false) {
                    _adoStatement.CloseStatement();
                    _adoStatement = factory.DT(connection, (int)ColumnFactory.StatementLevel.Database, statementStr);
                    if (_commandTimeout != -1)
                        _adoStatement.SetTimeout(_commandTimeout);
                } else {
                    if (_adoStatement.GetConnection() != connection)
                        _adoStatement.SetConnection(connection);
                }
            }

            _adoStatement.SetContextVariables(_contextVariables);
        }

        private void InitializeBatch() {
            // The manager is created once from the parsed statement and reused by later
            // executions; only its cached records are cleared each time.
            if (_batchOperationMgr == null)
                _batchOperationMgr = _providerpowerbixmlaConnection.n().CreateBatchOperation(_adoStatement.GetParser().GetStatement());
            if (_batchOperationMgr is IBatchContextSetter)
                ((IBatchContextSetter)_batchOperationMgr).ClearCachedRecords();
            int stmtFlag = _adoStatement.GetRetryCount();
            // Value 4 in the statement's retry-count bits triggers a call on the connection before
            // the batch runs.
            if ((stmtFlag & 4) > 0)
                _providerpowerbixmlaConnection.v();
        }

        /// <summary>
        /// Runs only while the map is null, so the statement is re-checked against the command text
        /// once per batch cycle, not once per value.
        /// </summary>
        private void InitializeParamMap() {
            if (_paramMap == null) {
                _paramMap = new Hashtable();
                InitializeStatement();
                if (_adoStatement.GetParser() != null && _adoStatement.GetParser().GetStatement() != null) {
                    global::EvdeFen.Sql.SqlCollection<global::EvdeFen.Sql.SqlValueExpression> paramList = _adoStatement.GetParser().GetStatement().GetParameterList();
                    global::EvdeFen.Sql.SqlValueExpression param;
                    string paramName;
                    for (int i = 0; i < paramList.Count; ++i) {
                        param = paramList.Get(i);
                        paramName = param.GetParameterName();
                        if (!StringHelper.IsNullOrEmpty(paramName)) {
                            // Maps each name, without a leading '@', to its position in the
                            // parameter list. A repeated name keeps its first position.
                            string key = paramName[0] == '@' ? paramName.Substring(1) : paramName;
                            if (!_paramMap.Contains(key))
                                _paramMap.Add(key, i);
                        }
                    }
                }
                // The current row is replaced by one null slot per distinct name, so values set
                // before the first SetParameterValue of a cycle are discarded.
                if (_paramMap != null) {
                    int count = _paramMap.Count;
                    _parameterCollection = new global::EvdeFen.Sql.QueryParameterCollection(count);
                    for (int i = 0; i < count; ++i) {
                        _parameterCollection.Add(null);
                    }
                }
            }
        }

        private void OnExecuted() {
            if (_batchOperationMgr != null)
                _batchOperationMgr.ClearBatch();
            if (_batchOperationMgr is BatchOperationManager)
                ((BatchOperationManager)_batchOperationMgr).SetParameterizeValues(true);
            if (_batchGroups != null)
                _batchGroups.Clear();
            // Clearing the map forces the next SetParameterValue to rebuild it and to re-check the
            // statement.
            _paramMap = null;
        }

        /// <summary>
        /// Splits added rows into consecutive groups; a new group starts only when the last one has
        /// reached the batch size, so every group but the last is full when the batch size is
        /// positive.
        /// </summary>
        private sealed class BatchGroups {
            private LinkedList<BatchGroup> batchGroups = new LinkedList<BatchGroup>();
            private int batchSize;

            public BatchGroups(int val) {
                batchSize = val;
            }

            public LinkedList<BatchGroup> GetBatchGroups() {
                return batchGroups;
            }

            public void AddParameters(global::EvdeFen.Sql.QueryParameterCollection parameterCollection) {
                BatchGroup batchGroup;
                if (batchGroups.Count == 0) {
                    batchGroup = new BatchGroup();
                    batchGroup.AddParameters(parameterCollection);
                    batchGroups.AddLast(batchGroup);
                } else {
                    batchGroup = batchGroups.Last.Value;
                    // With a batch size of 0 this test never holds, so all rows stay in the first
                    // group.
                    if (batchSize > 0 && batchGroup.GetCount() >= batchSize) {
                        batchGroup = new BatchGroup();
                        batchGroup.AddParameters(parameterCollection);
                        batchGroups.AddLast(batchGroup);
                    } else
                        batchGroup.AddParameters(parameterCollection);
                }
            }

            /// <summary>
            /// Relies on every group before the last holding exactly the batch size; with a single
            /// group the count is read directly.
            /// </summary>
            public int GetTotalCount() {
                if (batchGroups.Count <= 0)
                    return 0;
                else {
                    if (batchGroups.Count == 1)
                        return batchGroups.Last.Value.GetCount();
                    else
                        return (batchSize * (batchGroups.Count - 1)) + batchGroups.Last.Value.GetCount();
                }
            }

            public void Clear() {
                if (batchGroups != null) {
                    batchGroups.Clear();
                }
            }
        }

        /// <summary>
        /// One group of rows executed together; each entry is a whole row of parameter values.
        /// </summary>
        private sealed class BatchGroup {
            private LinkedList<global::EvdeFen.Sql.QueryParameterCollection> parameterCollections = new LinkedList<global::EvdeFen.Sql.QueryParameterCollection>();
            public LinkedList<global::EvdeFen.Sql.QueryParameterCollection> GetParameterCollections() {
                return parameterCollections;
            }

            public void AddParameters(global::EvdeFen.Sql.QueryParameterCollection parameterCollection) {
                parameterCollections.AddLast(parameterCollection);
            }

            public int GetCount() {
                return parameterCollections.Count;
            }
        }
    }
}
