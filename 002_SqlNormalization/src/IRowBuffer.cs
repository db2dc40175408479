/*
 * Writable row source: add rows, set cells by index or by column name, test whether it is full,
 * and reset.
 */
namespace SqlNormalization
{
    internal interface IRowBuffer : IRowSource
    {
        void AddRow();

        void SetValue(int column, object value);

        void SetValueAt(int row, int column, object value);

        void SetValue(string column, object value);

        bool IsFull();

        void Reset();
    }
}
