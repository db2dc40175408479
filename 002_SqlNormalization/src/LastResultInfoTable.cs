/*
 * Serves "sys_lastresultinfo", whose columns and rows both come from the connection's session
 * state at query time instead of a fixed definition. BuildRows takes S() or A() of the cache
 * session depending on pp(), and returns an empty collection when the chosen one is null.
 */
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class LastResultInfoTable : SystemTableBase
	{
		public LastResultInfoTable() : base("sys_lastresultinfo") {}
		/// <summary>
		/// Left empty, so no fixed Columns are built; GetColumns supplies them on each call.
		/// </summary>
		public override void Initialize() {}

		public override ColumnInfo[] GetColumns(IDataAccess a)
		{
			return ((DataConnection)((ConnectionAccessor)a).GetConnection()).GetSessionConnection().H().ToArray();
		}

		public override ItemCollection<IPropertyBag> BuildRows(IDataAccess dataAccess, SqlQueryStatement stmt, QueryParameterCollection parameters) 
		{
			CacheSession lastResult = ((DataConnection)((ConnectionAccessor)dataAccess).GetConnection()).GetCacheSession();
			ItemCollection<IPropertyBag> records;
			if (lastResult.pp()) {
				records = lastResult.S();
			} else {
				records = lastResult.A();
			}
			return records == null ? new ItemCollection<IPropertyBag>() : records;
		}
	}
}
