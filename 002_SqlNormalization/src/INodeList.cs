/*
 * Row store with single and bulk loading, next-row reading, a row count and clearing.
 */
namespace SqlNormalization
{
    internal interface INodeList
    {
        void AddRow(IExpressionCollection row);

        void LoadRows(IExpressionCollection rows);

        IExpressionCollection NextRow();

        int GetRowCount();

        void ClearAll();
    }
}
