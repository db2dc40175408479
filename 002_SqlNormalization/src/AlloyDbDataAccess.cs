/*
 * Adapts the PostgreSQL provider for AlloyDB by returning fixed provider and data access names and
 * recognizing AlloyDB names regardless of case.
 */
using System.Data.SqlTypes;

namespace SqlNormalization
{
	internal class AlloyDbDataAccess : PostgreSqlProvider
	{
		public AlloyDbDataAccess(EvdeFen.Sql.IDataConnection connection):base(connection)
		{
		}
		/// <summary>
		/// The name, value and properties arguments are ignored, so every call yields the same
		/// dialect.
		/// </summary>
		protected internal override ConnectionTypeInfo CreateSqlDialect(string name, string value, KeyedMap<string, string> properties)
		{
			ConnectionTypeInfo typeInfo = ConnectionTypeInfo.Create("System.Data.CData.AlloyDB");
			return typeInfo;
		}
		public override string GetProviderName()
		{
			string providerName = "System.Data.CData.AlloyDB";
			return providerName;
		}
		public static bool IsAlloyDbName(string name)
		{
			// Null or empty names give false; otherwise either the short name or the full provider
			// name matches.
			bool isAlloyDb = !StringHelper.IsNullOrEmpty(name) && (StringHelper.EqualsIgnoreCase(name, "alloydb") || StringHelper.EqualsIgnoreCase(name, "System.Data.CData.AlloyDB"));
			return isAlloyDb;
		}
		public override string GetDataAccessName()
		{
			string dataAccessName = "CDATAAlloyDBDataAccess";
			return dataAccessName;
		}
	}
}
