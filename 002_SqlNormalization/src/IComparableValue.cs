/*
 * Binds a source object and tests it against one source or against an ItemCollection of sources.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IComparableValue
    {
        void BindSource(object source);

        bool IsSourceOf(object source);

        bool IsSourceOf(ItemCollection<object> sources);
    }
}
