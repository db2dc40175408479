/*
 * Manages bulk-row tables reached through the connection's data access layers: creating, dropping,
 * clearing, inserting into and reading them, plus building the column list of the LastResultInfo
 * table. Each method that takes a table first passes it through ResolveTarget, which picks the
 * data access from a '#' suffix on the name and strips that suffix. When the chosen access is a
 * CachedDataAccess, the work is done directly on its in-memory BatchTable. Otherwise SQL text is
 * built, parsed, turned into a statement on that access and executed, and the result set and
 * statement are closed afterwards. The ResultSetReader returned by OpenReader closes the statement
 * and result set it is given.
 */
using System;
using EvdeFen.Sql;
using System.Data;

namespace SqlNormalization
{
	public class BulkRowsTable
	{
		/// <summary>
		/// Static descriptor for the LastResultInfo table, shared by every instance and used by
		/// CreateResultsTable.
		/// </summary>
		public static SqlTable LastResultTable = SqlTable.CreateBuilder("LastResultInfo").Build();

		/// <summary>
		/// Result column list built lazily by GetResultColumns. Once it is non-null it is returned
		/// as is, so later changes to the provider or options are not picked up unless this is set
		/// back to null.
		/// </summary>
		public ItemCollection<ColumnInfo> Columns;

		/// <summary>
		/// Supplies the logger, the cache accesses, the options and the time formats used by the
		/// operations below.
		/// </summary>
		private DataConnection connection;

		/// <summary>
		/// Result of ResolveTarget: the data access to use and the table with any TEMP or CACHE
		/// suffix removed.
		/// </summary>
		private sealed class TableTarget
		{
			public readonly IDataAccess Access;
			public readonly SqlTable Table;
			public readonly string FullName;

			public TableTarget(IDataAccess access, SqlTable table, string fullName)
			{
				this.Access = access;
				this.Table = table;
				this.FullName = fullName;
			}
		}

