/*
 * Returns an int count of affected rows. A second form also fills an ItemCollection of property
 * bags.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IQueryExecutor
    {
        int CountAffectedRows(IDataConnection connection, SQLQuery query);

        int ReadAffectedRows(IDataConnection connection, SQLQuery query, ItemCollection<IPropertyBag> rows);
    }
}
