/*
 * Per-query context. It covers the statement source, connection, parameters and effective limit,
 * analyzer and option objects, converters requested with a create flag, and an active flag. It
 * also holds a property map, sub-query bookkeeping, thread counts, timing, and a joinability test
 * for two join conditions.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IQueryContext
    {
        IStatementContext GetStatementSource();

        ConnectionBase GetConnection();

        QueryParameterCollection GetQueryParameters();

        int GetEffectiveLimit();

        SqlQueryAnalyzer GetContext();

        ExecutionContext GetMapping();

        QueryParameter FindParameter(string name);

        SqlTable GetPrimaryTable();

        ColumnLookup GetExecutionOptions();

        ExecutionOptions GetSelectOptions();

        ValueConverter2 GetCache(bool create);

        IValueConverter GetValueConverter(bool create);

        bool UsesRsbTime();

        IRowOrder GetEventSink();

        bool IsCaseInsensitive();

        bool IsActive();

        void SetActive(bool active);

        KeyedMap<string, object> GetProperties();

        /// <summary>
        /// Sub-queries are registered by string key, then acquired, released and checked for
        /// completion by that same key.
        /// </summary>
        void RegisterSubQuery(string key, SqlSubQueryExpression expression, SubQueryCursor cursor);

        bool TryAcquireSubQuery(string key);

        void ReleaseSubQuery(string key);

        bool IsSubQueryComplete(string key);

        int GetThreadCount(int requested);

        void ResetTimer();

        void RecordDuration(int milliseconds);

        bool AreJoinable(IJoinCondition left, IJoinCondition right);
    }
}
