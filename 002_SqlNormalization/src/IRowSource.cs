/*
 * Tabular source with column names and count, a row count, cell access and Submit.
 */
namespace SqlNormalization
{
    internal interface IRowSource
    {
        string[] GetColumnNames();

        int GetColumnCount();

        int GetRowCount();

        object GetValue(int row, int column);

        void Submit();
    }
}
