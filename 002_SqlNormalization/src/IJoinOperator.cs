/*
 * Reports its JoinType, creates an empty row, and combines a left and a right row into one
 * collection.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IJoinOperator
    {
        EvdeFen.Sql.JoinType GetJoinType();

        IExpressionCollection CreateEmptyRow();

        IExpressionCollection Combine(IExpressionCollection left, IExpressionCollection right);
    }
}
