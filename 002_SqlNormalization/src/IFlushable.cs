/*
 * Single callback, OnChannelsUnavailable, with no arguments and no result.
 */
namespace SqlNormalization
{
    internal interface IFlushable
    {
        void OnChannelsUnavailable();
    }
}
