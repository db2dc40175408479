/*
 * Declares the services a formula evaluator asks for, such as converters, a comparer, column
 * metadata and function lookup, and leaves them to subclasses. It also keeps a per-row state map
 * keyed by string, which is created on the first SetRowState, so reads before then return null.
 */
using SqlNormalization;

namespace EvdeFen.Sql
{
    public abstract class FormulaEvaluationContext
    {
        public abstract IDataConnection GetConnection();

        public abstract IValueConverter GetConverter();

        public abstract IValueConverter GetClientConverter();

        public abstract ICoreTypeConverter GetInvariantTypeConverter();

        public abstract IValueComparer GetComparer();

        public abstract ColumnInfo GetMetadata(SqlColumn column);

        public abstract IFunction GetFunction(SqlFormulaColumn formulaColumn);

        public abstract bool GetAcceptSourceDateTimeString();

        public abstract KeyedMap<string, object> GetPreEvaluateValues();

        public virtual object GetRowState(string key)
        {
            // With no map yet, nothing has been stored, so null is returned just as for an absent
            // key.
            if (_rowStates == null)
                return null;

            return _rowStates.v(key);
        }

        public virtual void SetRowState(string key, object state)
        {
            if (_rowStates == null)
                _rowStates = new KeyedMap<string, object>();

            // A null state for a key already present goes through u. A null state for a new key is
            // passed to v like any other value.
            if (state == null && _rowStates.ContainsKey(key))
                _rowStates.u(key);
            else
                _rowStates.v(key, state);
        }

        /// <summary>
        /// Clears the entries but keeps the map instance.
        /// </summary>
        public virtual void ClearRowState()
        {
            if (_rowStates != null)
                _rowStates.Clear();
        }

        protected FormulaEvaluationContext()
        {
        }

        protected bool _acceptSourceDateTimeString;

        protected KeyedMap<string, object> _rowStates;

        protected KeyedMap<string, object> _preEvaluateValues;
    }

}
