/*
 * Lists, in "sys_schema_files", the tables reported by the connection that carry a "Location"
 * extra-info value. Filters on CatalogName, SchemaName and Name taken from the statement are
 * passed down to GetTables2, and two of the ExecutionFlags come from connection options that
 * default to true. Tables whose Location is null or empty are skipped, so the result can have
 * fewer rows than the table list.
 */
using System;
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class SchemaFilesTable : SystemTableBase
	{
		public static readonly int CatalogNameColumn = 0;
		public static readonly int SchemaNameColumn = 1;
		public static readonly int NameColumn = 2;
		public static readonly int TypeColumn = 3;
		public static readonly int LocationColumn = 4;

		public SchemaFilesTable() : base("sys_schema_files") {}

		public override void Initialize()
		{
			this.Columns = new ColumnInfo[5];
            this.Columns[CatalogNameColumn] = CreateBooleanColumn(CatalogNameColumn, "CatalogName", 255);
            this.Columns[SchemaNameColumn] = CreateBooleanColumn(SchemaNameColumn, "SchemaName", 255);
            this.Columns[NameColumn] = CreateBooleanColumn(NameColumn, "Name", 255);
            this.Columns[TypeColumn] = CreateBooleanColumn(TypeColumn, "Type", 255);
            this.Columns[LocationColumn] = CreateBooleanColumn(LocationColumn, "Location", 2000);
			base.Initialize();
		}

		public override ItemCollection<IPropertyBag> BuildRows(IDataAccess dataAccess, SqlQueryStatement stmt, QueryParameterCollection parameters) 
		{
			DataConnection connection = (DataConnection)((ConnectionAccessor)dataAccess).GetConnection();
			// Each filter is null when the statement does not constrain that column, and is passed
			// to GetTables2 as null; the fourth argument to GetTables2 is always null.
			String catalogName = this.GetPrimaryFilter(stmt, "CatalogName", parameters);
			String schemaName = this.GetPrimaryFilter(stmt, "SchemaName", parameters);
			String tableName = this.GetPrimaryFilter(stmt, "Name", parameters);
			// EnableStreaming follows ExpandCatalogSchemas and LogQueries follows SortTables, both
			// true when the option is unset; the other four flags are fixed.
			ExecutionFlags fetchOptions = new ExecutionFlags {
				EnableStreaming = connection.GetDbOptionBool(DbOptions.ExpandCatalogSchemas, true),
				TrimValues = false,
				ReadOnly = true,
				UseSsl = true,
				IgnoreCase = true,
				LogQueries = connection.GetDbOptionBool(DbOptions.SortTables, true)
			};
			TableInfo[] tables = connection.GetTables2(catalogName, schemaName, tableName, null, fetchOptions);
			// A null table list gives an empty collection, never null.
			if (tables == null)
			{
				return new ItemCollection<IPropertyBag>();
			}
			ItemCollection<IPropertyBag> list2 = new ItemCollection<IPropertyBag>();
			ColumnInfo[] columns = MergeColumns(this.Columns, null);
			PropertyBag tableMetadata = IndexColumnsByName(columns);
			for (int i = 0; i < tables.Length; i++)
			{
				TableInfo info = tables[i];
				// This value both decides whether the table gets a row and fills LocationColumn.
				String extraInfo = info.GetExtraInfo("Location");
				if (StringHelper.IsNullOrEmpty(extraInfo))
				{
					continue;
				}
				DataTypeList record = new DataTypeList(columns.Length);
				record.c(columns.Length);
				record.n(CatalogNameColumn, info.GetCatalogName());
				record.n(SchemaNameColumn, info.GetSchemaName());
				record.n(NameColumn, info.GetTableName());
				record.n(TypeColumn, info.GetTableType());
				record.n(LocationColumn, extraInfo);
				IPropertyBag item = new IResultSetMeta(new RowSource("", new RowDefinition(false, tableMetadata, record, null)), true);
				list2.Add(item);
			}
			return list2;
		}
	}
}
