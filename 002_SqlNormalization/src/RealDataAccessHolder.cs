/*
 * Holds one IRealDbDataAccess for callers. RemoveTable passes a non-empty prefix to the cache and
 * returns early when no cache exists.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	public class RealDataAccessHolder
	{
		private IRealDbDataAccess _da;
		private PropertyBag _cache;
		public void SetDataAccess(IRealDbDataAccess da)
		{
			_da = da;
		}
		public IRealDbDataAccess GetDataAccess()
		{
			return _da;
		}

		public void RemoveTable(string prefix)
		{
			if (StringHelper.IsNullOrEmpty(prefix))
				return;
			if (_cache == null)
				return;

			_cache.Remove(prefix);
		}
	}
}
