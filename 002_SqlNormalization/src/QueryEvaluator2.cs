/*
 * Evaluates a statement with the inherited CanExecute, then gives that result to a fresh
 * SqlSupportChecker, which evaluates the statement again and returns the combined result.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class QueryEvaluator2 : ConnectionAccessor
    {
        public QueryEvaluator2(IDataConnection connection) : base(connection)
        {
        }

        public IQueryEvaluationResult EvaluateStatement(IDataStatement statement)
        {
            IQueryEvaluationResult first = this.CanExecute(statement);

            return new SqlSupportChecker(first).CanExecute(statement);
        }
    }
}
