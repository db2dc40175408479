/*
 * Picks a slicing loader by kind code: 5, 6 and 17, the codes TimeRangeSliceStrategy accepts, get
 * a time-range loader, and every other code gets NoSliceStrategy.
 */
using System.Windows.Forms;
using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class SliceStrategyFactory
	{
		internal static IEntityLoader CreateForKind(int kind)
		{
			IEntityLoader loader;
			switch (kind)
			{
			case 5:
			case 6:
            case 17:
					loader = new TimeRangeSliceStrategy();
					break;
			default:
					loader = new NoSliceStrategy();
					break;
			}
			return loader;
		}
	}
}
