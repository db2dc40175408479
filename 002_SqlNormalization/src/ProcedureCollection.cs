/*
 * Holds stored procedure metadata in the shared base collection, keyed by procedure name and
 * ordered by catalog, schema and procedure name. The positional accessors and the extra-info
 * overrides each fetch one SpInfo through GetItemAt or GetItemByKey and read one property from it.
 * Condition 1001 filters out hidden procedures, and a bad index or name raises a metadata driver
 * exception.
 */
namespace SqlNormalization {
	using System.Data.Common;
	using EvdeFen.Sql;

	public class ProcedureCollection: ColumnCollectionBase<SpInfo> {
		public ProcedureCollection (SpInfo[] items) : base(items) { }
		public ProcedureCollection () : base( new SpInfo[]{} ) { }

		public string CatalogNameAt(int index) { string v = this.GetItemAt( index ).GetCatalogName(); return v; }

		public string SchemaNameAt(int index) {
		string v = this.GetItemAt( index).GetSchemaName(); return v; }

		public string ProcedureNameAt(int index) { string v = this.GetItemAt( index ).GetProcedureName(); return v; }

		public override string GetExtraInfoByIndex(int index, string name) { string v = this.GetItemAt(index).GetExtraInfo(name); return v; }

		public override string GetExtraInfoByName (string key, string name ) { string v = this.GetItemByKey(key).GetExtraInfo(name); return v; }
		

		/// <summary>
		/// The name argument is not read; the result lists every extra-info name of the entry at
		/// index.
		/// </summary>
		public override string[] GetExtraInfoArrayByIndex (int index, string name ) {
		 string[] v = this.GetItemAt( index ).ListExtraInfoNames(); return v; }

		public override string[] GetExtraInfoArray (string key) {
		 string[] b = this.GetItemByKey( key ).ListExtraInfoNames(); return b; }
		
		protected internal override string GetExtraValue(SpInfo item, string field) {
		 // ProcedureType returns the stored type string, and unknown field names fall back to the
		 // procedure name.
		 if ( StringHelper.IsKeyMatch ("CatalogName", field ) ) return item.GetCatalogName(); if ( StringHelper.IsKeyMatch("SchemaName", field )) return ( item.GetSchemaName()); if ( StringHelper.IsKeyMatch ( "ProcedureName", field ) ) return ( item.GetProcedureName() ); if ( StringHelper.IsKeyMatch ( "ProcedureType", field ) ) return ( item.GetProcedureType()); return ( item.GetProcedureName()); } 

		public override int CompareItems(SpInfo left, SpInfo right)
		{ int v, d; if ( left != null && right != null ) { v = this.CompareKeys(left.GetCatalogName(), right.GetCatalogName()); if ( v != 0 ) { d = v; } else { v = this.CompareKeys(left.GetSchemaName(), right.GetSchemaName()); if ( v != 0)
		{ d = v; } else { d = this.CompareKeys(left.GetProcedureName(), right.GetProcedureName()); } } } else { if ( left != null && right == null ) d = 1; else if ( left == null && right != null ) d = -1; else d = 0; }
		return d; }

		protected internal override string GetKey ( SpInfo item ) {
		 return item.GetProcedureName(); }

		protected internal override void ThrowIndexOutOfRange (int index ) { throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid procedure index [{0}].", new object[] { index } ); }

		protected internal override void ThrowKeyNotFound ( string name ) { throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid procedure name '{0}'", new object[] { name } ); }
		
		protected internal override bool MatchesCondition (SpInfo item, int condition, string value, string field ) {
		 // Condition 1001 keeps procedures that are not hidden; any other condition is left to the
		 // base class.
		 bool v; if ( condition == 1001 ) v = ! item.GetIsHidden(); else v = base.MatchesCondition( item, condition, value, field);
		return v; }
}
}
