/*
 * Serves "sys_connection_hierarchy", with one row for each entry of
 * ConnectionSettings2.InternalTablePrefixes. Each row pairs the entry with a definition string
 * read through StringHelper.EQ, using "HierarchyData" and the entry minus its first character. A
 * Context filter taken from the statement limits the rows to matching entries, and a read failure
 * ends the whole query.
 */
using System;
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class ConnectionHierarchyTable : SystemTableBase
	{
		public static readonly int ContextColumn = 0;
		public static readonly int DefinitionColumn = 1;
		public static readonly string[] ContextNames = ConnectionSettings2.InternalTablePrefixes;

		public ConnectionHierarchyTable() : base("sys_connection_hierarchy") {}

		public override void Initialize()
		{
			this.Columns = new ColumnInfo[2];
            this.Columns[ContextColumn] = CreateBooleanColumn(ContextColumn, "Context", 255);
            this.Columns[DefinitionColumn] = CreateBooleanColumn(DefinitionColumn, "Definition", 20000);
			base.Initialize();
		}

		public override ItemCollection<IPropertyBag> BuildRows(IDataAccess dataAccess, SqlQueryStatement stmt, QueryParameterCollection parameters) 
		{
			// Null when the statement has no Context filter; then every entry gives a row.
			String context = this.GetPrimaryFilter(stmt, "Context", parameters);
			ItemCollection<IPropertyBag> list = new ItemCollection<IPropertyBag>();
			ColumnInfo[] columns = MergeColumns(this.Columns, null);
			PropertyBag tableMetadata = IndexColumnsByName(columns);
			for (int i = 0; i < ContextNames.Length; i++)
			{
				String s = ContextNames[i];
				if (context != null && !StringHelper.IsKeyMatch(context, s)) {
					continue;
				}
				// Drops the first character, so an entry "Xabc" reads "abc"; an empty entry would
				// make Substring throw ArgumentOutOfRangeException here, outside the try.
				String fileName = s.Substring(1);
				String definition;

				try {
					definition = (String) StringHelper.EQ("HierarchyData", fileName);
				}
				catch (Exception ex) {
					// Any read error is wrapped with ErrorSource.DDL_GENERATION and the name in
					// the message, so one failing entry aborts the query and no partial rows are
					// returned.
					throw DriverExceptionFactory.WrapDriverException(ErrorSource.DDL_GENERATION, ex, "Error reading the resource file : '{0}'", new object[1] {fileName});
				}
				DataTypeList record = new DataTypeList(columns.Length);
				record.c(columns.Length);
				record.n(ContextColumn, s);
				record.n(DefinitionColumn, definition);
				IPropertyBag item = new IResultSetMeta(new RowSource("", new RowDefinition(false, tableMetadata, record, null)), true);
				list.Add(item);
			}
			return list;
		}
	}
}
