/*
 * Expression collection that compares with another set under an IQueryContext, can be copied, and
 * merges from another set.
 */
using System.Collections;
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExpressionSet : IExpressionCollection, IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, IEnumerable
    {
        int CompareTo(IExpressionSet other, IQueryContext context);

        IExpressionSet Copy();

        void MergeFrom(IExpressionSet source);
    }
}
