/*
 * Acts as a data-access link in a chain that either hands each call to a next link or, when there
 * is none, serves the call from a single delimited text file. Metadata, transaction and isolation
 * calls are forwarded when a next link exists and otherwise return empty arrays or fixed defaults.
 * ExecuteQuery never consults the next link: it parses the statement and then writes a header line
 * for create table, appends a parameter row for insert, reads the file back for select, or hands
 * the path to a helper for drop. Connect must run before any query because it resolves the file
 * path and the delimiter that every read and write uses. All writes go through one lazily opened
 * writer per instance, guarded by a lock shared by every instance, and Disconnect releases that
 * writer.
 */
using System;
using System.Transactions;
using System.Collections;
using System.Security;
using System.IO;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class CsvDataAccess : IDataAccess
	{
		/// <summary>
		/// next may be null, and a null next is what switches most methods from forwarding to their
		/// own file-based or default behaviour.
		/// </summary>
		public CsvDataAccess(IDataAccess next)
		{
			_next = next;
		}

		public void SetSettings(ConnectionBase conn)
		{
			_conn = conn;
		}

		public void SetFilePath(string filePath)
		{
			_sql = filePath;
		}

		/// <summary>
		/// With no next link the connection reports auto-commit as on, and SetAutoCommit and the
		/// transaction methods below do nothing.
		/// </summary>
		public bool GetAutoCommit()
		{
			if (_next != null)
			{
				return _next.GetAutoCommit();
			}
			return true;
		}

		public void SetAutoCommit(bool autoCommit)
		{
			if (_next != null)
			{
				_next.SetAutoCommit(autoCommit);
			}
		}

		public void BeginTransaction()
		{
			if (_next != null)
			{
				_next.BeginTransaction();
			}
		}

		public void CommitTransaction()
		{
			if (_next != null)
			{
				_next.CommitTransaction();
			}
		}

		public void RollbackTransaction()
		{
			if (_next != null)
			{
				_next.RollbackTransaction();
			}
		}

		/// <summary>
		/// Without a next link the isolation level is reported as 0, and SetIsolationLevel is
		/// ignored.
		/// </summary>
		public int GetIsolationLevel()
		{
			if (_next != null)
			{
				return _next.GetIsolationLevel();
			}
			return 0;
		}

		public void SetIsolationLevel(int isolationLevel)
		{
			if (_next != null)
			{
				_next.SetIsolationLevel(isolationLevel);
			}
		}

		public void Reset()
		{
		}

		public CatalogInfo[] GetCatalogs()
		{
			if (_next != null)
			{
				return _next.GetCatalogs();
			}
			return new CatalogInfo[0];
		}

		public SchemaInfo[] GetSchemas(string catalog)
		{
			if (_next != null)
			{
				return _next.GetSchemas(catalog);
			}
			return new SchemaInfo[0];
		}

		public TableInfo[] GetTables(string catalog, string schema, string table, string[] tableTypes)
		{
			if (_next != null)
			{
				return _next.GetTables(catalog, schema, table, tableTypes);
			}
			return new TableInfo[0];
		}

		public ColumnInfo[] GetColumns(string catalog, string schema, string tableName, string columnName)
		{
			if (_next != null)
			{
				return _next.GetColumns(catalog, schema, tableName, columnName);
			}
			// With no next link, columns come only from the first line of the file: the header is
			// split on the delimiter and each field becomes one column in header order, so a
			// header "id,name" gives columns 0 and 1.
			ByteStream stream = (ByteStream)TextProcessor.u(FileUtilityProvider.F, _sql, 2);
			TextReader reader = new StreamReader((Stream)stream);
			string line, dbHeader;
			string[] dbHeader_Splitted;
			ColumnInfo[] columns;
			try
			{
				line = reader.ReadLine();

				dbHeader = line;
				dbHeader_Splitted = StringHelper.SplitList(dbHeader, this._delimiter);
				columns = new ColumnInfo[dbHeader_Splitted.Length];
				for (int i = 0; i < dbHeader_Splitted.Length; ++i)
				{
					// The same header text is passed twice and the remaining arguments are fixed,
					// so every column gets identical type and size settings whatever the file
					// holds.
					columns[i] = new ColumnInfo(i, null, null, null, null, dbHeader_Splitted[i], dbHeader_Splitted[i], 16, 16, 255, 0, 0, false, false, false, false, false, false, false, null, null, (Hashtable)null);
				}
			}
			finally
			{
				// Any error from closing the reader is swallowed so that it cannot replace an
				// exception already raised while reading the header.
				try
				{
					if (reader != null)
						reader.Close();
				}
				catch (Exception)
				{

				}
			}

			return columns;
		}

		public PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
		{
			if (_next != null)
			{
				return _next.GetPrimaryKeys(catalog, schema, table);
			}
			return new PrimaryKeyInfo[0];
		}

		public ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int direction)
		{
			if (_next != null)
			{
				return _next.GetForeignKeys(catalog, schema, table, direction);
			}
			return new ForeignKeyInfo[0];
		}

		public IndexInfo[] GetIndexes(string catalog, string schema, string table)
		{
			if (_next != null)
			{
				return _next.GetIndexes(catalog, schema, table);
			}
			return new IndexInfo[0];
		}

		public SpInfo[] GetProcedures(string catalog, string schema, string procedure)
		{
			if (_next != null)
			{
				return _next.GetProcedures(catalog, schema, procedure);
			}
			return new SpInfo[0];
		}

		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
		{
			if (_next != null)
			{
				return _next.GetProcedureParameters(catalog, schema, procedure);
			}
			return new SpParameterInfo[0];
		}

		public SpInfo[] GetFunctions(string catalog, string schema, string function)
		{
			if (_next != null)
			{
				return _next.GetFunctions(catalog, schema, function);
			}
			return new SpInfo[0];
		}

		public SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function)
		{
			if (_next != null)
			{
				return _next.GetFunctionParameters(catalog, schema, function);
			}
			return new SpParameterInfo[0];
		}

		public IDataStatement CreateStatement(SQLQuery query)
		{
			IDataStatement ret = null;

			if (_next != null)
			{
				ret = _next.CreateStatement(query);
			}
			// A next link may return null, and in that case a plain statement is built here from
			// this connection and the query.
			if (ret == null)
			{
				ret = new DataStatementBase(_conn, query);
			}
			return ret;
		}

		public PreparedResult PrepareQuery(IDataStatement queryStatement)
		{
			PreparedResult ret;
			// The statement is saved only when there is no next link, so with a next link
			// _prepared_stmt stays null and an insert is written only when parameters are passed.
			if (_next != null)
			{
				ret = _next.PrepareQuery(queryStatement);
			}
			else
			{
				_prepared_stmt = queryStatement;
				ret = null;
			}
			return ret;
		}

		public IResultSet ExecuteQuery(IDataStatement queryStatement, QueryParameterCollection parameters, int maxRows)
		{
			SQLQuery query = queryStatement.GetQuery();
			// A statement saved by PrepareQuery is used only when that same statement is executed,
			// so an insert runs with the prepared text and these parameters.
			SqlParser sqlparser = _prepared_stmt != queryStatement ? query.GetQuery() : _prepared_stmt.GetQuery().GetQuery();

			IResultSet ret;

			// Only one branch runs, in the order create, insert, select, drop; a select on
			// sys_sqlinfo and any other statement fall through to the row-count result.
			if (sqlparser.GetCreateTable() != null)
			{
				ExecuteCreateTable(sqlparser.GetCreateTable());
			}
			else if (sqlparser.GetInsert() != null)
			{
                // An insert writes its parameters as a row, whether it was prepared or executed
                // directly with parameters.
                if (_prepared_stmt != null || parameters != null)
                {
                    m_PreparedInsert(parameters);
                }
            }
			else if (sqlparser.GetSelect() != null && !StringHelper.IsKeyMatch(sqlparser.GetSelect().GetTableName(), "sys_sqlinfo"))
			{
				return ExecuteSelect();
			}
			else if (sqlparser.GetDrop() != null)
			{
				ExecuteDrop(_sql);
			}

			// Every path except a real select returns a row count of 1, even when the create did
			// nothing or the insert was skipped.
			ret = new ResultSetBuilder(_conn, null).WithRowCount(1).GetResultSet();
			return ret;
		}

		public void TestConnection()
		{
		}

		/// <summary>
		/// The file path is taken from SetFilePath if set, else from the filename property, else
		/// from _connection.
		/// </summary>
		public void Connect()
		{
			if (StringHelper.IsNullOrEmpty(_sql))
			{
				_sql = _conn.GetConnectionProperty("filename");
			}
			if (StringHelper.IsNullOrEmpty(_sql))
			{
				_sql = _conn.GetConnectionProperty("_connection");
			}
			// OutputBom defaults to true, so files are written with a UTF-8 byte order mark unless
			// the property turns it off.
			_hasBom = _conn.GetBoolProperty("OutputBom", true);
			string delimiter = _conn.GetConnectionProperty("delimiter");
			// A missing or empty delimiter property falls back to a comma.
			if (StringHelper.IsNullOrEmpty(delimiter))
			{
				delimiter = ",";
			}
			if (StringSlicer.O(delimiter, "tab"))
			{
				delimiter = "\t";
			}
			if (StringSlicer.O(delimiter, "semicolon"))
			{
				delimiter = ";";
			}
			if (StringSlicer.O(delimiter, "comma"))
			{
				delimiter = ",";
			}
            this._delimiter = delimiter;
		}

		public void Disconnect()
		{
			CloseStreamWriter();
		}

		public IDataAccess GetNext()
		{
			return _next;
		}

		public void CancelQuery(IDataStatement queryStatement)
		{
		}

		private void ExecuteCreateTable(SqlCreateTableStatement createTableStatement)
		{
			// If the file already exists it is never rewritten. An error is raised only when the
			// statement lacks the if-not-exists flag, and with that flag the create does
			// nothing.
			if (StringHelper.W(_sql))
			{
				if (!createTableStatement.GetCreateIfNotExists())
				{
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.QUERY_ENGINE, "csv", new object[] { "Table already exists" });
				}
			}
			else
			{
				// Only the column names are kept; each definition's type and constraints are not
				// written to the file.
				SqlCollection<SqlColumnDefinition> cols = createTableStatement.GetColumnDefinitions();
				DataTypeList headerList = new DataTypeList();
				for (int i = 0; i < cols.Size(); ++i)
				{
					SqlColumnDefinition col = cols.Get(i);
					headerList.Add(col.ColumnName);
				}

				DataTypeList linesSoFar = new DataTypeList();
				linesSoFar.Add(headerList);
				string tmpFormatLine = StringHelper.UU(linesSoFar, this._delimiter, false);
				// The header is written without flushing, so it can stay buffered until a later
				// insert flushes the writer or Disconnect closes it.
				WriteString(tmpFormatLine, false);
            }
		}

		private int m_PreparedInsert(QueryParameterCollection param)
		{
			// A null collection counts as zero parameters and still produces a write, built from
			// an empty row list.
			int numberOfParam = param == null ? 0 : param.Size();
			DataTypeList insertList = new DataTypeList();
			for (int i = 0; i < numberOfParam; ++i)
			{
				// Values are written in parameter order, so the row lines up with the header only
				// when parameters follow the column order.
				insertList.Add(param.Get(i).GetOriginalValue());
			}

			DataTypeList linesSoFar = new DataTypeList();
			linesSoFar.Add(insertList);

			string tmpFormatLine = StringHelper.UU(linesSoFar, this._delimiter, false);
			WriteString(tmpFormatLine, true);

			// The return value is always 1, and ExecuteQuery ignores it.
			return 1;
		}
		
		private IResultSet ExecuteSelect()
		{
			ByteStream stream = (ByteStream)TextProcessor.u(FileUtilityProvider.F, _sql, 2);
			TextReader reader = new StreamReader((Stream)stream);
			MetaInfo[] mi;
			ItemList2<DataTypeList> dataSet;
			string dbHeader;
			string[] dbHeader_Splitted;
			try
			{
				// ReadLine consumes the header, so the Read loop below starts at the first data
				// line and the header never appears among the rows.
				dbHeader = reader.ReadLine();
				dbHeader_Splitted = StringHelper.SplitList(dbHeader, this._delimiter);

				mi = new MetaInfo[dbHeader_Splitted.Length];
				for (int i = 0; i < dbHeader_Splitted.Length; ++i)
				{
					mi[i] = new MetaInfo(i, null, null, null, null, dbHeader_Splitted[i], dbHeader_Splitted[i], 16, 16, 255, 0, 0, false, false, false, false, false, false, false, null, null, null);
				}
				RowCollector parser = new RowCollector();
				CsvWriter csvReader = new CsvWriter(parser, this._delimiter, default(yu.CsvQuoteStyle));
				char[] cbuf = new char[4096];
				int len;
				// The rest of the file is pushed into the parser in chunks of up to 4096
				// characters, so rows that span a chunk boundary must be joined by the parser
				// itself.
				while ((len = reader.Read(cbuf, 0, 4096)) > 0)
				{
					csvReader.bw(cbuf, 0, len);
				}
				// The rows are taken from the collector before csvReader.C() is called.
				dataSet = parser.GetRows();
				csvReader.C();
			}
			finally
			{
				try
				{
					if (reader != null)
						reader.Close();
				}
				catch (Exception)
				{

				}
			}

			return new ResultSetBuilder(this._conn, null).WithColumns(mi, dataSet).GetResultSet();
		}

		private void ExecuteDrop(String filepath)
		{
			// The lock is static, so a drop waits for any write running on another instance.
			lock (syncObject)
			{
				if (StringHelper.W(filepath))
				{
					StringHelper.ft(filepath);
				}
			}
		}

		private void OpenStreamWriter(string filepath, bool hasBom)
		{
			lock (syncObject)
			{
				if (tw == null)
				{
					ByteStream stream = (ByteStream)TextProcessor.S(FileUtilityProvider.F, filepath, 2, true);
					Encoding encoding;
					// Encoding.UTF8 emits a byte order mark at the start of the stream, while
					// UTF8Encoding(false) writes none.
					if (hasBom)
					{
						encoding = Encoding.UTF8;
					}
					else
					{
						encoding = new UTF8Encoding(false);
					}
					tw = new StreamWriter((Stream)stream, encoding);
				}
			}
		}

		private void WriteString(string line, bool flush)
		{
			lock (syncObject)
			{
				// The lock can be taken again by the same thread, so calling OpenStreamWriter,
				// which locks syncObject again, does not deadlock here.
				if (tw == null)
				{
					OpenStreamWriter(_sql, _hasBom);
				}
				if (line != null)
				{
					tw.Write(line);
					// Only inserts ask for a flush, so each appended row reaches the stream at
					// once.
					if (flush)
					{
						tw.Flush();
					}
				}
			}
		}

		private void CloseStreamWriter()
		{
			lock (syncObject)
			{
				if (tw != null)
				{
					tw.Close();
				}
				// The writer is cleared even when it was never opened, so the next write opens a
				// fresh one.
				tw = null;
			}
		}

		/// <summary>
		/// Static and shared by every instance, while the writer tw belongs to each instance.
		/// </summary>
		private static object syncObject = new object();

		private ConnectionBase _conn;

		private IDataAccess _next;

		private IDataStatement _prepared_stmt;

		/// <summary>
		/// Holds the file path set by SetFilePath or Connect, and is used by every read, write and
		/// drop.
		/// </summary>
		private string _sql;

		private string _delimiter;

		/// <summary>
		/// Set in Connect and read only when the writer is first opened, so a later change does not
		/// affect a writer that is already open.
		/// </summary>
		private bool _hasBom;

		private static byte[] bom = new byte[]
		{
			239,
			187,
			191
		};

		private KeyedMap<string, BatchTable> _batchTables = new KeyedMap<string, BatchTable>();

		private TextWriter tw = null;
	}
}
