/*
 * Creates a StatementBase on a DataConnection, either from an int type and text or from a parser.
 */
namespace SqlNormalization
{
    public interface IParameterResolver
    {
        StatementBase CreateStatement(DataConnection connection, int type, string text);

        StatementBase CreateStatement(DataConnection connection, EvdeFen.Sql.SqlParser parser);
    }
}
