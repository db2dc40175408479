/*
 * Single Recover call with no arguments and no result.
 */
namespace SqlNormalization
{
    internal interface IRefreshable
    {
        void Recover();
    }
}
