using System;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal class MultipleResultSetReader : CursorBase, IMultipleResultSet
	{
		public MultipleResultSetReader(ConnectionBase db, IPageReader spDesc, SQLQuery q) 
			: base(db, null)
		{
			this.pageReader = spDesc;
			this.query = q;
		}
		private IPageReader pageReader;
		/// <summary>
		/// Index of the next unread item within the current page; -1 until the first page is
		/// loaded.
		/// </summary>
		private int position = -1;
		private ItemCollection<IPropertyBag> items;
		private SQLQuery query;
		private ColumnCollection columns;
		private SqlTable table;
		public void OpenFirstResult() {
			// The first page has to be loaded before the table and result are resolved, since
			// reading starts from it.
			this.AdvanceItems();
			this.table = ResolveTable(this.query);
			_innerRS = this.OpenNextResult();
			if (_innerRS != null) {
				cck = _innerRS.GetMetadata();
			}
		}
		/// <summary>
		/// Closes the current result set, and advances
		/// to the next available.  Metadata for the previous
		/// set is no longer available after calling NextResult().
		/// </summary>
		public bool NextResult()
		{
			bool r;
			if (_innerRS != null) {
				_innerRS.Close();
				_innerRS = null;
				cck = null;
			}
			this.AdvanceItems();
			// A null page list means the reader has no pages left, so there are no more results.
			if (this.items == null) {
				r = false;
			}
			else {
				_innerRS = this.OpenNextResult();
				// This assumes OpenNextResult always returns a result set; it never returns null
				// in this file.
				cck = _innerRS.GetMetadata();
				r = true;
			}
			return r;
		}
		/// <summary>
		/// Returns true if this is a special Stored
		/// Procedure result instead of a regular result set.
		/// </summary>
		public bool IsSPResult()
		{
			bool r;
			if ((_innerRS != null) && (_innerRS is ISPResultSet)) {
				r = true;
			}
			else {
				r = false;
			}
			return r;
		}
		/// <summary>
		/// Sets the cursor position to the previous record in the RecordSet.
		/// </summary>
		public override bool Previous()
		{
			return base.Previous();
		}
		/// <summary>
		/// Sets the cursor position to the next record in the RecordSet.
		/// </summary>
		public override bool Next()
		{
			if (_innerRS == null) {
				return false;
			}
			if (_innerRS.Next()) {
				return true;
			}
			// Rows from one result can span several pages; later pages are read until a row is
			// found or a schema item starts a new result.
			while (pageReader.oZ()) {
				ItemCollection<IPropertyBag> spem = pageReader.Tb();
				if (spem.GetCount() > 0) {
					this.SetItems(spem);
					// A page that begins with schema belongs to the next result, so Next stops
					// here and leaves the rest for NextResult.
					if ((spem.ItemAt(0)).jl("@isschema") != null) {
						return false;
					}
					// Continuation pages reuse the column layout and table of the current result.
					_innerRS = new ResultSetBuilder(Y, null).CreateFromTable(this.columns, ReadDataItems(), this.table);
					if (_innerRS.Next()) {
						return true;
					}
					// empty result set
				}
			}
			// When every page is used up, the inner result is closed so that NextResult and
			// IsSPResult see no current set.
			if (_innerRS != null) {
				_innerRS.Close();
				_innerRS = null;
			}
			return false;
		}
		/// <summary>
		/// jumps the iterator to a specified row number
		/// @param row to jump to.
		/// </summary>
		/// <returns> true if row position after jump is valid.</returns>
		public override bool Absolute(int row)
		{
			return base.Absolute(row);
		}
		/// <summary>
		/// Releases the resources used by this <code>RecordSet</code>.
		/// </summary>
		public override void Close() {
			base.Close();
		}
		/// <summary>
		/// Loads the next page of items when the current one is exhausted.
		/// </summary>
		private void AdvanceItems() {
			if (items == null) {
				this.items = this.pageReader.Tb();
				this.position = 0;
			}
			else {
				// A new page is fetched only once every item in the current one has been used.
				if (this.position >= this.items.GetCount()) {
					if (!this.pageReader.oZ()) {
						items = null;
					}
					else {
						this.items = this.pageReader.Tb();
						this.position = 0;
					}
				}
			}
		}
		/// <summary>
		/// Returns the next set of SP data.
		/// May include the schema information.
		/// </summary>
		private IResultSet OpenNextResult() {
			ItemCollection<IPropertyBag> l0 = this.ReadSchemaItems();
			ItemCollection<IPropertyBag> l1 = this.ReadDataItems();
			ResultSetBuilder iq = new ResultSetBuilder(Y, null);
			IResultSet rs;
			if (l0 == null) {
				// Without a schema block, the reader supplies the columns; an empty column set is
				// treated as a result that returns no rows, with the affected-row count set to -1.
				columns = this.pageReader.Tw();
				if (columns.IsEmpty()) {
					MappedResultSet nl = new MappedResultSet(Y, null, l1);
					nl.SetRowsAffected(-1);
					rs = nl;
				}
				else {
					rs = iq.CreateFromTable(this.columns, l1, table);
				}
			}
			else {
				// This requires a resolved table; ResolveTable supplies a placeholder table when
				// none is found.
				ColumnInfo[] columnInfos = ColumnResolver3.ReadColumns(Y, table.GetName(), l0);
				columns = new ColumnCollection(columnInfos);
				rs = iq.CreateFromParser(query.GetQuery(), this.columns, l1, table);
			}
			return rs;
		}
		private void SetItems(ItemCollection<IPropertyBag> l) {
			this.items = l;
			this.position = 0;
			if (_innerRS != null) {
				try {
					this._innerRS.Close();
				}
				catch (Exception) {
				}
				finally {
					this._innerRS = null;
				}
			}
		}
		/// <summary>
		/// Returns the schema descriptor if one is defined
		/// </summary>
		private ItemCollection<IPropertyBag> ReadSchemaItems() {
			ItemCollection<IPropertyBag> vec = null;
			while (this.position < this.items.GetCount()) {
				IPropertyBag spem = this.items.ItemAt(this.position);
				if (spem.jl("@isschema") != null) {
					if (vec == null) vec = new ItemCollection<IPropertyBag>();
					// A second start marker ends the current schema block, so two schemas in a row
					// stay separate.
					if (spem.jl("@start") != null) {
						if (vec.GetCount() > 0) {
							break;
						}
					}
					vec.Add(spem);
				}
				else {
					break;
				}
				this.position ++;
			}
			return vec;
		}
		/// <summary>
		/// Returns the SP resultset (not schema).
		/// </summary>
		private ItemCollection<IPropertyBag> ReadDataItems() {
			ItemCollection<IPropertyBag> v = new ItemCollection<IPropertyBag>();
			while (this.position < this.items.GetCount()) {
				IPropertyBag spem = this.items.ItemAt(this.position);
				// Data rows run until the next schema item, which marks where the next result
				// begins.
				if (spem.jl("@isschema") == null) {
					v.Add(spem);
				} else {
					break;
				}
				this.position ++;
			}
			return v;
		}
		/// <summary>
		/// Gets the Sql table from the query.
		/// </summary>
		private static SqlTable ResolveTable(SQLQuery sQLq) {
			SqlParser sqlp = sQLq.GetQuery();
			SqlTable t;
			if (sqlp.GetCallable() != null) {
				t = sqlp.GetCallable().GetTable();
			}
			else {
				if (sqlp.GetExec() != null) {
					t = sqlp.GetExec().GetTable();
				}
				else {
					try {
						// If the setting is missing or is not a table, the catch block falls back
						// to a placeholder table.
						t = (SqlTable)sQLq.GetSettings().v("SpName");
					}
					catch (System.Exception) {
						t = SqlTable.CreateBuilder("DUMMY").Build();
					}
				}
			}
			return t;
		}
	}
}
