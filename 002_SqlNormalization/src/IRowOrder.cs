/*
 * Comparer of MasterKey values with begin and end compare calls.
 */
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IRowOrder : IComparer<MasterKey>
    {
        void BeginCompare();

        void EndCompare();
    }
}
