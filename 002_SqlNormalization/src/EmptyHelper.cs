/*
 * Declares an internal class with only an empty parameterless constructor.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class EmptyHelper
	{
		public EmptyHelper()
		{
		}
	}
}
