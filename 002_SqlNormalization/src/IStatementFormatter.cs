/*
 * Formats a parser's statement as a string for a connection and a StatementType.
 */
namespace SqlNormalization
{
    internal interface IStatementFormatter
    {
        string Format(DataConnection connection, EvdeFen.Sql.SqlParser parser, EvdeFen.Sql.StatementType statementType);
    }
}
