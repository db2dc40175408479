/*
 * Expression sequence that adds Copy with a deep flag. IScopeTable uses it as its key type.
 */
using System.Collections;
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExpressionVector : IExpressionSeq, IList<IValueNode>, ICollection<IValueNode>, IEnumerable<IValueNode>, IEnumerable, IValueNode
    {
        IExpressionVector Copy(bool deep);
    }
}
