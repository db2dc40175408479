/*
 * Keeps primary key metadata in the shared base collection, where every pair compares equal and
 * every entry's key is null.
 */
namespace SqlNormalization {
	using System.Data.Common;
	using EvdeFen.Sql;

	class PrimaryKeyCollection: ColumnCollectionBase<PrimaryKeyInfo> {
		public PrimaryKeyCollection () : base( new PrimaryKeyInfo[]{} ) { }


		public override int CompareItems(PrimaryKeyInfo left, PrimaryKeyInfo right) { int v = 0; return v; }


		protected internal override string GetKey ( PrimaryKeyInfo item ) { string a = null; return a; }
}
}
