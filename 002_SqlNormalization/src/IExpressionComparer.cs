/*
 * Comparer of KeyMatch values that also exposes its IQueryContext.
 */
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExpressionComparer : IComparer<KeyMatch>
    {
        IQueryContext GetContext();
    }
}
