/*
 * Wraps an array of column metadata and exposes it by position and by column name, which GetKey
 * supplies as the key for by-name lookups. Most accessors fetch one ColumnInfo through GetItemAt
 * or GetItemByKey and return one of its properties. Searches chain from HasColumn to FindColumn,
 * IndexOfColumn, IndexOfQualifiedColumn and then FindColumnIndex, and each step passes null for
 * the table parts it does not take. The error overrides name the first column's table when the
 * collection is not empty.
 */
namespace SqlNormalization {
	using System;
	using System.Data.Common;
	using EvdeFen.Sql;

	public class ColumnCollection: ColumnCollectionBase<ColumnInfo> {
		public ColumnCollection (ColumnInfo[] items) : base(items) { }
		public ColumnCollection () : base( new ColumnInfo[]{} ) { }
		public ColumnInfo ColumnAt(int index) { return this.GetItemAt(index); }
		public ColumnInfo ColumnByName(string name) { return this.GetItemByKey(name);  }
		/// <summary>
		/// Returns the ordinal stored on the column at index, not the index itself.
		/// </summary>
		public int IndexOfItem ( int index ) { int v = this.GetItemAt(index).GetOrdinal(); return v; }

		public string CatalogNameAt(int index ) { string  v = this.GetItemAt ( index ).GetCatalogName();  return v; }

		public string SchemaNameAt ( int index ) {
		 string v = this.GetItemAt ( index ).GetSchemaName(); return v; }

		public string TableNameAt(int index ) { 
		string v = this.GetItemAt( index ).GetTableName(); return v; }
		
		public string ColumnNameAt( int index ) { string v = this.GetItemAt( index ).GetColumnName(); return v; }

		public string ColumnNameOf ( string name ) { string v = this.GetItemByKey( name ).GetColumnName(); return v; }

		/// <summary>
		/// Returns the column alias of the entry at index; nothing is removed.
		/// </summary>
		public string RemoveItem( int index ) { string v = this.GetItemAt( index ).GetColumnAlias(); return v; }

		/// <summary>
		/// Returns the data type of the entry at index; nothing is added.
		/// </summary>
		public int AddItem ( int index ) { int v = this.GetItemAt( index ).GetDataType(); return v; }

		public int DataTypeOf (string name) { int v = this.GetItemByKey(name).GetDataType(); return v; }

		public bool IsDbGeneratedAt (int index ) { bool v = this.GetItemAt( index ).GetIsDbGenerated(); return v; }

		public bool IsOwnedByDbAt ( int index ) { bool v = this.GetItemAt( index ).GetIsOwnedByDB(); return v; }

		public bool IsNullableAt ( int index ) { bool v = this.GetItemAt ( index ).GetIsNullable(); return v; }

		public bool IsNullableOf ( string name ) { bool v = this.GetItemByKey( name ).GetIsNullable(); return v; }

		public bool IsReadonlyAt ( int index ) { bool v = this.GetItemAt( index ).GetIsReadonly(); return v; }

		public bool IsReadonlyOf (string name) { bool v = this.GetItemByKey( name ).GetIsReadonly(); return v; }

		public bool IsKeyAt( int index ) { bool v = this.GetItemAt( index ).GetIsKey(); return v; }

		public bool IsKeyOf ( string name ) { bool v = this.GetItemByKey( name ).GetIsKey(); return v; }

		public bool HasColumn(string columnName, string columnAlias) { 
		bool found = this.FindColumn( columnName, columnAlias ) != null; return found; 
		}
		
		/// <summary>
		/// Any field other than CatalogName, SchemaName, TableName or ColumnName falls back to the
		/// table name, not to an empty string.
		/// </summary>
		protected internal override string GetExtraValue(ColumnInfo column, string field) {
		 if ( StringHelper.IsKeyMatch ("CatalogName", field ) ) return column.GetCatalogName(); if ( StringHelper.IsKeyMatch("SchemaName", field ) ) return ( column.GetSchemaName()); if ( StringHelper.IsKeyMatch( "TableName", field )) return ( column.GetTableName()); if ( StringHelper.IsKeyMatch ( "ColumnName", field )) return ( column.GetColumnName() ); return ( column.GetTableName() ); }

		public ColumnInfo FindColumn ( string columnName, string columnAlias ) {
		 // A negative index gives null without calling GetItemAt, and a CodedException while
		 // fetching also gives null, so callers only need to test for null.
		 int index = this.IndexOfColumn( columnName, columnAlias ); try { return index > -1 ? this.GetItemAt( index ) : null; } catch ( CodedException ) { return null; } }

		public int IndexOfColumn ( string columnName, string columnAlias ) {
		 // The table alias is null here, and IndexOfQualifiedColumn then adds a null table name,
		 // so every column passes the table test and only the column name or alias decides.
		 int index = this.IndexOfQualifiedColumn ( null, columnName, columnAlias ); return index; }

