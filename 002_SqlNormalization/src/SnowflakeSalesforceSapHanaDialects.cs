/*
 * Three database dialects built on BaseDataAccess, each supplying provider-specific names,
 * connection-string detection, default column types and SQL behaviour. The Salesforce and
 * Snowflake classes start from a fixed list of types and add a UUID entry only when the provider's
 * DATATYPES schema lists one. The SAP HANA class drops a temp table only after confirming it
 * exists by reading its columns, then hands creation to the base class. The Snowflake class
 * rewrites unqualified rename targets, reads column metadata from sys_tablecolumns with
 * parameterised filters, and creates temp tables with a CREATE ... LIKE statement sent through
 * NATIVEEXECUTE.
 */
using System;
using System.Data;

namespace SqlNormalization
{
	/// <summary>
	/// Salesforce dialect: it does not override GetProviderName, so the provider name comes from
	/// BaseDataAccess.
	/// </summary>
	internal class SalesforceDialect : BaseDataAccess
	{
		public SalesforceDialect(EvdeFen.Sql.IDataConnection connection) : base(connection) { }
		/// <summary>
		/// Returns true for any non-null, non-empty string containing "salesforce" in any letter
		/// case, so a string naming System.Data.CData.Salesforce already passes the first test;
		/// null or empty input returns false without searching.
		/// </summary>
		public static bool IsSalesforceConnection(string connectionString)
		{
			return !StringHelper.IsNullOrEmpty(connectionString) && (StringHelper.ContainsIgnoreCase(connectionString, "salesforce") || StringHelper.ContainsIgnoreCase(connectionString, "System.Data.CData.Salesforce"));
		}
		public override string GetDataAccessName()
		{
			return "CDataSalesforceDataAccess";
		}
		#region SchemaSupport
		/// <summary>
		/// Builds twelve fixed type entries in a set order, then may append UUID; if reading the
		/// provider schema throws, exactly those twelve are returned.
		/// </summary>
		protected internal override DataTypeList GetDefaultDataTypes()
		{
			DataTypeList types = new DataTypeList();
			DataTypeInfo2 varcharType = new DataTypeInfo2();
			varcharType.TypeName = "VARCHAR";
			varcharType.ProviderDbType = (int)DbType.String;
			// VARCHAR is created with an explicit length through CreateFormat "VARCHAR({0})" and
			// is not marked best match, unlike the numeric and date types below.
			varcharType.ColumnSize = 131072;
			varcharType.CreateFormat = "VARCHAR({0})";
			varcharType.CreateParameters = "length";
			varcharType.LocalTypeName = "VARCHAR";
			varcharType.IsBestMatch = false;
			varcharType.IsSearchable = true;
			varcharType.DefaultPrecision = null;
			varcharType.DefaultScale = null;
			types.Add(varcharType);
			DataTypeInfo2 charType = new DataTypeInfo2();
			charType.TypeName = "CHAR";
			charType.ProviderDbType = (int)DbType.StringFixedLength;
			charType.ColumnSize = 255;
			charType.CreateFormat = "CHAR({0})";
			charType.CreateParameters = "length";
			charType.LocalTypeName = "CHAR";
			charType.IsBestMatch = false;
			charType.IsSearchable = true;
			charType.DefaultPrecision = null;
			charType.DefaultScale = null;
			types.Add(charType);
			DataTypeInfo2 bitType = new DataTypeInfo2();
			bitType.TypeName = "BIT";
			bitType.ProviderDbType = (int)DbType.Boolean;
			bitType.ColumnSize = 1;
			bitType.CreateFormat = "BIT";
			bitType.CreateParameters = null;
			bitType.LocalTypeName = "BIT";
			bitType.IsBestMatch = true;
			bitType.IsSearchable = true;
			bitType.DefaultPrecision = null;
			bitType.DefaultScale = null;
			types.Add(bitType);
			DataTypeInfo2 bigintType = new DataTypeInfo2();
			bigintType.TypeName = "BIGINT";
			bigintType.ProviderDbType = (int)DbType.Int64;
			bigintType.ColumnSize = 19;
			bigintType.CreateFormat = "BIGINT";
			bigintType.CreateParameters = null;
			bigintType.LocalTypeName = "BIGINT";
			bigintType.IsBestMatch = true;
			bigintType.IsSearchable = true;
			bigintType.DefaultPrecision = null;
			bigintType.DefaultScale = null;
			types.Add(bigintType);
			DataTypeInfo2 integerType = new DataTypeInfo2();
			integerType.TypeName = "INTEGER";
			integerType.ProviderDbType = (int)DbType.Int32;
			integerType.ColumnSize = 10;
			integerType.CreateFormat = "INTEGER";
			integerType.CreateParameters = null;
			integerType.LocalTypeName = "INTEGER";
			integerType.IsBestMatch = true;
			integerType.IsSearchable = true;
			integerType.DefaultPrecision = null;
			integerType.DefaultScale = null;
			types.Add(integerType);
			DataTypeInfo2 smallintType = new DataTypeInfo2();
			smallintType.TypeName = "SMALLINT";
			smallintType.ProviderDbType = (int)DbType.Int16;
			smallintType.ColumnSize = 5;
			smallintType.CreateFormat = "SMALLINT";
			smallintType.CreateParameters = null;
			smallintType.LocalTypeName = "SMALLINT";
			smallintType.IsBestMatch = true;
			smallintType.IsSearchable = true;
			smallintType.DefaultPrecision = null;
			smallintType.DefaultScale = null;
			types.Add(smallintType);
			DataTypeInfo2 floatType = new DataTypeInfo2();
			floatType.TypeName = "FLOAT";
			floatType.ProviderDbType = (int)DbType.Single;
			floatType.ColumnSize = 24;
			floatType.CreateFormat = "FLOAT";
			floatType.CreateParameters = null;
			floatType.LocalTypeName = "FLOAT";
			floatType.IsBestMatch = true;
			floatType.IsSearchable = true;
			floatType.DefaultPrecision = null;
			floatType.DefaultScale = null;
			types.Add(floatType);
			DataTypeInfo2 doubleType = new DataTypeInfo2();
			doubleType.TypeName = "DOUBLE";
			doubleType.ProviderDbType = (int)DbType.Double;
			doubleType.ColumnSize = 53;
			doubleType.CreateFormat = "DOUBLE";
			doubleType.CreateParameters = null;
			doubleType.LocalTypeName = "DOUBLE";
			doubleType.IsBestMatch = true;
			doubleType.IsSearchable = true;
			doubleType.DefaultPrecision = null;
			doubleType.DefaultScale = null;
			types.Add(doubleType);
			DataTypeInfo2 decimalType = new DataTypeInfo2();
			decimalType.TypeName = "DECIMAL";
			decimalType.ProviderDbType = (int)DbType.Decimal;
			decimalType.ColumnSize = 18;
			// DECIMAL takes precision and scale; with the defaults below a column would be
			// rendered as DECIMAL(18,0).
			decimalType.CreateFormat = "DECIMAL({0},{1})";
			decimalType.CreateParameters = "precision, scale";
			decimalType.LocalTypeName = "DECIMAL";
			decimalType.IsBestMatch = true;
			// DECIMAL is the only fixed entry here marked not searchable.
			decimalType.IsSearchable = false;
			decimalType.DefaultPrecision = "18";
			decimalType.DefaultScale = "0";
			types.Add(decimalType);
			DataTypeInfo2 dateType = new DataTypeInfo2();
			dateType.TypeName = "DATE";
			dateType.ProviderDbType = (int)DbType.Date;
			dateType.ColumnSize = 3;
			dateType.CreateFormat = "DATE";
			dateType.CreateParameters = null;
			dateType.LocalTypeName = "DATE";
			dateType.IsBestMatch = true;
			dateType.IsSearchable = true;
			dateType.DefaultPrecision = null;
			dateType.DefaultScale = null;
			types.Add(dateType);
			DataTypeInfo2 timeType = new DataTypeInfo2();
			timeType.TypeName = "TIME";
			timeType.ProviderDbType = (int)DbType.Time;
			timeType.ColumnSize = 5;
			timeType.CreateFormat = "TIME";
			timeType.CreateParameters = null;
			timeType.LocalTypeName = "TIME";
			timeType.IsBestMatch = true;
			timeType.IsSearchable = true;
			timeType.DefaultPrecision = null;
			timeType.DefaultScale = null;
			types.Add(timeType);
			DataTypeInfo2 timestampType = new DataTypeInfo2();
			timestampType.TypeName = "TIMESTAMP";
			timestampType.ProviderDbType = (int)DbType.DateTime;
			timestampType.ColumnSize = 8;
			timestampType.CreateFormat = "TIMESTAMP";
			timestampType.CreateParameters = null;
			timestampType.LocalTypeName = "TIMESTAMP";
			timestampType.IsBestMatch = true;
			timestampType.IsSearchable = true;
			timestampType.DefaultPrecision = null;
			timestampType.DefaultScale = null;
			types.Add(timestampType);
			System.Data.DataTable schemaTable;
			try
			{
				// Any exception from the schema query is swallowed, and the fixed list is returned
				// without the UUID check.
				schemaTable = Connection.GetSchema("DATATYPES");
			}
			catch (System.Exception)
			{
				return types;
			}
			ItemCollection<string> typeNames = new ItemCollection<string>();
			// A null schema table leaves typeNames empty, so the UUID check below fails and the
			// fixed list is returned.
			bool hasSchema = schemaTable != null;
			if (hasSchema)
			{
				for (int rowIndex = 0; rowIndex < schemaTable.Rows.Count; rowIndex++)
				{
					// Takes the first column of each schema row as the type name and upper-cases
					// it, so a provider row spelled "uuid" or "Uuid" still matches the check
					// below.
					typeNames.Add(((string)schemaTable.Rows[rowIndex].ItemArray[0]).ToUpper());
				}
			}
			bool hasUuid = typeNames.Contains("UUID");
			if (hasUuid)
			{
				// Added only when the provider reports UUID, and always last, after the fixed
				// types.
				DataTypeInfo2 uuidType = new DataTypeInfo2();
				uuidType.TypeName = "UUID";
				uuidType.ProviderDbType = (int)DbType.Guid;
				uuidType.ColumnSize = 16;
				uuidType.CreateFormat = "UUID";
				uuidType.CreateParameters = null;
				uuidType.LocalTypeName = "UUID";
				uuidType.IsBestMatch = false;
				uuidType.IsSearchable = false;
				uuidType.DefaultPrecision = null;
				uuidType.DefaultScale = null;
				types.Add(uuidType);
			}
			return types;
		}
		#endregion
	}
	/// <summary>
	/// SAP HANA dialect: it overrides temp-table handling so that a drop is issued only for a table
	/// whose columns can be read.
	/// </summary>
	internal class SapHanaDialect : BaseDataAccess
	{
		public SapHanaDialect(EvdeFen.Sql.IDataConnection connection) : base(connection) { }
		public override string GetProviderName()
		{
			return "SAPHana";
		}
		/// <summary>
		/// Returns true for any non-null, non-empty string containing "SAPHana" in any letter case,
		/// which also covers System.Data.CData.SAPHANA; null or empty input returns false.
		/// </summary>
		public static bool IsSapHanaConnection(string connectionString)
		{
			return !StringHelper.IsNullOrEmpty(connectionString) && (StringHelper.ContainsIgnoreCase(connectionString, "SAPHana") || StringHelper.ContainsIgnoreCase(connectionString, "System.Data.CData.SAPHANA"));
		}
		public override string GetDataAccessName()
		{
			return "CDATASAPHanaDataAccess";
		}
		/// <summary>
		/// Ignores IsGlobal and supplies no temporary keyword text for either case.
		/// </summary>
		public override string GetTemporaryKeyword(bool IsGlobal)
		{
			return "";
		}
		/// <summary>
		/// Probes for the table before dropping it, so a missing table produces no DROP statement
		/// at all.
		/// </summary>
		public override void DropTable(EvdeFen.Sql.SqlTable ToDropTempTable, bool IgnoreError)
		{
			EvdeFen.Sql.ColumnInfo[] columns;
			bool tableExists = false;
			EvdeFen.Sql.SqlDropStatement dropStatement;
			EvdeFen.Sql.SqlBuilder builder;
			EvdeFen.Sql.SQLQuery query;
			bool noColumns;
			try
			{
				// Existence is judged by whether GetColumns returns at least one column for the
				// table's catalog, schema and name.
				columns = GetColumns(ToDropTempTable.GetCatalog(), ToDropTempTable.GetSchema(), ToDropTempTable.GetName(), null);
				// A null or empty column array counts as "table not found".
				noColumns = columns == null || !(columns.Length > 0);
				if (!noColumns)
				{
					tableExists = true;
				}
			}
			catch (System.Exception)
			{
			}
			// Any exception raised while probing is swallowed above and leaves tableExists false,
			// so a probe failure skips the drop instead of propagating.
			if (tableExists)
			{
				// The DROP statement is built with no dialect, rendered to text by SqlBuilder, and
				// that text is parsed again into the query that is executed.
				dropStatement = new EvdeFen.Sql.SqlDropStatement((EvdeFen.Sql.Dialect)null);
				dropStatement.SetTable(ToDropTempTable);
				builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
				builder.SetStatement(dropStatement);
				query = new EvdeFen.Sql.SQLQuery(EvdeFen.Sql.SqlParser.Parse(builder.Build()), 1);
				// Errors from the DROP itself are not caught here and reach the caller.
				ExecuteWithDefaultTimeout(query, (EvdeFen.Sql.QueryParameterCollection)null, 0);
			}
		}
		/// <summary>
		/// Performs any drop itself through the existence-checking DropTable before delegating
		/// creation.
		/// </summary>
		public override EvdeFen.Sql.SqlTable CreateTempTable(EvdeFen.Sql.SqlTable OriginalTable, EvdeFen.Sql.SqlTable TempTable, bool DropifExists, LoadOptions SupressLog)
		{
			EvdeFen.Sql.SqlTable createdTable;
			if (DropifExists)
			{
				DropTable(TempTable, true);
			}
			// Passes false for DropifExists so the base class does not attempt a second drop after
			// the checked one above.
			createdTable = base.CreateTempTable(OriginalTable, TempTable, false, SupressLog);
			return createdTable;
		}
	}
	/// <summary>
	/// Snowflake dialect: it adjusts rename statements, column metadata lookup, VARIANT typing and
	/// temp-table creation.
	/// </summary>
	internal class SnowflakeDialect : BaseDataAccess
	{
		public SnowflakeDialect(EvdeFen.Sql.IDataConnection connection) : base(connection) { }

