/*
 * Connects the shared relational data-access layer to a PostgreSQL server: it builds the
 * connection string, answers metadata requests (catalogs, schemas, procedures, parameters,
 * columns, primary and foreign keys, tables) by querying pg_catalog, information_schema or ADO.NET
 * GetSchema, and maps PostgreSQL type names and schema-table rows to the layer's numeric type
 * codes. OpenConnection must run before the metadata methods, because it sets databaseName, which
 * those methods use as the one catalog, and useKeyedSync, which decides how MergeTable writes
 * rows. Table loads go through CreateTempTable, which clones the source table's structure, and
 * then MergeTable, which sends one combined SQL text to the server.
 */
using System;
using System.Data;
using System.Data.Common;

namespace SqlNormalization
{
	internal class PostgresDataAccess : RealDbDataAccess
	{
		/// <summary>
		/// Takes the base options, stores them in realDbOptions2, names "database" and "server" as
		/// the key properties and marks the options as a real database. Each call replaces the
		/// stored instance with a fresh copy from the base class.
		/// </summary>
		public override EvdeFen.Sql.RealDbOption GetRealDbOptions()
		{
			realDbOptions2 = base.GetRealDbOptions();
			EvdeFen.Sql.RealDbOption options = this.realDbOptions2;
			string[] keyProperties = new string[2];
			keyProperties[0] = "database";
			keyProperties[1] = "server";
			options.KeyProperties = keyProperties;
			this.realDbOptions2.IsRealDb = true;
			return this.realDbOptions2;
		}
		/// <summary>
		/// Parses the statement, lets queryModifier rewrite the parsed form when one is set, then
		/// renders the parser through sqlDialect.Ts. Both branches render the same way, so the
		/// modifier only changes what the parser holds before rendering.
		/// </summary>
		public override string RebuildSql(EvdeFen.Sql.SqlStatement statement)
		{
			EvdeFen.Sql.SqlParser sqlParser = new EvdeFen.Sql.SqlParser(statement);
			bool noModifier = this.queryModifier == null;
			string result;
			if (noModifier)
			{
				result = this.sqlDialect.Ts(sqlParser);
			}
			else
			{
				this.queryModifier.Modify(sqlParser);
				result = this.sqlDialect.Ts(sqlParser);
			}
			return result;
		}
		public override string GetDataAccessName()
		{
			return "OfficialPostgreSQLDataAccess";
		}
		/// <summary>
		/// The connection is bound to one database, so the result always holds exactly one catalog,
		/// named after databaseName as captured in OpenConnection.
		/// </summary>
		public override EvdeFen.Sql.CatalogInfo[] GetCatalogs()
		{
			this.ValidateOpenConnection();
			this.WriteLog("Invoking getCatalogs()", RealDbDataAccess.InfoLogLevel);
			this.WriteLog("Single Catalog:" + this.databaseName, RealDbDataAccess.InfoLogLevel);
			return new EvdeFen.Sql.CatalogInfo[]
			{
				new EvdeFen.Sql.CatalogInfo(this.databaseName, null)
			};
		}
		/// <summary>
		/// Lists every schema visible in information_schema.schemata. The catalog argument is
		/// passed on to ReadSchemas, so filtering by catalog happens on the client side.
		/// </summary>
		public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog)
		{
			this.ValidateOpenConnection();
			this.WriteLog(StringHelper.FormatString("Invoking getSchemas({0})", new string[]
			{
				catalog
			}), RealDbDataAccess.InfoLogLevel);
			return this.ReadSchemas(this.ExecuteSimpleQuery("select catalog_name as TABLE_CATALOG, schema_name as TABLE_SCHEMA from information_schema.schemata", null), catalog);
		}
		public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure)
		{
			this.ValidateOpenConnection();
			this.WriteLog(StringHelper.FormatString("Invoking getProcedures({0}, {1})", new string[]
			{
				catalog,
				schema
			}), RealDbDataAccess.InfoLogLevel);
			// Joins each function in pg_proc to its namespace. pg_description is left-joined so
			// that functions without a comment still appear, with REMARKS null. The catalog column
			// is always NULL and the routine type is always the literal 'Function'.
			string text = "SELECT NULL AS specific_catalog, n.nspname AS specific_schema, p.proname AS specific_name, d.description AS REMARKS, 'Function' AS routine_type  FROM pg_catalog.pg_namespace n, pg_catalog.pg_proc p  LEFT JOIN pg_catalog.pg_description d ON (p.oid=d.objoid)  LEFT JOIN pg_catalog.pg_class c ON (d.classoid=c.oid AND c.relname='pg_proc')  LEFT JOIN pg_catalog.pg_namespace pn ON (c.relnamespace=pn.oid AND pn.nspname='pg_catalog')  WHERE p.pronamespace=n.oid ";
			bool noSchema = string.IsNullOrEmpty(schema);
			if (!noSchema)
			{
				// The schema goes in as an escaped literal under LIKE, so '%' and '_' in the
				// argument act as wildcards. For example, "sal%" matches both "sales" and
				// "salary". Filtering by catalog and procedure name is left to ReadProcedures.
				text = text + " AND n.nspname LIKE '" + this.EscapeSqlString(schema) + "' ";
			}
			text += " ORDER BY specific_schema, specific_name ";
			TableRecord records = this.ExecuteSimpleQuery(text, null);
			return this.ReadProcedures(records, catalog, schema, procedure);
		}
		public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
		{
			this.ValidateOpenConnection();
			this.WriteLog(StringHelper.FormatString("Invoking getProcedureParameters({0}, {1}, {2})", new string[]
			{
				catalog,
				schema,
				procedure
			}), RealDbDataAccess.InfoLogLevel);
			// Reads parameters from information_schema.parameters and left-joins routines to get
			// the routine_name. specific_name itself can carry an overload suffix, which
			// BuildProcedureParameters later uses to tell overloads apart.
			string protocolQuery = "select information_schema.PARAMETERS.ordinal_position as ordinal_position, information_schema.PARAMETERS.specific_catalog as specific_catalog, information_schema.PARAMETERS.specific_schema as specific_schema, information_schema.PARAMETERS.parameter_mode as parameter_mode, information_schema.PARAMETERS.parameter_name as parameter_name, information_schema.PARAMETERS.data_type as data_type, information_schema.routines.routine_name as specific_name from information_schema.PARAMETERS LEFT OUTER JOIN information_schema.routines ON information_schema.PARAMETERS.specific_name = information_schema.routines.specific_name Where information_schema.PARAMETERS.specific_catalog = @catalog";
			EvdeFen.Sql.QueryParameterCollection queryParameterCollection = new EvdeFen.Sql.QueryParameterCollection();
			// The catalog filter is bound to databaseName, not to the catalog argument, so this
			// method only ever reports parameters from the connected database.
			queryParameterCollection.Add(new EvdeFen.Sql.QueryParameter("catalog", this.databaseName));
			bool noSchema = StringHelper.IsNullOrEmpty(schema);
			if (!noSchema)
			{
				// Schema and procedure filters are bound parameters under LIKE, so wildcards in
				// them match patterns. A filter is added only when its argument is non-empty.
				protocolQuery += " AND information_schema.PARAMETERS.specific_schema LIKE @schema ";
				queryParameterCollection.Add(new EvdeFen.Sql.QueryParameter("schema", schema));
			}
			bool noProcedure = StringHelper.IsNullOrEmpty(procedure);
			if (!noProcedure)
			{
				protocolQuery += " AND information_schema.routines.routine_name LIKE @procedure ";
				queryParameterCollection.Add(new EvdeFen.Sql.QueryParameter("procedure", procedure));
			}
			TableRecord records = this.ExecuteSimpleQuery(protocolQuery, queryParameterCollection);
			return this.ReadProcedureParameters(records, catalog, schema, procedure);
		}
		public override EvdeFen.Sql.SpInfo[] GetFunctions(string catalog, string schema, string function)
		{
			return new EvdeFen.Sql.SpInfo[0];
		}
		public override EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function)
		{
			return new EvdeFen.Sql.SpParameterInfo[0];
		}
		/// <summary>
		/// Fetches the primary-key column names first, then reads columns through the provider's
		/// ADO.NET "Columns" schema collection, restricted by catalog, schema and table.
		/// ReadColumns uses the key list to mark key columns.
		/// </summary>
		public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column)
		{
			this.ValidateOpenConnection();
			this.WriteLog(StringHelper.FormatString("Invoking getColumns({0}, {1}, {2})", new string[]
			{
				catalog,
				schema,
				table
			}), RealDbDataAccess.WarningLogLevel);
			ItemCollection<string> pkNames = this.GetPrimaryKeyList(catalog, schema, table);
			TableRecord rs = new TableRecord(this.Connection.GetSchema("Columns", new string[]
			{
				catalog,
				schema,
				table
			}));
			return this.ReadColumns(rs, pkNames, catalog, schema, table);
		}
		public override EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
		{
			this.ValidateOpenConnection();
			this.WriteLog(StringHelper.FormatString("Invoking getPrimaryKeys({0}, {1}, {2})", new string[]
			{
				catalog,
				schema,
				table
			}), RealDbDataAccess.InfoLogLevel);
			// Conditions are gathered separately so that the first one gets " WHERE " and each
			// later one gets " AND ". Schema and table are inserted as escaped literals and
			// compared for exact equality.
			SqlTextBuilder whereClause = new SqlTextBuilder();
			bool noSchema = StringHelper.IsNullOrEmpty(schema);
			if (!noSchema)
			{
				bool hasCondition = whereClause.P() > 0;
				if (hasCondition)
				{
					whereClause.Append(" AND ");
				}
				else
				{
					whereClause.Append(" WHERE ");
				}
				whereClause.Append("n.nspname='").Append(this.EscapeSqlString(schema)).Append("'");
			}
			bool noTable = StringHelper.IsNullOrEmpty(table);
			if (!noTable)
			{
				bool hasCondition = whereClause.P() > 0;
				if (hasCondition)
				{
					whereClause.Append(" AND ");
				}
				else
				{
					whereClause.Append(" WHERE ");
				}
				whereClause.Append("ct.relname='").Append(this.EscapeSqlString(table)).Append("'");
			}
			SqlTextBuilder query = new SqlTextBuilder();
			query.Append("SELECT ");
			query.Append("       result.TABLE_CAT, ");
			query.Append("       result.TABLE_SCHEM, ");
			query.Append("       result.TABLE_NAME, ");
			query.Append("       result.COLUMN_NAME, ");
			query.Append("       result.KEY_SEQ, ");
			query.Append("       result.PK_NAME ");
			query.Append("FROM ");
			query.Append(" (");
			query.Append("SELECT '").Append(this.EscapeSqlString(this.databaseName)).Append("' AS TABLE_CAT, n.nspname AS TABLE_SCHEM, ");
			query.Append("  ct.relname AS TABLE_NAME, a.attname AS COLUMN_NAME, ");
			// information_schema._pg_expandarray turns the index key array into rows of (x, n),
			// where x is the column number and n its position. Expanding the array twice and later
			// requiring A_ATTNUM = KEYS.x keeps only the columns that belong to the primary key,
			// with KEY_SEQ giving their order. For example, PRIMARY KEY (b, a) with a as attnum 1
			// and b as attnum 2 yields b with KEY_SEQ 1 and a with KEY_SEQ 2.
			query.Append("  (information_schema._pg_expandarray(i.indkey)).n AS KEY_SEQ, ci.relname AS PK_NAME, ");
			query.Append("  information_schema._pg_expandarray(i.indkey) AS KEYS, a.attnum AS A_ATTNUM ");
			query.Append("FROM pg_catalog.pg_class ct ");
			query.Append("  JOIN pg_catalog.pg_attribute a ON (ct.oid = a.attrelid) ");
			query.Append("  JOIN pg_catalog.pg_namespace n ON (ct.relnamespace = n.oid) ");
			query.Append("  JOIN pg_catalog.pg_index i ON ( a.attrelid = i.indrelid) ");
			query.Append("  JOIN pg_catalog.pg_class ci ON (ci.oid = i.indexrelid) ");
			query.Append(whereClause);
			// Keeps only primary-key indexes. The outer query then drops the cross-join rows whose
			// attribute is not the expanded key column.
			query.Append(" AND i.indisprimary ");
			query.Append(" ) result ");
			query.Append(" where ");
			query.Append(" result.A_ATTNUM = (result.KEYS).x ");
			query.Append(" ORDER BY result.table_name, result.pk_name, result.key_seq");
			TableRecord rs = this.ExecuteSimpleQuery(query.ToString(), new EvdeFen.Sql.QueryParameterCollection());
			return this.ReadPrimaryKeys(rs, catalog, schema);
		}
		public override EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int keyType)
		{
			this.ValidateOpenConnection();
			this.WriteLog(StringHelper.FormatString("Invoking getForeignKeys({0}, {1}, {2}, {3})", new string[]
			{
				catalog,
				schema,
				table,
				Convert.ToString(keyType)
			}), RealDbDataAccess.InfoLogLevel);
			SqlTextBuilder sb = new SqlTextBuilder();
			// The default of 32 is used when pg_settings returns no row for max_index_keys. The
			// value bounds the generate_series below, which walks every possible key position.
			int maxIndexKeys = 32;
			TableRecord settings = this.ExecuteSimpleQuery("SELECT setting FROM pg_catalog.pg_settings WHERE name='max_index_keys'", new EvdeFen.Sql.QueryParameterCollection());
			bool hasSetting = settings.Read();
			if (hasSetting)
			{
				maxIndexKeys = settings.GetInt("setting");
			}
			// Each row pairs one referenced column with one referencing column of a foreign-key
			// constraint. pos(n) runs from 1 to maxIndexKeys and indexes both confkey and conkey,
			// so a two-column key (a, b) referencing (x, y) gives two rows with KEY_SEQ 1 and 2.
			// Positions past the end of the arrays yield NULL and match nothing. The CASE
			// expressions turn PostgreSQL's single-letter update and delete actions and its
			// deferrable flags into the numeric codes that BuildForeignKeyInfo and ReadForeignKeys
			// read.
			sb.Append("SELECT NULL::text AS PKTABLE_CAT, pkn.nspname AS PKTABLE_SCHEM, pkc.relname AS PKTABLE_NAME, pka.attname AS PKCOLUMN_NAME, NULL::text AS FKTABLE_CAT, fkn.nspname AS FKTABLE_SCHEM, fkc.relname AS FKTABLE_NAME, fka.attname AS FKCOLUMN_NAME, pos.n AS KEY_SEQ, CASE con.confupdtype  WHEN 'c' THEN 0 WHEN 'n' THEN 2 WHEN 'd' THEN 4 WHEN 'r' THEN 1 WHEN 'p' THEN 1 WHEN 'a' THEN 3 ELSE NULL END AS UPDATE_RULE, CASE con.confdeltype  WHEN 'c' THEN 0 WHEN 'n' THEN 2 WHEN 'd' THEN 4 WHEN 'r' THEN 1 WHEN 'p' THEN 1 WHEN 'a' THEN 3 ELSE NULL END AS DELETE_RULE, con.conname AS FK_NAME, pkic.relname AS PK_NAME, CASE  WHEN con.condeferrable AND con.condeferred THEN 5 WHEN con.condeferrable THEN 6 ELSE 7 END AS DEFERRABILITY  FROM  pg_catalog.pg_namespace pkn, pg_catalog.pg_class pkc, pg_catalog.pg_attribute pka,  pg_catalog.pg_namespace fkn, pg_catalog.pg_class fkc, pg_catalog.pg_attribute fka,  pg_catalog.pg_constraint con,  pg_catalog.generate_series(1, ").Append(maxIndexKeys).Append(") pos(n),  pg_catalog.pg_class pkic");
			// On servers where GetServerVersion().f is below 9, the key's index is found through
			// pg_depend, so that table must join the FROM list here. At 9 or above, the
			// constraint's conindid column is used instead (see the clause further down).
			bool condition = this.GetServerVersion().f >= 9;
			if (!condition)
			{
				sb.Append(", pg_catalog.pg_depend dep ");
			}
			sb.Append(" WHERE pkn.oid = pkc.relnamespace AND pkc.oid = pka.attrelid AND pka.attnum = con.confkey[pos.n] AND con.confrelid = pkc.oid  AND fkn.oid = fkc.relnamespace AND fkc.oid = fka.attrelid AND fka.attnum = con.conkey[pos.n] AND con.conrelid = fkc.oid  AND con.contype = 'f' ");
			// At 11 or above, relkind 'I' is accepted as well as 'i', so that indexes on
			// partitioned tables (relkind 'I' in PostgreSQL 11 and later) are also found.
			condition = (this.GetServerVersion().f >= 11);
			if (!condition)
			{
				sb.Append("AND pkic.relkind = 'i' ");
			}
			else
			{
				sb.Append("AND (pkic.relkind = 'i' OR pkic.relkind = 'I')");
			}
			condition = (this.GetServerVersion().f >= 9);
			if (!condition)
			{
				sb.Append(" AND con.oid = dep.objid AND pkic.oid = dep.refobjid AND dep.classid = 'pg_constraint'::regclass::oid AND dep.refclassid = 'pg_class'::regclass::oid ");
			}
			else
			{
				sb.Append(" AND pkic.oid = con.conindid ");
			}
			// When keyType is 2, the schema and table filters apply to the referenced
			// (primary-key) side and rows are ordered by the referencing side. Any other value
			// filters on the referencing (foreign-key) side and orders by the referenced side.
			condition = (keyType != 2);
			if (!condition)
			{
				condition = StringHelper.IsNullOrEmpty(schema);
				if (!condition)
				{
					sb.Append(" AND pkn.nspname = '").Append(this.EscapeSqlString(schema)).Append("'");
				}
				condition = StringHelper.IsNullOrEmpty(table);
				if (!condition)
				{
					sb.Append(" AND pkc.relname = '").Append(this.EscapeSqlString(table)).Append("'");
				}
				sb.Append(" ORDER BY fkn.nspname,fkc.relname,con.conname,pos.n");
			}
			else
			{
				condition = StringHelper.IsNullOrEmpty(schema);
				if (!condition)
				{
					sb.Append(" AND fkn.nspname = '").Append(this.EscapeSqlString(schema)).Append("'");
				}
				condition = StringHelper.IsNullOrEmpty(table);
				if (!condition)
				{
					sb.Append(" AND fkc.relname = '").Append(this.EscapeSqlString(table)).Append("'");
				}
				sb.Append(" ORDER BY pkn.nspname,pkc.relname, con.conname,pos.n");
			}
			TableRecord records = this.ExecuteSimpleQuery(sb.ToString(), new EvdeFen.Sql.QueryParameterCollection());
			return this.ReadForeignKeys(records, catalog, schema);
		}
		protected internal override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, bool isTable)
		{
			// Uses the provider's "Tables" schema collection. The fourth restriction picks "BASE
			// TABLE" or "VIEW" depending on isTable, so one call never mixes tables and views.
			TableRecord rs = new TableRecord(this.Connection.GetSchema("Tables", new string[]
			{
				catalog,
				schema,
				table,
				isTable ? "BASE TABLE" : "VIEW"
			}));
			return this.ReadTables(rs, catalog, schema, isTable);
		}
		/// <summary>
		/// Returns the primary-key column names of one table. With an empty table name it returns
		/// an empty list without touching the connection.
		/// </summary>
		internal override ItemCollection<string> GetPrimaryKeyList(string catalog, string schema, string table)
		{
			this.WriteLog(StringHelper.FormatString("Invoking getPrimaryKeys({0}, {1}, {2})", new string[]
			{
				catalog,
				schema,
				table
			}), RealDbDataAccess.InfoLogLevel);
			ItemCollection<string> keyNames = new ItemCollection<string>();
			bool hasTable = !StringHelper.IsNullOrEmpty(table);
			ItemCollection<string> result;
			if (!hasTable)
			{
				result = keyNames;
			}
			else
			{
				this.ValidateOpenConnection();
				// Uses the same _pg_expandarray technique as GetPrimaryKeys, but with bound
				// parameters. "(n.nspname=@schema or @schema is null)" lets a null schema match
				// the table in any schema.
				string query = "SELECT n.nspname AS TABLE_SCHEM,   ct.relname AS TABLE_NAME, a.attname AS COLUMN_NAME,   (i.keys).n AS KEY_SEQ, ci.relname AS PK_NAME FROM pg_catalog.pg_class ct   JOIN pg_catalog.pg_attribute a ON (ct.oid = a.attrelid)   JOIN pg_catalog.pg_namespace n ON (ct.relnamespace = n.oid)   JOIN (SELECT i.indexrelid, i.indrelid, i.indisprimary,              information_schema._pg_expandarray(i.indkey) AS keys         FROM pg_catalog.pg_index i) i     ON (a.attnum = (i.keys).x AND a.attrelid = i.indrelid)   JOIN pg_catalog.pg_class ci ON (ci.oid = i.indexrelid) WHERE true  AND (n.nspname=@schema or @schema is null)  AND ct.relname = @table  AND i.indisprimary  ORDER BY table_name, pk_name, key_seq";
				TableRecord records = null;
				EvdeFen.Sql.QueryParameterCollection queryParameterCollection = new EvdeFen.Sql.QueryParameterCollection();
				queryParameterCollection.Add(new EvdeFen.Sql.QueryParameter("schema", schema));
				queryParameterCollection.Add(new EvdeFen.Sql.QueryParameter("table", table));
				try
				{
					records = this.ExecuteSimpleQuery(query, queryParameterCollection);
				}
				catch (Exception ex)
				{
					throw new CodedException("GetPrimaryKeysMetaData", ErrorFormatter.K(ex));
				}
				finally
				{
					bool hasRecords = records != null;
					if (hasRecords)
					{
						records.Close();
					}
				}
				result = this.ReadPrimaryKeyNames(records, catalog, schema, table);
			}
			return result;
		}
		/// <summary>
		/// Normalizes the target's catalog, schema and name into a new table reference, then builds
		/// one SQL text and runs it once. When useKeyedSync is set, the text comes from
		/// BuildUpsertSql; otherwise it is an UPDATE followed by an INSERT, both from
		/// BuildUpdateThenInsertSql.
		/// </summary>
		public override void MergeTable(EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, LoadOptions options)
		{
			string text = this.NormalizeIdentifier(target.GetName());
			EvdeFen.Sql.SqlTable normalizedTarget = EvdeFen.Sql.SqlTable.CreateBuilder(this.NormalizeIdentifier(target.GetCatalog()), this.NormalizeIdentifier(target.GetSchema()), text).Build();
			string text2;
			bool keyedSync = this.useKeyedSync;
			if (keyedSync)
			{
				text2 = this.BuildUpsertSql(source, normalizedTarget, options);
			}
			else
			{
				text2 = this.BuildUpdateThenInsertSql(source, normalizedTarget, options);
			}
			this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(text2, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
		}
		/// <summary>
		/// Clones the structure of source into a new table named after the normalized target,
		/// optionally dropping an existing table of that name first. The drop and the create run as
		/// separate statements, in that order. The normalized reference is returned so that callers
		/// use the same name in later MergeTable calls.
		/// </summary>
		public override EvdeFen.Sql.SqlTable CreateTempTable(EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, bool dropExisting, LoadOptions options)
		{
			string text = this.NormalizeIdentifier(target.GetName());
			EvdeFen.Sql.SqlTable sqlTable = EvdeFen.Sql.SqlTable.CreateBuilder(this.NormalizeIdentifier(target.GetCatalog()), this.NormalizeIdentifier(target.GetSchema()), text).Build();
			string arg = this.BuildTableName(sqlTable);
			string text2 = this.BuildTableName(source);
			bool drop = dropExisting;
			if (drop)
			{
				string text3 = StringHelper.FormatString("DROP TABLE IF EXISTS {0};\n", new string[]
				{
					arg
				});
				this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(text3, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
			}
			// In PostgreSQL, LIKE ... INCLUDING ALL copies column definitions together with
			// defaults, constraints, indexes and comments, but not the rows.
			string text4 = StringHelper.FormatString("CREATE TABLE {0} ( LIKE {1} INCLUDING ALL);", new string[]
			{
				arg,
				text2
			});
			this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(text4, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
			return sqlTable;
		}
		public override string GetProviderName()
		{
			return "OfficialPostgreSQL";
		}
		protected internal override ConnectionTypeInfo CreateSqlDialect(string name, string version, KeyedMap<string, string> properties)
		{
			return ConnectionTypeInfo.Q("");
		}
		/// <summary>
		/// The base class opens the connection first. When OpenOnInitialize is set, this then
		/// records the database name that metadata methods and foreign-key rows depend on, and
		/// throws if it is empty. useKeyedSync is also set here, so it keeps its earlier value when
		/// OpenOnInitialize is false.
		/// </summary>
		protected internal override void OpenConnection(bool initialize)
		{
			base.OpenConnection(initialize);
			bool openOnInitialize = this.OpenOnInitialize;
			if (openOnInitialize)
			{
				this.databaseName = this.Connection.Database;
				bool noDatabase = StringHelper.IsNullOrEmpty(this.databaseName);
				if (noDatabase)
				{
					throw this.CreateDataAccessException("The database name is empty.");
				}
				this.useKeyedSync = this.IsServerVersionSupported();
			}
		}
		protected internal override DataAccessOptions2 CreateCapabilities()
		{
			return new DataAccessOptions2(this, true, true);
		}
		/// <summary>
		/// Catalog names always come from the connected database, never from the record, because
		/// the metadata queries above select NULL or a constant for their catalog columns.
		/// </summary>
		protected internal override string GetCatalogName2(TableRecord record)
		{
			return this.databaseName;
		}
		protected internal override string GetSpecificCatalog(TableRecord record)
		{
			return this.databaseName;
		}
		public override void SetCommandTimeout(DbCommand command, int timeout)
		{
			command.CommandTimeout = timeout;
		}
		/// <summary>
		/// Builds a semicolon-separated key=value string from the host, port, database, userid and
		/// password properties. Host and port are required, and a missing or empty value throws a
		/// CodedException. The other three are added only when non-empty. Values are appended as
		/// given, with no quoting. Example: host "db1" and port "5432" give "Host=db1;Port=5432;".
		/// </summary>
		protected internal override string BuildConnectionString(KeyedMap<string, string> properties)
		{
			SqlTextBuilder builder = new SqlTextBuilder();
			string text = properties.v("host");
			bool hasHost = text != null && text.Length > 0;
			if (hasHost)
			{
				builder.Append("Host=").Append(text).Append(";");
			}
			else
			{
				throw new CodedException("PostgreSQL", "You must provide a server to connect.");
			}
			string text2 = properties.v("port");
			bool hasPort = text2 != null && text2.Length > 0;
			if (hasPort)
			{
				builder.Append("Port=").Append(text2).Append(";");
			}
			else
			{
				throw new CodedException("PostgreSQL", "To connect please provide a value for port.");
			}
			string text3 = properties.v("database");
			bool hasDatabase = text3 != null && text3.Length > 0;
			if (hasDatabase)
			{
				builder.Append("Database=").Append(text3).Append(";");
			}
			string text4 = properties.v("userid");
			bool hasUser = text4 != null && text4.Length > 0;
			if (hasUser)
			{
				builder.Append("UserName=").Append(text4).Append(";");
			}
			string text5 = properties.v("password");
			bool hasPassword = text5 != null && text5.Length > 0;
			if (hasPassword)
			{
				builder.Append("Password=").Append(text5).Append(";");
			}
			return builder.ToString();
		}
		protected internal override EvdeFen.Sql.SpParameterInfo CreateSpParameterInfo(TableRecord record, string catalog, string schema, string procedure)
		{
			// ROUTINE_NAME and SPECIFIC_NAME fill in for each other. When only one is present,
			// both end up with the same value, so the name and the specific name are never left
			// empty while either is known.
			string text = record.GetString("ROUTINE_NAME");
			string text2 = record.GetString("SPECIFIC_NAME");
			bool noRoutineName = StringHelper.IsNullOrEmpty(text);
			if (noRoutineName)
			{
				text = text2;
			}
			bool noSpecificName = StringHelper.IsNullOrEmpty(text2);
			if (noSpecificName)
			{
				text2 = text;
			}
			string text3 = record.GetString("specific_schema", schema);
			string text4 = record.GetString("parameter_name");
			int dataType = this.GetDataTypeCodeFromName(record.GetString("data_type"));
			// The size falls back through nested defaults: datetime_precision first, then
			// numeric_precision, then character_maximum_length, and finally 2000. Type code 3 then
			// overrides the size with 1.
			int size = record.GetInt("datetime_precision", record.GetInt("numeric_precision", record.GetInt("character_maximum_length", 2000)));
			bool isBoolean = dataType == 3;
			if (isBoolean)
			{
				size = 1;
			}
			int paramType = this.GetParameterDirection(record.GetString("parameter_mode"));
			int ordinal = record.GetInt("ordinal_position");
			// The parameter's display name has the form [catalog].[schema].[routine].[@parameter],
			// for example "[shop].[public].[add_item].[@qty]".
			string format = "[{0}].[{1}].[{2}].[@{3}]";
			string[] args = new string[]
			{
				catalog,
				text3,
				text,
				text4
			};
			return new EvdeFen.Sql.SpParameterInfo(ordinal, StringHelper.FormatString(format, args), catalog, text3, text, text2, text4, paramType, dataType, size, ColumnSizeCalculator.d(dataType, size), record.GetInt("numeric_scale"), false, false, RealDbDataAccess.GetTypeName(dataType), null, null);
		}
		/// <summary>
		/// Builds one MetaInfo per result column from the reader's schema table. It returns an
		/// empty list when the provider gives no schema table. It assumes that row i of the schema
		/// table describes field i.
		/// </summary>
		protected internal override ItemCollection<EvdeFen.Sql.MetaInfo> ReadMetaInfos(IDataReader reader, EvdeFen.Sql.SqlStatement statement)
		{
			ItemCollection<EvdeFen.Sql.MetaInfo> result_MetaList = new ItemCollection<EvdeFen.Sql.MetaInfo>();
			DataTable schemaTable = reader.GetSchemaTable();
			bool noSchemaTable = schemaTable == null;
			ItemCollection<EvdeFen.Sql.MetaInfo> result;
			if (noSchemaTable)
			{
				result = result_MetaList;
			}
			else
			{
				int fieldCount = reader.FieldCount;
				bool hasDataTypeName = schemaTable.Columns.Contains("DataTypeName");
				for (int i = 0; i < fieldCount; i++)
				{
					DataRow row = schemaTable.Rows[i];
					string catalogName = null;
					// BaseCatalogName is read inside a try block, so a schema table without that
					// column leaves the catalog null instead of failing the whole read.
					try
					{
						catalogName = (row["BaseCatalogName"] as string);
					}
					catch (Exception)
					{
					}
					string schemaName = row["BaseSchemaName"] as string;
					string text = null;
					string text2 = null;
					// The table name and alias from the parsed statement are used only when the
					// statement lists exactly as many columns as the reader returned. A mismatch
					// would pair columns with the wrong tables.
					bool matchesStatement = statement != null && statement.GetColumns() != null && statement.GetColumns().Size() == fieldCount;
					if (matchesStatement)
					{
						EvdeFen.Sql.SqlTable sqlTable = RealDbDataAccess.GetResolvedTable(statement, i);
						bool hasTable = sqlTable != null;
						if (hasTable)
						{
							text = sqlTable.GetName();
							text2 = sqlTable.GetAlias();
						}
					}
					// With no table from the statement, the name comes from BaseTableName, or from
					// TableName if that fails. The alias is then set equal to the name.
					bool noTableName = text == null;
					if (noTableName)
					{
						try
						{
							text = (row["BaseTableName"] as string);
						}
						catch
						{
							try
							{
								text = (row["TableName"] as string);
							}
							catch
							{
							}
						}
						text2 = text;
					}
					string text3 = row["ColumnName"] as string;
					bool isKey = false;
					isKey = ((schemaTable.Columns.IndexOf("IsKey") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsKey"], false) : false);
					int dataType = 16;
					// The type code comes from the column's CLR type when one is given. When the
					// CLR type maps to code 6 and a DataTypeName is present, the database type
					// name wins. With no CLR type, the name is used, and code 16 is the final
					// fallback.
					bool hasDataType = !object.Equals(DBNull.Value, row["DataType"]);
					if (hasDataType)
					{
						Type type = (Type)row["DataType"];
						dataType = this.GetDataTypeCodeFromType(type);
						bool useTypeName = dataType == 6 && hasDataTypeName && !object.Equals(DBNull.Value, row["DataTypeName"]);
						if (useTypeName)
						{
							dataType = this.GetDataTypeCodeFromName((string)row["DataTypeName"]);
						}
					}
					else
					{
						bool noTypeName = !hasDataTypeName || object.Equals(DBNull.Value, row["DataTypeName"]);
						if (noTypeName)
						{
							dataType = 16;
						}
						else
						{
							dataType = this.GetDataTypeCodeFromName((string)row["DataTypeName"]);
						}
					}
					// Code 9 always gets the system type name "UUID", whatever ColumnFactory.c
					// returns.
					string text4 = ColumnFactory.c(dataType);
					bool isUuid = (dataType == 9);
					if (isUuid)
					{
						text4 = "UUID";
					}
					// The extended properties are a flat list of alternating key and value
					// entries: "SystemDataType" followed by its name, then "RealDbExtendDataType"
					// followed by its code as text.
					ItemCollection<string> extendedProperties = new ItemCollection<string>();
					extendedProperties.Add("SystemDataType");
					extendedProperties.Add(text4);
					extendedProperties.Add("RealDbExtendDataType");
					extendedProperties.Add(this.GetRealDbExtendDataType(text4, dataType).ToString());
					// Each optional schema-table column is read only if it exists, with defaults
					// otherwise: the ordinal defaults to the loop index, and sizes default to 0.
					// When IsNullable is missing, nullability defaults to the opposite of isKey.
					result_MetaList.Add(new EvdeFen.Sql.MetaInfo((schemaTable.Columns.IndexOf("Ordinal") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["Ordinal"], i) : i, catalogName, schemaName, text, text2, text3, text3, dataType, 0, (schemaTable.Columns.IndexOf("ColumnSize") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["ColumnSize"], 0) : 0, (schemaTable.Columns.IndexOf("NumericPrecision") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["NumericPrecision"], 0) : 0, (schemaTable.Columns.IndexOf("NumericScale") > -1) ? RealDbDataAccess.ToInt32OrDefault(row["NumericScale"], 0) : 0, false, false, false, (schemaTable.Columns.IndexOf("IsNullable") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsNullable"], !isKey) : (!isKey), (schemaTable.Columns.IndexOf("IsReadOnly") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsReadOnly"], false) : false, isKey, (schemaTable.Columns.IndexOf("IsAutoIncrement") > -1) ? RealDbDataAccess.ToBooleanOrDefault(row["IsAutoIncrement"], false) : false, null, null, extendedProperties));
				}
				result = result_MetaList;
			}
			return result;
		}
		/// <summary>
		/// JSON and JSONB both map to extended code 65538; every other name is handled by the base
		/// class.
		/// </summary>
		protected internal override int GetRealDbExtendDataType(string typeName, int dataType)
		{
			int result;
			bool isJson = StringHelper.IsKeyMatch("JSON", typeName);
			if (isJson)
			{
				result = 65538;
			}
			else
			{
				bool isJsonb = StringHelper.IsKeyMatch("JSONB", typeName);
				if (isJsonb)
				{
					result = 65538;
				}
				else
				{
					result = base.GetRealDbExtendDataType(typeName, dataType);
				}
			}
			return result;
		}
		protected internal override EvdeFen.Sql.ColumnInfo CreateColumnInfo(TableRecord record, ItemCollection<string> keyNames, string catalog, string schema, string table)
		{
			// The base column info is rebuilt with its ordinal lowered by one when that ordinal is
			// positive, for example 3 becomes 2, while 0 stays 0.
			EvdeFen.Sql.ColumnInfo columnInfo = base.CreateColumnInfo(record, keyNames, catalog, schema, table);
			int ordinal = columnInfo.GetOrdinal();
			bool positiveOrdinal = ordinal > 0;
			if (positiveOrdinal)
			{
				ordinal--;
			}
			EvdeFen.Sql.ColumnInfo columnInfo2 = new EvdeFen.Sql.ColumnInfo(ordinal, columnInfo);
			bool isNumeric = StringHelper.IsKeyMatch(record.GetString("data_type"), "numeric");
			bool isMoney = StringHelper.IsKeyMatch(record.GetString("data_type"), "money");
			bool isUuid = StringHelper.IsKeyMatch(record.GetString("data_type"), "uuid");
			bool isBool = StringHelper.IsKeyMatch(record.GetString("data_type"), "bool");
			// isSerial is worked out from column_default against "nextval(". It forces code 7,
			// together with numeric and money columns, and is passed on below as the column's
			// auto-increment flag.
			bool isSerial = StringHelper.QU(record.GetString("column_default"), "nextval(", true);
			string c = columnInfo2.GetDataTypeName();
			// Only numeric, money, serial, uuid and bool columns get a new type code and extended
			// properties. Any other column is returned with the base type and only the ordinal
			// shifted.
			bool notDecimal = !isNumeric && !isMoney && (!isSerial);
			int dataType;
			EvdeFen.Sql.ColumnInfo result;
			if (notDecimal)
			{
				if (isUuid)
				{
					dataType = 9;
				}
				else
				{
					if (isBool)
					{
						dataType = 3;
					}
					else
					{
						result = columnInfo2;
						return result;
					}
				}
			}
			else
			{
				dataType = 7;
			}
			ItemCollection<string> extendedProperties = new ItemCollection<string>();
			extendedProperties.Add("SystemDataType");
			extendedProperties.Add(c);
			extendedProperties.Add("RealDbExtendDataType");
			extendedProperties.Add(this.GetRealDbExtendDataType(c, dataType).ToString());
			// Copies every field of the adjusted column except the type code, the auto-increment
			// flag and the extended properties, which are replaced. The base system type name is
			// kept in the extended properties.
			result = new EvdeFen.Sql.ColumnInfo(columnInfo2.GetOrdinal(), columnInfo2.GetCatalogName(), columnInfo2.GetSchemaName(), columnInfo2.GetTableName(), columnInfo2.GetColumnName(), dataType, 0, columnInfo2.GetColumnSize(), columnInfo2.GetPrecision(), columnInfo2.GetScale(), columnInfo2.GetIsDbGenerated(), columnInfo2.GetIsOwnedByDB(), columnInfo2.GetIsHidden(), columnInfo2.GetIsNullable(), columnInfo2.GetIsReadonly(), columnInfo2.GetIsKey(), isSerial, columnInfo2.GetDescription(), columnInfo2.GetReference(), extendedProperties);
			return result;
		}
		protected internal override EvdeFen.Sql.ForeignKeyInfo BuildForeignKeyInfo(TableRecord record, string catalog, string schema)
		{
			// The query returns NULL for both catalog columns, so the connected database name
			// fills both the primary-key and foreign-key catalogs.
			return new EvdeFen.Sql.ForeignKeyInfo(record.GetShort("KEY_SEQ"), this.databaseName, record.GetString("PKTABLE_SCHEM"), record.GetString("PKTABLE_NAME"), record.GetString("PKCOLUMN_NAME"), this.databaseName, record.GetString("FKTABLE_SCHEM"), record.GetString("FKTABLE_NAME"), record.GetString("FKCOLUMN_NAME"), record.GetString("PK_NAME"), record.GetString("FK_NAME"), record.GetInt("DEFERRABILITY"), null);
		}
		protected internal override string GetIdentityValueSql(string column, string catalog, string schema, string table)
		{
			// Reads the current highest value of the column as the identity value. The column is
			// quoted inside MAX, and the table is built from the given catalog, schema and name.
			return StringHelper.FormatString("SELECT MAX(\"{0}\") AS {1} FROM {2}", new string[]
			{
				column,
				column,
				this.BuildTableName(EvdeFen.Sql.SqlTable.CreateBuilder(catalog, schema, table).Build())
			});
		}
		protected internal override DataAccessBase CreateLogger()
		{
			// The base logger is cast to TableSyncWriter and told not to use a transaction. The
			// cast throws if the base class ever returns another type.
			TableSyncWriter result_Template = (TableSyncWriter)base.CreateLogger();
			result_Template.SetUseTransaction(false);
			return result_Template;
		}
		public override object ConvertValue(object value, int dataType, int size)
		{
			// For code 3, any non-bool value is formatted with the invariant culture, parsed as a
			// decimal and turned into true only if it equals 1. For example, "1.0" becomes true,
			// while 2, "0" and "yes" become false. A null value goes to the base conversion.
			bool isNonBoolBit = dataType == 3 && value != null && !(value is bool);
			object result;
			if (isNonBoolBit)
			{
				decimal number;
				result = decimal.TryParse(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out number) && number == 1;
			}
			else
			{
				result = base.ConvertValue(value, dataType, size);
			}
			return result;
		}
		protected internal override object ReadFieldValue(IDataReader reader, int ordinal, int dataType)
		{
			// Values of code 6 are read through ReadValue with the StoreGmtDateTime setting; every
			// other code goes to the base reader.
			bool notTimestamp = dataType != 6;
			object result;
			if (notTimestamp)
			{
				result = base.ReadFieldValue(reader, ordinal, dataType);
			}
			else
			{
				result = this.ReadValue(reader, ordinal, this.StoreGmtDateTime);
			}
			return result;
		}
		/// <summary>
		/// Type names are tested against int2, int4, int8, float4, float8 and bytea in that order
		/// through StringHelper.Qg. The first match wins, and anything else falls back to the base
		/// mapping.
		/// </summary>
		protected internal override int GetDataTypeCodeFromName(string typeName)
		{
			int result;
			bool isInt2 = StringHelper.Qg(typeName, "int2");
			if (isInt2)
			{
				result = 10;
			}
			else
			{
				bool isInt4 = StringHelper.Qg(typeName, "int4");
				if (isInt4)
				{
					result = 11;
				}
				else
				{
					bool isInt8 = StringHelper.Qg(typeName, "int8");
					if (isInt8)
					{
						result = 12;
					}
					else
					{
						bool isFloat4 = StringHelper.Qg(typeName, "float4");
						if (isFloat4)
						{
							result = 15;
						}
						else
						{
							bool isFloat8 = StringHelper.Qg(typeName, "float8");
							if (isFloat8)
							{
								result = 8;
							}
							else
							{
								bool isBytea = StringHelper.Qg(typeName, "bytea");
								if (isBytea)
								{
									result = 1;
								}
								else
								{
									result = base.GetDataTypeCodeFromName(typeName);
								}
							}
						}
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Returns a fresh list on each call. Some PostgreSQL names, such as text, bytea and float,
		/// appear in more than one entry, each time with different field values.
		/// </summary>
		protected internal override DataTypeList GetDefaultDataTypes()
		{
			return new DataTypeList
			{
				new DataTypeInfo2
				{
					N = "varchar",
					q = 16,
					A = 10485760,
					t = "varchar({0})",
					L = "length",
					f = "VARCHAR",
					v = false,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "text",
					q = 16,
					A = 2147483647,
					t = "text",
					L = null,
					f = "VARCHAR",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "char",
					q = 23,
					A = 10485760,
					t = "char({0})",
					L = "length",
					f = "CHAR",
					v = false,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "text",
					F = 16,
					q = 23,
					A = 2147483647,
					t = "text",
					L = null,
					f = "CHAR",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "boolean",
					q = 3,
					A = 5,
					t = "boolean",
					L = null,
					f = "BIT",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "bytea",
					q = 1,
					A = 2147483647,
					t = "bytea",
					L = null,
					f = "BINARY",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "bytea",
					q = 1,
					A = 2147483647,
					t = "bytea",
					L = null,
					f = "VARBINARY",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "bigint",
					q = 12,
					A = 19,
					t = "bigint",
					L = null,
					f = "BIGINT",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "integer",
					q = 11,
					A = 10,
					t = "integer",
					L = null,
					f = "INTEGER",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "smallint",
					q = 10,
					A = 5,
					t = "smallint",
					L = null,
					f = "SMALLINT",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "float",
					q = 15,
					A = 24,
					t = "float({0})",
					L = "precision",
					f = "FLOAT",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "float",
					q = 8,
					A = 53,
					t = "float",
					L = null,
					f = "DOUBLE",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "decimal",
					q = 7,
					A = 1000,
					t = "decimal({0}, {1})",
					L = "precision, scale",
					f = "DECIMAL",
					v = true,
					u = false,
					p = "0",
					B = "1000",
					j = "1",
					bsm = "1000"
				},
				new DataTypeInfo2
				{
					N = "date",
					q = 5,
					A = 3,
					t = "date",
					L = null,
					f = "DATE",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "time",
					q = 17,
					A = 5,
					t = "time",
					L = null,
					f = "TIME",
					v = true,
					u = true,
					B = null,
					p = null
				},
				new DataTypeInfo2
				{
					N = "timestamp",
					q = 6,
					A = 8,
					t = "timestamp",
					L = null,
					f = "TIMESTAMP",
					v = true,
					u = true,
					B = null,
					p = null
				}
			};
		}
		/// <summary>
		/// Matches the caller's values to the procedure's declared parameters. First it picks one
		/// overload when several share the name. Then it fills in values by position or by name,
		/// and finally it appends the caller's RETURN_VALUE when the metadata declares none.
		/// </summary>
		protected internal override EvdeFen.Sql.QueryParameterCollection BuildProcedureParameters(string procedureName, EvdeFen.Sql.QueryParameterCollection parameters)
		{
			EvdeFen.Sql.SqlTable sqlTable = SqlTableParser.L(new EvdeFen.Sql.SqlTokenizer(procedureName));
			EvdeFen.Sql.SpParameterInfo[] procedureParameters = this.GetProcedureParameters(sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName());
			bool hasParameters = procedureParameters.Length > 0;
			if (hasParameters)
			{
				// When the first entry's specific name differs from its parameter name, the
				// entries are grouped by specific name so that each overload's parameters stay
				// together.
				bool isOverloadList = !StringHelper.IsKeyMatch(procedureParameters[0].GetSpecificName(), procedureParameters[0].GetParameterName());
				if (isOverloadList)
				{
					PropertyBag groups = new PropertyBag();
					for (int i = 0; i < procedureParameters.Length; i++)
					{
						EvdeFen.Sql.SpParameterInfo spParameterInfo = procedureParameters[i];
						bool isNewGroup = !groups.ContainsKey(spParameterInfo.GetSpecificName());
						ItemCollection<EvdeFen.Sql.SpParameterInfo> group;
						if (isNewGroup)
						{
							group = new ItemCollection<EvdeFen.Sql.SpParameterInfo>();
							groups.H(spParameterInfo.GetSpecificName(), group);
						}
						else
						{
							group = (ItemCollection<EvdeFen.Sql.SpParameterInfo>)groups.I(spParameterInfo.GetSpecificName());
						}
						group.Add(spParameterInfo);
					}
					// With more than one group, the first group whose parameter count equals the
					// caller's count is used. For example, f(int) and f(int, text) called with two
					// values picks the second. If no group has that count, a CodedException is
					// thrown.
					bool hasOverloads = (groups.P() > 1);
					if (hasOverloads)
					{
						bool flag = false;
						IValueHolder keys = groups.y();
						while (keys.pr())
						{
							string text = (string)keys.pE();
							ItemCollection<EvdeFen.Sql.SpParameterInfo> group = (ItemCollection<EvdeFen.Sql.SpParameterInfo>)groups.I(text);
							bool countMatches = group.GetCount() == parameters.Size();
							if (countMatches)
							{
								procedureParameters = (EvdeFen.Sql.SpParameterInfo[])group.ToArrayOf(typeof(EvdeFen.Sql.SpParameterInfo));
								flag = true;
								break;
							}
						}
						bool notFound = !flag;
						if (notFound)
						{
							throw new CodedException("RealDbDataAccess", "All columns can not be found in source.");
						}
					}
				}
			}
			// Values are matched by position unless at least one caller parameter has a non-empty
			// name. A single named parameter switches the whole call to matching by name.
			bool positional = true;
			bool hasInput = parameters != null;
			if (hasInput)
			{
				EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.QueryParameter> enumerator = parameters.GetEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						EvdeFen.Sql.QueryParameter current = enumerator.Current;
						bool isNamed = !StringHelper.IsNullOrEmpty(current.GetName());
						if (isNamed)
						{
							positional = false;
							break;
						}
					}
				}
				finally
				{
					bool hasEnumerator = enumerator != null;
					if (hasEnumerator)
					{
						((IDisposable)enumerator).Dispose();
					}
				}
			}
			bool hasReturnValue = false;
			bool anyParameters = procedureParameters.Length > 0;
			if (anyParameters)
			{
				// A leading entry with parameter type 5 is treated as the return value, and it
				// shifts positional matching by one.
				hasReturnValue = (procedureParameters[0].GetParamType() == 5);
			}
			EvdeFen.Sql.QueryParameterCollection queryParameterCollection = new EvdeFen.Sql.QueryParameterCollection();
			for (int j = 0; j < procedureParameters.Length; j++)
			{
				EvdeFen.Sql.SpParameterInfo spParameterInfo = procedureParameters[j];
				object obj = null;
				// Only types 1 and 2 receive caller values. Example with positional values [x, y]
				// and metadata [return, a, b]: j=1 maps to index 0 (x) and j=2 to index 1 (y). An
				// index outside the caller's list gives a null value, not an error.
				bool isInput = spParameterInfo.GetParamType() == 2 || spParameterInfo.GetParamType() == 1;
				if (isInput)
				{
					EvdeFen.Sql.QueryParameter queryParameter;
					if (positional)
					{
						int index = j;
						if (hasReturnValue)
						{
							index = j - 1;
						}
						int count = (parameters == null) ? 0 : parameters.Size();
						queryParameter = ((index >= 0 && index < count) ? parameters.Get(index) : null);
					}
					else
					{
						queryParameter = this.FindQueryParameter(parameters, spParameterInfo.GetParameterName());
					}
					obj = ((queryParameter == null) ? null : queryParameter.GetOriginalValue());
				}
				else
				{
					bool isReturn = spParameterInfo.GetParamType() == 5;
					if (isReturn)
					{
						// A type-5 entry whose ordinal is not 1 is dropped. Other non-input
						// entries stay in the list with a null value, so that output values have
						// somewhere to go.
						bool notFirst = spParameterInfo.GetOrdinal() != 1;
						if (notFirst)
						{
							continue;
						}
					}
				}
				EvdeFen.Sql.QueryParameter queryParameter2 = new EvdeFen.Sql.QueryParameter(spParameterInfo.GetParameterName(), obj);
				queryParameter2.SetDirection(RealDbDataAccess.MapParameterDirection(spParameterInfo.GetParamType()));
				queryParameter2.SetDataType(spParameterInfo.GetDataType());
				queryParameterCollection.Add(queryParameter2);
			}
			// When the metadata has no return value, a caller parameter named RETURN_VALUE is
			// passed through, but only if its direction is 3 or 1.
			bool addReturnValue = !hasReturnValue;
			if (addReturnValue)
			{
				EvdeFen.Sql.QueryParameter queryParameter3 = this.FindQueryParameter(parameters, "RETURN_VALUE");
				bool isOutput = queryParameter3 != null && (queryParameter3.GetDirection() == 3 || queryParameter3.GetDirection() == 1);
				if (isOutput)
				{
					queryParameterCollection.Add(queryParameter3);
				}
			}
			return queryParameterCollection;
		}
		/// <summary>
		/// Collects every column name of the target, together with the indexes of those that
		/// SqlSchemaHelper.IsMergeKeyColumn picks as merge keys. It then passes the target name,
		/// the source name, the columns and the key indexes to sqlDialect.bX, which produces the
		/// statement. The column list comes from the target, so the source must have columns with
		/// the same names.
		/// </summary>
		private string BuildUpsertSql(EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, LoadOptions options)
		{
			EvdeFen.Sql.ColumnInfo[] columns = this.GetColumns(target.GetCatalog(), target.GetSchema(), target.GetName(), null);
			ItemCollection<string> columnNames = new ItemCollection<string>();
			ItemCollection<int> keyIndexList = new ItemCollection<int>();
			int i = 0;
			int count = columns.Length;
			while (i < count)
			{
				EvdeFen.Sql.ColumnInfo columnInfo = columns[i];
				columnNames.Add(columnInfo.GetColumnName());
				bool isKey = SqlSchemaHelper.IsMergeKeyColumn(columnInfo, options);
				if (isKey)
				{
					keyIndexList.Add(i);
				}
				i++;
			}
			int[] array = new int[keyIndexList.GetCount()];
			for (i = 0; i < array.Length; i++)
			{
				array[i] = keyIndexList.ItemAt(i);
			}
			return this.sqlDialect.bX(this.BuildTableName(target), this.BuildTableName(source), columnNames, array);
		}
		/// <summary>
		/// The UPDATE comes first, so it changes only rows that already exist. The INSERT then adds
		/// just the source rows that have no key match in the target. Both run as one text in
		/// MergeTable.
		/// </summary>
		private string BuildUpdateThenInsertSql(EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, LoadOptions options)
		{
			EvdeFen.Sql.ColumnInfo[] columns = this.GetColumns(target.GetCatalog(), target.GetSchema(), target.GetName(), null);
			string text = this.BuildUpdateSql(columns, source, target, options);
			string text2 = this.BuildInsertSql(columns, source, target, options);
			return text + text2;
		}
		/// <summary>
		/// Sets every target column, keys included, from the source row aliased B. Rows are matched
		/// on the merge-key columns, which are joined with AND. Example with key id and column
		/// name: UPDATE t AS A SET "id"=B."id","name"=B."name" FROM s AS B WHERE A."id"=B."id";
		/// </summary>
		private string BuildUpdateSql(EvdeFen.Sql.ColumnInfo[] columns, EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, LoadOptions options)
		{
			SqlTextBuilder update = new SqlTextBuilder();
			SqlTextBuilder condition = new SqlTextBuilder();
			update.Append("UPDATE ").Append(this.BuildTableName(target)).Append(" AS A");
			update.Append(" SET ");
			int count = columns.Length;
			for (int i = 0; i < count; i++)
			{
				EvdeFen.Sql.ColumnInfo columnInfo = columns[i];
				string columnName = columnInfo.GetColumnName();
				bool notFirst = i > 0;
				if (notFirst)
				{
					update.Append(",");
				}
				update.Append(this.QuoteIdentifier(columnName)).Append("=").Append("B.").Append(this.QuoteIdentifier(columnName));
				bool isKey = SqlSchemaHelper.IsMergeKeyColumn(columnInfo, options);
				if (isKey)
				{
					bool hasCondition = condition.P() > 0;
					if (hasCondition)
					{
						condition.Append(" AND ");
					}
					condition.Append("A.").Append(this.QuoteIdentifier(columnName)).Append("=");
					condition.Append("B.").Append(this.QuoteIdentifier(columnName));
				}
			}
			update.Append(" FROM ").Append(this.BuildTableName(source)).Append(" AS B");
			update.Append(" WHERE ").Append(condition.ToString()).Append(";");
			return update.ToString();
		}
		/// <summary>
		/// Copies every column from source to target for each source row that has no target row
		/// with equal merge-key values. The NOT EXISTS subquery reuses the A and B aliases, so the
		/// key condition has the same form as the one in the UPDATE.
		/// </summary>
		private string BuildInsertSql(EvdeFen.Sql.ColumnInfo[] columns, EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, LoadOptions options)
		{
			SqlTextBuilder insert = new SqlTextBuilder();
			SqlTextBuilder select = new SqlTextBuilder();
			SqlTextBuilder condition = new SqlTextBuilder();
			insert.Append("INSERT INTO ").Append(this.BuildTableName(target));
			insert.Append(" (");
			select.Append("SELECT ");
			int count = columns.Length;
			for (int i = 0; i < count; i++)
			{
				EvdeFen.Sql.ColumnInfo columnInfo = columns[i];
				string columnName = columnInfo.GetColumnName();
				bool notFirst = i > 0;
				if (notFirst)
				{
					insert.Append(",");
					select.Append(",");
				}
				insert.Append(this.QuoteIdentifier(columnName));
				select.Append(this.QuoteIdentifier(columnName));
				bool isKey = SqlSchemaHelper.IsMergeKeyColumn(columnInfo, options);
				if (isKey)
				{
					bool hasCondition = condition.P() > 0;
					if (hasCondition)
					{
						condition.Append(" AND ");
					}
					condition.Append("A.").Append(this.QuoteIdentifier(columnName)).Append("=");
					condition.Append("B.").Append(this.QuoteIdentifier(columnName));
				}
			}
			select.Append(" FROM ").Append(this.BuildTableName(source)).Append(" AS B");
			select.Append(" WHERE NOT EXISTS (SELECT 1 FROM ").Append(this.BuildTableName(target)).Append(" AS A WHERE ").Append(condition.ToString()).Append(")");
			insert.Append(") ");
			insert.Append(select.ToString());
			return insert.ToString();
		}
	}
}
