/*
 * Indexed row access with a count, returning expression collections.
 */
namespace SqlNormalization
{
    internal interface IRowSelector
    {
        int GetCount();

        IExpressionCollection GetRow(int index);
    }
}
