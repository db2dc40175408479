/*
 * Slice planner that returns null from PlanSlices for every tree, mode and context.
 */
using System.Windows.Forms;
using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class NoSliceStrategy : IEntityLoader
	{
		public ItemCollection<ConditionTree> PlanSlices(ConditionTree tree, SlicingMode mode, IQueryContext context)
		{
			return null;
		}
	}
}
