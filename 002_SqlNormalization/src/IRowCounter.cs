/*
 * Single GetRowCount returning an int. Result-set contracts extend it.
 */
namespace SqlNormalization
{
    internal interface IRowCounter
    {
        int GetRowCount();
    }
}
