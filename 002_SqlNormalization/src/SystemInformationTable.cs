/*
 * Serves "sys_information" as a single row of ten values, each read from
 * ConnectionSettings2.GetSetting under a key equal to its column name. The static index constants
 * tie each column defined in Initialize to the slot set in BuildRows, so a new column needs a new
 * index, a larger array and a matching record.n line. BuildRows ignores the statement and
 * parameters, so no filtering happens here.
 */
using System;
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class SystemInformationTable : SystemTableBase
	{
		/// <summary>
		/// Indexes run from 0 to 9 without gaps and must match the array size of 10 set in
		/// Initialize.
		/// </summary>
		public static readonly int ProductColumn = 0;
		public static readonly int VersionColumn = 1;
		public static readonly int DatasourceColumn = 2;
		public static readonly int NodeIdColumn = 3;
		public static readonly int HelpUrlColumn = 4;
		public static readonly int LicenseColumn = 5;
		public static readonly int LocationColumn = 6;
		public static readonly int EnvironmentColumn = 7;
		public static readonly int DataSyncVersionColumn = 8;
		public static readonly int DataSyncCategoryColumn = 9;

		public SystemInformationTable() : base("sys_information") {}

		public override void Initialize()
		{
			// A size larger than the count of constants leaves null entries; a smaller one throws
			// IndexOutOfRangeException on the higher indexes.
			this.Columns = new ColumnInfo[10];
            this.Columns[ProductColumn] = CreateBooleanColumn(ProductColumn, "Product", 255);
            this.Columns[VersionColumn] = CreateBooleanColumn(VersionColumn, "Version", 2000);
            this.Columns[DatasourceColumn] = CreateBooleanColumn(DatasourceColumn, "Datasource", 255);
            this.Columns[NodeIdColumn] = CreateBooleanColumn(NodeIdColumn, "NodeId", 2000);
            // The column is named "HelpURL", and BuildRows reads the setting under the same
            // spelling, not the field name's HelpUrl.
            this.Columns[HelpUrlColumn] = CreateBooleanColumn(HelpUrlColumn, "HelpURL", 2000);
            this.Columns[LicenseColumn] = CreateBooleanColumn(LicenseColumn, "License", 255);
            this.Columns[LocationColumn] = CreateBooleanColumn(LocationColumn, "Location", 4096);
            this.Columns[EnvironmentColumn] = CreateBooleanColumn(EnvironmentColumn, "Environment", 255);
            this.Columns[DataSyncVersionColumn] = CreateBooleanColumn(DataSyncVersionColumn, "DataSyncVersion", 255);
            this.Columns[DataSyncCategoryColumn] = CreateBooleanColumn(DataSyncCategoryColumn, "DataSyncCategory", 255);
			base.Initialize();
		}

		public override ItemCollection<IPropertyBag> BuildRows(IDataAccess dataAccess, SqlQueryStatement stmt, QueryParameterCollection parameters) 
		{
			ItemCollection<IPropertyBag> list = new ItemCollection<IPropertyBag>();
			ColumnInfo[] columns = MergeColumns(this.Columns, null);
			PropertyBag tableMetadata = IndexColumnsByName(columns);
			DataTypeList record = new DataTypeList(columns.Length);
			record.c(columns.Length);
			// Settings are read afresh on every query; nothing is cached in this class.
			record.n(ProductColumn, ConnectionSettings2.GetSetting("Product"));
			record.n(VersionColumn, ConnectionSettings2.GetSetting("Version"));
			record.n(DatasourceColumn, ConnectionSettings2.GetSetting("Datasource"));
			record.n(NodeIdColumn, ConnectionSettings2.GetSetting("NodeId"));
			record.n(HelpUrlColumn, ConnectionSettings2.GetSetting("HelpURL"));
			record.n(LicenseColumn, ConnectionSettings2.GetSetting("License"));
			record.n(LocationColumn, ConnectionSettings2.GetSetting("Location"));
			record.n(EnvironmentColumn, ConnectionSettings2.GetSetting("Environment"));
			record.n(DataSyncVersionColumn, ConnectionSettings2.GetSetting("DataSyncVersion"));
			record.n(DataSyncCategoryColumn, ConnectionSettings2.GetSetting("DataSyncCategory"));
			list.Add(new IResultSetMeta(new RowSource("", new RowDefinition(false, tableMetadata, record, null)), true));
			return list;
		}
	}
}
