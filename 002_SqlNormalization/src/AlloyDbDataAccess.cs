/*
 * Adapts the PostgreSQL provider for AlloyDB by returning fixed AlloyDB values for the dialect,
 * the provider name and the data-access name, and adds a static check that recognizes AlloyDB
 * names.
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
		/// Ignores all its arguments and builds the dialect from the same string that
		/// GetProviderName returns.
		/// </summary>
		protected internal override ConnectionTypeInfo CreateSqlDialect(string name, string value, KeyedMap<string, string> properties)
		{
			return ConnectionTypeInfo.Create("System.Data.CData.AlloyDB");
		}
		public override string GetProviderName()
		{
			return "System.Data.CData.AlloyDB";
		}
		public static bool IsAlloyDbName(string name)
		{
			// A null or empty name gives false. Otherwise, "ALLOYDB" or the full provider name in
			// any letter case gives true.
			return !StringHelper.IsNullOrEmpty(name) && (StringHelper.EqualsIgnoreCase(name, "alloydb") || StringHelper.EqualsIgnoreCase(name, "System.Data.CData.AlloyDB"));
		}
		public override string GetDataAccessName()
		{
			return "CDATAAlloyDBDataAccess";
		}
	}
}
