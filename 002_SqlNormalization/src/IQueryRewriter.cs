/*
 * Rewrites one SQLQuery on a connection into an array of queries.
 */
namespace SqlNormalization
{
    internal interface IQueryRewriter
    {
        EvdeFen.Sql.SQLQuery[] Rewrite(DataConnection connection, EvdeFen.Sql.SQLQuery query);
    }
}
