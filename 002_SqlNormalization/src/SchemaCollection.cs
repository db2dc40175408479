/*
 * Holds schema metadata in the shared base collection, keyed by schema name and ordered by catalog
 * and then schema name, with a lookup that needs both names to match.
 */
namespace SqlNormalization {
	using System;
	using System.Data.Common;
	using EvdeFen.Sql;

	class SchemaCollection: ColumnCollectionBase<SchemaInfo> {
		public SchemaCollection (SchemaInfo[] items) : base(items) { }
		public SchemaCollection () : base( new SchemaInfo[]{} ) { }

		public SchemaInfo SchemaAt(int index ) { SchemaInfo item = this.GetItemAt(index); return item; }

		public int IndexOfSchema(string catalogName, string schemaName ) { int count = this.GetCount(), index = 0; SchemaInfo item;
			while(index < count)
			{ 
				// Catalog and schema must both pass StringHelper.IsKeyMatch; an exception for one
				// entry only skips it, and no match gives -1.
				try { if (StringHelper.IsKeyMatch ( catalogName, ( item = this.SchemaAt(index) ).GetCatalogName() ) && StringHelper.IsKeyMatch( schemaName, item.GetSchemaName() ) ) return index; } catch ( System.Exception ) { }
				index++;
			} return -1;
		}
	
		public override int CompareItems(SchemaInfo left, SchemaInfo right)
		{ int v, d; if ( left != null && right != null )
		{ v = this.CompareKeys(left.GetCatalogName(), right.GetCatalogName()); if ( v != 0 ) d = v; else { v = this.CompareKeys(left.GetSchemaName(), right.GetSchemaName()); d = v; } } else { if ( left != null && right == null ) d = 1;
		else if ( left == null && right != null ) d = -1; else d = 0; }
		return d; }

		protected internal override string GetKey ( SchemaInfo item ) { return item.GetSchemaName(); }
		
		/// <summary>
		/// Only CatalogName and SchemaName map to values; any other field yields an empty string.
		/// </summary>
		protected internal override string GetExtraValue(SchemaInfo item, string field ) { if ( StringHelper.IsKeyMatch ("CatalogName", field ) ) return item.GetCatalogName(); if ( StringHelper.IsKeyMatch( "SchemaName", field ) ) return ( item.GetSchemaName() ); return ( "" ); }
}
}
