/*
 * Runs a statement through the data accessor with a row limit, wrapping the call in tracer begin
 * and end notifications.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class MockQueryRunner
    {
        private IStatementContext statement;
        private IDataAccessor accessor;
        private bool nonRecursive;

        /// <summary>
        /// Creates query executor with given configuration.
        /// </summary>
        public MockQueryRunner(IDataAccessor configuration, IStatementContext statement, bool nonRecursive)
        {
            this.statement = statement;
            this.accessor = configuration;

            this.nonRecursive = nonRecursive;
        }

        /// <summary>
        /// Executes the query.
        /// </summary>
        public IResultSet ExecuteMockQuery(int limit)
        {
            IResultSet r_val = null;
            Exception exception = null;

            IStatementLogger diag = ExecModel.GetTracer((IDataStatement)this.statement);
            try
            {
                diag.BeginQuery((IDataStatement)this.statement, "Executing mocking query.");

                // The stored flag is inverted, so nonRecursive set to true asks ExecuteRecursive
                // for a non-recursive run.
                r_val = this.accessor.ExecuteRecursive(this.statement, limit, !this.nonRecursive);
            }
            catch (Exception s)
            {
                exception = s;

                // Rethrows the original exception after noting it, so the finally block can report
                // it.
                throw;
            }
            finally
            {
                // Runs on success and on failure alike; after a failure r_val is still null.
                diag.EndOperation(exception, r_val);
            }

            return r_val;
        }
    }
}
