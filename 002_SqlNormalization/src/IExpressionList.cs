/*
 * Expression collection holding rows: reset, next-row reading, row appending and a count. It also
 * declares GetHashCode explicitly.
 */
using System.Collections;
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExpressionList : IExpressionCollection, IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, IEnumerable
    {
        void Reset();

        IExpressionCollection NextRow();

        void AddRow(IExpressionCollection row);

        int GetHashCode();

        int GetCount();
    }
}
