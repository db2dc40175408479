/*
 * List of IValueNode items with size, capacity, indexed access, append and prepend, cloning,
 * copying from another collection, and a row index getter and setter.
 */
using System.Collections;
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExpressionCollection : IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, IEnumerable
    {
        int GetSize();

        int GetCapacity();

        IValueNode ItemAt(int index);

        void Append(IValueNode value);

        void Prepend(IValueNode value);

        IExpressionCollection Clone();

        void CopyFrom(IExpressionCollection source);

        int GetRowIndex();

        void SetRowIndex(int index);
    }
}
