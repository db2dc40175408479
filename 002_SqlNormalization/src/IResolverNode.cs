/*
 * Lookup node that also exposes its ResolverScope.
 */
namespace SqlNormalization
{
    internal interface IResolverNode : ILookupNode
    {
        ResolverScope GetScope();
    }
}
