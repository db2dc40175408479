/*
 * ResolveNames passes its catalog, schema and table to GetEmptyNames, which returns an empty
 * array; the connection and statement go unused. ResolveNames is virtual, so subclasses can
 * replace it.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class EmptyMetaProvider : CapabilityProvider, IMetaProvider
	{
		public string[] GetEmptyNames(string catalog, string schema, string tableName)
		{
			string[] list = new string[0];

			return list;
		}

		public virtual string[] ResolveNames(DataConnection conn, SqlStatement sqlStmt, string catalog, string schema, string tableName)
		{
			string[] list = GetEmptyNames(catalog, schema, tableName);

			return list;
		}
	}
}
