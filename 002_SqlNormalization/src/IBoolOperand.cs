/*
 * Operand contract that adds condition evaluation against a row, plus true and unknown tests.
 */
namespace SqlNormalization
{
    internal interface IBoolOperand : IOperand, IExpressionBase, IComparableValue, IValueNode
    {
        void EvaluateCondition(IExpressionCollection row, bool negate);

        bool IsTrue();

        bool IsUnknown();
    }
}
