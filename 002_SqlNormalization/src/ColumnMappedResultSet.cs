using System;
using System.Data;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization {
	/// <summary>A TableResultSet subclass that uses a schema-based metadata and a direct mapping between columns/values.</summary>
	internal class ColumnMappedResultSet : CursorBase, ICountable, IByteReader
	{
		/// <summary>
		/// Null when the constructor is given no statement; table, columns and join detection then
		/// fall back to empty or non-join behaviour.
		/// </summary>
		private readonly SqlStatement statement;
		private SqlTable table;
		private SqlCollection<SqlColumn> columns;
		private ExpressionBuilder columnMapper;
		private ColumnResolver columnResolver;
		private bool useAliases;
		/// <summary>
		/// Starts at -1, before the first row, and moves only when the inner cursor reports a
		/// successful move.
		/// </summary>
		private int rowIndex;
		/// <summary>Mapping between the columns in the statement,
		/// and the position of the same cols in innerRS.</summary>
		protected internal int[] ColumnIndexes;
		/// <summary>An array of column mappings used to obtain the value from innerRS
		/// and perform conversions when necessary
		/// </summary>
		protected internal ColumnMapping[] ColumnAccessors;
		
		/// <summary>The result set metadata that converts between
		/// the naming schemes.
		/// </summary>
		protected internal StatementFormulaContext RowState;

		public ColumnMappedResultSet(ConnectionBase db, SqlStatement q, IResultSet innerRS)
			: base(db, innerRS)
		{
			this.statement = q;
			if (this.statement != null) {
				table = this.statement.GetTable();
				columns = this.statement.GetColumns();
			}
			useAliases = false;
			this.rowIndex = -1;
		}

		/// <summary>
		/// Sets the column mapper for this result set.
		/// Must be called prior to the <code>Initialize()</code> function.
		/// </summary>
		public void SetColumnMapper(ExpressionBuilder t) {
			this.columnMapper = t;
		}

		/// <summary>
		/// Sets the column metadata resolver to be used with
		/// this result set.  Must be called prior to the
		/// <code>Initialize()</code> function.
		/// </summary>
		public void SetColumnInfoResolver(ColumnResolver rsmd) {
			this.columnResolver = rsmd;
		}

		/// <summary>
		/// Sets the row state context to be used with
		/// this result set.  Must be called prior to the
		/// <code>Initialize()</code> function.
		/// </summary>
		public void SetRowState(StatementFormulaContext context) {
			this.RowState = context;
		}

		/// <summary>
		/// Sets whether column aliases are used to locate the values
		/// in the inner result set.
		/// </summary>
		public void SetUseAliases(bool flag) {
			this.useAliases = flag;
		}

		/// <summary>
		/// Prepares the result, sets up the columns and builds the meta-data.
		/// </summary>
		public void Initialize()
		{
			// The setters must run before this point, since the metadata, mappings and indexes
			// below are built from whatever they supplied.
			if (this.RowState == null) {
				// If no metadata is specified, assume
				// that the innerRS metadata is correct.
				this.RowState = new StatementFormulaContext(base.Y, this.statement, _innerRS.GetMetadata());
			}
			// The row state gets this cursor so formula mappings can read values from the current
			// row.
			this.RowState.SetCursor(this);
			if (this.columnMapper == null) {
				// If no table-col mapping is specified, instantiate an
				// empty one that can be built from the result set.
				this.columnMapper = new ExpressionBuilder();
			}
			// Order matters: BuildColumnIndexes reads ColumnAccessors, which BuildColumnInfos
			// fills, so swapping these calls would dereference a null array.
			this.BuildColumnInfos(columns);
			this.BuildColumnIndexes();
		}

		/// <summary>
		/// Obtains the internal row cursor position for this result set.
		/// </summary>
		public int GetRowIndex()
		{
			return this.rowIndex;
		}

		/// <summary>
		/// Sets the cursor position to the previous record in the RecordSet.
		/// </summary>
		public override bool Previous()
		{
			bool r;
			if (v) {
				r = false;
			}
			else {
				try {
					// Cached row state is cleared before the move so no computed value from the
					// old row survives, even when the move fails.
					this.RowState.ClearRowState();
					if (_innerRS.Previous()) {
						// The index moves only when the inner cursor moved, so a failed Previous
						// at the first row leaves it unchanged.
						this.rowIndex--;
						r = true;
					}
					else {
						r = false;
					}
				}
				catch (Exception e) {
					throw DriverErrors.ToOmException(e);
				}
			}
			return r;
		}
		
		/// <summary>
		/// Sets the cursor position to the next record in the RecordSet.
		/// </summary>
		/// <returns> true if next row position is valid</returns>
		public override bool Next()
		{
			bool r;
			if (v) {
				r = false;
			}
			else {
				try {
					this.RowState.ClearRowState();
					if (_innerRS.Next()) {
						this.rowIndex++;
						r = true;
					}
					else {
						r = false;
					}
				}
				catch (Exception e) {
					throw DriverErrors.ToOmException(e);
				}
			}
			return r;
		}
		
		/// <summary>
		/// jumps the iterator to a specified row number
		/// @param row to jump to.
		/// </summary>
		/// <returns> true if row position after jump is valid.</returns>
		public override bool Absolute(int row)
		{
			bool r;
			if (v) {
				r = false;
			}
			else {
				try {
					this.RowState.ClearRowState();
					if (_innerRS.Absolute(row)) {
						// The requested row is stored as given, so GetRowIndex reports the same
						// numbering the inner result set uses for Absolute.
						this.rowIndex=row;
						r = true;
					}
					else {
						r = false;
					}
				}
				catch (Exception e) {
					throw DriverErrors.ToOmException(e);
				}
			}
			return r;
		}
		
		/// <summary>
		/// Releases the resources used by this <code>RecordSet</code>.
		/// </summary>
		public override void Close() {
			// Closing twice does nothing, because the flag checked here is tested before any field
			// is cleared.
			if (!this.v) {
				table = null;
				columns = null;
				this.cck = null;
				q = null;
				this.ColumnIndexes = null;
				this.RowState.ClearRowState();
				this.RowState = null;
				this.rowIndex = -1;
				base.Close();
			}
		}

		/// <summary>
		/// Returns the value from the specified column in the record.
		/// </summary>
		/// <param name="column">The column from which to retrieve the value.</param>
		/// <returns>An Object containing the value.</returns>
		public override System.Object GetValue(int column) {
			// -99 means no type was requested, and ReadColumnValue then returns the inner value
			// unconverted.
			return ReadColumnValue(column, -99, -1);
		}
		
		/// <summary>
		/// Returns the value from the specified column in the record.
		/// </summary>
		/// <param name="column">The column from which to retrieve the value.</param>
		/// <param name="forceToType">Converts return value into the given data type.</param>
		/// <returns>An Object containing the value.</returns>
		public override System.Object GetValue(int column, int forceToType) {
			return ReadColumnValue(column, forceToType, -1);
		}

		public bool HasNativeValue(int i, int j) {
			bool r = false;
			// A column with no inner position (-1) never reports a native value, even if the inner
			// reader has one at that index.
			if ((this.ColumnIndexes != null) && (this.ColumnIndexes[i] > -1)) {
				if (((object)_innerRS is IByteReader) && ((IByteReader)((object)_innerRS)).HasNativeValue(this.ColumnIndexes[i], j)) {
					r = true;
				}
			}
			return r;
		}
		public bool ReadBinaryChunk(int i, out byte[] buffer, out int offset, out int length, out Encoding encoding) {
			// This cast throws when the inner result set does not implement IByteReader; callers
			// are expected to check HasNativeValue first.
			return ((IByteReader)((object)_innerRS)).ReadBinaryChunk(this.ColumnIndexes[i], out buffer, out offset, out length, out encoding);
		}


		protected internal virtual ColumnInfo CreateColumnInfo(int i, string s, SqlColumn sqlc, ColumnMapping m) {
			return this.ResolveColumnInfo(i, s, sqlc);
		}

		/// <summary>
		/// Performs value retrieval, optionally forcing conversion, and
		/// returning BLOB as Strings or binary streams.
		/// </summary>
		protected internal virtual object ReadColumnValue(int column, int forceToType, int streamRet) {
			object r;
			if (_innerRS == null) {
				r = null;
			}
			else {
				// ColumnIndexes exists only after Initialize; calling this earlier throws a null
				// reference.
				int localPos = this.ColumnIndexes[column];
				object obj0 = null;
				// A column with index -1 returns null here, because only FormulaResultSet computes
				// unmapped columns.
				if (localPos > -1) { // direct mapping exists with converter
					ColumnMapping cmap = this.ColumnAccessors[column];
					if (cmap != null) { // convert type
						int mdt = cck[column].GetDataType();
						obj0 = _innerRS.GetValue(localPos);
						// With no requested type, the raw inner value is returned even though a
						// converter exists.
						if (forceToType == -99) {
							// not set
							return obj0;
						}
						// The column's declared type is passed only so a conversion failure can
						// name the original type.
						return this.ConvertValue(forceToType, streamRet, obj0, cmap, mdt);
					}
					// column mapped, but no converter exists
					obj0 = this.ReadRawValue(column, forceToType, localPos);
				}
				r = obj0;
			}
			return r;
		}

		/// <summary>
		/// Returns true if the innerRS returns values directly.
		/// If true, as in the case of a combine query, we may get the values
		/// directly from the innerRS instead of using the ColumnMap to
		/// get the return value.
		/// </summary>
		protected internal virtual bool ReadsThroughAccessor() {
			// The base class always reads mapped columns by position; FormulaResultSet overrides
			// this to prefer its accessors.
			return false;
		}

		/// <summary>
		/// Gets a column value directly, bypassing the column mapping.
		/// </summary>
		/// <param name="column">the MetaData column index</param>
		/// <param name="forceToType">requested type for the value, or -99 if not set</param>
		/// <param name="local">the position of the column in the inner result set</param>
		protected internal object ReadRawValue(int column, int forceToType, int local) {
			object obj0;
			try {
				// With no requested type, the column's metadata type is used so the inner reader
				// returns the declared type instead of its own default.
				if (forceToType == -99) {
					ColumnInfo sqlCol = this.cck[column];
					if (sqlCol != null) {
						obj0 = this._innerRS.GetValue(
							local,
							sqlCol.GetDataType());
					}
					else {
						obj0 = this._innerRS.GetValue(local);
					}
				}
				else {
					obj0 = this._innerRS.GetValue(local, forceToType);
				}
			}
			catch (Exception sqlE) {
				throw DriverErrors.ToOmException(sqlE);
			}
			return obj0;
		}

		/// <summary>
		/// Gets the value as a converted object.
		/// </summary>
		protected internal object ConvertValue(int forceToType, int streamRet, object val, ColumnMapping map, int origDataType) {
			try {
				IValueConverter svc = this.RowState.GetClientConverter();
				// convert the value back to the requested type
				return svc.GetValueAsObject(val, forceToType, streamRet, null);
			}
			catch (Exception svce) {
				// Some requested types are allowed to fail quietly: the error is logged and the
				// value becomes null.
				if (this.K(forceToType)) {
					if (this.ccj != null) this.ccj.Log(0, LogModule.SqlResultSet, svce);
					return null;
				}
				else if (this.u) {
					string loc0 = "Error obtaining value for column '" + map.GetFunction(this.RowState).GetName() + "'. Failed to convert " + " to datatype: '" + ColumnFactory.c(forceToType) + "'. The original datatype of the column is: '" + ColumnFactory.c(origDataType) + "'.";
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, loc0, new object[0]);
				}
				else {
					throw;
				}
			}
		}
		/// <summary>
		/// Determines the metadata for a column based on the schema mapping.
		/// </summary>
		protected internal ColumnInfo CreateConstantColumnInfo(int pos, SqlColumn sQLCol, ColumnMapping mCn) {
			// Constant and formula columns take their type, size, precision and scale from the
			// mapping, not from any table.
			ResultDataType avs0 = mCn.GetResultType(this.RowState);
			return new MetaInfo(
				/* order    */ pos,
				/* catName  */ "",
				/* schName  */ "",
				/* tblName  */ null,
				/* tblAlias */ null,
				/* colName  */ sQLCol.GetAlias(),
				/* colAlias */ sQLCol.GetAlias(),
				/* dataType */ UnsignedDataTypes.ConvertToSignedDataType(avs0.DataType),
				/* binDType */ 0,
				/* precis&  */ avs0.ColumnSize,
				/* length   */ avs0.Precision,
						       avs0.Scale,
				/* genPK    */ false,
				/* DBgen    */ false,
				/* hidden   */ false,
				/* nullable */ true,
				/* readonly */ true,
				/* key      */ false,
				/* autoinc  */ false,
				/* desc     */ null,
				/* ref      */ null,
				/* extra    */ null
			);
		}

		/// <summary>
		/// Builds the metadata and the column mappings for the columns
		/// defined in the SqlStatement.
		/// </summary>
		private void BuildColumnInfos(SqlCollection<SqlColumn> cols) {
			// A null column list gives empty arrays, so the result set has no columns instead of
			// throwing.
			int cols_size = cols == null ? 0 : cols.Size();
			this.cck = new ColumnInfo[cols_size];
			this.ColumnAccessors = new ColumnMapping[cols_size];
			for (int i = 0; i < cols_size; i++) {
				SqlColumn sqlCol = cols.Get(i);
				SqlTable sqlTable = sqlCol.GetTable();
				ColumnInfo meta = null;
				string tableAlias = ((sqlTable == null) ? null : sqlTable.GetAlias());
				if (sqlCol is SqlFormulaColumn) {
					ColumnMapping tm = this.columnMapper.Translate(sqlCol);
					IFunction func = null;
					if ((object)tm is FunctionColumn) { func = ((FunctionColumn)(object)tm).GetFunction(this.RowState); }
					// Server-side functions get no accessor, so their value has to come from the
					// inner result set by name.
					if (!(func != null && func.IsServerSideFunction())) {
						meta = this.CreateColumnInfo(i, tableAlias, sqlCol, tm);
						this.ColumnAccessors[i] = tm;
					}
				}
				else if (sqlCol is SqlConstantColumn) {
					this.ColumnAccessors[i] = this.columnMapper.Translate(sqlCol);
					if (this.ColumnAccessors[i] != null) {
						meta = this.CreateConstantColumnInfo(i, sqlCol, this.ColumnAccessors[i]);
					}
				}
				else if (sqlCol is SqlDistinctFromColumn) {
					// A distinct-from comparison always yields a boolean, so its metadata is fixed
					// and needs no mapping.
					ResultDataType loc7 = ResultDataType.BOOLEAN;
					meta = new MetaInfo(
						/* order    */ i,
						/* catName  */ "",
						/* schName  */ "",
						/* tblName  */ null,
						/* tblAlias */ null,
						/* colName  */ sqlCol.GetAlias(),
						/* colAlias */ sqlCol.GetAlias(),
						/* dataType */ UnsignedDataTypes.ConvertToSignedDataType(loc7.DataType),
						/* binDType */ 0,
						/* precis&  */ loc7.ColumnSize,
						/* length   */ loc7.Precision,
								       loc7.Scale,
						/* genPK    */ false,
						/* DBgen    */ false,
						/* hidden   */ false,
						/* nullable */ true,
						/* readonly */ true,
						/* key      */ false,
						/* autoinc  */ false,
						/* desc     */ null,
						/* ref      */ null,
						/* extra    */ null
					);
				}
				// Any column still without metadata falls back to the schema resolver; this can
				// leave null when the resolver knows nothing.
				if (meta == null) meta = this.ResolveColumnInfo(i, tableAlias, sqlCol);
				cck[i] = meta;
			}
		}
		/// <summary>
		/// Builds the column mapping between the innerRS metadata, and
		/// the agreed upon logical metadata.
		/// </summary>
		private void BuildColumnIndexes()
		{
			// Are we a join query
			bool joinQuery = this.statement != null && (this.statement.IsJoinQuery() || this.statement.IsCrossApply());

			// The column positions in the innerRS metadata.
			PropertyBag innerRSindex = null;
			if (_innerRS != null) {
				try {
					ColumnInfo[] rsmd = _innerRS.GetMetadata();
					if (rsmd != null && rsmd.Length > 0) {
						innerRSindex = new PropertyBag();
						int cc = 0;
						foreach (ColumnInfo md in rsmd) {
							// Keys are lower-cased on both sides, so the lookup ignores case.
							string columnName = ((md.GetColumnAlias() != null) ? md.GetColumnAlias().ToLower() : md.GetColumnName().ToLower());
							if (joinQuery) {
								string tableAlias = md.GetTableAlias();
								// Inner columns with no table alias take the statement's own table
								// alias.
								if (StringHelper.IsNullOrEmpty(tableAlias)) {
									SqlTable t =  table;
									tableAlias = ((t != null) ? t.GetAlias() : null);
								}
								if (!StringHelper.IsNullOrEmpty(tableAlias)) {
									columnName = tableAlias.ToLower() + "." + columnName;
								}
								// When a name repeats, the first occurrence wins; later duplicates
								// are not indexed.
								if (!innerRSindex.ContainsKey(columnName)) {
									innerRSindex.H(columnName, cc);
								}
							}
							else {
								if (!innerRSindex.ContainsKey(columnName)) {
									innerRSindex.H(columnName, cc);
								}
							}
							// The counter moves for every inner column, including skipped
							// duplicates, so stored positions stay true inner ordinals.
							cc++;
						}
					}
				}
				catch (Exception e) {
					throw DriverErrors.ToOmException(e);
				}
			}

			SqlTable t2 = table;
			int size = columns == null ? 0 : columns.Size();
			this.ColumnIndexes = new int[size];

			for (int i = 0; i < size; i++) {
				SqlColumn sqlCol = columns.Get(i);

				// Columns that are read through an accessor are marked unmapped on purpose, so
				// reads go through the mapping instead of by position.
				if (this.ColumnAccessors[i] != null && this.ReadsThroughAccessor()) {
					this.ColumnIndexes[i] = -1;
					continue;
				}

				// Get the integer value that corresponds to the position of the
				// columns in the innerRS; if unavailable, -1
				System.Object o0 = null;
				if (innerRSindex != null) {
					if (sqlCol is SqlGeneralColumn) { // General or Actual columns.
						// With aliases on, the select alias is matched instead of the underlying
						// column name.
						string lookupStr = (useAliases ? sqlCol.GetAlias() : sqlCol.GetColumnName());
						if (joinQuery) {
							SqlTable stab = sqlCol.GetTable();
							if (stab == null) {
								stab = t2;
							}
							if (stab != null) {
								string tableAlias = stab.GetAlias();
								if (!StringHelper.IsNullOrEmpty(tableAlias)) {
									lookupStr = tableAlias.ToLower() + "." + lookupStr;
								}
							}
						}
						if (lookupStr != null) {
							o0 = innerRSindex.I(lookupStr.ToLower());
						}
					}
					else if (sqlCol is SqlFormulaColumn) {            // Formula Columns
						string lookupStr = sqlCol.GetAlias();
						if (joinQuery) {
							if (t2 != null) {
								string tableAlias = t2.GetAlias();
								if (!StringHelper.IsNullOrEmpty(tableAlias)) {
									lookupStr = tableAlias.ToLower() + "." + lookupStr;
								}
							}
						}
						// Formula columns are matched only by alias, qualified with the statement
						// table, not the column's own table.
						o0 = innerRSindex.I(lookupStr.ToLower());
					}
					else {
						// At this level, only error columns should need to use the rsmd.
						SqlTable mdtable = sqlCol.GetTable();
						if (mdtable == null) {
							mdtable = t2;
						}
						string mdname = sqlCol.GetAlias();
						if (mdname == null) {
							// With no alias, the name comes from the resolver; this throws when
							// the resolver finds no match.
							mdname = columnResolver.FindColumnInfo(mdtable, sqlCol).GetColumnAlias();
						}
						if (joinQuery) {
							string tableAlias = mdtable.GetAlias();
							if (!StringHelper.IsNullOrEmpty(tableAlias)) {
								mdname = tableAlias.ToLower() + "." + mdname;
							}
						}
						o0 = innerRSindex.I(mdname.ToLower());
					}
				}
				int mapIndex = -1;
				// A name not found in the inner metadata leaves -1, meaning no direct position.
				if (o0 != null) mapIndex = ((int)o0);

				this.ColumnIndexes[i] = mapIndex;
			}
		}

		/// <summary>
		/// Extracts the meta-data relevant to the column in the query.
		/// </summary>
		private ColumnInfo ResolveColumnInfo(int pos, string tableAlias, SqlColumn sqlCol)
		{
			// An unqualified match is tried first, and the statement's table is tried only when it
			// finds nothing.
			ColumnInfo localMd = columnResolver.FindColumnInfo(null, sqlCol);

			if (localMd == null) {
				localMd = columnResolver.FindColumnInfo(table, sqlCol);
			}

			string cname = ((sqlCol is SqlGeneralColumn) ? sqlCol.GetColumnName() : sqlCol.GetAlias());
			string alias = sqlCol.GetAlias();
			if ((cname == null) && (alias == null)) {
				// This dereferences the resolved metadata before the null check below, so it
				// throws when no match was found.
				cname = localMd.GetColumnName();
				alias = localMd.GetColumnAlias();
			}

			if (localMd != null) {
				// In joins a column can come from an outer side, so nullable, key and
				// auto-increment are not taken from the source table.
				if (this.statement.IsJoinQuery()) {
					return new MetaInfo(
						/* order    */ pos,
						/* catName  */ localMd.GetCatalogName(),
						/* schName  */ localMd.GetSchemaName(),
						/* tblName  */ localMd.GetTableName(),
						/* tblAlias */ tableAlias,
						/* colName  */ cname,
						/* aliasName*/ alias,
						/* dataType */ localMd.GetDataType(),
						/* binDType */ localMd.GetBinaryDataType(),
						/* precis&  */ localMd.GetColumnSize(),
						/* length   */ localMd.GetPrecision(),
								       localMd.GetScale(),
						/* genPK    */ localMd.GetIsDbGenerated(),
						/* DBgen    */ localMd.GetIsOwnedByDB(),
						/* hidden   */ localMd.GetIsHidden(),
						/* nullable */ true,
						/* readonly */ localMd.GetIsReadonly(),
						/* key      */ false,
						/* autoinc  */ false,
						/* desc     */ localMd.GetDescription(),
						/* ref      */ localMd.GetReference(),
						/* extra    */ InfoUtilities.CloneExtraInfo(localMd)
					);
				}
				return new MetaInfo(
					/* order    */ pos,
					/* catName  */ localMd.GetCatalogName(),
					/* schName  */ localMd.GetSchemaName(),
					/* tblName  */ localMd.GetTableName(),
					/* tblAlias */ tableAlias,
					/* colName  */ cname,
					/* aliasName*/ alias,
					/* dataType */ localMd.GetDataType(),
					/* binDType */ localMd.GetBinaryDataType(),
					/* precis&  */ localMd.GetColumnSize(),
					/* length   */ localMd.GetPrecision(),
							       localMd.GetScale(),
					/* genPK    */ localMd.GetIsDbGenerated(),
					/* DBgen    */ localMd.GetIsOwnedByDB(),
					/* hidden   */ localMd.GetIsHidden(),
					/* nullable */ localMd.GetIsNullable(),
					/* readonly */ localMd.GetIsReadonly(),
					/* key      */ localMd.GetIsKey(),
					/* autoinc  */ localMd.GetIsAutoIncrement(),
					/* desc     */ localMd.GetDescription(),
					/* ref      */ localMd.GetReference(),
					/* extra    */ InfoUtilities.CloneExtraInfo(localMd)
				);
			}
			else {
				return null;
			}
		}
	}
}
