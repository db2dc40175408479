/*
 * Exposes "sys_querymetrics" as one row with a single RowsRead column, whose value is the counter
 * returned by GetAuthSettings on the connection, read when the query runs and stored as text.
 */
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class QueryMetricsTable : SystemTableBase
	{
		public static readonly int RowsReadColumn = 0;

		public QueryMetricsTable() : base("sys_querymetrics") {}

		public override void Initialize()
		{
			this.Columns = new ColumnInfo[1];
            this.Columns[RowsReadColumn] = CreateBigIntColumn(RowsReadColumn, "RowsRead");
			base.Initialize();
		}

		public override ItemCollection<IPropertyBag> BuildRows(IDataAccess dataAccess, SqlQueryStatement stmt, QueryParameterCollection parameters) 
		{
			AtomicCounter metrics = ((DataConnection) ((ConnectionAccessor)dataAccess).GetConnection()).GetAuthSettings();
			ColumnInfo[] columns = MergeColumns(this.Columns, null);
			ItemCollection<IPropertyBag> list = new ItemCollection<IPropertyBag>();
			PropertyBag tableMetadata = IndexColumnsByName(columns);
			DataTypeList record = new DataTypeList(columns.Length);
			record.c(columns.Length);
			// Read once per call, so later changes to the counter do not reach rows already built.
			record.n(RowsReadColumn, metrics.GetValue().ToString());
			list.Add(new IResultSetMeta(new RowSource("", new RowDefinition(false, tableMetadata, record, null)), true));
			return list;
		}
	}
}
