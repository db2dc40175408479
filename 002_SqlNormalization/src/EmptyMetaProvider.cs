/*
 * Supplies a metadata provider whose name lookups always return an empty array, ignoring the
 * connection, statement and every name argument.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class EmptyMetaProvider : CapabilityProvider, IMetaProvider
	{
		public string[] GetEmptyNames(string catalog, string schema, string tableName)
		{
			return new string[0];
		}

		public virtual string[] ResolveNames(DataConnection conn, SqlStatement sqlStmt, string catalog, string schema, string tableName)
		{
			return GetEmptyNames(catalog, schema, tableName);
		}
	}
}
