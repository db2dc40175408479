/*
 * Runs INSERT statements by normalizing the target table name and sending the rows through a
 * temp-table writer that reports the affected row count. Prepare calls ApplyPassThrough,
 * OnBeforeExecute and NormalizeStatement in that order, so the cloned parser and the writer exist
 * before OpenResultSet runs. OpenResultSet picks its path by statement type. INSERT with a SELECT
 * loads the query rows, and INSERT with VALUES binds literal rows. CREATE TABLE, DELETE and DROP
 * go straight to the cached data access and report 0 rows, and any other statement is executed as
 * a query.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	// Executor for INSERT statement.
	// The host application will get back the DML affected rows.
	internal sealed class InsertCommand2 : StatementBase
	{
		// Parameter information for ADO.NET query process
		private TempTableWriter writer = null;

		// Assignments based INSERT processor initialization
		public override IDataStatement Prepare()
		{
			ApplyPassThrough();
			OnBeforeExecute();
			NormalizeStatement();
			// OpenResultSet replaces this statement in its fallback branch for statements that are
			// not INSERT, CREATE TABLE, DELETE or DROP.
			CurrentStatement = new DataStatementBase(Connection, new SQLQuery(Parser, 1));
			return null;
		}

		public override void NormalizeStatement()
		{
			// When there is no parsed statement or no table name, the parser and TargetTable stay
			// as they were and writer stays null, so OpenResultSet returns an empty result for an
			// INSERT.
			if (Parser.GetStatement() == null)
			{
				return;
			}
			String tb = Parser.GetStatement().GetTableName();
			if (tb == null)
			{
				return;
			}

			tb = ColumnFactory.NormalizeTableName(tb);
			TargetTable = SqlTable.CreateBuilder(TargetTable.GetCatalog(), TargetTable.GetSchema(), tb).Build();

			// Inserts into LastResultInfo need the bulk rows results table, which is created the
			// first time it is missing.
			if (StringHelper.IsKeyMatch("LastResultInfo", tb))
			{
				BulkRowsTable pr = Connection.GetBulkRowsTable();
				if (!pr.TableExistsByName("LastResultInfo"))
				{
					pr.CreateResultsTable();
				}
			}

			// The parser is cloned before the normalized table is set, and the clone then replaces
			// Parser.
			SqlParser maker = (SqlParser) Parser.Clone();
			maker.GetStatement().SetTable(TargetTable);
			Parser = maker;

			if (Parser.GetInsert() != null)
			{
				// Each INSERT column is added to the batch table in statement order, and
				// converters are prepared against the table metadata; columnsInfo is null when the
				// metadata lookup failed.
				ColumnInfo[] columnsInfo = GetTableColumns();

				SqlCollection<SqlColumn> columns = Parser.GetInsert().GetColumns();
				BatchTable paramNames = Connection.GetCacheManager().GetDataAccess().GetBatchTable(TargetTable, true);
				foreach (SqlColumn column in columns)
				{
					paramNames.AddColumn(column);
				}
				writer = new TempTableWriter(Connection, paramNames);
				writer.PrepareConverters(columns, columnsInfo);
			}
		}

		public override IResultSet OpenResultSet()
		{
			CachedDataAccess dw = Connection.GetCacheManager().GetDataAccess();

			SqlStatement stmt = Parser.GetStatement();
			if (stmt is SqlInsertStatement)
			{
				SqlInsertStatement ist = (SqlInsertStatement) stmt;
				int af;
				// writer is only set when NormalizeStatement found an INSERT part.
				if (writer == null)
				{
					return new ResultSetBuilder(Connection, null).WithEmptyRows().GetResultSet();
				}

				if (ist.GetSelect() != null)
				{
					af = writer.LoadQueryIntoTempTable(ist.GetSelect(), Parameters);
					return new ResultSetBuilder(Connection, null).WithRowCount(af).GetResultSet();
				}
				else
				{
					af = writer.BindRows(ist.GetColumns(), ist.GetValues(), Parameters);
					return new ResultSetBuilder(Connection, null).WithRowCount(af).GetResultSet();
				}
			}
			else if (stmt is SqlCreateTableStatement)
			{
				dw.CreateTable((SqlCreateTableStatement)stmt);
				return new ResultSetBuilder(Connection, null).WithRowCount(0).GetResultSet();
			}
			else if (stmt is SqlDeleteStatement)
			{
				dw.Delete((SqlDeleteStatement)stmt);
				return new ResultSetBuilder(Connection, null).WithRowCount(0).GetResultSet();
			}
			else if (stmt is SqlDropStatement)
			{
				dw.Drop((SqlDropStatement)stmt);
				return new ResultSetBuilder(Connection, null).WithRowCount(0).GetResultSet();
			}
			else
			{
				CurrentStatement = dw.CreateStatement(new SQLQuery(Parser, Attempt, null, null));
				return dw.ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			}
		}

		// Return the column metadata about the supplied table.
		private ColumnInfo[] GetTableColumns()
		{
			string tn = TargetTable.GetName();
			tn = tn != null ? ColumnFactory.NormalizeTableName(tn) : tn;
			// Metadata is read from the cache without input validation or change tracking; any
			// exception is logged and the method returns null instead of failing the insert.
			ConnectionFlags op = new ConnectionFlags();
			op.UseCache = true;
			op.ValidateInput = false;
			op.TrackChanges = false;
			try
			{
				return Connection.GetColumns(TargetTable.GetCatalog(), TargetTable.GetSchema(), tn, op);
			}
			catch (System.Exception e) { Connection.Log(1, LogModule.MetaCache, StringHelper.GetMessage(e)); }
			return null;
		}
	}
}
