/*
 * IDataStatement wrapper holding an execution context, a table, named result-set writers,
 * converting result sources, per-table limits, the inner statement, and mergeable tables and
 * columns.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IStatementContext : IDataStatement
    {
        void SetContext(ExecutionContext context);

        ExecutionContext GetContext();

        bool HasContext();

        void SetTable(SqlTable table);

        SqlTable GetTable2();

        void SetSource(string name, IResultSetWriter source);

        IResultSetWriter GetSource(string name);

        IDataStatement GetInnerStatement();

        /// <summary>
        /// Per-table limits are set and read by SqlTable, and are also exposed as a nested KeyedMap
        /// keyed by object.
        /// </summary>
        KeyedMap<object, KeyedMap<string, object>> GetTableLimits();

        void SetLimit(SqlTable table, SqlExpression limit);

        SqlExpression GetLimit(SqlTable table);

        IConvertingResultSet CreateResultSource(string name, IResultSet resultSet);

        IConvertingResultSet GetResultSource(string name);

        ItemCollection<SqlTable> GetMergeableTables();

        ItemCollection<SqlColumn> GetMergeableColumns(string alias);
    }
}
