/*
 * Holds a parsed SQL statement with its parameters, runs it against a data access object and later
 * releases the statement and result set that the run opened. Close has nothing to release until
 * Execute has run.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;

    internal class MetadataQuery
    {
        private readonly SqlParser parser;
        private readonly QueryParameterCollection parameters;
        private IDataStatement statement;
        /// <summary>
        /// Kept from the latest Execute so that Close can release them; a second Execute replaces
        /// the earlier references.
        /// </summary>
        private IResultSet resultSet;

        public MetadataQuery(SqlParser parser, QueryParameterCollection parameters)
        {
            this.parser = parser;
            this.parameters = parameters;
        }

        public IResultSet Execute(IDataAccess dataAccess)
        {
            this.statement = dataAccess.CreateStatement(new SQLQuery(this.parser, 1));
            this.resultSet = dataAccess.ExecuteQuery(this.statement, this.parameters, 0);
            return this.resultSet;
        }

        /// <summary>
        /// Closes the result set before the statement and ignores any exception from either, so the
        /// statement is still closed when closing the result set throws.
        /// </summary>
        public void Close()
        {
            if (this.resultSet != null)
            {
                try
                {
                    this.resultSet.Close();
                }
                catch (Exception)
                {
                }
            }
            if (this.statement != null)
            {
                try
                {
                    this.statement.Close();
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
