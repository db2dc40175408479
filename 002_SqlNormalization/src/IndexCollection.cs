/*
 * Keeps index metadata in the shared base collection, ordered by catalog, schema, table and column
 * name, with a null key for every entry.
 */
namespace SqlNormalization {
	using System.Data.Common;
	using EvdeFen.Sql;

	class IndexCollection: ColumnCollectionBase<IndexInfo> {
		public IndexCollection () : base( new IndexInfo[]{} ) { }

		public override int CompareItems(IndexInfo left, IndexInfo right)
		{ int v, d; if ( left != null && right != null ) { v = this.CompareKeys(left.GetCatalogName(), right.GetCatalogName()); if ( v != 0 ) d = v; else { v = this.CompareKeys(left.GetSchemaName(), right.GetSchemaName()); if ( v != 0) d = v; else { v = this.CompareKeys(left.GetTableName(), right.GetTableName());
		 if ( v != 0 ) d = v; else d = this.CompareKeys(left.GetColumnName(), right.GetColumnName()); } } } else { if ( left != null && right == null) d = 1; else if ( left == null && right != null ) d = -1; else d = 0; }
		return d; }
		
		protected internal override string GetExtraValue(IndexInfo item, string field) {
		 // Fields other than the four named ones fall back to the table name.
		 if ( StringHelper.IsKeyMatch ("CatalogName", field ) ) return item.GetCatalogName(); if ( StringHelper.IsKeyMatch("SchemaName", field )) return ( item.GetSchemaName() ); if ( StringHelper.IsKeyMatch( "TableName", field ) ) return ( item.GetTableName()); if ( StringHelper.IsKeyMatch ("ColumnName", field ) ) return ( item.GetColumnName()); return ( item.GetTableName() ); }

		protected internal override string GetKey ( IndexInfo item ) { string a = null; return a; }
}
}
