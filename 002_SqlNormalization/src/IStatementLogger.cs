/*
 * Statement logging contract. It has several Begin forms for statements and queries, an operation
 * end with an error and a result, leveled messages, evaluation and parameter logs, flushing, a
 * summary string and output release.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
    internal interface IStatementLogger
    {
        void BeginStatement(IDataStatement statement, string text, bool prepared, int index);

        void BeginQuery(IDataStatement statement, string text);

        void BeginIndexedStatement(IDataStatement statement, string text, int index);

        void BeginQuery(SqlStatement statement, string text);

        void BeginRawQuery(string text);

        void EndOperation(Exception error, IResultSet result);

        /// <summary>
        /// LogOperation comes in two forms, one taking a LogLevel and one taking an int level.
        /// </summary>
        void LogOperation(string message, LogLevel level);

        void LogOperation(int level, string message);

        void LogEvaluation(IQueryEvaluationResult result, OperationRank rank);

        void LogParameters(IDataStatement statement);

        void Flush();

        string GetSummary();

        void ReleaseOutput();
    }
}
