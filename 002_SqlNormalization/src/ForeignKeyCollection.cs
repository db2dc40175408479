/*
 * Keeps foreign key metadata in the shared base collection, where every pair compares equal and
 * every entry's key is null.
 */
namespace SqlNormalization {
	using System.Data.Common;
	using EvdeFen.Sql;

	class ForeignKeyCollection: ColumnCollectionBase<ForeignKeyInfo> {
		public ForeignKeyCollection () : base( new ForeignKeyInfo[]{} ) { }


		public override int CompareItems(ForeignKeyInfo left, ForeignKeyInfo right) { int v = 0; return v; }


		protected internal override string GetKey ( ForeignKeyInfo item ) { string a = null; return a; }
}
}
