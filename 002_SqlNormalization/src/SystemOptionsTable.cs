/*
 * Exposes the connection's database options as a two-column system table named sys_options.
 * BuildRows reads every DbOptions value from the connection and turns each non-null string, bool,
 * int or string array into a name/value row. When the statement's criteria is a single column
 * comparison, it keeps only the rows that match by LIKE or equality. GetOptionRows builds its row
 * metadata from the Columns array that Initialize fills.
 */
using System;
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class SystemOptionsTable : SystemTableBase
	{
		/// <summary>
		/// These indexes serve both as positions in Columns and as positions in each row record.
		/// </summary>
		public static readonly int NameColumn = 0;
		public static readonly int ValueColumn = 1;

		public SystemOptionsTable() : base("sys_options") {}

		public override void Initialize()
		{
			this.Columns = new ColumnInfo[2];
		    this.Columns[NameColumn] = CreateBooleanColumn(NameColumn, "Name", 255);
		    this.Columns[ValueColumn] = CreateBooleanColumn(ValueColumn, "Value", 2000);
		    base.Initialize();
        }
		public override ItemCollection<IPropertyBag> BuildRows(IDataAccess dataAccess, SqlQueryStatement stmt, QueryParameterCollection parameters) 
		{
			// The cast throws InvalidCastException unless dataAccess is a ConnectionAccessor.
			ItemCollection<IPropertyBag> rows = this.GetOptionRows(((ConnectionAccessor)dataAccess).GetConnection());
		    SqlConditionNode criteria = stmt.GetCriteria();
		    // Only a simple comparison is filtered: a column on the left, an operator and a right
		    // operand. Compound or other criteria return every option row.
		    if ((criteria is SqlCriteria) && ((SqlCriteria)criteria).GetLeft() is SqlGeneralColumn && ((SqlCriteria)criteria).GetOperatorAsString() != null && ((SqlCriteria)criteria).GetRight() != null)
		    {
		        SqlCriteria sqlCriteria = (SqlCriteria)criteria;
		        // The right operand is evaluated once, and its string value is used for every row.
		        return FilterRows(sqlCriteria.GetResolvedLeftName(), sqlCriteria.GetOperatorAsString(), sqlCriteria.GetRight().Evaluate().GetValueAsString(null), rows);
		    }
		    return rows;
		}

		private static ItemCollection<IPropertyBag> FilterRows(string column, string op, string pattern, ItemCollection<IPropertyBag> rows)
		{
		    ItemCollection<IPropertyBag> matches = new ItemCollection<IPropertyBag>();
		    foreach (IPropertyBag row in rows)
		    {
		        string value = row.jl(column);
		        // Rows with a null value in the compared column are dropped. The operator test is
		        // case-sensitive, and an operator other than LIKE or = leaves flag false, so the
		        // result is empty.
		        if (value != null)
		        {
		            bool flag = false;
		            if (op.Equals("LIKE"))
		            {
		                flag = new LikeMatcher(value).E(StringHelper.fe(pattern));
		            }
		            else if (op.Equals("="))
		            {
		                // Plain string equality, so the match is case-sensitive.
		                flag = value.Equals(pattern);
		            }
		            if (flag)
		            {
		                matches.Add(row);
		            }
		        }
		    }
		    return matches;
		}
		/// <summary>
		/// Builds one record holding the name and value at their column positions and wraps it as a
		/// result row.
		/// </summary>
		private IPropertyBag CreateRow(PropertyBag tableMetadata, string name, string value)
		{
		    DataTypeList record = new DataTypeList(tableMetadata.P());
		    record.c(tableMetadata.P());
		    record.n(NameColumn, name);
		    record.n(ValueColumn, value);
		    return new IResultSetMeta(new RowSource("", new RowDefinition(false, tableMetadata, record, null)), true);
		}

		private ItemCollection<IPropertyBag> GetOptionRows(IDataConnection connection)
		{
		    ItemCollection<IPropertyBag> list = new ItemCollection<IPropertyBag>();
		    ColumnInfo[] columns = MergeColumns(this.Columns, null);
		    PropertyBag tableMetadata = IndexColumnsByName(columns);
		    Array values = Enum.GetValues(typeof(DbOptions));
		    if (values != null)
		    {
		        for (int i = 0; i < values.Length; i++)
		        {
		            DbOptions dbOptions = (DbOptions) values.GetValue(i);
		            object dbOption = connection.GetDbOption(dbOptions);
		            // Options the connection returns null for are left out of the table, and
		            // values of any other type are skipped.
		            if (dbOption != null)
		            {
		                if ((dbOption is string) || (dbOption is bool) || (dbOption is int))
		                {
		                    // The row name is the enum member name, and the value comes from
		                    // ToString, so a true bool becomes "True".
		                    list.Add(CreateRow(tableMetadata, Enum.GetName(typeof(DbOptions), dbOptions), dbOption.ToString()));
		                }
		                else if (dbOption is string[])
		                {
		                    // The array is joined with commas and no spaces, so {"a","b"} gives
		                    // "a,b" and an empty array gives an empty string.
		                    SqlTextBuilder builder = new SqlTextBuilder();
		                    string[] strArray = (string[])dbOption;
		                    for (int j = 0; j < strArray.Length; j++)
		                    {
		                        if (j != 0)
		                        {
		                            builder.Append(",");
		                        }
		                        builder.Append(strArray[j]);
		                    }
		                    list.Add(CreateRow(tableMetadata, Enum.GetName(typeof(DbOptions), dbOptions), builder.ToString()));
		                }
		            }
		        }
		    }
		    return list;
		}
	}
}
