/*
 * Join condition that adds a setter for a separate join SqlTable.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IJoinNode : IJoinCondition, IOperand, IExpressionBase, IComparableValue, IValueNode
    {
        void SetJoinTable(SqlTable table);
    }
}
