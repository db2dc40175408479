/*
 * Holds the per-statement settings that callers attach to a query before it runs on a connection:
 * the query, its parameters, a timeout, a pass-through flag, context variables, a state store and
 * a handle to a lower-level statement. Each instance takes a numeric id from a shared static
 * counter when it is built. It also reads its initial pass-through flag from the connection's
 * QueryPassthrough property. The setters replace the stored value, so the last call wins, and
 * nothing here validates or runs the query.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class DataStatementBase : IDataStatement
    {
        /// <summary>
        /// Starts at -1 so the first Interlocked increment yields id 0.
        /// </summary>
        private static long statementCounter = -1L;
        private string statementId;
        private int timeout;
        private EvdeFen.Sql.IDataConnection connection;
        private SQLQuery query;
        private QueryParameterCollection parameters;
        private StatementBase handle;
        private bool queryPassThrough;
        /// <summary>
        /// Created by SetContextVariable on first use; until then it is null, and the readers treat
        /// null as having no variables.
        /// </summary>
        private KeyedMap<string, string> contextVariables;
        /// <summary>
        /// Built once with a null argument and returned by GetStateStore, so every caller sees the
        /// same instance for the statement's lifetime.
        /// </summary>
        private readonly DataStatementStateStore stateStore = new DataStatementStateStore(null);

        public DataStatementBase(EvdeFen.Sql.IDataConnection dataConnection, SQLQuery sqlQuery)
        {
            connection = dataConnection;
            query = sqlQuery;
            // The id is the counter value as a decimal string, e.g. "0" for the first statement
            // created.
            statementId = NextStatementId() + "";
            // Any exception from reading the property leaves pass-through off; isTrue is also
            // given false as its default.
            try
            {
                queryPassThrough = StringHelper.isTrue(connection.GetConnectionProperty("QueryPassthrough"), false);
            }
            catch (System.Exception)
            {
                queryPassThrough = false;
            }
        }

        /// <summary>
        /// The increment is atomic, so concurrent constructors get distinct values; values at or
        /// above int.MaxValue come back as 0, e.g. 2147483646 is returned as is but 2147483647
        /// becomes 0.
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
            return connection;
        }

        public string GetUserStatementId()
        {
            return statementId;
        }

        public virtual void Close()
        {
        }

        public SQLQuery GetQuery()
        {
            return query;
        }

        public void SetQuery(SQLQuery query)
        {
            this.query = query;
        }

        public QueryParameterCollection GetQueryParameters()
        {
            return parameters;
        }

        public void SetQueryParameters(QueryParameterCollection parameters)
        {
            this.parameters = parameters;
        }

        public int GetTimeout()
        {
            return timeout;
        }

        public void SetTimeout(int timeout)
        {
            this.timeout = timeout;
        }

        public bool GetQueryPassThrough()
        {
            return queryPassThrough;
        }

        public void SetQueryPassThrough(bool qpt)
        {
            queryPassThrough = qpt;
        }

        /// <summary>
        /// Names come back in the lowercased form they were stored under; an empty array is
        /// returned when no variable was ever set.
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
            return names.ToArrayOf(typeof(string));
        }

        /// <summary>
        /// The name is lowercased for lookup, so "UserId" and "userid" find the same entry; unknown
        /// names or no variables give null, and the name itself must not be null because ToLower is
        /// called on it.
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
        /// Null or empty names are ignored without error; other names are lowercased before
        /// storing, so names differing only in case share one key.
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
            return this.stateStore;
        }

        internal void SetHandle(StatementBase statement)
        {
            this.handle = statement;
        }

        public StatementBase GetHandle()
        {
            return this.handle;
        }
    }
}
