using System;
using EvdeFen.Sql;

namespace SqlNormalization {
	/// <summary>A TableResultSet subclass that uses a schema-based metadata and a direct mapping between columns/values.</summary>
	internal class FormulaResultSet : ColumnMappedResultSet
	{
		public FormulaResultSet(ConnectionBase db, SqlStatement q, IResultSet innerRS) 
			: base(db, q, innerRS)
		{}

		/// <summary>
		/// Determines the metadata for a column based on the schema mapping.
		/// </summary>
		protected internal override ColumnInfo CreateColumnInfo(int i, string s, SqlColumn sqlC, ColumnMapping m) {
			// Every formula column takes its type from the mapping, so ResolveColumnInfo is not
			// consulted.
			return this.CreateConstantColumnInfo(i, sqlC, m);
		}

		/// <summary>
		/// Returns true if the innerRS returns values directly.
		/// If true, as in the case of a combine query, we may get the values
		/// directly from the innerRS instead of using the ColumnMap to
		/// get the return value.
		/// </summary>
		protected internal override bool ReadsThroughAccessor() {
			return true;
		}

		/// <summary>
		/// Performs value retrieval, optionally forcing conversion, and
		/// returning BLOB as Strings or binary streams.
		/// </summary>
		protected internal override object ReadColumnValue(int column, int forceToType, int streamRet) {
			if (_innerRS == null) {
				return null;
			}
			int connPos = this.ColumnIndexes[column];
			// A column the inner result set already produced by name is read directly, skipping
			// the computation.
			if (connPos > -1) { // direct mapping exists with converter
				// Use the converted value from the inner result set if present.
				return this.ReadRawValue(column, forceToType, connPos);
			}
			// Since our natural mapping has failed, we want to try to
			// use the schema mapping to retrieve our value explicitly
			// by using SqlColumn or the Alias to find the value.
			ColumnMapping cmap = this.ColumnAccessors[column];
			object obj2;
			try {
				// Unmapped columns are computed from the current inner row; this requires an
				// accessor, otherwise cmap is null.
				obj2 = cmap.ComputeValue(this.RowState, _innerRS);
			}
			catch (Exception computeEx) {
				if (this.ccj != null) this.ccj.Log(0, LogModule.SqlResultSet, computeEx);
				throw DriverErrors.ToOmException(computeEx);
			}
			if (forceToType == -99) {
				return obj2;
			}
			// Here we lookup the column metadata for the requested
			// column to see if we can super-optimize this operation.
			ResultDataType colType;
			try {
				colType = cmap.GetResultType(this.RowState);
			}
			catch (Exception typeEx) {
				if (this.ccj != null) this.ccj.Log(0, LogModule.SqlResultSet, typeEx);
				throw DriverErrors.ToOmException(typeEx);
			}
			int jdbcColType = UnsignedDataTypes.ConvertToSignedDataType(colType.DataType);
			// When the requested type already matches the computed type, the conversion step is
			// skipped.
			if (forceToType == jdbcColType) {
				return obj2;
			}
			return this.ConvertValue(forceToType, streamRet, obj2, cmap, jdbcColType);
		}
	}
}
