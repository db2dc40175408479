/*
 * Value node with child nodes by index, a depth and a done test.
 */
namespace SqlNormalization
{
    internal interface IExpressionNode : IValueNode
    {
        IExpressionNode GetNodeAt(int index);

        int GetDepth();

        bool IsDone();
    }
}
