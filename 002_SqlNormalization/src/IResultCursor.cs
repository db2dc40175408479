/*
 * Runs once with no result, or runs and returns property-bag rows.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IResultCursor
    {
        void Execute();

        ItemCollection<IPropertyBag> ExecuteQuery();
    }
}
