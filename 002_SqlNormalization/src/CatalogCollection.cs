/*
 * Holds catalog metadata entries in the shared base collection, keyed and ordered by catalog name,
 * with a linear name lookup and a field accessor that only knows CatalogName.
 */
namespace SqlNormalization {
	using System;
	using System.Data.Common;
	using EvdeFen.Sql;

	class CatalogCollection: ColumnCollectionBase<CatalogInfo> {
		public CatalogCollection (CatalogInfo[] items) : base(items) { }
		public CatalogCollection () : base( new CatalogInfo[]{} ) { }

		public CatalogInfo GetByIndex(int index ) { CatalogInfo item = base.GetItemAt(index); return item; }

		/// <summary>
		/// Scans from index 0 and returns the first index whose catalog name passes
		/// StringHelper.IsKeyMatch against name, or -1 if none does; an exception for one entry
		/// skips that entry rather than ending the scan.
		/// </summary>
		public int IndexOfName(string name) { int count = this.GetCount(), index = 0; CatalogInfo item;
			while(index < count)
			{ 
				try { if ( StringHelper.IsKeyMatch( name, ( item = this.GetByIndex(index) ).GetCatalogName() ) ) return index; } catch ( System.Exception ) { }
				index++;
			} return -1;
		}
	
		public override int CompareItems(CatalogInfo left, CatalogInfo right)
		{ if (left != null && right != null) return this.CompareKeys(left.GetCatalogName(), right.GetCatalogName());

				if (left  != null && right == null) return 1;
				if (left  == null && right != null) return -1; return 0; }

		protected internal override string GetKey ( CatalogInfo item ) {
		 return item.GetCatalogName(); }

		protected internal override string GetExtraValue(CatalogInfo item, string field) { if ( StringHelper.IsKeyMatch ( "CatalogName", field ) ) return item.GetCatalogName(); return ""; }
}
}
