/*
 * Runs one parsed query against a cache-level data access and writes the outcome into a document
 * store. Subclasses decide in HandleResults whether rows or an affected-row count are written.
 * Execute fixes the order: Initialize, then OnPrepare, then PrepareLocalTables, which issues
 * CREATE TABLE statements built from the source connection's column metadata, and finally the
 * query itself. Failures are converted by DriverErrors into CORE-source exceptions. Result sets
 * and statements are closed in finally blocks, with any close errors ignored.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
    internal abstract class QueryExecutorBase : AuthRequest
	{
		protected internal IDocumentStore Context;
		protected internal DataConnection Connection;
		protected internal SqlParser Query;
		protected internal QueryParameterCollection Parameters;
		protected internal IDataAccess DataAccess;
		protected internal ScriptedDataAccess ColumnReader;

		protected internal abstract void HandleResults(IResultSet rs);

		/// <summary>
		/// Non-virtual and always returns null.
		/// </summary>
		public string GetCommandName()
		{
			return null;
		}

		public void Execute(IDocumentStore ad)
		{
			Initialize(ad);
			OnPrepare();
			PrepareLocalTables();

			IDataStatement ds = null;
			IResultSet rs = null;
			try
			{
				SQLQuery q = new SQLQuery(Query, 1);
				ds = DataAccess.CreateStatement(q);
				rs = DataAccess.ExecuteQuery(ds, Parameters, 0);
				HandleResults(rs);
			}
			catch (Exception e)
			{
				throw DriverErrors.ToOmExceptionFromSource(e, ErrorSource.CORE);
			}
			finally
			{
				// The result set is closed before the statement that produced it.
				if (rs != null)
				{
					try
					{
                        rs.Close();
                    }
					catch (Exception e)
					{ }
				}
				if (ds != null)
				{
					try
					{
						ds.Close();
					}
					catch (Exception e)
					{ }
				}
			}
		}

		protected internal virtual void OnPrepare()
		{
		}

		/// <summary>
		/// The values for "connection", "query" and "parameters" are cast outside the try. A wrong
		/// type throws InvalidCastException unconverted; only CreateCacheAccess errors are
		/// converted.
		/// </summary>
		protected internal void Initialize(IDocumentStore ad)
		{
			Context = ad;
			Connection = (DataConnection)ad.jo("connection");
			Query = (SqlParser)ad.jo("query");

			Parameters = (QueryParameterCollection)ad.jo("parameters");
			ColumnReader = new ScriptedDataAccess(Connection, null);
			try
			{
				DataAccess = Connection.CreateCacheAccess(false);
			}
			catch (Exception e)
			{
				throw DriverErrors.ToOmExceptionFromSource(e, ErrorSource.CORE);
			}
		}

		/// <summary>
		/// Needs Query, DataAccess and ColumnReader from Initialize. A SELECT prepares each of its
		/// tables; any other statement prepares only its single target table.
		/// </summary>
		protected internal void PrepareLocalTables()
		{
			SqlStatement stmt = Query.GetStatement();

			if (stmt is SqlSelectStatement)
			{
				SqlCollection<SqlTable> tables = ((SqlSelectStatement)stmt).GetTables();
				foreach (SqlTable table in tables)
				{
					CreateTable(table);
				}
			}
			else
			{
				CreateTable(stmt.GetTable());
			}
		}

		protected internal void BuildRows(IResultSet rs)
		{
			// A null result or null metadata writes nothing.
			if (rs == null)
				return;

			ColumnInfo[] infoList = rs.GetMetadata();
			if (infoList == null)
			{
				return;
			}
			PropertyBag columnMap = new PropertyBag();
			for (int j = 0; j < infoList.Length; j++)
			{
				ColumnInfo info = infoList[j];
				// Every column must have a non-null alias, or ToLower throws.
				string colName = info.GetColumnAlias().ToLower();
				columnMap.H(colName, j);
			}

			IPropertyBag dt = Context.Np();
			dt.ja(true);

			while (rs.Next())
			{
				DataTypeList row = new DataTypeList(columnMap.P());
				row.c(columnMap.P());
				dt.jj(columnMap);
				for (int j = 0; j < infoList.Length; j++)
				{
					// Each value is cast to string, so a non-string value here throws
					// InvalidCastException and surfaces through Execute's catch.
					string buff = (string)rs.GetValue(j, 16);
					row.n(j, buff);
				}
				dt.jU(row);
				Context.Na();
			}
		}

		protected internal void ReportAffectedRows(IResultSet rs)
		{
			if (rs == null)
				return;

			int affectedRows = rs.GetRowsAffected();
			// The count is written as a decimal string, for example 3 rows gives "3".
			Context.XN("@affectedrows", "" + affectedRows);
			Context.Na();
		}

		private void CreateTable(SqlTable table)
        {

			// Nothing is created when ColumnDefinitionFactory.S returns true for this table.
			if (ColumnDefinitionFactory.S(DataAccess, table))
				return;

			IDataStatement ds = null;
			IResultSet rs = null;
			try
			{
				// Columns are read for the table name within the connection's current catalog and
				// schema, then the generated SQL is reparsed before running. Its result set is
				// closed unread.
				ColumnInfo[] ud = ColumnReader.GetColumns(Connection.GetCatalogName(),
												 Connection.GetSchemaName(),
												 table.GetName(),
												 null);
				string sql = CreateSql(table, ud);

				SqlParser parser = SqlParser.Parse(sql);
				ds = DataAccess.CreateStatement(new SQLQuery(parser, 1));
				rs = DataAccess.ExecuteQuery(ds, null, 0);
			}
			catch (Exception e)
			{
				throw DriverErrors.ToOmExceptionFromSource(e, ErrorSource.CORE);
			}
			finally
			{
				if (rs != null)
				{
					try
					{
						rs.Close();
					}
					catch (Exception e)
					{ }
				}
				if (ds != null)
				{
					try
					{
						ds.Close();
					}
					catch (Exception e)
					{ }
				}
			}
		}

        /// <summary>
        /// 作成対象テーブルのカラムからtableのSQLクエリを作成する
        /// </summary>
        /// <param name="table">対象元テーブル</param>
        /// <param name="columnInfos">カラム情報</param>
        /// <returns></returns>
		private static string CreateSql(SqlTable table, ColumnInfo[] columnInfos)
        {

			SqlBuilder b = SqlBuilder.CreateBuilder();
			b.SetCreateStatement(new SqlCreateTableStatement(null));
			b.SetTable(table);
			SqlCollection<SqlColumnDefinition> columns = new SqlCollection<SqlColumnDefinition>();
			for (int i = 0; i < columnInfos.Length; i++)
			{
				ColumnInfo info = columnInfos[i];
				SqlColumnDefinition column = new SqlColumnDefinition();
				column.ColumnName = info.GetColumnName();
				// Size and scale are stored as decimal strings, for example size 10 and scale 2
				// become "10" and "2". Column order follows columnInfos.
				column.ColumnSize = "" + info.GetColumnSize();
				column.Scale = "" + info.GetScale();
                column.DataType = SqlUtilities.GetSqlType(info.GetDataType());
				column.IsKey = info.GetIsKey();
				column.IsNullable = info.GetIsNullable();
				columns.Add(column);
			}
			b.SetCreateColumns(columns);
			return b.Build();
		}

	}
}
