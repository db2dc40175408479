/*
 * Generic sink that receives an ItemCollection of items at an index.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IListSink<T>
    {
        void AddItems(int index, ItemCollection<T> items);
    }
}
