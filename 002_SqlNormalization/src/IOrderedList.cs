/*
 * Expression chain that also exposes its rows as an ItemCollection of expression collections.
 */
using System.Collections;
using System.Collections.Generic;
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IOrderedList : IExpressionChain, IExpressionCollection, IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, IEnumerable
    {
        ItemCollection<IExpressionCollection> GetRows();
    }
}
