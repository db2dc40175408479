/*
 * Runs DDL for schemas, tables and local views through the data access layer. Each
 * ApplyPassThrough first calls the base version and, when pass-through is allowed, records the DDL
 * kind as a connection permission. The schema and table executors build a statement from the
 * parser and execute it. If ResetSchemaCacheOnDDL is set, they then reset the schema cache. A
 * failed reset is logged rather than thrown, so the DDL result is still returned. CREATE TABLE can
 * instead run a cached schema script when GenerateSchemaFiles is OnCreate.
 */
using System;
using System.Data;
using EvdeFen.Sql;

namespace SqlNormalization
{
	// Executor for CREATE SCHEMA statement.
	// The host application will get back the DDL affected rows.
	internal sealed class CreateSchemaCommand : StatementBase
	{
		public override IResultSet OpenResultSet()
		{
			IDataAccess daowner = this.GetDataAccess();
			SQLQuery query = new SQLQuery(Parser, Attempt, null, null);
			CurrentStatement = CreateStatement2(daowner, query);
			IResultSet rs = this.GetDataAccess().ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			// The DDL has already run here, so a failed cache reset is only logged and the caller
			// still gets rs.
			if (Connection.GetBoolOption(DbOptions.ResetSchemaCacheOnDDL, false))
			{
				try
				{
					ResetSchemaCache();
				}
				catch (System.Exception e)
				{
					Connection.Log(3, LogModule.MetaCache,
						"Resetting cache in CREATE SCHEMA statement is failed. Error: " + StringHelper.GetMessage(e));
				}
			}
			return rs;
		}

		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough)
				SetOption(ConnectionPermissions.Ddl, "CREATE SCHEMA");
		}
	}

	// Executor for DROP SCHEMA statement.
	// The host application will get back the DDL affected rows.
	internal sealed class DropSchemaCommand : StatementBase
	{
		public override IResultSet OpenResultSet()
		{
			IDataAccess daowner = this.GetDataAccess();
			SQLQuery query = new SQLQuery(Parser, Attempt, null, null);
			CurrentStatement = CreateStatement2(daowner, query);
			IResultSet rs = this.GetDataAccess().ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			if (Connection.GetBoolOption(DbOptions.ResetSchemaCacheOnDDL, false))
			{
				try
				{
					ResetSchemaCache();
				}
				catch (System.Exception e)
				{
					Connection.Log(3, LogModule.MetaCache,
						"Resetting cache in DROP SCHEMA statement is failed. Error: " + StringHelper.GetMessage(e));
				}
			}
			return rs;
		}

		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough)
				SetOption(ConnectionPermissions.Ddl, "DROP SCHEMA");
		}
	}

	// Executor for CREATE TABLE statement.
	// The host application will get back the DDL affected rows.
	internal sealed class CreateTableCommand : StatementBase
	{
		/// <summary>
		/// Created on first use by GetCacheStore and reused for the rest of this command's life.
		/// </summary>
		private CacheStore cacheStore = null;

		public override IResultSet OpenResultSet()
		{
			SQLQuery query = new SQLQuery(Parser, Attempt, null, null);
			IResultSet rs = null;
			// generateSchemaFiles is only set in ApplyPassThrough; without that call it stays
			// false and the normal DDL path is used.
			if (generateSchemaFiles)
			{
				rs = CreateFromSchemaScript();
			}
			else
			{
				IDataAccess daowner = this.GetDataAccess();
				CurrentStatement = CreateStatement2(daowner, query);
				rs = this.GetDataAccess().ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			}
			if (Connection.GetBoolOption(DbOptions.ResetSchemaCacheOnDDL, false))
			{
				try
				{
					ResetSchemaCache();
				}
				catch (System.Exception e)
				{
					Connection.Log(3, LogModule.MetaCache,
						"Resetting cache in CREATE TABLE statement is failed. Error: " + StringHelper.GetMessage(e));
				}
			}
			return rs;
		}

		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough)
				SetOption(ConnectionPermissions.Ddl, "CREATE");

			string ot = Connection.GetConnectionProperty("GenerateSchemaFiles");
			bool oA = Connection.GetBoolProperty("_ignore_generateschemafiles", false);
			// Schema script mode needs GenerateSchemaFiles equal to OnCreate, compared
			// case-insensitively, and _ignore_generateschemafiles not set to true.
			generateSchemaFiles = StringHelper.EqualsIgnoreCase("OnCreate", ot) && !oA;
			if (generateSchemaFiles)
			{
				// This permission goes through Connection.SetOption with the SchemaFiles kind,
				// separate from the Ddl permission set above.
				if (AllowPassThrough)
					Connection.SetOption(ConnectionPermissions.SchemaFiles, "CREATE SCHEMA");
			}
		}

		// Create view + MetadataCache + view utilization.
		private IResultSet CreateFromSchemaScript()
		{
			// The parsed CREATE TABLE is handed to the CreateUserTable.rsb script as input values;
			// if the script is not found, nothing runs and a zero row count is still returned.
			SqlCreateTableStatement ct = Parser.GetCreateTable();
			SqlCollection<SqlColumnDefinition> ocd = ct.GetColumnDefinitions();
			CacheStore om = GetCacheStore();
			ObjectDescriptor ot = om.FindScript("CreateUserTable.rsb");
			if (ot != null)
			{
				ResultBatch oM = new ResultBatch();
				IDocumentStore on = om.CreateDocument(null, oM);
				RowSource p = ((IResultSetMeta) on.GetInput()).GetRow();
				SqlTable t = ct.GetTable();

				p.SetValue("CreateNotExist", "" + ct.GetCreateIfNotExists());

				// Catalog and schema fall back to the connection's own names when the statement
				// leaves them empty.
				if (StringHelper.IsNullOrEmpty(t.GetCatalog()))
					p.SetValue("CatalogName", this.Connection.GetCatalogName());
				else
					p.SetValue("CatalogName", t.GetCatalog());
				if (StringHelper.IsNullOrEmpty(t.GetSchema()))
					p.SetValue("SchemaName", this.Connection.GetSchemaName());
				else
					p.SetValue("SchemaName", t.GetSchema());

				p.SetValue("TableName", t.GetName());

				// Every Column...# input uses the same index, so entry i of each list describes
				// column i; a null scale is sent as an empty string.
				for (int i = 0; i < ocd.Size(); i++)
				{
					SqlColumnDefinition cd = ocd.Get(i);
					p.SetIndexedValue("ColumnNames#", cd.ColumnName, i);
					p.SetIndexedValue("ColumnDataTypes#", cd.DataType, i);
					p.SetIndexedValue("ColumnSizes#", cd.ColumnSize, i);
					p.SetIndexedValue("ColumnScales#", cd.Scale == null ? "" : cd.Scale, i);
					p.SetIndexedValue("ColumnIsKeys#", "" + cd.IsKey, i);
					p.SetIndexedValue("ColumnIsNulls#", "" + cd.IsNullable, i);
					p.SetIndexedValue("ColumnDefaults#", cd.DefaultValue, i);
					p.SetIndexedValue("ColumnAutoIncrements#", cd.AutoIncrement, i);
				}
				p.SetValue("location", this.Connection.GetLocation());
				om.Execute(on, ot);

				ItemCollection<IPropertyBag> pp = oM.TakeResults();
				int oN = 0;
				if (pp.GetCount() > 0)
				{
					// AffectedTables is read from the first result row and defaults to 0; only a
					// positive count invalidates the cached metadata for the table.
					oN = StringHelper.ToInt(pp.ItemAt(0).GetValue("AffectedTables"), 0);
				}
				if (oN > 0)
				{
					this.Connection.InvalidateTable(t.GetCatalog(), t.GetSchema(), t.GetName());
				}
			}

			// The script path always reports 0 affected rows.
			return new ResultSetBuilder(this.Connection, null).WithRowCount(0).GetResultSet();
		}

		private CacheStore GetCacheStore()
		{
			if (cacheStore == null)
			{
				cacheStore = new CacheStore(Session, this.GetDataAccess());
			}
			return cacheStore;
		}

		private bool generateSchemaFiles = false;
	}

	// Executor for DROP TABLE statement.
	// The host application will get back the DDL affected rows.
	internal sealed class DropTableCommand : StatementBase
	{
		public override IResultSet OpenResultSet()
		{
			SQLQuery query = new SQLQuery(Parser, Attempt, null, null);
			IDataAccess daowner = this.GetDataAccess();
			CurrentStatement = CreateStatement2(daowner, query);
			IResultSet rs = daowner.ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			if (Connection.GetBoolOption(DbOptions.ResetSchemaCacheOnDDL, false))
			{
				try
				{
					ResetSchemaCache();
				}
				catch (System.Exception e)
				{
					Connection.Log(3, LogModule.MetaCache,
						"Resetting cache in DROP TABLE statement is failed. Error: " + StringHelper.GetMessage(e));
				}
			}
			return rs;
		}

		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough)
				SetOption(ConnectionPermissions.Ddl, "DROP");
		}
	}

	// Executor for ALTER TABLE statement.
	// The host application will get back the DDL affected rows.
	internal sealed class AlterTableCommand : StatementBase
	{
		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough)
				SetOption(ConnectionPermissions.Ddl, "ALTER");
		}

		public override IResultSet OpenResultSet()
		{
			SQLQuery query = new SQLQuery(Parser, Attempt, null, null);
			IDataAccess daowner = this.GetDataAccess();
			CurrentStatement = CreateStatement2(daowner, query);
			IResultSet rs = daowner.ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
			if (Connection.GetBoolOption(DbOptions.ResetSchemaCacheOnDDL, false))
			{
				try
				{
					ResetSchemaCache();
				}
				catch (System.Exception e)
				{
					Connection.Log(3, LogModule.MetaCache,
						"Resetting cache in ALTER TABLE statement is failed. Error: " + StringHelper.GetMessage(e));
				}
			}
			return rs;
		}
	}

	// Executor for CREATE VIEW, ALTER VIEW, DROP VIEW statement.
	// The host application needs to be called back with notification set.
	internal sealed class LocalViewCommand : StatementBase
	{
		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();

			if (AllowPassThrough)
			{
				// vt stays Unknown when the parser holds no view statement, or a DROP whose target
				// is not LOCAL VIEW, and the permission is still set with that value.
				String vt = "Unknown";
				if (Parser.GetCreateView() != null)
				{
					vt = "CREATE LOCAL VIEW";
				}
				else if (Parser.GetAlterView() != null)
				{
					vt = "ALTER LOCAL VIEW";
				}
				else if (Parser.GetDrop() != null)
				{
					SqlDropStatement ds = Parser.GetDrop();
					if (StringHelper.IsKeyMatch(ds.DropTargetType(), "LOCAL VIEW"))
					{
						vt = "DROP LOCAL VIEW";
					}
				}
				Connection.SetOption(ConnectionPermissions.LocalView, vt);
			}
		}

		public override IResultSet OpenResultSet()
		{
			SQLQuery query = new SQLQuery(Parser, Attempt, null, null);

			IDataAccess daowner = this.GetDataAccess();

			// The statement comes from daowner.CreateStatement rather than CreateStatement2, and
			// no schema cache reset follows.
			CurrentStatement = daowner.CreateStatement(query);

			return daowner.ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
		}
	}
}
