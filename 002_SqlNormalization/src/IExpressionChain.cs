/*
 * Expression collection that adds a flag with a test and a clear, and returns an IExpressionVector
 * through GetOrigin.
 */
using System.Collections;
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExpressionChain : IExpressionCollection, IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, IEnumerable
    {
        bool IsFlagged();

        void ClearFlag();

        IExpressionVector GetOrigin();
    }
}
