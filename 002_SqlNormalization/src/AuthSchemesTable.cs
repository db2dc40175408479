/*
 * Builds the rows of the "sys_auth_schemes" system table from the column map stored under the
 * AuthSchemeClassifier option of the connection. Initialize defines three columns at the positions
 * held by the static index fields, and BuildRows emits one row per key from that map, filling the
 * same three positions. When the option is unset the table is empty.
 */
using System;
using System.Security;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class AuthSchemesTable : SystemTableBase
	{
		/// <summary>
		/// These indexes are both positions in Columns and value slots in each record, so
		/// Initialize and BuildRows must use the same constants.
		/// </summary>
		public static readonly int AuthSchemeColumn = 0;
		public static readonly int InteractiveColumn = 1;
		public static readonly int TokenStoreColumn = 2;

		public AuthSchemesTable() : base("sys_auth_schemes") {}

		public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h)
		{
			// The casts require the data access to be a ConnectionAccessor whose connection is a
			// DataConnection; any other type throws InvalidCastException.
			DataConnection iDataConnection = (DataConnection)((ConnectionAccessor)a).GetConnection();
			IColumnMap config = (IColumnMap)iDataConnection.GetDbOption(DbOptions.AuthSchemeClassifier);
			ItemCollection<IPropertyBag> list = new ItemCollection<IPropertyBag>();
			ColumnInfo[] columns = MergeColumns(this.Columns, null);
			PropertyBag tableMetadata = IndexColumnsByName(columns);
			// An unset option gives an empty collection rather than null.
			if (config == null)
			{
				return list;
			}

			KeyedMap<String, ij> authConfigs = config.c();
			foreach (String key in authConfigs.x())
			{
                DataTypeList record = new DataTypeList(columns.Length);
			    ij authConfig = authConfigs.v(key);
			    record.c(columns.Length);
			    record.n(AuthSchemeColumn, authConfig.L());
			    // The second value is turned into text with ToString before it is stored.
			    record.n(InteractiveColumn, authConfig.K().ToString());
			    record.n(TokenStoreColumn, authConfig.x());
                list.Add(new IResultSetMeta(new RowSource("", new RowDefinition(false, tableMetadata, record, null)), true));
			}

			return list;
		}

		public override void Initialize()
		{
			// The array length of 3 must stay one more than the highest index constant, which is
			// 2.
			this.Columns = new ColumnInfo[3];
            this.Columns[AuthSchemeColumn] = CreateBooleanColumn(AuthSchemeColumn, "AuthScheme", 100);
            this.Columns[InteractiveColumn] = CreateBitColumn(InteractiveColumn, "Interactive");
            this.Columns[TokenStoreColumn] = CreateBooleanColumn(TokenStoreColumn, "TokenStore", 100);
			base.Initialize();
		}
	}
}
