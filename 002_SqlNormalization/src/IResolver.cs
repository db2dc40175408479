/*
 * Generic resolver that produces a T from a ConnectionBase.
 */
namespace SqlNormalization
{
    internal interface IResolver<T>
    {
        T Resolve(ConnectionBase connection);
    }
}
