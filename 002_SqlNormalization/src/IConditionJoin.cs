/*
 * Operand contract exposing a SqlConditionNode and a SqlJoin.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IConditionJoin : IOperand, IExpressionBase, IComparableValue, IValueNode
    {
        SqlConditionNode GetCondition();

        SqlJoin GetJoin();
    }
}
