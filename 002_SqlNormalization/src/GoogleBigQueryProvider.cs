/*
 * Adapts the shared data-access layer to a Google BigQuery source through the CData driver.
 * Opening a connection runs the base open and then sets SupportsHistoryMode and IsRealDb on the
 * real-db options. Row transfers adjust two load options before delegating to the base class. Temp
 * tables are created by sending a CREATE TABLE ... LIKE statement through NativeQuery, after an
 * optional drop. GetDefaultDataTypes returns fourteen fixed types, plus UUID when the driver's
 * DATATYPES schema lists it.
 */
using System;
using System.Data;
using System.Data.CData.Driver;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class GoogleBigQueryProvider : BaseDataAccess
	{
		public GoogleBigQueryProvider(IDataConnection outerConn) : base(outerConn)
		{
		}

		public override string GetProviderName()
		{
			return "GoogleBigQuery";
		}

		protected internal override void OpenConnection(bool logtrace)
		{
			base.OpenConnection(logtrace);
			this.ConfigureRealDbOptions();
		}

		public override string GetDataAccessName()
		{
			return "CDATAGoogleBigQueryDataAccess";
		}

		public static bool IsGoogleBigQueryName(string VALUE)
		{
			return !StringHelper.IsNullOrEmpty(VALUE) && ((StringHelper.Qg(VALUE, "googlebigquery") || StringHelper.Qg(VALUE, "System.Data.CData.GoogleBigQuery")));
		}

		private void ConfigureRealDbOptions()
		{
            realDbOptions2 = GetRealDbOptions();
            realDbOptions2.SupportsHistoryMode = true;
            realDbOptions2.IsRealDb = true;
		}

		public override ITransformEvents GetTransformEvents()
		{
			// Five pseudo-column names are handed to a fresh TransformEventSet; a new set is built
			// on every call.
			string[] implementedPseudoColumns = new string[]
			{
				"_PARTITION",
				"_TABLE_",
				"_ROW_TIMESTAMP",
				"__ROOT__",
				"_COLIDENTIFIER"
			};
			TransformEventSet events = new TransformEventSet();
			events.v(implementedPseudoColumns);
			return events;
		}

		public override ResultBuffer TransferRows(IResultSet rs, SqlTable oriTable, LoadOptions _opts)
		{
			// Works on the object returned by K(), setting bru to false and replacing a V of 0
			// with 2. Any non-zero V passes through unchanged, so 3 stays 3.
			LoadOptions ky = _opts.K();
			ky.bru = false;
			bool flag = ky.V == 0;
			if (flag)
			{
				ky.V = 2;
			}
			return base.TransferRows(rs, oriTable, ky);
		}

		public override SqlTable CreateTempTable(SqlTable nameWithWildcard, SqlTable tempTable, bool isResultTransform, LoadOptions opts)
		{
			// Catalog, schema and table name each pass through NormalizeIdentifier and are rebuilt
			// into a new SqlTable. That rebuilt name is the one quoted, dropped, created and
			// returned.
			string tableName = this.NormalizeIdentifier(tempTable.GetName());
			tempTable = SqlTable.CreateBuilder(this.NormalizeIdentifier(tempTable.GetCatalog()), this.NormalizeIdentifier(tempTable.GetSchema()), tableName).Build();
			string tempTableNameWithQuotation = this.BuildTableName(tempTable);
			bool flag = isResultTransform;
			// For a result transform, any existing temp table is dropped first; a failed drop is
			// only logged as a warning, and creation still goes ahead.
			if (flag)
			{
				string dQL = StringHelper.pK("DROP TABLE IF EXISTS {0}", tempTableNameWithQuotation);
				SqlParser parser = new SqlParser(dQL, null, StatementType.UNKNOWN);
				try
				{
					this.ExecuteWithDefaultTimeout(new SQLQuery(parser, 1), null, 0);
				}
                catch (Exception ex)
				{
                    this.LogMessage(RealDbDataAccess.WarningLogLevel, "Unable to drop the temp table[{0}], error: {1}", new object[] { tempTableNameWithQuotation, StringHelper.GetMessage(ex) });
				}
			}
			// A null table, or a null or empty name on either table, stops here with an exception
			// before any CREATE is sent.
			flag = (nameWithWildcard == null || StringHelper.IsNullOrEmpty(nameWithWildcard.GetName()) || tempTable == null || StringHelper.IsNullOrEmpty(tempTable.GetName()));
			if (flag)
			{
				throw new Exception("Lack of the original table name or temp table name.");
			}
			// The CREATE TABLE ... LIKE text is wrapped in a string literal inside SELECT * FROM
			// NativeQuery(...), naming the temp table and the table given by nameWithWildcard.
			string cQL = "SELECT * FROM NativeQuery('" + "CREATE TABLE" + tempTableNameWithQuotation + " LIKE ".ToString() + this.BuildTableName(nameWithWildcard) + "')";
			// Runs with an empty parameter collection; an error here is not caught and reaches the
			// caller.
			this.ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser(cQL, null, StatementType.CREATE), 1), new QueryParameterCollection(0), 0);
			return tempTable;
		}

		protected internal override DataTypeList GetDefaultDataTypes()
		{
			// Holds the same fourteen fixed entries in the same order as the other providers:
			// VARCHAR, CHAR, BIT, BINARY, VARBINARY, BIGINT, INTEGER, SMALLINT, FLOAT, DOUBLE,
			// DECIMAL, DATE, TIME, TIMESTAMP.
			DataTypeList list = new DataTypeList();
            DataTypeInfo2 kb = new DataTypeInfo2();
			kb.N = "VARCHAR";
			kb.q = 16;
			kb.A = 2147483647;
			kb.t = "VARCHAR({0})";
			kb.L = "length";
			kb.f = "VARCHAR";
			kb.v = false;
			kb.u = true;
			kb.B = null;
			kb.p = null;
			list.Add(kb);
            DataTypeInfo2 kb2 = new DataTypeInfo2();
			kb2.N = "CHAR";
			kb2.q = 23;
			kb2.A = 2147483647;
			kb2.t = "CHAR({0})";
			kb2.L = "length";
			kb2.f = "CHAR";
			kb2.v = false;
			kb2.u = true;
			kb2.B = null;
			kb2.p = null;
			list.Add(kb2);
            DataTypeInfo2 kb3 = new DataTypeInfo2();
			kb3.N = "BIT";
			kb3.q = 3;
			kb3.A = 1;
			kb3.t = "BIT";
			kb3.L = null;
			kb3.f = "BIT";
			kb3.v = true;
			kb3.u = true;
			kb3.B = null;
			kb3.p = null;
			list.Add(kb3);
            DataTypeInfo2 kb4 = new DataTypeInfo2();
			kb4.N = "BINARY";
			kb4.q = 1;
			kb4.A = 2147483647;
			kb4.t = "BINARY({0})";
			kb4.L = "length";
			kb4.f = "BINARY";
			kb4.v = false;
			kb4.u = true;
			kb4.B = null;
			kb4.p = null;
			list.Add(kb4);
            DataTypeInfo2 kb5 = new DataTypeInfo2();
			kb5.N = "VARBINARY";
			kb5.q = 1;
			kb5.A = 2147483647;
			kb5.t = "VARBINARY({0})";
			kb5.L = "length";
			kb5.f = "VARBINARY";
			kb5.v = false;
			kb5.u = true;
			kb5.B = null;
			kb5.p = null;
			list.Add(kb5);
            DataTypeInfo2 kb6 = new DataTypeInfo2();
			kb6.N = "BIGINT";
			kb6.q = 12;
			kb6.A = 19;
			kb6.t = "BIGINT";
			kb6.L = null;
			kb6.f = "BIGINT";
			kb6.v = true;
			kb6.u = true;
			kb6.B = null;
			kb6.p = null;
			list.Add(kb6);
            DataTypeInfo2 kb7 = new DataTypeInfo2();
			kb7.N = "INTEGER";
			kb7.q = 11;
			kb7.A = 10;
			kb7.t = "INTEGER";
			kb7.L = null;
			kb7.f = "INTEGER";
			kb7.v = true;
			kb7.u = true;
			kb7.B = null;
			kb7.p = null;
			list.Add(kb7);
            DataTypeInfo2 kb8 = new DataTypeInfo2();
			kb8.N = "SMALLINT";
			kb8.q = 10;
			kb8.A = 5;
			kb8.t = "SMALLINT";
			kb8.L = null;
			kb8.f = "SMALLINT";
			kb8.v = true;
			kb8.u = true;
			kb8.B = null;
			kb8.p = null;
			list.Add(kb8);
            DataTypeInfo2 kb9 = new DataTypeInfo2();
			kb9.N = "FLOAT";
			kb9.q = 15;
			kb9.A = 24;
			kb9.t = "FLOAT";
			kb9.L = null;
			kb9.f = "FLOAT";
			kb9.v = true;
			kb9.u = true;
			kb9.B = null;
			kb9.p = null;
			list.Add(kb9);
            DataTypeInfo2 kb10 = new DataTypeInfo2();
			kb10.N = "DOUBLE";
			kb10.q = 8;
			kb10.A = 53;
			kb10.t = "DOUBLE";
			kb10.L = null;
			kb10.f = "DOUBLE";
			kb10.v = true;
			kb10.u = true;
			kb10.B = null;
			kb10.p = null;
			list.Add(kb10);
            DataTypeInfo2 kb11 = new DataTypeInfo2();
			// DECIMAL here keeps u true and sets four extra strings: bsm "38", j "0", B "9" and p
			// "0". Its template takes the two values named in L.
			kb11.N = "DECIMAL";
			kb11.q = 7;
			kb11.A = 38;
			kb11.t = "DECIMAL({0},{1})";
			kb11.L = "precision, scale";
			kb11.f = "DECIMAL";
			kb11.v = true;
			kb11.u = true;
			kb11.bsm = "38";
			kb11.j = "0";
			kb11.B = "9";
			kb11.p = "0";
			list.Add(kb11);
            DataTypeInfo2 kb12 = new DataTypeInfo2();
			kb12.N = "DATE";
			kb12.q = 5;
			kb12.A = 3;
			kb12.t = "DATE";
			kb12.L = null;
			kb12.f = "DATE";
			kb12.v = true;
			kb12.u = true;
			kb12.B = null;
			kb12.p = null;
			list.Add(kb12);
            DataTypeInfo2 kb13 = new DataTypeInfo2();
			kb13.N = "TIME";
			kb13.q = 17;
			kb13.A = 5;
			kb13.t = "TIME";
			kb13.L = null;
			kb13.f = "TIME";
			kb13.v = true;
			kb13.u = true;
			kb13.B = null;
			kb13.p = null;
			list.Add(kb13);
            DataTypeInfo2 kb14 = new DataTypeInfo2();
			kb14.N = "TIMESTAMP";
			kb14.q = 6;
			kb14.A = 8;
			kb14.t = "TIMESTAMP";
			kb14.L = null;
			kb14.f = "TIMESTAMP";
			kb14.v = true;
			kb14.u = true;
			kb14.B = null;
			kb14.p = null;
			list.Add(kb14);
            DataTable dataTypesTable;
			// Any exception from the schema lookup returns the fourteen fixed types without UUID.
			try
			{
				dataTypesTable = this.Connection.GetSchema("DATATYPES");
			}
            catch (Exception)
			{
				return list;
			}
			// Type names are upper-cased before the Contains check, so the UUID match ignores the
			// driver's casing; a null table leaves the set empty and UUID out.
			ItemCollection<string> typeNames = new ItemCollection<string>();
			if (dataTypesTable != null)
			{
				for (int i = 0; i < dataTypesTable.Rows.Count; i++)
				{
					typeNames.Add(((string)dataTypesTable.Rows[i].ItemArray[0]).ToUpper());
				}
			}
			if (typeNames.Contains("UUID"))
			{
                DataTypeInfo2 kb15 = new DataTypeInfo2();
				kb15.N = "UUID";
				kb15.q = 9;
				kb15.A = 16;
				kb15.t = "UUID";
				kb15.L = null;
				kb15.f = "UUID";
				kb15.v = false;
				kb15.u = false;
				kb15.B = null;
				kb15.p = null;
				list.Add(kb15);
			}
			return list;
		}
	}
}
