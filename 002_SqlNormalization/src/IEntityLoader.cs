/*
 * Returns an ItemCollection of ConditionTree from one ConditionTree, a SlicingMode and a query
 * context.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IEntityLoader
    {
        ItemCollection<ConditionTree> PlanSlices(ConditionTree condition, SlicingMode mode, IQueryContext context);
    }
}
