/*
 * Keeps per-statement state that callers read and write through plain getters and setters: the
 * connection, query, parameters, timeout, pass-through flag, a handle and a state store. Each
 * instance takes a numeric id from a counter shared by all instances. It takes its initial
 * pass-through flag from the connection's QueryPassthrough property. Context variables live in a
 * map created on first use, and names are lower-cased on both write and read, so lookups ignore
 * letter case.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class DataStatementBase : IDataStatement
    {
        /// <summary>
        /// Shared by all instances and starts at -1, so the first increment gives id 0.
        /// </summary>
        private static long statementCounter = -1L;
        private string statementId;
        private int timeout;
        private EvdeFen.Sql.IDataConnection connection;
        private SQLQuery query;
        private QueryParameterCollection parameters;
        private StatementBase handle;
        private bool queryPassThrough;
        private KeyedMap<string, string> contextVariables;
        /// <summary>
        /// One store per statement, created with the instance and never replaced.
        /// </summary>
        private readonly DataStatementStateStore stateStore = new DataStatementStateStore(null);

        public DataStatementBase(EvdeFen.Sql.IDataConnection dataConnection, SQLQuery sqlQuery)
        {
            connection = dataConnection;
            query = sqlQuery;
            // The id is the counter value as a string, e.g. "0" for the first statement created in
            // the process.
            statementId = NextStatementId() + "";
            try
            {
                // An exception while reading the property leaves pass-through off, and a value
                // that isn't true also gives false through the default argument.
                queryPassThrough = StringHelper.isTrue(connection.GetConnectionProperty("QueryPassthrough"), false);
            }
            catch (System.Exception)
            {
                queryPassThrough = false;
            }
        }

        /// <summary>
        /// Interlocked.Increment keeps ids distinct when statements are created on several threads
        /// at once. Any value at or above 2147483647 is returned as 0, so ids stay within int
        /// range.
        /// </summary>
        private static long NextStatementId()
        {
            long num = System.Threading.Interlocked.Increment(ref statementCounter);
            if (num >= 2147483647L)
            {
                num = 0L;
            }
            return num;
        }

        public EvdeFen.Sql.IDataConnection GetConnection()
        {
            EvdeFen.Sql.IDataConnection result = connection;
            return result;
        }

        public string GetUserStatementId()
        {
            string result = statementId;
            return result;
        }

        public virtual void Close()
        {
        }

        public SQLQuery GetQuery()
        {
            SQLQuery result = query;
            return result;
        }

        public void SetQuery(SQLQuery query)
        {
            this.query = query;
        }

        public QueryParameterCollection GetQueryParameters()
        {
            QueryParameterCollection result = parameters;
            return result;
        }

        public void SetQueryParameters(QueryParameterCollection parameters)
        {
            this.parameters = parameters;
        }

        public int GetTimeout()
        {
            int result = timeout;
            return result;
        }

        public void SetTimeout(int timeout)
        {
            this.timeout = timeout;
        }

        public bool GetQueryPassThrough()
        {
            bool result = queryPassThrough;
            return result;
        }

        public void SetQueryPassThrough(bool qpt)
        {
            queryPassThrough = qpt;
        }

        /// <summary>
        /// Returns the stored keys, which are already lower-case, or an empty array when no
        /// variable has been set.
        /// </summary>
        public string[] GetContextVariableNames()
        {
            ItemCollection<string> names = new ItemCollection<string>();
            if (contextVariables != null)
            {
                IValueHolder keys = contextVariables.getKeys();
                while (keys.moveNext())
                {
                    names.Add((string)keys.getValue());
                }
            }
            string[] result = names.ToArrayOf(typeof(string));
            return result;
        }

        /// <summary>
        /// The name is lower-cased to match how SetContextVariable stores it, so "UserId" finds a
        /// value set as "userid". Returns null when the map is absent or lacks the key. A null name
        /// throws once any variable has been set.
        /// </summary>
        public string GetContextVariableValue(string name)
        {
            string result;
            if (contextVariables != null && contextVariables.ContainsKey(name.ToLower()))
            {
                result = contextVariables.get(name.ToLower());
            }
            else
            {
                result = null;
            }
            return result;
        }

        /// <summary>
        /// Null or empty names are ignored. A later call with the same name in any letter case
        /// overwrites the earlier value.
        /// </summary>
        public void SetContextVariable(string name, string value)
        {
            if (!StringHelper.IsNullOrEmpty(name))
            {
                if (contextVariables == null)
                {
                    contextVariables = new KeyedMap<string, string>();
                }
                string storeKey = name.ToLower();
                contextVariables.put(storeKey, value);
            }
        }

        public DataStatementStateStore GetStateStore()
        {
            DataStatementStateStore store = this.stateStore;
            return store;
        }

        /// <summary>
        /// Internal, so only code in this assembly can attach the handle that GetHandle returns.
        /// </summary>
        internal void SetHandle(StatementBase statement)
        {
            this.handle = statement;
        }

        public StatementBase GetHandle()
        {
            StatementBase result = this.handle;
            return result;
        }
    }
}
