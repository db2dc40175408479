/*
 * Holds table metadata in the shared base collection, keyed by table name and ordered by catalog,
 * schema and table name. IndexOfTable reuses that ordering: it builds a probe TableInfo from the
 * three names and returns the first entry that compares equal to it. Filtering adds a test for
 * hidden tables and lets a TableName condition match on the internal table name first. A bad index
 * or name raises a metadata driver exception.
 */
namespace SqlNormalization {
	using System;
	using System.Collections;
	using System.Data.Common;
	using EvdeFen.Sql;

	public class TableCollection: ColumnCollectionBase<TableInfo> {
		public TableCollection (TableInfo[] items) : base(items) { }
		public TableCollection () : base( new TableInfo[]{} ) { }
		public TableInfo TableAt(int index ) { TableInfo item = this.GetItemAt(index); return item; }
		public TableInfo TableByName(string name ) { TableInfo item = this.GetItemByKey(name); return item; }

		/// <summary>
		/// The probe sets only catalog, schema and table name, and these are the only values
		/// CompareItems reads, so the other constructor arguments do not affect the match.
		/// </summary>
		public int IndexOfTable(string catalogName, string schemaName, string tableName) { int count = this.GetCount(); TableInfo probe = new TableInfo( catalogName,schemaName,tableName,(string) null,(string) null,(string) null,false,(Hashtable) null); int index=0; TableInfo table;
			while(index < count)
			{ try {
			// An exception while fetching or comparing one entry skips that entry; if no entry is
			// equal, the result is -1.
			if ( this.CompareItems ( probe, ( table = this.TableAt(index) ) ) == 0 ) return index; } catch ( System.Exception ) { } index++; } return -1; }

		public override string GetExtraInfoByIndex(int index, string name) { string v = this.GetItemAt(index).GetExtraInfo(name); return v; }

		public override string GetExtraInfoByName (string key, string name ) { string v = this.GetItemByKey(key).GetExtraInfo(name); return v; }
		

		public override string[] GetExtraInfoArrayByIndex (int index, string name ) {
		 string[] v = this.GetItemAt( index ).ListExtraInfoNames(); return v; }

		public override string[] GetExtraInfoArray (string key) {
		 string[] b = this.GetItemByKey( key ).ListExtraInfoNames(); return b; }

		public override int CompareItems(TableInfo left, TableInfo right)
		{ int v, d; if ( left != null && right != null ) { v = this.CompareKeys(left.GetCatalogName(), right.GetCatalogName()); if ( v != 0 ) { d = v; } else { v = this.CompareKeys(left.GetSchemaName(), right.GetSchemaName()); if ( v != 0) { d = v; } else { d = this.CompareKeys(left.GetTableName(), right.GetTableName()); } } } else { if ( left != null && right == null ) d = 1; else if ( left == null && right != null ) d = -1; else d = 0; } return d; }
		

		protected internal override string GetKey ( TableInfo table ) { return table.GetTableName(); }

		protected internal override string GetExtraValue(TableInfo table, string field) {
		 // InternalTableName is read from the extra info, and unknown fields fall back to the
		 // table name.
		 if ( StringHelper.IsKeyMatch ("CatalogName", field ) ) return table.GetCatalogName(); if ( StringHelper.IsKeyMatch("SchemaName", field ) ) return ( table.GetSchemaName() ); if ( StringHelper.IsKeyMatch( "TableName", field ) ) return ( table.GetTableName()); if ( StringHelper.IsKeyMatch ( "InternalTableName", field ) ) return ( table.GetExtraInfo ( "InternalTableName")); if ( StringHelper.IsKeyMatch ( "TableType", field ) ) return ( table.GetTableType()); return ( table.GetTableName() ); } 

		protected internal override bool MatchesCondition ( TableInfo table, int condition, string value, string field ) { string internalName; bool v;
		 if ( condition == 1001 ) v = ! table.GetIsHidden();
		 else { v = false; if ( field != null && field.Equals ( "TableName" ) ) { internalName = table.GetExtraInfo ( "InternalTableName"); if ( internalName != null && internalName.Length > 0 ) { v = base.MatchesCondition( table, condition, value, "InternalTableName" ); } } if ( ! v ) v = base.MatchesCondition( table, condition, value, field); }
		return v; }

		protected internal override void ThrowIndexOutOfRange (int index ) { throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid table index [{0}].", new object[] { index } ); }

		protected internal override void ThrowKeyNotFound ( string name ) { throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid table name '{0}'", new object[] { name } ); }
	}
}
