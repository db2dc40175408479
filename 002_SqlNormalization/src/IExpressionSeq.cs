/*
 * IValueNode that is also a list of nodes. It has a size, indexed access, append, comparison under
 * an IQueryContext and a descending switch.
 */
using System.Collections;
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExpressionSeq : IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, IEnumerable, IValueNode
    {
        int GetSize();

        IValueNode ItemAt(int index);

        void Append(IValueNode value);

        int CompareTo(IExpressionSeq other, IQueryContext context);

        void SetDescending(bool descending);
    }
}