		public BulkRowsTable(DataConnection connection)
		{
			this.connection = connection;
		}
		/// <summary>
		/// Builds the list only once. It starts with five fixed LastResultInfo columns at ordinals
		/// 0 to 4, then adds extra columns from the provider extension if there is one, and
		/// otherwise from the ExternalBulkInfoColumns option.
		/// </summary>
		public ItemCollection<ColumnInfo> GetResultColumns()
		{
			if (this.Columns == null)
			{
				this.Columns = new ItemCollection<ColumnInfo>();
				this.Columns.Add(new ColumnInfo(0, null, null, "LastResultInfo", "Success", 3, 1, 1, 0, false, false, false, true, false, false, false, null, null, null));
				this.Columns.Add(new ColumnInfo(1, null, null, "LastResultInfo", "ErrorStatusCode", 16, 10, 10, 0, false, false, false, true, false, false, false, null, null, null));
				this.Columns.Add(new ColumnInfo(2, null, null, "LastResultInfo", "ErrorMessage", 16, 2000, 2000, 0, false, false, false, true, false, false, false, null, null, null));
				this.Columns.Add(new ColumnInfo(3, null, null, "LastResultInfo", "ErrorDescription", 16, 2000, 2000, 0, false, false, false, true, false, false, false, null, null, null));
				this.Columns.Add(new ColumnInfo(4, null, null, "LastResultInfo", "AffectedRows", 11, 10, 11, 0, false, false, false, true, false, false, false, null, null, null));
				ExternalBulkInfoProvider provider = this.connection.GetProviderExtension();
				// When a provider extension exists, it alone supplies the extras. If its
				// GetColumns returns null, no extras are added and the option is not consulted.
				if (provider != null)
				{
					EvdeFen.Sql.ColumnInfo[] array = provider.GetColumns();
					if (array != null)
					{
						EvdeFen.Sql.ColumnInfo[] array2 = array;
						for (int num = 0; num < array2.Length; num++)
						{
							EvdeFen.Sql.ColumnInfo item = array2[num];
							this.Columns.Add(item);
						}
					}
				}
				else
				{
					object obj = this.connection.GetDbOptionValue(DbOptions.ExternalBulkInfoColumns);
					if (obj is EvdeFen.Sql.ColumnInfo[])
					{
						EvdeFen.Sql.ColumnInfo[] array3 = (EvdeFen.Sql.ColumnInfo[])obj;
						EvdeFen.Sql.ColumnInfo[] array4 = array3;
						for (int num2 = 0; num2 < array4.Length; num2++)
						{
							EvdeFen.Sql.ColumnInfo item2 = array4[num2];
							this.Columns.Add(item2);
						}
					}
					else
					{
						// Plain names become columns built with type code 16 and size 255. An
						// option value of any other type adds nothing.
						if (obj is string[])
						{
							string[] array5 = (string[])obj;
							string[] array6 = array5;
							for (int num3 = 0; num3 < array6.Length; num3++)
							{
								string text = array6[num3];
								this.Columns.Add(new ColumnInfo(text, 16, 255));
							}
						}
					}
				}
			}
			return this.Columns;
		}
		/// <summary>
		/// Wraps the name in a SqlTable, so any '#' suffix in it goes through the same
		/// ResolveTarget handling as the SqlTable overloads.
		/// </summary>
		public IDataAccess GetDataAccess(string tableName)
		{
			return this.GetAccess(SqlTable.CreateBuilder(tableName).Build());
		}
		public IDataAccess GetAccess(SqlTable table)
		{
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			IDataAccess result;
			if (target != null)
			{
				result = target.Access;
			}
			else
			{
				result = null;
			}
			return result;
		}
		/// <summary>
		/// Builds a SELECT * over the bracket-quoted resolved name, so a table named 'Orders#TEMP'
		/// queries Orders. The statement is created but not executed here, and the caller must
		/// close it.
		/// </summary>
		public IDataStatement CreateSelectStatement(SqlTable table)
		{
			this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Query data from BulkRows table:" + table.GetFullName());
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			SqlTextBuilder builder = new SqlTextBuilder();
			builder.Append("SELECT * FROM ").Append(BulkRowsTable.GetQuotedName(target));
			SQLQuery sqlquery = new SQLQuery(SqlParser.Parse(builder.ToString()), 1);
			return target.Access.CreateStatement(sqlquery);
		}
		public IPropertyBag[] ReadRowsByName(string tableName)
		{
			return this.ReadRows(SqlTable.CreateBuilder(tableName).Build());
		}
		/// <summary>
		/// Reads rows straight from the in-memory table; the cast requires the resolved access to
		/// be a CachedDataAccess.
		/// </summary>
		public IPropertyBag[] ReadRows(SqlTable table)
		{
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Query data from BulkRows table:" + table.GetFullName());
			CachedDataAccess cache = (CachedDataAccess)target.Access;
			return cache.ReadRows(target.Table);
		}
		/// <summary>
		/// Cached tables are read in memory through CachedRowReader. Any other access gets a SELECT
		/// * whose statement and result set are handed to ResultSetReader, which closes both.
		/// </summary>
		public DataReaderBase OpenReader(SqlTable table)
		{
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			if (target.Access is CachedDataAccess)
			{
				this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Query data from BulkRows table:" + table.GetFullName());
				CachedDataAccess cache = (CachedDataAccess)target.Access;
				return new CachedRowReader(cache.OpenTable(target.Table, false));
			}
			IDataStatement dataStatement = this.CreateSelectStatement(table);
			IDataAccess dataAccess = this.GetAccess(table);
			IResultSet resultSet = dataAccess.ExecuteQuery(dataStatement, null, 0);
			return new ResultSetReader(dataStatement, resultSet);
		}
		/// <summary>
		/// Appends the values as a new row of the in-memory table; no existing row is matched or
		/// changed. The access must implement IBulkTableSource and the table must already exist,
		/// otherwise a BULK driver exception is thrown.
		/// </summary>
		public void UpdateRows(SqlTable table, DataTypeList values)
		{
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			if (!(target.Access is IBulkTableSource))
			{
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.BULK, "Feature is not supported.", new object[0]);
			}
			IBulkTableSource source = (IBulkTableSource)target.Access;
			BatchTable batchTable = source.GetTable(target.Table);
			if (batchTable == null)
			{
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.BULK, "The table [{0}] does not exist.", new object[]
				{
					table.GetName()
				});
			}
			batchTable.AddRow(values);
		}
		public void InsertRows(SqlTable table, IPropertyBag row)
		{
			this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Insert data to BulkRows table:" + table.GetFullName());
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			// In-memory tables take the row by column name without any SQL (see InsertCachedRow).
			if (target.Access is CachedDataAccess)
			{
				this.InsertCachedRow(target, row);
				return;
			}
			EvdeFen.Sql.ColumnInfo[] array;
			try
			{
				// The target's column metadata decides which values are inserted. Any failure
				// while reading it is rethrown as a BULK exception.
				array = target.Access.GetColumns(target.Table.GetCatalog(), target.Table.GetSchema(), target.Table.GetName(), null);
			}
			catch (System.Exception ex)
			{
				throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.BULK);
			}
			// A null or empty column list falls through to the 'Unable to retrieve columns'
			// exception below.
			if (array != null && array.Length > 0)
			{
				SqlTextBuilder columnsText = new SqlTextBuilder();
				SqlTextBuilder valuesText = new SqlTextBuilder();
				QueryParameterCollection queryParameterCollection = new QueryParameterCollection();
				EvdeFen.Sql.ColumnInfo[] array2 = array;
				for (int num = 0; num < array2.Length; num++)
				{
					EvdeFen.Sql.ColumnInfo columnInfo = array2[num];
					if (columnsText.GetLength() > 0)
					{
						columnsText.Append(", ");
						valuesText.Append(", ");
					}
					string columnName = columnInfo.GetColumnName();
					columnsText.Append("[" + columnName + "]");
					// Parameter names are the collection size before each Add, so they run 0, 1, 2
					// and so on. For columns Id and Flag the text becomes INSERT INTO [t] ([Id],
					// [Flag]) VALUES (@0, @1).
					string parameterName = queryParameterCollection.Size() + "";
					valuesText.Append("@" + parameterName);
					int dataType = columnInfo.GetDataType();
					// Each value is looked up in the row by column name and converted by its data
					// type, with the scale passed as 0.
					object value = this.ConvertValue(row.GetValue(columnName), dataType, 0);
					queryParameterCollection.Add(new QueryParameter(parameterName, columnInfo.GetDataType(), value));
				}
				string s = string.Concat(new string[]
				{
					"INSERT INTO ",
					BulkRowsTable.GetQuotedName(target),
					" (",
					columnsText.ToString(),
					") VALUES (",
					valuesText.ToString(),
					")"
				});
				SqlParser sqlParser = SqlParser.Parse(s);
				IDataStatement dataStatement = null;
				IResultSet m = null;
				try
				{
					// Parameters are bound into the parsed SQL, using the connection's time
					// formats, before the statement is created from it.
					ConnectionHelpers.BindStatementParameters(sqlParser, queryParameterCollection, this.connection.GetTimeFormats());
					dataStatement = target.Access.CreateStatement(new SQLQuery(sqlParser, 1));
					m = target.Access.ExecuteQuery(dataStatement, queryParameterCollection, -100);
				}
				catch (System.Exception ex2)
				{
					// Failures are logged and rethrown; the finally block still closes whatever
					// was opened.
					this.connection.GetLogger().Log(3, LogModule.SqlBulk, ErrorFormatter.Format(ex2));
					throw;
				}
				finally
				{
					if (m != null)
					{
						m.Close();
					}
					if (dataStatement != null)
					{
						dataStatement.Close();
					}
				}
				return;
			}
			throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.BULK, "Unable to retrieve columns for table [{0}].", new object[]
			{
				target.Table.GetFullName()
			});
		}
		public void ClearRows(SqlTable table)
		{
			this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Clear data from BulkRows table:" + table.GetFullName());
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			// For in-memory tables, a missing table is silently ignored.
			if (target.Access is CachedDataAccess)
			{
				BatchTable batchTable = ((CachedDataAccess)target.Access).GetTable(target.Table);
				if (batchTable != null)
				{
					batchTable.Clear();
				}
				return;
			}
			string s = "DELETE FROM " + BulkRowsTable.GetQuotedName(target);
			IDataStatement dataStatement = null;
			IResultSet m = null;
			try
			{
				dataStatement = target.Access.CreateStatement(new SQLQuery(SqlParser.Parse(s), 1));
				m = target.Access.ExecuteQuery(dataStatement, null, 0);
			}
			catch (System.Exception ex)
			{
				// Unlike insert, create and drop, a failed DELETE is only logged and not rethrown.
				this.connection.GetLogger().Log(3, LogModule.SqlBulk, ErrorFormatter.Format(ex));
			}
			finally
			{
				if (m != null)
				{
					m.Close();
				}
				if (dataStatement != null)
				{
					dataStatement.Close();
				}
			}
		}
		public void CreateTableByName(string tableName, ColumnInfo[] columns)
		{
			this.CreateTable(SqlTable.CreateBuilder(tableName).Build(), columns);
		}
		public void CreateTable(SqlTable table, ColumnInfo[] columns)
		{
			this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Create BulkRows table:" + table.GetFullName());
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			// An existing table is left unchanged, whatever columns are passed in. The columns
			// array is only read when the table is created.
			if (!ColumnDefinitionFactory.TableExists(target.Access, target.Table))
			{
				SqlCreateTableStatement sqlCreateTableStatement = new SqlCreateTableStatement(null);
				sqlCreateTableStatement.SetTable(target.Table);
				SqlCollection<SqlColumnDefinition> sqlCollection = new SqlCollection<SqlColumnDefinition>();
				ColumnInfo[] array = columns;
				for (int num = 0; num < array.Length; num++)
				{
					ColumnInfo columnInfo = array[num];
					SqlColumnDefinition sqlColumnDefinition = new SqlColumnDefinition();
					sqlColumnDefinition.ColumnName = columnInfo.GetColumnName();
					sqlColumnDefinition.DataType = SqlUtilities.GetSqlType(columnInfo.GetDataType());
					// Size and scale are stored as text, so size 2000 becomes "2000" and scale 0
					// becomes "0".
					sqlColumnDefinition.ColumnSize = string.Concat(columnInfo.GetColumnSize());
					sqlColumnDefinition.Scale = string.Concat(columnInfo.GetScale());
					sqlCollection.Add(sqlColumnDefinition);
				}
				sqlCreateTableStatement.SetColumnDefinition(sqlCollection);
				// The statement object is rendered to SQL text by SqlBuilder and parsed again, so
				// it takes the same CreateStatement and ExecuteQuery path as the hand-built SQL.
				SqlParser sqlParser = SqlParser.Parse(SqlBuilder.CreateBuilder().Build(sqlCreateTableStatement));
				IDataStatement dataStatement = null;
				IResultSet m = null;
				try
				{
					dataStatement = target.Access.CreateStatement(new SQLQuery(sqlParser, 1));
					m = target.Access.ExecuteQuery(dataStatement, null, 0);
				}
				catch (System.Exception ex)
				{
					this.connection.GetLogger().Log(3, LogModule.SqlBulk, ErrorFormatter.Format(ex));
					throw;
				}
				finally
				{
					if (m != null)
					{
						m.Close();
					}
					if (dataStatement != null)
					{
						dataStatement.Close();
					}
				}
			}
		}
		/// <summary>
		/// Uses the cached GetResultColumns list, so the table gets the five fixed columns plus any
		/// provider or option extras. Nothing happens if LastResultInfo already exists.
		/// </summary>
		public void CreateResultsTable()
		{
			this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Create BulkRows Results table.");
			ItemCollection<ColumnInfo> columns = this.GetResultColumns();
			this.CreateTable(BulkRowsTable.LastResultTable, columns.ToArrayOf(typeof(ColumnInfo)));
		}
		/// <summary>
		/// Builds a fresh array on each call: the same five fixed columns as GetResultColumns,
		/// followed by extraColumns in order. A null extraColumns yields only the five, and no
		/// provider or option extras are added.
		/// </summary>
		public ColumnInfo[] BuildResultColumns(ColumnInfo[] extraColumns)
		{
			ItemCollection<ColumnInfo> columns = new ItemCollection<ColumnInfo>();
			columns.Add(new ColumnInfo(0, null, null, "LastResultInfo", "Success", 3, 1, 1, 0, false, false, false, true, false, false, false, null, null, null));
			columns.Add(new ColumnInfo(1, null, null, "LastResultInfo", "ErrorStatusCode", 16, 10, 10, 0, false, false, false, true, false, false, false, null, null, null));
			columns.Add(new ColumnInfo(2, null, null, "LastResultInfo", "ErrorMessage", 16, 2000, 2000, 0, false, false, false, true, false, false, false, null, null, null));
			columns.Add(new ColumnInfo(3, null, null, "LastResultInfo", "ErrorDescription", 16, 2000, 2000, 0, false, false, false, true, false, false, false, null, null, null));
			columns.Add(new ColumnInfo(4, null, null, "LastResultInfo", "AffectedRows", 11, 10, 11, 0, false, false, false, true, false, false, false, null, null, null));
			if (extraColumns != null)
			{
				EvdeFen.Sql.ColumnInfo[] array = extraColumns;
				for (int num = 0; num < array.Length; num++)
				{
					EvdeFen.Sql.ColumnInfo item = array[num];
					columns.Add(item);
				}
			}
			return columns.ToArrayOf(typeof(ColumnInfo));
		}
		/// <summary>
		/// Creates LastResultInfo with these columns unless the table already exists.
		/// </summary>
		public void WriteResultInfo(ColumnInfo[] extraColumns)
		{
			this.CreateTableByName("LastResultInfo", this.BuildResultColumns(extraColumns));
		}
		public bool TableExistsByName(string tableName)
		{
			return this.TableExists(SqlTable.CreateBuilder(tableName).Build());
		}
		/// <summary>
		/// Any column returned means the table exists. A null or empty list, or an exception from
		/// GetColumns, reports false.
		/// </summary>
		public bool TableExists(SqlTable table)
		{
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			EvdeFen.Sql.ColumnInfo[] array;
			try
			{
				array = target.Access.GetColumns(target.Table.GetCatalog(), target.Table.GetSchema(), target.Table.GetName(), null);
			}
			catch (System.Exception)
			{
				return false;
			}
			if (array != null && array.Length > 0)
			{
				return true;
			}
			return false;
		}
		public void DropTable(SqlTable table)
		{
			this.connection.GetLogger().Log(3, LogModule.SqlBulk, "Drop BulkRows table:" + table.GetFullName());
			BulkRowsTable.TableTarget target = this.ResolveTarget(table);
			// For in-memory tables, dropping a missing table does nothing. The SQL path logs
			// failures and rethrows them.
			if (target.Access is CachedDataAccess)
			{
				CachedDataAccess cache = (CachedDataAccess)target.Access;
				BatchTable batchTable = cache.GetTable(target.Table);
				if (batchTable != null)
				{
					cache.DropTable(batchTable);
				}
				return;
			}
			string s = "DROP TABLE " + BulkRowsTable.GetQuotedName(target);
			IResultSet m = null;
			IDataStatement dataStatement = null;
			try
			{
				dataStatement = target.Access.CreateStatement(new SQLQuery(SqlParser.Parse(s), 1));
				m = target.Access.ExecuteQuery(dataStatement, null, 0);
			}
			catch (System.Exception ex)
			{
				this.connection.GetLogger().Log(3, LogModule.SqlBulk, ErrorFormatter.Format(ex));
				throw;
			}
			finally
			{
				if (m != null)
				{
					m.Close();
				}
				if (dataStatement != null)
				{
					dataStatement.Close();
				}
			}
		}
		public void Reset()
		{
		}
		/// <summary>
		/// Splits off the text after the last '#'. A TEMP suffix is removed and the linked cache's
		/// access is used. A CACHE suffix is removed and an access is obtained from
		/// CreateCacheAccess(false). Any other suffix stays in the name. For example,
		/// 'Orders#CACHE' gives Orders on a cache access, 'A#B#TEMP' gives A#B on the linked cache,
		/// and 'Orders#X' stays Orders#X on the linked cache. Catalog and schema are copied across
		/// unchanged.
		/// </summary>
		private BulkRowsTable.TableTarget ResolveTarget(SqlTable table)
		{
			string text = table.GetName();
			int num = text.LastIndexOf("#");
			IDataAccess dataAccess = null;
			if (num > -1)
			{
				string text2 = text.Substring(num + 1);
				if (StringHelper.IsKeyEqual(text2, "TEMP"))
				{
					text = text.Substring(0, num);
				}
				else
				{
					if (StringHelper.IsKeyMatch(text2, "CACHE"))
					{
						dataAccess = this.connection.CreateCacheAccess(false);
						text = text.Substring(0, num);
					}
				}
			}
			if (dataAccess == null)
			{
				dataAccess = this.connection.GetLinkedCache().GetDataAccess();
			}
			SqlTable sqlTable = SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), text).Build();
			string fullName = sqlTable.GetFullName();
			return new BulkRowsTable.TableTarget(dataAccess, sqlTable, fullName);
		}
		/// <summary>
		/// Writes one row into an existing in-memory table and adds any columns the row has that
		/// the table lacks. All names are ensured before the value list is sized, so the list
		/// covers the indexes of new columns. For example, a table with A and B given a row with B
		/// and C gains C, the list is sized to 3, and only B and C are set.
		/// </summary>
		private void InsertCachedRow(BulkRowsTable.TableTarget target, IPropertyBag row)
		{
			IBulkTableSource source = (IBulkTableSource)target.Access;
			BatchTable batchTable = source.GetTable(target.Table);
			if (batchTable == null)
			{
				throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.BULK, "The table [{0}] does not exist.", new object[]
				{
					target.Table.GetName()
				});
			}
			// With a name index, each name maps to the position of its value in the row; otherwise
			// values are fetched by name.
			if (row.HasNameIndex())
			{
				System.Collections.Hashtable hashtable = row.GetNameIndex();
				foreach (object current in hashtable.Keys)
				{
					batchTable.EnsureColumn((string)current);
				}
				DataTypeList values = new DataTypeList(batchTable.GetColumnCount());
				values.SetCount(batchTable.GetColumnCount());
				foreach (object current2 in hashtable.Keys)
				{
					string text = (string)current2;
					int num = batchTable.GetColumnIndex(text);
					string tw = row.GetValue((int)hashtable[current2]);
					values.SetValue(num, tw);
				}
				batchTable.AddRow(values);
				return;
			}
			string[] array = row.GetNames();
			string[] array2 = array;
			for (int num2 = 0; num2 < array2.Length; num2++)
			{
				string name = array2[num2];
				batchTable.EnsureColumn(name);
			}
			DataTypeList rowValues = new DataTypeList(batchTable.GetColumnCount());
			rowValues.SetCount(batchTable.GetColumnCount());
			string[] array3 = array;
			for (int num3 = 0; num3 < array3.Length; num3++)
			{
				string name2 = array3[num3];
				int num = batchTable.GetColumnIndex(name2);
				string tw = row.GetValue(name2);
				rowValues.SetValue(num, tw);
			}
			batchTable.AddRow(rowValues);
		}
		/// <summary>
		/// Full table name delimited with '[' and ']', as used in every generated statement.
		/// </summary>
		private static string GetQuotedName(BulkRowsTable.TableTarget target)
		{
			return target.Table.GetFullName('[', ']');
		}
		/// <summary>
		/// Only type code 3 is converted. "1", or "y", "yes", "true" or "T" in any case, become
		/// true, and every other non-null string, such as "0" or "no", becomes false. Null, and
		/// values of any other type, are returned unchanged.
		/// </summary>
		private object ConvertValue(string value, int dataType, int scale)
		{
			if (dataType == 3 && value != null)
			{
				if (value.Equals("1") || StringSlicer.EqualsIgnoreCase(value, "y") || StringSlicer.EqualsIgnoreCase(value, "yes") || StringSlicer.EqualsIgnoreCase(value, "true") || StringSlicer.EqualsIgnoreCase(value, "T"))
				{
					return true;
				}
				return false;
			}
			return value;
		}
	}
}