		public int IndexOfQualifiedColumn ( string tableAlias, string columnName, string columnAlias ) {
		 int index = this.FindColumnIndex ( (string) null, tableAlias, columnName, columnAlias); return index; } 
		
		public int FindColumnIndex( string tableName, string tableAlias, string columnName, string columnAlias ) {
		 // The alias is used for the table test only when tableAlias is non-empty and fails the
		 // StringSlicer.O check against tableName; otherwise a null tableName accepts every
		 // column. The column test switches between columnAlias and columnName in the same way.
		 // For example, FindColumnIndex(null, null, "ID", null) leaves both alias flags false and
		 // returns the first column whose name passes the check against "ID". A null columnName
		 // with no alias never matches, and any exception ends the search with -1.
		 bool byTableAlias, byColumnAlias, tableMatches; int index; ColumnInfo column; try { byTableAlias = ! StringHelper.IsNullOrEmpty( tableAlias ) && ! StringSlicer.O( tableAlias, tableName ); byColumnAlias = ! StringHelper.IsNullOrEmpty( columnAlias ) && ! StringSlicer.O( columnAlias, columnName ); index = 0; while ( index < this.GetCount() ) { column = this.GetItemAt( index ); if ( byTableAlias ) tableMatches = StringSlicer.O( tableAlias, column.GetTableAlias() ); else tableMatches = tableName == null || StringSlicer.O( tableName, column.GetTableName() );
		 if ( tableMatches ) { if ( byColumnAlias ) { if ( StringSlicer.O ( columnAlias, column.GetColumnAlias() ) ) return index; } else { if ( columnName != null && StringSlicer.O ( columnName, column.GetColumnName() ) ) return index; } } index++; } } catch ( System.Exception ) { } return -1; }

		public override string GetExtraInfoByIndex(int index, string name) { string v = this.GetItemAt(index).GetExtraInfo(name); return v; }

		public override string GetExtraInfoByName (string key, string name ) { string v = this.GetItemByKey(key).GetExtraInfo(name); return v; }

		public override string[] GetExtraInfoArrayByIndex (int index, string name ) {
		 string[] v = this.GetItemAt( index ).ListExtraInfoNames(); return v; }

		public override string[] GetExtraInfoArray (string key) {
		 string[] b = this.GetItemByKey( key ).ListExtraInfoNames(); return b; }

		public override int CompareItems( ColumnInfo left, ColumnInfo right) {
		 // Compares catalog, schema, table and column name in that order through CompareKeys, and
		 // the first nonzero result wins; a null item sorts before a non-null one, and two nulls
		 // compare equal.
		 int v, d; if ( left != null && right != null ) { v = this.CompareKeys(left.GetCatalogName(), right.GetCatalogName()); if ( v != 0) { d = v; } else { v = this.CompareKeys(left.GetSchemaName(), right.GetSchemaName() ); if ( v != 0 ) { d = v; } else { v = this.CompareKeys( left.GetTableName(), right.GetTableName()); if ( v != 0 ) { d = v;
		 } else { d = this.CompareKeys(left.GetColumnName(), right.GetColumnName()); } } } } else { if ( left != null && right == null ) d = 1; else if ( left == null && right != null ) d = -1; else d = 0;
		}
		return d; }

		protected internal override string GetKey(ColumnInfo column) {
		 return column.GetColumnName(); }

		/// <summary>
		/// When there is at least one column, the message names the table of the column at index 0;
		/// otherwise the shorter message is used. Every path throws.
		/// </summary>
		protected internal override void ThrowIndexOutOfRange (int index ) {  if ( GetCount( ) > 0 ) throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid column index [{0}] for table '{1}'.", new object[] { index, TableNameAt ( 0 ) } ); throw DriverExceptionFactory.CreateDriverException ( ErrorSource.Metadata, "Invalid column index [{0}]", new object[] { index } ); }

		protected internal override void ThrowKeyNotFound ( string name ) { if ( GetCount() > 0 )
		throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid column name '{0}' for table '{1}'.", new object[] { name, TableNameAt ( 0 ) } );
		throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid column name '{0}'.", new object[] { name } ); }

		protected internal override bool MatchesCondition (ColumnInfo column, int condition, string value, string field ) {
		 // Condition 1001 keeps columns that are not hidden. Condition 1002 keeps a column when
		 // StringHelper.Qc, called on its IsPseudoColumn extra info with false, returns false, and
		 // an exception counts as no match. Every other condition goes to the base class.
		 bool v; if ( condition == 1001 ) v = ! column.GetIsHidden(); else if ( condition == 1002 ) { try { v = ! StringHelper.Qc ( column.GetExtraInfo ( "IsPseudoColumn" ), false ) ; } catch ( System.Exception ) { v = false;
		 } } else v = base.MatchesCondition( column, condition, value, field);
		return v; }
}
}
