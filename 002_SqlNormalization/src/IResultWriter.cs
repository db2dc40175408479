/*
 * Paged query that also accepts an IResultSetWriter through SetRecursionLimit.
 */
namespace SqlNormalization
{
    internal interface IResultWriter : IPagedQuery
    {
        void SetRecursionLimit(IResultSetWriter writer);
    }
}
