/*
 * Row-counting result set that accepts pushed object-array rows and an alias.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IMutableResultSet : IResultSet, IRowCounter
    {
        void PushRow(object[] values);

        void SetAlias(string alias);
    }
}
