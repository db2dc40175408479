/*
 * Expression value node that adds atomic and expandable tests.
 */
namespace SqlNormalization
{
    internal interface IOperand : IExpressionBase, IComparableValue, IValueNode
    {
        bool IsAtomic();

        bool IsExpandable();
    }
}
