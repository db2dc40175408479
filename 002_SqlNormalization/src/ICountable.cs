/*
 * Single-method contract reporting an int row index.
 */
namespace SqlNormalization
{
    internal interface ICountable
    {
        int GetRowIndex();
    }
}
