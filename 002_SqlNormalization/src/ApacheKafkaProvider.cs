/*
 * Adapts the shared data-access layer to an Apache Kafka source through the CData driver. After
 * the base connection opens, it adjusts the real-db options and adds "ALTER" to the SQL
 * capabilities. RebuildSql turns an ALTER TABLE ... ADD COLUMN into a full CREATE TABLE built from
 * the live column list. TransferRows clears four option bits before handing the row transfer to
 * the base class.
 */
using System;
using System.Data.CData.Driver;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class ApacheKafkaProvider : BaseDataAccess
	{
		public ApacheKafkaProvider(IDataConnection outerConn) : base(outerConn)
		{

		}

		public override string GetProviderName()
		{
			return "ApacheKafka";
		}

		protected internal override void OpenConnection(bool logtrace)
		{
			base.OpenConnection(logtrace);
			this.ConfigureRealDbOptions();
		}

		public static bool IsKafkaName(string VALUE)
		{
			return !StringHelper.IsNullOrEmpty(VALUE) && ( StringHelper.Qg(VALUE, "kafka") || StringHelper.Qg(VALUE, "System.Data.CData.ApacheKafka"));
		}

		private void ConfigureRealDbOptions()
		{
            realDbOptions2 = GetRealDbOptions();
            realDbOptions2.SupportsHistoryMode = true;
            // Copies SqlCap into an array one slot longer and puts "ALTER" last, so a three-entry
            // list becomes four entries with "ALTER" at index 3.
            string[] sqlCap = realDbOptions2.SqlCap;
            string[] array = new string[sqlCap.Length + 1];
            Array.Copy(sqlCap, 0, array, 0, sqlCap.Length);
            array[array.Length - 1] = "ALTER";
            realDbOptions2.SqlCap = array;
            realDbOptions2.IsRealDb = false;

            realDbOptions2.AlterMultiAddColumns = true;
		}

		public override string RebuildSql(SqlStatement stmt)
		{
			// Only an ALTER TABLE whose action is AddColumnAction is rewritten; every other
			// statement goes to the base unchanged. Example: existing columns Offset, Partition
			// and Id plus an added Email give a CREATE TABLE with Id then Email. Offset, Timestamp
			// and Partition are left out of the current list, and the new columns are appended
			// after it.
			if(stmt is SqlAlterTableStatement && ((SqlAlterTableStatement)stmt).GetAlterTableAction() is AddColumnAction)
			{
				AddColumnAction addColumnAction = (AddColumnAction)((SqlAlterTableStatement)stmt).GetAlterTableAction();

				SqlTable t = stmt.GetTable();
				ColumnInfo[] columns = this.GetColumns(t.GetCatalog(), t.GetSchema(), t.GetName(), null);
				SqlCreateTableStatement s = new SqlCreateTableStatement(null);
				s.SetTable(t);
				SqlCollection<SqlColumnDefinition> sqlCollection = new SqlCollection<SqlColumnDefinition>();
				ColumnInfo[] array = columns;
				for (int i = 0; i < array.Length; i++)
				{
					ColumnInfo c = array[i];
					if (!StringHelper.IsKeyMatch(c.GetColumnName(), "Offset") &&
						!StringHelper.IsKeyMatch(c.GetColumnName(), "Timestamp") &&
						!StringHelper.IsKeyMatch(c.GetColumnName(), "Partition"))
                    {
                        SqlColumnDefinition col = ColumnDefinitionFactory.y(c);
                        sqlCollection.Add(col);
                    }
				}

				foreach (SqlColumnDefinition item in addColumnAction.GetColumnDefinitions())
				{
					sqlCollection.Add(item);
				}
				s.SetColumnDefinition(sqlCollection);
				return base.RebuildSql(s);
			}
			return base.RebuildSql(stmt);
		}

		public override string GetDataAccessName()
		{
			return "CDATAKafkaDataAccess";
		}

		public override ResultBuffer TransferRows(IResultSet rs, SqlTable oriTable, LoadOptions _opts)
		{
			LoadOptions ky = _opts.K();
			if (ky.A(1))
			{
				// -9, -33, -5 and -17 are the complements of 8, 32, 4 and 16, so these four lines
				// clear exactly those bits of u and leave all others as they were.
				ky.u &= -9;
				ky.u &= -33;
				ky.u &= -5;
				ky.u &= -17;
				this.LogWithModule(RealDbDataAccess.WarningLogLevel, LogModule.SqlCache.WithConnId(this.GetUserConnectionId()), "The column data type/size/drop/name alteration are disabled.", new object[0]);
			}
			return base.TransferRows(rs, oriTable, ky);
		}
	}
}
