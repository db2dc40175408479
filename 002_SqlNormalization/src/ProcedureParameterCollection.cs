/*
 * Holds stored procedure parameter metadata keyed by parameter name, with accessors that each read
 * one property of the SpParameterInfo at a position. The sortMode field is changed only through
 * SetSortMode and switches CompareItems between ordering by parameter name and ordering by
 * procedure name then ordinal. Name lookups scan the items in order through FindParameterIndex.
 * Because GetItemAt is hidden by a version that returns a string, the other members reach the
 * entries through base.GetItemAt.
 */
namespace SqlNormalization {
	using System;
	using System.Data.Common;
	using EvdeFen.Sql;

	public class ProcedureParameterCollection: ColumnCollectionBase<SpParameterInfo> {
		/// <summary>
		/// Starts as NameOrder; static readonly fields are set before any instance is built, so
		/// this initializer reads 1.
		/// </summary>
		private int sortMode = NameOrder;
		public ProcedureParameterCollection () : base( new SpParameterInfo[]{} ) { }
		public ProcedureParameterCollection (SpParameterInfo[] items) : base(items) { }

		public static readonly int NameOrder = 1; public static readonly int OrdinalOrder = 2;

		public SpParameterInfo ParameterAt ( int index ) { SpParameterInfo item = base.GetItemAt(index); return item; }

		public string IdAt ( int index ) { string item = base.GetItemAt ( index ).GetId(); return item; }

		/// <summary>
		/// Hides the base GetItemAt and returns the catalog name of the entry at index, not the
		/// entry itself.
		/// </summary>
		public new string GetItemAt ( int index ) { string item = base.GetItemAt(index).GetCatalogName(); return item; }

		public string SchemaNameAt ( int index ) { string item = base.GetItemAt(index).GetSchemaName(); return item; }

		/// <summary>
		/// Returns the procedure name of the entry at index; nothing is added.
		/// </summary>
		public string AddItem ( int index ) { string item = base.GetItemAt(index).GetProcedureName(); return item; }

		public string ParameterNameAt ( int index ) { string item = base.GetItemAt(index).GetParameterName(); return item; }

		public int DataTypeAt ( int index ) { int item = base.GetItemAt(index).GetDataType(); return item; }

		public int ColumnSizeAt ( int index ) { int item = base.GetItemAt(index).GetColumnSize(); return item; }

		public int ParamTypeAt ( int index ) { int item = base.GetItemAt ( index ).GetParamType(); return item; }

		public int OrdinalAt ( int index ) { int item = base.GetItemAt ( index ).GetOrdinal(); return item; }

		public int ScaleAt ( int index ) { int item = base.GetItemAt(index).GetScale(); return item; }

		public override string GetExtraInfoByIndex(int index, string name) { string v = base.GetItemAt(index).GetExtraInfo(name); return v; }

		public override string GetExtraInfoByName (string key, string name ) { string v = this.GetItemByKey(key).GetExtraInfo(name); return v; }
		

		public override string[] GetExtraInfoArrayByIndex (int index, string name ) {
		 string[] v = base.GetItemAt( index ).ListExtraInfoNames(); return v; }

		public override string[] GetExtraInfoArray (string key) {
		 string[] b = this.GetItemByKey( key ).ListExtraInfoNames(); return b; }

		public override int CompareItems( SpParameterInfo left, SpParameterInfo right ) { int v, d; if ( left != null && right != null )
		 { if ( sortMode == ProcedureParameterCollection.OrdinalOrder ) { v = this.CompareKeys ( left.GetProcedureName(), right.GetProcedureName()); if ( v == 0 ) v = left.GetOrdinal() - right.GetOrdinal();  d = v; } else d = this.CompareKeys(left.GetParameterName(), right.GetParameterName()); } else { if ( left != null && right == null ) d = 1; else if ( left == null && right != null ) d = -1; else d = 0; } return d; }

		protected internal override string GetExtraValue(SpParameterInfo item, string field) {
		 // Direction returns the parameter type as a decimal string, so 2 becomes "2"; ColumnName
		 // maps to the parameter name, and unknown fields fall back to the procedure name.
		 if ( StringHelper.IsKeyMatch ("CatalogName", field ) ) return item.GetCatalogName(); if ( StringHelper.IsKeyMatch("SchemaName", field )) return ( item.GetSchemaName()); if ( StringHelper.IsKeyMatch ( "ProcedureName", field ) ) return ( item.GetProcedureName() ); if ( StringHelper.IsKeyMatch ( "ColumnName", field ) ) return ( item.GetParameterName()); if ( StringHelper.IsKeyMatch ( "Direction", field ) ) return ( "" + item.GetParamType() ); return ( item.GetProcedureName()); }
		
		public int IndexOfParameter ( string parameterName ) { int v = this.FindParameterIndex ( null, parameterName ); return v; }
		
		/// <summary>
		/// A null or empty procedureName accepts every procedure; otherwise it must pass the
		/// StringSlicer.O check against each entry's procedure name. A null parameterName never
		/// matches, so the result is -1, and any exception ends the scan with -1.
		/// </summary>
		public int FindParameterIndex ( string procedureName, string parameterName ) { int v; SpParameterInfo parameter; try { v = 0; while ( v < this.GetCount() ) { parameter = base.GetItemAt(v); if ( StringHelper.IsNullOrEmpty ( procedureName ) || StringSlicer.O ( procedureName, parameter.GetProcedureName() ) ) { if ( parameterName != null && StringSlicer.O ( parameterName, parameter.GetParameterName() ) ) return v; } v++; } } catch ( System.Exception ) { } return -1; }

		public void SetSortMode ( int mode ) { sortMode = mode; }

		protected internal override string GetKey ( SpParameterInfo item ) { return item.GetParameterName(); }

		/// <summary>
		/// AddItem(0) supplies the procedure name of the first parameter for the message.
		/// </summary>
		protected internal override void ThrowIndexOutOfRange (int index ) { if ( GetCount( ) > 0 ) throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid parameter index [{0}] for procedure '{1}'.", new object[] { index, AddItem(0 ) } );
		throw DriverExceptionFactory.CreateDriverException ( ErrorSource.Metadata, "Invalid parameter index [{0}].", new object[] { index } ); }

		protected internal override void ThrowKeyNotFound ( string name ) {
		 if ( GetCount() > 0 ) throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid parameter name '{0}' for procedure '{1}'", new object[] { name, AddItem( 0 ) } );
		throw DriverExceptionFactory.CreateDriverException( ErrorSource.Metadata, "Invalid parameter name '{0}'.", new object[] { name } ); }
}
}
