/*
 * Builds a column list for the statement's table from its column metadata. It keeps only the
 * columns whose GetIsKey is true, and each one uses its own name as its alias.
 */
using EvdeFen.Sql;

using SqlNormalization;

namespace SqlNormalization
{
	internal class NonKeyColumnProvider : IColumnSource
	{
		public virtual SqlCollection<SqlColumn> GetNonKeyColumns(ConnectionBase a, IDataMetadata c, SqlStatement d)
		{
			SqlCollection<SqlColumn> e = new SqlCollection<SqlColumn>();
			SqlTable f = d.GetTable();
			ColumnInfo[] columnMetadata = c.GetColumnMetadata(f.GetCatalog(), f.GetSchema(), f.GetName());
			ColumnInfo[] array = columnMetadata;
			for (int i = 0; i < array.Length; i++)
			{
				ColumnInfo h = array[i];
				string columnName = h.GetColumnName();
				if (h.GetIsKey())
				{
					e.Add(new SqlGeneralColumn(columnName, columnName));
				}
			}
			return e;
		}
	}
}
