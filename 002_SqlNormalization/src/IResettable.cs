/*
 * Single CloseInner call with no arguments and no result.
 */
namespace SqlNormalization
{
    internal interface IResettable
    {
        void CloseInner();
    }
}
