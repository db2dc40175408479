/*
 * Walks a parsed SQL query and gives each SELECT that has no table the SYSIBM.SYSDUMMY1 table with
 * a null catalog. A union is split and both sides are handled recursively, so nested unions reach
 * every leaf SELECT. Statements that are not queries are left untouched.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class DummyTableResolver : StatementHandler {
		public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope) {
			bool isQuery = statement is EvdeFen.Sql.SqlQueryStatement;
			if (isQuery) {
				bool isUnion = statement is EvdeFen.Sql.SqlSelectUnionStatement;
				if (isUnion) {
					EvdeFen.Sql.SqlSelectUnionStatement union = (EvdeFen.Sql.SqlSelectUnionStatement)statement;
					this.Handle(union.GetLeft(), metadata, scope);
					this.Handle(union.GetRight(), metadata, scope);
				} else {
					EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
					// The metadata modifier runs on the select before the table check, so it still
					// sees the statement without the dummy table.
					MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
					modifier.ModifySafely(select);
					bool noTable = select.GetTable() == null;
					if (noTable) {
						select.SetTable(EvdeFen.Sql.SqlTable.CreateBuilder(CatalogName, SchemaName, DummyTableName).Build());
					}
				}
			}
		}
		internal static readonly string DummyTableName = "SYSDUMMY1";
		internal static readonly string SchemaName = "SYSIBM";
		internal static readonly string CatalogName = null;
	}
}