		/// <summary>
		/// Takes the base options, turns on history-mode support and the real-database flag, and
		/// stores the result in realDbOptions2 as well as returning it.
		/// </summary>
		public override EvdeFen.Sql.RealDbOption GetRealDbOptions()
		{
			realDbOptions2 = base.GetRealDbOptions();
			realDbOptions2.SupportsHistoryMode = true;
			realDbOptions2.IsRealDb = true;
			return realDbOptions2;
		}
		/// <summary>
		/// Only ALTER TABLE ... RENAME statements are changed; every other statement goes to the
		/// base rebuild untouched.
		/// </summary>
		public override string RebuildSql(EvdeFen.Sql.SqlStatement sqlStatement)
		{
			EvdeFen.Sql.SqlAlterTableStatement alterStatement;
			EvdeFen.Sql.SqlTable sourceTable;
			EvdeFen.Sql.ReNameTableAction renameAction;
			EvdeFen.Sql.SqlTable targetTable;
			string targetName, sql;
			bool isAlterTable = sqlStatement is EvdeFen.Sql.SqlAlterTableStatement;
			if (isAlterTable)
			{
				alterStatement = (EvdeFen.Sql.SqlAlterTableStatement)sqlStatement;
				bool isRename = alterStatement.GetAlterTableAction().GetAlterOption() == EvdeFen.Sql.SqlAlterOptions.RENAME_TABLE;
				if (isRename)
				{
					sourceTable = alterStatement.GetTable();
					renameAction = (EvdeFen.Sql.ReNameTableAction)alterStatement.GetAlterTableAction();
					targetTable = renameAction.GetNameToTable();
					// A rename target counts as qualified when it has either a catalog or a
					// schema; a qualified target is left exactly as written.
					bool isQualified = !StringHelper.IsNullOrEmpty(targetTable.GetCatalog()) || !StringHelper.IsNullOrEmpty(targetTable.GetSchema());
					if (!isQualified)
					{
						targetName = targetTable.GetName();
						// An unqualified target inherits the source table's catalog and schema,
						// e.g. renaming DB.SCH.ORDERS to ORDERS_OLD becomes a rename to
						// DB.SCH.ORDERS_OLD.
						alterStatement.SetAlterTableAction(new EvdeFen.Sql.ReNameTableAction(EvdeFen.Sql.SqlTable.CreateBuilder(sourceTable.GetCatalog(), sourceTable.GetSchema(), targetName).Build()));
					}
				}
				// Non-rename ALTER TABLE statements also pass through here unchanged, since the
				// same statement object is rebuilt.
				sql = base.RebuildSql(alterStatement);
			}
			else
			{
				sql = base.RebuildSql(sqlStatement);
			}
			return sql;
		}
		public override string GetDataAccessName()
		{
			return "CDATASnowflakeDataAccess";
		}
		#region SchemaSupport
		/// <summary>
		/// Builds fifteen fixed type entries in a set order, then may append a UUID entry; if
		/// reading the provider schema throws, exactly those fifteen are returned.
		/// </summary>
		protected internal override DataTypeList GetDefaultDataTypes()
		{
			DataTypeList types = new DataTypeList();
			{
				DataTypeInfo2 varcharType = new DataTypeInfo2();
				varcharType.TypeName = "VARCHAR";
				varcharType.ProviderDbType = (int)DbType.String;
				// Snowflake VARCHAR is the best-match string type, and its CreateFormat has no
				// placeholder, so columns are created without a length.
				varcharType.ColumnSize = 16777216;
				varcharType.CreateFormat = "VARCHAR";
				varcharType.CreateParameters = null;
				varcharType.LocalTypeName = "VARCHAR";
				varcharType.IsBestMatch = true;
				varcharType.IsSearchable = true;
				varcharType.DefaultPrecision = null;
				varcharType.DefaultScale = null;
				types.Add(varcharType);
			}
			{
				DataTypeInfo2 charType = new DataTypeInfo2();
				charType.TypeName = "CHAR";
				charType.ProviderDbType = (int)DbType.StringFixedLength;
				charType.ColumnSize = int.MaxValue;
				charType.CreateFormat = "CHAR({0})";
				charType.CreateParameters = "length";
				charType.LocalTypeName = "CHAR";
				charType.IsBestMatch = false;
				charType.IsSearchable = true;
				charType.DefaultPrecision = null;
				charType.DefaultScale = null;
				types.Add(charType);
			}
			{
				DataTypeInfo2 variantType = new DataTypeInfo2();
				variantType.TypeName = "VARIANT";
				variantType.MaxLength = 65536;
				// The same value 65536 is returned by GetRealDbExtendDataType for VARIANT columns,
				// so the default type and the value read from column metadata agree.
				variantType.ProviderDbType = 65536;
				variantType.ColumnSize = int.MaxValue;
				variantType.CreateFormat = "VARIANT";
				variantType.CreateParameters = "length";
				variantType.LocalTypeName = "VARIANT";
				variantType.IsBestMatch = true;
				variantType.IsSearchable = true;
				variantType.DefaultPrecision = null;
				variantType.DefaultScale = null;
				variantType.Flags |= 2;
				types.Add(variantType);
			}
			{
				DataTypeInfo2 bitType = new DataTypeInfo2();
				bitType.TypeName = "BIT";
				bitType.ProviderDbType = (int)DbType.Boolean;
				bitType.ColumnSize = 1;
				bitType.CreateFormat = "BIT";
				bitType.CreateParameters = null;
				bitType.LocalTypeName = "BIT";
				bitType.IsBestMatch = true;
				bitType.IsSearchable = true;
				bitType.DefaultPrecision = null;
				bitType.DefaultScale = null;
				types.Add(bitType);
			}
			{
				// BINARY and VARBINARY share DbType.Binary and are both non-best-match, so neither
				// is preferred over the other by that flag.
				DataTypeInfo2 binaryType = new DataTypeInfo2();
				binaryType.TypeName = "BINARY";
				binaryType.ProviderDbType = (int)DbType.Binary;
				binaryType.ColumnSize = 8388608;
				binaryType.CreateFormat = "BINARY({0})";
				binaryType.CreateParameters = "length";
				binaryType.LocalTypeName = "BINARY";
				binaryType.IsBestMatch = false;
				binaryType.IsSearchable = true;
				binaryType.DefaultPrecision = null;
				binaryType.DefaultScale = null;
				types.Add(binaryType);
			}
			{
				DataTypeInfo2 varbinaryType = new DataTypeInfo2();
				varbinaryType.TypeName = "VARBINARY";
				varbinaryType.ProviderDbType = (int)DbType.Binary;
				varbinaryType.ColumnSize = 8388608;
				varbinaryType.CreateFormat = "VARBINARY({0})";
				varbinaryType.CreateParameters = "length";
				varbinaryType.LocalTypeName = "VARBINARY";
				varbinaryType.IsBestMatch = false;
				varbinaryType.IsSearchable = true;
				varbinaryType.DefaultPrecision = null;
				varbinaryType.DefaultScale = null;
				types.Add(varbinaryType);
			}
			{
				DataTypeInfo2 bigintType = new DataTypeInfo2();
				bigintType.TypeName = "BIGINT";
				bigintType.ProviderDbType = (int)DbType.Int64;
				bigintType.ColumnSize = 19;
				bigintType.CreateFormat = "BIGINT";
				bigintType.CreateParameters = null;
				bigintType.LocalTypeName = "BIGINT";
				bigintType.IsBestMatch = true;
				bigintType.IsSearchable = true;
				bigintType.DefaultPrecision = null;
				bigintType.DefaultScale = null;
				types.Add(bigintType);
			}
			{
				DataTypeInfo2 integerType = new DataTypeInfo2();
				integerType.TypeName = "INTEGER";
				integerType.ProviderDbType = (int)DbType.Int32;
				integerType.ColumnSize = 10;
				integerType.CreateFormat = "INTEGER";
				integerType.CreateParameters = null;
				integerType.LocalTypeName = "INTEGER";
				integerType.IsBestMatch = true;
				integerType.IsSearchable = true;
				integerType.DefaultPrecision = null;
				integerType.DefaultScale = null;
				types.Add(integerType);
			}
			{
				DataTypeInfo2 smallintType = new DataTypeInfo2();
				smallintType.TypeName = "SMALLINT";
				smallintType.ProviderDbType = (int)DbType.Int16;
				smallintType.ColumnSize = 5;
				smallintType.CreateFormat = "SMALLINT";
				smallintType.CreateParameters = null;
				smallintType.LocalTypeName = "SMALLINT";
				smallintType.IsBestMatch = true;
				smallintType.IsSearchable = true;
				smallintType.DefaultPrecision = null;
				smallintType.DefaultScale = null;
				types.Add(smallintType);
			}
			{
				DataTypeInfo2 floatType = new DataTypeInfo2();
				floatType.TypeName = "FLOAT";
				floatType.ProviderDbType = (int)DbType.Single;
				floatType.ColumnSize = 24;
				floatType.CreateFormat = "FLOAT";
				floatType.CreateParameters = null;
				floatType.LocalTypeName = "FLOAT";
				floatType.IsBestMatch = true;
				floatType.IsSearchable = true;
				floatType.DefaultPrecision = null;
				floatType.DefaultScale = null;
				types.Add(floatType);
			}
			{
				DataTypeInfo2 doubleType = new DataTypeInfo2();
				doubleType.TypeName = "DOUBLE";
				doubleType.ProviderDbType = (int)DbType.Double;
				doubleType.ColumnSize = 53;
				doubleType.CreateFormat = "DOUBLE";
				doubleType.CreateParameters = null;
				doubleType.LocalTypeName = "DOUBLE";
				doubleType.IsBestMatch = true;
				doubleType.IsSearchable = true;
				doubleType.DefaultPrecision = null;
				doubleType.DefaultScale = null;
				types.Add(doubleType);
			}
			{
				DataTypeInfo2 decimalType = new DataTypeInfo2();
				decimalType.TypeName = "DECIMAL";
				decimalType.ProviderDbType = (int)DbType.Decimal;
				// Here DECIMAL defaults to precision 38 and scale 0, so a default column renders
				// as DECIMAL(38,0).
				decimalType.ColumnSize = 38;
				decimalType.CreateFormat = "DECIMAL({0},{1})";
				decimalType.CreateParameters = "precision, scale";
				decimalType.LocalTypeName = "DECIMAL";
				decimalType.IsBestMatch = true;
				decimalType.IsSearchable = false;
				decimalType.DefaultPrecision = "38";
				decimalType.DefaultScale = "0";
				types.Add(decimalType);
			}
			{
				DataTypeInfo2 dateType = new DataTypeInfo2();
				dateType.TypeName = "DATE";
				dateType.ProviderDbType = (int)DbType.Date;
				dateType.ColumnSize = 3;
				dateType.CreateFormat = "DATE";
				dateType.CreateParameters = null;
				dateType.LocalTypeName = "DATE";
				dateType.IsBestMatch = true;
				dateType.IsSearchable = true;
				dateType.DefaultPrecision = null;
				dateType.DefaultScale = null;
				types.Add(dateType);
			}
			{
				DataTypeInfo2 timeType = new DataTypeInfo2();
				timeType.TypeName = "TIME";
				timeType.ProviderDbType = (int)DbType.Time;
				timeType.ColumnSize = 5;
				timeType.CreateFormat = "TIME";
				timeType.CreateParameters = null;
				timeType.LocalTypeName = "TIME";
				timeType.IsBestMatch = true;
				timeType.IsSearchable = true;
				timeType.DefaultPrecision = null;
				timeType.DefaultScale = null;
				types.Add(timeType);
			}
			{
				DataTypeInfo2 timestampType = new DataTypeInfo2();
				timestampType.TypeName = "TIMESTAMP";
				timestampType.ProviderDbType = (int)DbType.DateTime;
				timestampType.ColumnSize = 8;
				timestampType.CreateFormat = "TIMESTAMP";
				timestampType.CreateParameters = null;
				timestampType.LocalTypeName = "TIMESTAMP";
				timestampType.IsBestMatch = true;
				timestampType.IsSearchable = true;
				timestampType.DefaultPrecision = null;
				timestampType.DefaultScale = null;
				types.Add(timestampType);
			}
			System.Data.DataTable schemaTable;
			try
			{
				// As in the fixed list above, a schema failure returns only the fixed types.
				schemaTable = Connection.GetSchema("DATATYPES");
			}
			catch (System.Exception)
			{
				return types;
			}
			ItemCollection<string> typeNames = new ItemCollection<string>();
			bool hasSchema = schemaTable != null;
			if (hasSchema)
			{
				for (int rowIndex = 0; rowIndex < schemaTable.Rows.Count; rowIndex++)
				{
					typeNames.Add(((string)schemaTable.Rows[rowIndex].ItemArray[0]).ToUpper());
				}
			}
			bool hasUuid = typeNames.Contains("UUID");
			if (hasUuid)
			{
				// A reported UUID type is mapped to a VARCHAR with length 16 for creation, keeping
				// UUID only as the local type name.
				DataTypeInfo2 uuidType = new DataTypeInfo2();
				uuidType.TypeName = "VARCHAR";
				uuidType.ProviderDbType = (int)DbType.Guid;
				uuidType.MaxLength = 16;
				uuidType.ColumnSize = 16;
				uuidType.CreateFormat = "VARCHAR";
				uuidType.CreateParameters = null;
				uuidType.LocalTypeName = "UUID";
				uuidType.IsBestMatch = false;
				uuidType.IsSearchable = false;
				uuidType.DefaultPrecision = null;
				uuidType.DefaultScale = null;
				types.Add(uuidType);
			}
			return types;
		}
		#endregion
		/// <summary>
		/// Builds a filter on sys_tablecolumns from whichever arguments are non-null; an empty
		/// string is still used as a filter value, and loginTimeout is not used.
		/// </summary>
		public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string tableName, string loginTimeout)
		{
			this.ValidateOpenConnection();
			string logFormat = "Invoking getColumns({0}, {1}, {2})";
			SqlTextBuilder whereClause;
			EvdeFen.Sql.QueryParameterCollection parameters;
			EvdeFen.Sql.ColumnInfo[] columns;
			string[] logArgs = new string[3];
			logArgs[0] = catalog;
			logArgs[1] = schema;
			logArgs[2] = tableName;
			// The call and its arguments are logged at warning level before any query runs.
			this.WriteLog(StringHelper.FormatString(logFormat, logArgs), RealDbDataAccess.WarningLogLevel);
			whereClause = new SqlTextBuilder();
			parameters = new EvdeFen.Sql.QueryParameterCollection();
			bool hasValue = catalog != null;
			if (hasValue)
			{
				// Catalog is tested first, so whereClause is always empty here and no AND branch
				// is needed.
				bool isFirst = whereClause.Length() == 0;
				if (isFirst)
				{
					whereClause.Append(" WHERE ");
				}
				// Values go through named parameters rather than into the SQL text.
				whereClause.Append(" CatalogName = @catalog");
				parameters.Add(new EvdeFen.Sql.QueryParameter("catalog", catalog));
			}
			hasValue = schema != null;
			if (hasValue)
			{
				bool isFirst = whereClause.Length() == 0;
				if (isFirst)
				{
					whereClause.Append(" WHERE ");
				}
				else
				{
					whereClause.Append(" AND ");
				}
				whereClause.Append(" SchemaName = @schema");
				parameters.Add(new EvdeFen.Sql.QueryParameter("schema", schema));
			}
			// Example: catalog null, schema "S", table "T" gives " WHERE  SchemaName = @schema AND
			// TableName = @table" with two parameters; all three null gives an unfiltered SELECT.
			hasValue = tableName != null;
			if (hasValue)
			{
				bool isFirst = whereClause.Length() == 0;
				if (isFirst)
				{
					whereClause.Append(" WHERE ");
				}
				else
				{
					whereClause.Append(" AND ");
				}
				whereClause.Append(" TableName = @table");
				parameters.Add(new EvdeFen.Sql.QueryParameter("table", tableName));
			}
			columns = QueryColumnInfos("SELECT * FROM sys_tablecolumns" + whereClause.ToString(), parameters);
			return columns;
		}
		/// <summary>
		/// Runs the query and converts its rows; the reader is closed in finally whether conversion
		/// succeeds or throws, and any exception still reaches the caller.
		/// </summary>
		private EvdeFen.Sql.ColumnInfo[] QueryColumnInfos(string sql, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			TableRecord reader = null;
			try
			{
				reader = ExecuteSimpleQuery(sql, parameters);
				EvdeFen.Sql.ColumnInfo[] columns = this.ReadColumnInfos(reader);
				this.WriteLog(string.Concat("Success getColumns. columnCount:", columns.Length), RealDbDataAccess.InfoLogLevel);
				return columns;
			}
			finally
			{
				bool hasReader = reader != null;
				if (hasReader)
				{
					reader.Close();
				}
			}
		}
		/// <summary>
		/// Reads every row into a ColumnInfo, filling missing fields with defaults: empty strings,
		/// DataType -99, Ordinal -1, nullable true and all other flags false.
		/// </summary>
		private EvdeFen.Sql.ColumnInfo[] ReadColumnInfos(TableRecord reader)
		{
			ItemCollection<EvdeFen.Sql.ColumnInfo> columns = new ItemCollection<EvdeFen.Sql.ColumnInfo>();
			string catalogName, schemaName, tableName, columnName;
			int dataType, length, numericScale;
			bool isNullable;
			string description;
			int ordinal;
			bool isAutoIncrement, isGenerated, isReadOnly, isKey;
			int numericPrecision;
			bool isHidden;
			string internalType;
			ItemCollection<string> extendedProperties;
			EvdeFen.Sql.ColumnInfo column;
			EvdeFen.Sql.ColumnInfo[] result;
			bool hasColumns = columns != null;
			if (hasColumns)
			{
				while (reader.Read())
				{
					catalogName = reader.GetString("CatalogName", "");
					schemaName = reader.GetString("SchemaName", "");
					tableName = reader.GetString("TableName", "");
					columnName = reader.GetString("ColumnName", "");
					dataType = reader.GetInt("DataType", -99);
					length = reader.GetInt("Length", 0);
					numericScale = reader.GetInt("NumericScale", 0);
					isNullable = reader.GetBool("IsNullable", true);
					description = reader.GetString("Description", "");
					ordinal = reader.GetInt("Ordinal", -1);
					isAutoIncrement = reader.GetBool("IsAutoIncrement", false);
					isGenerated = reader.GetBool("IsGeneratedColumn", false);
					isReadOnly = reader.GetBool("IsReadOnly", false);
					isKey = reader.GetBool("IsKey", false);
					numericPrecision = reader.GetInt("NumericPrecision", 0);
					isHidden = reader.GetBool("IsHidden", false);
					internalType = reader.GetString("InternalType", "");
					// Extended properties are stored as alternating name/value entries:
					// "SystemDataType" followed by the provider's InternalType, then
					// "RealDbExtendDataType" followed by the mapped code as text.
					extendedProperties = new ItemCollection<string>();
					extendedProperties.Add("SystemDataType");
					extendedProperties.Add(internalType);
					extendedProperties.Add("RealDbExtendDataType");
					// The mapped code comes from this class's GetRealDbExtendDataType, so a column
					// whose InternalType matches VARIANT gets 65536 here.
					extendedProperties.Add(string.Concat(GetRealDbExtendDataType(internalType, dataType)));
					column = new EvdeFen.Sql.ColumnInfo(ordinal, catalogName, schemaName, tableName, columnName, dataType, 0, length, numericPrecision, numericScale, isGenerated, true, isHidden, isNullable, isReadOnly, isKey, isAutoIncrement, description, (string)null, (System.Collections.Generic.IList<string>)extendedProperties);
					string logFormat = "ColumnInfo Catalog:{0}, Schema:{1}, Name:{2}, TypeName:{3}, TypeCode:{4}, Size:{5}, Precision:{6}, Scale:{7}, IsKey:{8}";
					string[] logArgs = new string[9];
					logArgs[0] = column.GetCatalogName();
					logArgs[1] = column.GetSchemaName();
					logArgs[2] = column.GetColumnName();
					logArgs[3] = column.GetDataTypeName();
					logArgs[4] = string.Concat(column.GetDataType());
					logArgs[5] = string.Concat(column.GetColumnSize());
					logArgs[6] = string.Concat(column.GetPrecision());
					logArgs[7] = string.Concat(column.GetScale());
					logArgs[8] = string.Concat(column.GetIsKey());
					// Each column's details are logged at warning level, one line per column.
					this.WriteLog(StringHelper.FormatString(logFormat, logArgs), RealDbDataAccess.WarningLogLevel);
					columns.Add(column);
				}
			}
			// Columns keep the order in which the query returned the rows.
			result = columns.ToArrayOf(typeof(EvdeFen.Sql.ColumnInfo));
			return result;
		}
		public override string GetTemporaryKeyword(bool IsGlobal)
		{
			// Chooses the keyword from the server's major version and ignores IsGlobal: version 21
			// or above gives "LOCAL TEMP", anything lower gives "TEMP".
			return this.GetServerVersion().MajorVersion >= 21 ? "LOCAL TEMP" : "TEMP";
		}
		/// <summary>
		/// Normalizes the temp table's catalog, schema and name, optionally drops it, then creates
		/// it as a copy of OriginalTable's structure; the normalized table is returned, not the
		/// TempTable passed in.
		/// </summary>
		public override EvdeFen.Sql.SqlTable CreateTempTable(EvdeFen.Sql.SqlTable OriginalTable, EvdeFen.Sql.SqlTable TempTable, bool DropifExists, LoadOptions SupressLog)
		{
			string tempName = NormalizeIdentifier(TempTable.GetName());
			EvdeFen.Sql.SqlTable normalizedTable = EvdeFen.Sql.SqlTable.CreateBuilder(NormalizeIdentifier(TempTable.GetCatalog()), NormalizeIdentifier(TempTable.GetSchema()), tempName).Build();
			string tableName = BuildTableName(normalizedTable);
			string dropSql;
			EvdeFen.Sql.SqlParser parser;
			System.Exception error;
			string temporaryKeyword, createSql;
			EvdeFen.Sql.SqlTable result;
			if (DropifExists)
			{
				// The drop uses IF EXISTS on the quoted name, so a missing table does not cause an
				// error.
				dropSql = StringHelper.Format("DROP TABLE IF EXISTS {0}", QuoteIdentifier(tableName));
				parser = new EvdeFen.Sql.SqlParser(dropSql, (EvdeFen.Sql.SqlStatement)null, EvdeFen.Sql.StatementType.UNKNOWN);
				try
				{
					ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(parser, 1), (EvdeFen.Sql.QueryParameterCollection)null, 0);
				}
				catch (System.Exception dropError)
				{
					error = dropError;
					int logLevel = RealDbDataAccess.WarningLogLevel;
					string logFormat = "Unable to drop the temp table[{0}], error: {1}";
					object[] logArgs = new object[2];
					logArgs[0] = tableName;
					logArgs[1] = StringHelper.GetMessage(error);
					this.LogMessage(logLevel, logFormat, logArgs);
				}
			}
			try
			{
				bool hasNames = OriginalTable != null && !StringHelper.IsNullOrEmpty(OriginalTable.GetName()) && normalizedTable != null && !StringHelper.IsNullOrEmpty(normalizedTable.GetName());
				if (!hasNames)
				{
					// Thrown inside the try, so this message also reaches the caller wrapped by
					// the catch below rather than as a plain Exception.
					throw new System.Exception("Lack of the original table name or temp table name.");
				}
				// On servers before major version 21 the keyword slot gets "TEMP", the same value
				// that GetTemporaryKeyword returns.
				temporaryKeyword = this.GetServerVersion().MajorVersion >= 21 ? "LOCAL TEMP" : "TEMP";
				string createFormat = "CREATE {0} TABLE {1} LIKE {2}";
				string[] createArgs = new string[3];
				createArgs[0] = temporaryKeyword;
				// The new table uses the normalized name, while the LIKE source uses
				// OriginalTable's name as given, without normalization.
				createArgs[1] = BuildTableName(normalizedTable);
				createArgs[2] = BuildTableName(OriginalTable);
				createSql = StringHelper.FormatString(createFormat, createArgs);
				// Inner double quotes are escaped with backslashes before the statement is
				// wrapped, e.g. CREATE TEMP TABLE "T" ... becomes NATIVEEXECUTE "CREATE TEMP TABLE
				// \"T\" ...".
				createSql = "NATIVEEXECUTE \"" + createSql.Replace("\"", "\\\"") + "\"";
				parser = new EvdeFen.Sql.SqlParser(createSql, (EvdeFen.Sql.SqlStatement)null, EvdeFen.Sql.StatementType.UNKNOWN);
				this.ExecuteAndClose(new EvdeFen.Sql.SQLQuery(parser, 1), (EvdeFen.Sql.QueryParameterCollection)null, 0, CommandTimeout, true);
			}
			catch (System.Exception createError)
			{
				// Every creation failure, including a missing name, is rethrown as a provider
				// exception naming the normalized table's full name and the original message.
				error = createError;
				string providerName = GetProviderName();
				string messageFormat = "Failed to create the temp table '{0}'. Error message: [{1}].";
				object[] messageArgs = new object[2];
				messageArgs[0] = normalizedTable == null ? string.Empty : normalizedTable.GetFullName();
				messageArgs[1] = StringHelper.GetMessage(error);
				throw ErrorMessages.CreateException(providerName, messageFormat, messageArgs);
			}
			result = normalizedTable;
			return result;
		}
		/// <summary>
		/// A type name matching "VARIANT" according to StringHelper.IsKeyMatch is mapped to 65536,
		/// matching the VARIANT default type; every other name goes to the base mapping along with
		/// its data type code.
		/// </summary>
		protected internal override int GetRealDbExtendDataType(string typeName, int dataType)
		{
			int extendDataType;
			bool isVariant = StringHelper.IsKeyMatch("VARIANT", typeName);
			if (isVariant)
			{
				extendDataType = 65536;
			}
			else
			{
				extendDataType = base.GetRealDbExtendDataType(typeName, dataType);
			}
			return extendDataType;
		}
	}
}
