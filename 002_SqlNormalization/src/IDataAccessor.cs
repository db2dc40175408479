/*
 * Extends IDataAccess with join creation, recursive execution, statement evaluation and wrapping,
 * execution logging, settings access and metadata execution.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IDataAccessor : IDataAccess
    {
        IPagedQuery CreateJoin(SqlStatement statement, IQueryContext context, SqlTable table, EvdeFen.Sql.JoinType joinType);

        /// <summary>
        /// Recursive execution takes an int depth and a fetchAll flag alongside the statement
        /// context.
        /// </summary>
        IResultSet ExecuteRecursive(IStatementContext statement, int depth, bool fetchAll);

        ConnectionBase GetDataConnection();

        IQueryEvaluationResult EvaluateStatement(IDataStatement statement);

        /// <summary>
        /// Returns the concrete TopOfChainDataAccess type rather than an interface.
        /// </summary>
        TopOfChainDataAccess CreateExecutor();

        void LogQueryExecution(IDataStatement statement);

        ExecutionOptions GetSettings();

        IStatementContext CreateWrappedStatement(IDataStatement statement, SqlParser parser, QueryParameterCollection parameters, ExecutionContext context);

        /// <summary>
        /// Takes parameters and an int limit, and returns an IResultSet.
        /// </summary>
        IResultSet TryExecuteMeta(IDataStatement statement, QueryParameterCollection parameters, int limit);
    }
}
