/*
 * Builds the result of a meta query against a connection. NormalizeStatement checks that the query
 * parses as a SELECT, creates and caches a DirectMetaExecutor or CatalogMetaExecutor depending on
 * Connection.pw().B(), and stores the text returned by its rT call in metaQuery. OpenResultSet
 * branches on the same condition: it either hands that text to a ConnectionInfoQuery, or builds
 * seven helper tables in a separate data access object and runs the text against them. The helper
 * tables are filled from the connection's table, column, procedure and foreign-key listings, and
 * rows are linked by bracketed ids from Combine. Every INSERT is generated from the column
 * definition arrays with positional @pN placeholders, and NormalizeStatement must run before
 * OpenResultSet because both paths read metaQuery.
 */
using System;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization {
    // Schema provider that implements the system tables
	class MetaSchemaQuery : StatementBase {
		// Base name of each table
		// Used to create temporary tables and for mapping queries to tables
		private static string SYS_TABLES =             "asys_tables";
		private static string SYS_TABLECOLUMNS =       "asys_tablecolumns";
		private static string SYS_CONSTRAINTS =        "asys_constraints";
		private static string SYS_CONSTRAINTCOLUMNS =  "asys_constraintcolumns";
		private static string SYS_PROCEDURES =         "asys_procedures";
		private static string SYS_PROCEDURE_PARAMETERS = "asys_procedureparameters";
		private static string SYS_FOREIGNKEYS = "asys_foreignkeys";

		// Parameter types used for the inserted values
		private const int VARCHAR_TYPE = 16;
		/// <summary>
		/// Each inserted value is given one of these two codes as its type; ConvertDataType maps 16
		/// to "varchar" and 11 to "int", which matches the VARCHAR and INTEGER column definitions
		/// below.
		/// </summary>
		private const int INTEGER_TYPE = 11;

		// List of tables
		protected internal static string[] MetaTableNames = new string[] {
			SYS_TABLES,
			SYS_TABLECOLUMNS,
			SYS_PROCEDURES,
			SYS_PROCEDURE_PARAMETERS,
			SYS_CONSTRAINTS,
			SYS_CONSTRAINTCOLUMNS,
			SYS_FOREIGNKEYS
		};

		// Table definitions
		private static readonly SqlColumnDefinition[] constraintcolumn_columns = new SqlColumnDefinition[] {
			new_column("Id",            "VARCHAR", false, 200),
			new_column("ConstraintId",  "VARCHAR", false, 200),
			new_column("ColumnId",      "VARCHAR", false, 200)
		};
		private static readonly SqlColumnDefinition[] constraint_columns = new SqlColumnDefinition[] {
			new_column("Id",              "VARCHAR", false, 200),
			new_column("TableName",       "VARCHAR", false, 200),
			new_column("ConstraintName",  "VARCHAR", false, 200),
			new_column("ConstraintType",  "VARCHAR",  false,  40)
		};
		/// <summary>
		/// Ordinal and Scale are INTEGER columns but pass a size of 200, so new_column sets a
		/// ColumnSize on them.
		/// </summary>
		private static readonly SqlColumnDefinition[] procedureparameters_columns = new SqlColumnDefinition[] {
			new_column("Id",              "VARCHAR", false, 200),
			new_column("ParentId",        "VARCHAR", false, 200),
			new_column("CatalogName",     "VARCHAR", false, 200),
			new_column("SchemaName",      "VARCHAR", false, 200),
			new_column("ProcedureName",   "VARCHAR", false, 200),
			new_column("ParameterName",   "VARCHAR", false, 200),
			new_column("Ordinal",       "INTEGER", false, 200),
			new_column("Direction",       "VARCHAR", false,  10),
			new_column("DataType",        "VARCHAR", false, 200),
			new_column("Scale",         "INTEGER", false, 200)
		};
		/// <summary>
		/// The Id is the bracketed catalog, schema and procedure name, and the parameter rows point
		/// back to it through their ParentId.
		/// </summary>
		private static readonly SqlColumnDefinition[] procedure_columns = new SqlColumnDefinition[] {
			new_column("Id",              "VARCHAR", false, 200),
			new_column("CatalogName",     "VARCHAR", false, 200),
			new_column("SchemaName",      "VARCHAR", false, 200),
			new_column("ProcedureName",   "VARCHAR", false, 200),
			new_column("ProcedureType",   "VARCHAR", false, 200)
		};
		/// <summary>
		/// Entries with size 0 get no ColumnSize from new_column, so the INTEGER columns of this
		/// table are created without a size. ParentId holds the Id of the owning row in the tables
		/// table.
		/// </summary>
		private static readonly SqlColumnDefinition[] tablecolumn_columns = new SqlColumnDefinition[] {
			new_column("Id",            "VARCHAR", false, 200),
			new_column("ParentId",      "VARCHAR", false, 200),
			new_column("CatalogName",   "VARCHAR", false, 200),
			new_column("SchemaName",    "VARCHAR", false, 200),
			new_column("ColumnName",    "VARCHAR", false, 200),
			new_column("Ordinal",     "INTEGER", false, 0),
			new_column("IsNullable",  "INTEGER", false, 0),
			new_column("DataType",      "VARCHAR", false, 200),
			new_column("IsDbGenerated", "INTEGER", false, 0),
			new_column("IsOwnedByDB",   "INTEGER", false, 0),
			new_column("Scale",       "INTEGER", false, 0)
		};
		/// <summary>
		/// Id is Combine(catalog, schema, table), the same value that the column and constraint
		/// rows use as their parent or table reference.
		/// </summary>
		private static readonly SqlColumnDefinition[] table_columns = new SqlColumnDefinition[] {
			new_column("Id",          "VARCHAR", false, 200),
			new_column("TableName",   "VARCHAR", false, 200),
			new_column("TableType",   "VARCHAR", false, 200),
			new_column("CatalogName", "VARCHAR", false, 200),
			new_column("SchemaName",  "VARCHAR", false, 200)
		};
		/// <summary>
		/// ToColumnId and FromColumnId use the same bracketed four-part form as the Id column of
		/// the table-columns table.
		/// </summary>
		private static readonly SqlColumnDefinition[] foreignkeys_columns = new SqlColumnDefinition[] {
			new_column("Id",            "VARCHAR", false, 200),
			new_column("ToColumnId",    "VARCHAR", false, 200),
			new_column("FromColumnId",  "VARCHAR", false, 200),
			new_column("ConstraintId",  "VARCHAR", false, 200),
			new_column("Ordinal",       "INTEGER", false, 200)
		};

        // Meta executor, created on first use
        private IMetaExecutor sysT = null;
        
		// Metaquery
		private string metaQuery = null;

		/// <summary>
		/// Validates the meta query and prepares metaQuery for OpenResultSet. A query that does not
		/// yield a SELECT fails here with a driver exception, before any executor is created.
		/// </summary>
		public override void NormalizeStatement() {
			base.NormalizeStatement();

			// Fail if the query is invalid
			string q = Parser.GetMetaQuery().GetQuery();
			// SqlParser.Parse is used only as a check; the unparsed text q is what gets passed on
			// to the executor.
			SqlParser select = SqlParser.Parse(q);
			if (select.GetSelect() == null) {
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CommandDriver, "The '{0}' is invalid meta query.", new object[] { Parser.GetMetaQuery().GetQuery() });
			}

			// The executor is created on the first call only. Later calls reuse it even if the
			// pw().B() result has changed since then.
			if (sysT == null) {
				if (base.Connection.pw().B()) {
					sysT = new DirectMetaExecutor(base.Connection);
				} else {
					sysT = new CatalogMetaExecutor(base.Connection);
				}
			}
			// metaQuery is what both OpenResultSet paths execute. It stays null until this line
			// has run.
			this.metaQuery = sysT.rT(q);
		}

		/// <summary>
		/// Uses the same pw().B() test as the executor choice in NormalizeStatement, so the reader
		/// path pairs with DirectMetaExecutor and the table path pairs with CatalogMetaExecutor.
		/// </summary>
		public override IResultSet OpenResultSet() {
			if (this.Connection.pw().B()) {
				return ExecuteOnReader();
			} else {
				return ExecuteOnMetaTables();
			}
		}

		// method to create the meta tables and run the meta query
		private IResultSet ExecuteOnMetaTables() {
        	// When this returns null, nothing is created or queried, and the method falls through
        	// to the empty result set at the end.
        	IRealDbDataAccess da = this.Connection.wo().e().B(); // meta database

			try {
			    // create and populate metatables
			    if (da != null) {
			        // Function rebuilds the helper tables only when IsValid reports false, so
			        // later queries reuse the rows already inserted.
			        Function(da);
			    }
				if (da != null) {
					// The statement is kept in CurrentStatement and runs metaQuery with the
					// statement's Parameters, attempt 1.
					CurrentStatement = da.CreateStatement(new SQLQuery(new SqlParser(this.metaQuery, null, StatementType.SELECT), 1, null));
					CurrentStatement.SetQueryPassThrough(true);
					return da.ExecuteQuery(CurrentStatement, Parameters, 0);
				}
			} catch (Exception) {
				// drop any tables that may have been created
				for (int i = 0; i < MetaTableNames.Length; i++) {
					// DropTable swallows its own errors, so every helper table name is tried even
					// if the failure came before that table was created. The original exception is
					// then rethrown with its stack trace intact.
					DropTable(da, MetaTableNames[i]);
				}
				if (da != null) {
					da.Disconnect();
				}
				throw;  // then re-throw the exception after dropping the tables
			}
			// Reached only when da is null. It returns a result set with zero columns instead of
			// null.
			return new ResultSetBuilder(base.Connection, null).WithColumns(new ColumnInfo[0], new ItemList2<DataTypeList>()).GetResultSet();
		}

        /// <summary>
        /// Parses metaQuery again and runs it through a ConnectionInfoQuery bound to this
        /// connection. No helper tables are involved on this path.
        /// </summary>
        private IResultSet ExecuteOnReader() {
        	var parser = SqlParser.Parse(metaQuery);

			var reader = new ConnectionInfoQuery();
			reader.SetConnection(this.Connection);     // connect that reader to the driver
			reader.Parser = parser;  // give it the statement
			reader.Attempt = 1;

    		// pass the request to the metadata reader for execution
			return reader.Execute(this.Parameters);
		}

		// method to populate the built in system tables
		void Function(IRealDbDataAccess db) {
			// The steps run in a fixed order. Tables must be created before any insert, tables and
			// columns come before procedures, and foreign keys come last.
			if (IsValid(db) == false) {
				// populate meta tables
				CreateMetaTables(db);                                               // create metatables
				Function_SYS_TABLES(db);                                            // create and populate table and column information

				// create and populate procedure information
				var procedures = Connection.K(null, null, null);
				// procedures.v() is used as the entry count. Each procedure's parameters are
				// fetched with its own catalog, schema and name, then inserted together with the
				// procedure row.
				for (int i = 0; i < procedures.v(); i++) {
					string procedureName = procedures.ProcedureNameAt(i);
					string catalogName   = procedures.CatalogNameAt(i);
					string schemaName    = procedures.SchemaNameAt(i);
					var parameters = Connection.m(catalogName, schemaName, procedureName);
					InsertProcedureMetadata(db, catalogName, schemaName, procedureName, parameters);
				}

				// Foreign keys are read through a separate meta query on the connection, not
				// through the lists used above.
				Function_SYS_FOREIGNKEYS(db);
			}
		}

		// is the metadata still valid (ie. tables exist)?
		bool IsValid(IRealDbDataAccess db) {
			// True only when ColumnDefinitionFactory.S returns true for both the tables table and
			// the table-columns table. If either gives false, all seven tables are recreated,
			// including the procedure and foreign-key ones.
			return (ColumnDefinitionFactory.S(db, SqlTable.CreateBuilder(SYS_TABLES).Build()) && ColumnDefinitionFactory.S(db, SqlTable.CreateBuilder(SYS_TABLECOLUMNS).Build()));
		}

		// create meta tables
		void CreateMetaTables(IRealDbDataAccess db) {
			// Creates all seven tables from their definition arrays. This is the same set of names
			// that ExecuteOnMetaTables drops on failure.
			CreateMetaTable(db, Table(SYS_TABLES),               table_columns);
			CreateMetaTable(db, Table(SYS_TABLECOLUMNS),         tablecolumn_columns);
			CreateMetaTable(db, Table(SYS_PROCEDURES),           procedure_columns);
			CreateMetaTable(db, Table(SYS_PROCEDURE_PARAMETERS), procedureparameters_columns);
			CreateMetaTable(db, Table(SYS_CONSTRAINTS),          constraint_columns);
			CreateMetaTable(db, Table(SYS_CONSTRAINTCOLUMNS),    constraintcolumn_columns);
			CreateMetaTable(db, Table(SYS_FOREIGNKEYS),          foreignkeys_columns);
		}

		/// <summary>
		/// Runs DROP TABLE first when ColumnDefinitionFactory.S is true for the table, so the
		/// CREATE below starts from an empty table. The CREATE statement is built with a null
		/// dialect and lists the columns in array order.
		/// </summary>
		private void CreateMetaTable(IRealDbDataAccess db, SqlTable table, SqlColumnDefinition[] columns) {
			// drop it if exists
			if (ColumnDefinitionFactory.S(db, table)) {
				Run(db, "DROP TABLE " + ToString(table), null);
			}

			// create it
			SqlCreateTableStatement create_table = new SqlCreateTableStatement((Dialect)null);
			create_table.SetTable(table);
			SqlCollection<SqlColumnDefinition> def = new SqlCollection<SqlColumnDefinition>();
			for (int i = 0; i < columns.Length; i++) {
				def.Add(columns[i]);
			}
			create_table.SetColumnDefinition(def);
			var sb = SqlBuilder.CreateBuilder();
			sb.SetStatement(create_table);
			Run(db, sb.Build(), null);
		}

		// create and populate table and column information
		private void Function_SYS_TABLES(IRealDbDataAccess db) {
			// The pseudo columns are fetched once and shared by every table's column lookup in
			// both loops.
			var pseudoColumns = Connection.CB();
			var p = new ExecutionFlags();
			p.TrimValues = false;
			p.EnableStreaming = Connection.Dh(DbOptions.ExpandCatalogSchemas, true); // load tables from all stored catalogs and schemas
			p.LogQueries = Connection.Dh(DbOptions.SortTables, true);          // sort the tables alphabetically
			// Regular tables are processed first, then the list from Connection.c. Each table gets
			// the same column lookup and the same insert path.
			var tables = Connection.t(null, null, null, p);

			for (int i = 0; i < tables.Length; i++) {
				var tableName   = tables[i].GetTableName();
				var catalogName = tables[i].GetCatalogName();
				var schemaName  = tables[i].GetSchemaName();
				var tableType   = tables[i].GetTableType();

				// get the columns info
				var columnFlags = new ConnectionFlags();
				columnFlags.UseCache = true;
				columnFlags.ValidateInput = false;
				columnFlags.TrackChanges = true;
				columnFlags.LogErrors = Connection.Dj("ShowAPICallColumn", false);
				// The column list comes from Connection.n for this table and is then narrowed with
				// v(tableName, false, pseudoColumns); it is the source for every column and key
				// row of the table.
				var columns = new ColumnCollection(Connection.n(catalogName, schemaName, tableName, columnFlags)).v(tableName, false, pseudoColumns);
				Function_SYS_TABLECOLUMNS(db, catalogName, schemaName, tableName, tableType, columns);
			}

			// temporary tables
			var p2 = new ExecutionFlags();
			p2.TrimValues = false;
			p2.EnableStreaming = Connection.Dh(DbOptions.ExpandCatalogSchemas, true); // load tables from all stored catalogs and schemas
			p2.LogQueries = Connection.Dh(DbOptions.SortTables, true);           // sort the tables alphabetically
			// This second listing is handled exactly like the first one, with its own flags built
			// from the same options.
			var tempTables = Connection.c(null, null, null, p2);

			for (int i = 0; i < tempTables.Length; i++) {
				var tableName   = tempTables[i].GetTableName();
				var catalogName = tempTables[i].GetCatalogName();
				var schemaName  = tempTables[i].GetSchemaName();
				var tableType   = tempTables[i].GetTableType();

				// get the columns info
				var columnFlags = new ConnectionFlags();
				columnFlags.UseCache = true;
				columnFlags.ValidateInput = false;
				columnFlags.TrackChanges = true;
				columnFlags.LogErrors = Connection.Dj("ShowAPICallColumn", false);
				var columns = new ColumnCollection(Connection.n(catalogName, schemaName, tableName, columnFlags)).v(tableName, false, pseudoColumns);
				Function_SYS_TABLECOLUMNS(db, catalogName, schemaName, tableName, tableType, columns);
			}
		}

		// create and populate table column information
		private void Function_SYS_TABLECOLUMNS(IRealDbDataAccess db, string catalogName, string schemaName, string tableName, string tableType, ColumnCollection columns) {
			// Writes the table row, then one row per column, then the key constraints. The column
			// and constraint rows refer back to the table row through the bracketed id.
			PopulateColumns(db, catalogName, schemaName, tableName, tableType); // add the table to the list

			// populate columns
			for (int i = 0; i < columns.GetCount(); i++) {
				PopulateColumn(db, tableName, columns, i);
			}

			// populate constraints
			PopulateConstraintColumns(db, tableName, columns);
		}

		/// <summary>
		/// Each column for which IsKeyAt is true gets a separate PRIMARY KEY constraint row and one
		/// constraint-column row. A two-column key therefore yields two constraints, one per
		/// column.
		/// </summary>
		private void PopulateConstraintColumns(IRealDbDataAccess db, string tableName, ColumnCollection columns) {
			StringBuilder se = new StringBuilder();
			for (int i = 0; i < columns.GetCount(); i++) {
				if (columns.IsKeyAt(i)) {
					string sql = CreateInsert(Table(SYS_CONSTRAINTS), get_columns(constraint_columns));
					var p = new QueryParameterCollection();

					// The builder is reused across iterations, so its length is reset before each
					// id is built.
					se.Length = 0;
					// For example, catalog "db", schema "dbo", table "T" and column "Id" give
					// "pk_db_dbo_T_Id". A null part adds nothing, so a missing catalog gives
					// "pk__dbo_T_Id".
					se.Append("pk_").Append(columns.CatalogNameAt(i)).Append("_").Append(columns.SchemaNameAt(i)).Append("_").Append(columns.TableNameAt(i)).Append("_").Append(columns.ColumnNameAt(i));
					string id = se.ToString();
					p.Add(new QueryParameter("p0", VARCHAR_TYPE, id));
					// TableName gets the bracketed three-part table id, not the plain name, so it
					// matches the Id in the tables table.
					p.Add(new QueryParameter("p1", VARCHAR_TYPE, Combine(new string[] { columns.CatalogNameAt(i), columns.SchemaNameAt(i), columns.TableNameAt(i) })));
					p.Add(new QueryParameter("p2", VARCHAR_TYPE, id));
					p.Add(new QueryParameter("p3", VARCHAR_TYPE, "PRIMARY KEY"));
					Run(db, sql, p);

					p.Clear();
					sql = CreateInsert(Table(SYS_CONSTRAINTCOLUMNS), get_columns(constraintcolumn_columns));
					// Id and ConstraintId both take the pk_ id, and ColumnId is the four-part id
					// that matches the column's row in the table-columns table.
					p.Add(new QueryParameter("p0", VARCHAR_TYPE, id));
					p.Add(new QueryParameter("p1", VARCHAR_TYPE, id));
					p.Add(new QueryParameter("p2", VARCHAR_TYPE, Combine(new string[] { columns.CatalogNameAt(i), columns.SchemaNameAt(i), columns.TableNameAt(i), columns.ColumnNameAt(i) })));
					Run(db, sql, p);
				}
			}
		}

		// Ordinal, DataType, IsNullable, IsDbGenerated
		private void PopulateColumn(IRealDbDataAccess db, string tableName, ColumnCollection columns, int ordinal) {
			string sql = CreateInsert(Table(SYS_TABLECOLUMNS), get_columns(tablecolumn_columns));

			// dataType is the value returned by AddItem for this column. It feeds ColumnFactory.f
			// for Scale, while DataType calls AddItem again for ConvertDataType.
			int dataType = columns.AddItem(ordinal);
			var p = new QueryParameterCollection();
			// Id is the four-part column id, for example "[db][dbo][T][Id]", and ParentId on the
			// next line is the three-part id of the table row.
			p.Add(new QueryParameter("p0", VARCHAR_TYPE, Combine(new string[] { columns.CatalogNameAt(ordinal), columns.SchemaNameAt(ordinal), columns.TableNameAt(ordinal), columns.ColumnNameAt(ordinal) })));
			p.Add(new QueryParameter("p1", VARCHAR_TYPE, Combine(new string[] { columns.CatalogNameAt(ordinal), columns.SchemaNameAt(ordinal), columns.TableNameAt(ordinal) })));
			p.Add(new QueryParameter("p2", VARCHAR_TYPE, columns.CatalogNameAt(ordinal)));
			p.Add(new QueryParameter("p3", VARCHAR_TYPE, columns.SchemaNameAt(ordinal)));
			p.Add(new QueryParameter("p4", VARCHAR_TYPE, columns.ColumnNameAt(ordinal)));
			// Ordinal takes IndexOfItem for the column, not the loop position passed in as
			// ordinal.
			p.Add(new QueryParameter("p5", INTEGER_TYPE,  columns.IndexOfItem(ordinal)));
			p.Add(new QueryParameter("p6", INTEGER_TYPE,  columns.IsNullableAt(ordinal)));
			p.Add(new QueryParameter("p7", VARCHAR_TYPE, ConvertDataType(columns.AddItem(ordinal), "varchar")));
			// True when the column is either auto-increment or read-only, as decided by
			// IsDbGenerated.
			p.Add(new QueryParameter("p8", INTEGER_TYPE,  IsDbGenerated(ordinal, columns)));
			p.Add(new QueryParameter("p9", INTEGER_TYPE,  columns.IsOwnedByDbAt(ordinal)));
			p.Add(new QueryParameter("p10", INTEGER_TYPE, ColumnFactory.f(dataType)));

			Run(db, sql, p);
		}

		/// <summary>
		/// Inserts the single row for one table. For example, catalog "db", schema "dbo" and table
		/// "Orders" give the Id "[db][dbo][Orders]".
		/// </summary>
		private void PopulateColumns(IRealDbDataAccess db, string catalogName, string schemaName, string tableName, string tableType) {
			string sql = CreateInsert(Table(SYS_TABLES), get_columns(table_columns));

			string id = Combine(new string[] { catalogName, schemaName, tableName });
			var p = new QueryParameterCollection();
			p.Add(new QueryParameter("p0", VARCHAR_TYPE, id));
			p.Add(new QueryParameter("p1", VARCHAR_TYPE, tableName));
			p.Add(new QueryParameter("p2", VARCHAR_TYPE, tableType));
			p.Add(new QueryParameter("p3", VARCHAR_TYPE, catalogName));
			p.Add(new QueryParameter("p4", VARCHAR_TYPE, schemaName));

			Run(db, sql, p);
		}

		// create and populate procedure information
		private void Function_SYS_PROCEDURES(IRealDbDataAccess db, string catalogName, string schemaName, string procedureName, string procedureType) {
			// Inserts one procedure row whose Id is the bracketed catalog, schema and procedure
			// name.
			string sql = CreateInsert(Table(SYS_PROCEDURES), get_columns(procedure_columns));
			var p = new QueryParameterCollection();
			p.Add(new QueryParameter("p0", VARCHAR_TYPE, Combine(new string[] { catalogName, schemaName, procedureName })));
			p.Add(new QueryParameter("p1", VARCHAR_TYPE, catalogName));
			p.Add(new QueryParameter("p2", VARCHAR_TYPE, schemaName));
			p.Add(new QueryParameter("p3", VARCHAR_TYPE, procedureName));
	 		p.Add(new QueryParameter("p4", VARCHAR_TYPE, procedureType));
			Run(db, sql, p);
		}

		// populate procedure and procedure parameter information
		public void InsertProcedureMetadata(IRealDbDataAccess db, string catalogName, string schemaName, string procedureName, ProcedureParameterCollection parameters) {
			// Every procedure is recorded with the type "PROCEDURE", whatever its listing reports.
			Function_SYS_PROCEDURES(db, catalogName, schemaName, procedureName, "PROCEDURE");

			// keep one entry per parameter id; an input parameter wins over another type
			var procIndex = new KeyedMap<string, int>();
			// Ids are upper-cased, so "@a" and "@A" count as one parameter. If the first entry for
			// an id has type 2 and a later one has type 1, the later index replaces it; otherwise
			// the first index seen is kept.
			for (int i = 0; i < parameters.v(); i++) {
				string id = parameters.IdAt(i).ToUpper();

				if (procIndex.ContainsKey(id)) {
					int existingType = parameters.ParamTypeAt(procIndex.v(id));
					int currentType  = parameters.ParamTypeAt(i);

					if (existingType != 1 && currentType == 1) {
						procIndex.v(id, i);
					}
				}
				else {
					procIndex.v(id, i);
				}
			}

			// Inserts one parameter row per distinct id left in procIndex. The row order follows
			// whatever order procIndex.f() yields its keys.
			IValueHolder keys = procIndex.f();
			while (keys.pr()) {
				string key = (string)keys.pE();
				int indexProc = procIndex.v(key);
				PopulateProcedureParameters(db, procedureName, parameters, indexProc);
			}
		}

		// populate procedure parameter information
		private void PopulateProcedureParameters(IRealDbDataAccess db, string procedureName, ProcedureParameterCollection data, int ind) {
			// ParentId is built from GetItemAt, SchemaNameAt and AddItem for the parameter, and
			// the Direction column is "IN" when ParamTypeAt is 1 and "INOUT" otherwise.
			string sql = CreateInsert(Table(SYS_PROCEDURE_PARAMETERS), get_columns(procedureparameters_columns));
			var p = new QueryParameterCollection();
			p.Add(new QueryParameter("p0", VARCHAR_TYPE, data.IdAt(ind)));
			p.Add(new QueryParameter("p1", VARCHAR_TYPE, Combine(new string[] { data.GetItemAt(ind), data.SchemaNameAt(ind), data.AddItem(ind) })));
			p.Add(new QueryParameter("p2", VARCHAR_TYPE, data.GetItemAt(ind)));
			p.Add(new QueryParameter("p3", VARCHAR_TYPE, data.SchemaNameAt(ind)));
			p.Add(new QueryParameter("p4", VARCHAR_TYPE, data.AddItem(ind)));
			p.Add(new QueryParameter("p5", VARCHAR_TYPE, data.ParameterNameAt(ind)));
			// Ordinal is passed as text built from OrdinalAt, with the integer type code.
			p.Add(new QueryParameter("p6", INTEGER_TYPE,  "" + data.OrdinalAt(ind)));
			p.Add(new QueryParameter("p7", VARCHAR_TYPE, data.ParamTypeAt(ind) == 1 ? "IN" : "INOUT"));
			int dataType = data.DataTypeAt(ind);
			p.Add(new QueryParameter("p8", VARCHAR_TYPE, ConvertDataType(data.DataTypeAt(ind), "varchar")));
			p.Add(new QueryParameter("p9", INTEGER_TYPE, ColumnFactory.f(dataType)));

			Run(db, sql, p);
		}

       	/// <summary>
       	/// Runs qry through a statement made by DefaultOptions.DT on the connection itself, not on
       	/// the helper database, and returns its result set open. The caller must close it.
       	/// </summary>
       	private IResultSet RunMetaQuery(string qry, EvdeFen.Sql.QueryParameterCollection p) {
		    DefaultOptions executor = new DefaultOptions();
            StatementBase statement = executor.DT(Connection, 1, qry);
	        return statement.Execute(p);
        }

		/// <summary>
		/// Builds a SqlTable from a bare name with no catalog or schema.
		/// </summary>
		private SqlTable Table(string name) {
			return SqlTable.CreateBuilder(name).Build();
		} 

		/// <summary>
		/// Drops one helper table and ignores any error from creating or running the statement, so
		/// a missing table does not stop the cleanup. The result set and statement are still
		/// closed.
		/// </summary>
		private void DropTable(IRealDbDataAccess db, string table) {
			IDataStatement statement = null;
			IResultSet     resultset = null;

			try {
				try {
					statement = db.CreateStatement(new SQLQuery(new SqlParser("DROP TABLE " + ToString(Table(table)), null, StatementType.DROP), 1));
					resultset = db.ExecuteQuery(statement, null, 0);
				} catch (Exception) {
				}
			} finally {
				if (resultset != null) {
					resultset.Close();
				}
				if (statement != null) {
					statement.Close();
				}
			}
		}

		/// <summary>
		/// Reads the imported foreign keys from the connection and writes one set of helper rows
		/// for each result row. The result set is closed in the finally block even when an insert
		/// fails.
		/// </summary>
		private void Function_SYS_FOREIGNKEYS(IRealDbDataAccess db) {
			IResultSet d = null;
			int fkNameIndex = -1;
			int catalogIndex = -1;
			int schemaIndex = -1;
			int tableIndex = -1;
			int columnIndex = -1;
			int refCatalogIndex = -1;
			int refSchemaIndex = -1;
			int refTableIndex = -1;
			int refColumnIndex = -1;
			try {
				d = RunMetaQuery("SELECT * FROM sys_foreignkeys WHERE ForeignKeyType='FOREIGNKEY_TYPE_IMPORT'", new EvdeFen.Sql.QueryParameterCollection());
				EvdeFen.Sql.ColumnInfo[] metadata = d.GetMetadata();
				if (metadata != null) {
					// Finds each wanted column by name through StringHelper.IsKeyMatch. Any name
					// that is not found keeps the index -1, and its value is then null for every
					// row.
					for (int i = 0; i < metadata.Length; i++) {
						EvdeFen.Sql.ColumnInfo info = metadata[i];
						if (StringHelper.IsKeyMatch("CatalogName", info.GetColumnName())) {
							catalogIndex = i;
						}
						else if (StringHelper.IsKeyMatch("SchemaName", info.GetColumnName())) {
							schemaIndex = i;
						}
						else if (StringHelper.IsKeyMatch("TableName", info.GetColumnName())) {
							tableIndex = i;
						}
						else if (StringHelper.IsKeyMatch("ColumnName", info.GetColumnName())) {
							columnIndex = i;
						}
						else if (StringHelper.IsKeyMatch("ReferencedCatalogName", info.GetColumnName())) {
							refCatalogIndex = i;
						}
						else if (StringHelper.IsKeyMatch("ReferencedSchemaName", info.GetColumnName())) {
							refSchemaIndex = i;
						}
						else if (StringHelper.IsKeyMatch("ReferencedTableName", info.GetColumnName())) {
							refTableIndex = i;
						}
						else if (StringHelper.IsKeyMatch("ReferencedColumnName", info.GetColumnName())) {
							refColumnIndex = i;
						}
						else if (StringHelper.IsKeyMatch("ForeignKeyName", info.GetColumnName())) {
							fkNameIndex = i;
						}
					}
				}
				// The ordinal counts result rows from 0 across the whole result, not within each
				// foreign key. For example, three rows give 0, 1 and 2.
				int ordinal = 0;
				while (d.Next()) {
					string fkName = null;
					string catalogName = null;
					string schemaName = null;
					string tableName = null;
					string columnName = null;
					string refCatalogName = null;
					string refSchemaName = null;
					string refTableName = null;
					string refColumnName = null;

					if (fkNameIndex != -1) {
						fkName = (string)d.GetValue(fkNameIndex);
					}
					if (catalogIndex != -1) {
						catalogName = (string)d.GetValue(catalogIndex);
					}
					if (schemaIndex != -1) {
						schemaName = (string)d.GetValue(schemaIndex);
					}
					if (tableIndex != -1) {
						tableName = (string)d.GetValue(tableIndex);
					}
					if (columnIndex != -1) {
						columnName = (string)d.GetValue(columnIndex);
					}
					if (refCatalogIndex != -1) {
						refCatalogName = (string)d.GetValue(refCatalogIndex);
					}
					if (refSchemaIndex != -1) {
						refSchemaName = (string)d.GetValue(refSchemaIndex);
					}
					if (refTableIndex != -1) {
						refTableName = (string)d.GetValue(refTableIndex);
					}
					if (refColumnIndex != -1) {
						refColumnName = (string)d.GetValue(refColumnIndex);
					}
					// Each row is inserted into the foreign-key table, the constraints table and
					// the constraint-columns table, with fkName as the id in all three.
					Function_SYS_FOREIGNKEYS(db, fkName, catalogName, schemaName, tableName, columnName, refCatalogName, refSchemaName, refTableName, refColumnName, ordinal++);
				}
			}
			finally { 
				if (d != null) {
					d.Close();
				}
			}
		}

		/// <summary>
		/// Inserts the rows for one foreign-key column. ToColumnId is the referenced column and
		/// FromColumnId is the referencing column, both as four-part bracketed ids.
		/// </summary>
		private void Function_SYS_FOREIGNKEYS(IRealDbDataAccess db, string fkName, string catalogName, string schemaName, string tableName, string columnName, string refCatalogName, string refSchemaName, string refTableName, string refColumnName, int ordinal) {
			string sql = CreateInsert(Table(SYS_FOREIGNKEYS), get_columns(foreignkeys_columns));

			var p = new QueryParameterCollection();
			p.Add(new QueryParameter("p0", VARCHAR_TYPE, fkName));
			p.Add(new QueryParameter("p1", VARCHAR_TYPE, Combine(new string[] { refCatalogName, refSchemaName, refTableName, refColumnName })));
			p.Add(new QueryParameter("p2", VARCHAR_TYPE, Combine(new string[] { catalogName, schemaName, tableName, columnName })));
			p.Add(new QueryParameter("p3", VARCHAR_TYPE, fkName));
			p.Add(new QueryParameter("p4", INTEGER_TYPE, ordinal));
			Run(db, sql, p);

			// The constraint row uses the referencing table's three-part id, so it lines up with
			// the PRIMARY KEY rows from PopulateConstraintColumns.
			sql = CreateInsert(Table(SYS_CONSTRAINTS), get_columns(constraint_columns));
			p = new QueryParameterCollection();
			p.Add(new QueryParameter("p0", VARCHAR_TYPE, fkName));
			p.Add(new QueryParameter("p1", VARCHAR_TYPE, Combine(new string[] { catalogName, schemaName, tableName })));
			p.Add(new QueryParameter("p2", VARCHAR_TYPE, fkName));
			p.Add(new QueryParameter("p3", VARCHAR_TYPE, "FOREIGN KEY"));
			Run(db, sql, p);

			p.Clear();
			// The collection was replaced for the constraint insert above and is cleared here
			// before the constraint-column insert.
			sql = CreateInsert(Table(SYS_CONSTRAINTCOLUMNS), get_columns(constraintcolumn_columns));
			p.Add(new QueryParameter("p0", VARCHAR_TYPE, fkName));
			p.Add(new QueryParameter("p1", VARCHAR_TYPE, fkName));
			p.Add(new QueryParameter("p2", VARCHAR_TYPE, Combine(new string[] { catalogName, schemaName, tableName, columnName })));
			Run(db, sql, p);
		}

		/// <summary>
		/// Runs one statement against db with optional parameters. The result set is closed before
		/// the statement, and any exception is passed on to the caller.
		/// </summary>
		private void Run(IRealDbDataAccess db, string sql, EvdeFen.Sql.QueryParameterCollection p) {
			IDataStatement statement  = null; 
			IResultSet     resultset  = null;

			try {
				statement = db.CreateStatement(new SQLQuery(SqlParser.Parse(sql), 1, null, null));
				resultset = db.ExecuteQuery(statement, p, 0);
			} finally {
				if (resultset != null) {
					resultset.Close();
				}
				if (statement != null) {
					statement.Close();
				}
			}
		}

 		/// <summary>
 		/// Shared by all instances and created lazily on the first ToString call; it is used only
 		/// to turn a table into its name text.
 		/// </summary>
 		private static EvdeFen.Sql.SqlBuilder builderTable = null;

		private static string ToString(EvdeFen.Sql.SqlTable tableName) {
			if (builderTable == null) {
				builderTable = EvdeFen.Sql.SqlBuilder.CreateBuilder();
			}
			return builderTable.BuildTable(tableName);
		}

		/// <summary>
		/// Wraps each non-empty part in brackets and joins them with no separator. For example, {
		/// null, "dbo", "T" } gives "[dbo][T]", so a missing catalog simply drops out of the id.
		/// </summary>
		private static string Combine(string[] details) {
			StringBuilder where_clause = new StringBuilder();
			for (int i = 0; i < details.Length; i++) {
				if (!StringHelper.IsNullOrEmpty(details[i])) {
					where_clause.Append("[").Append(details[i]).Append("]");
				}
			}
			return where_clause.ToString();
		}

		// determine if the column is generated by the database or read only
		private static bool IsDbGenerated(int ordinal, ColumnCollection table) {
			// Returns true when the column is auto-increment, or else when it is read-only; it is
			// false only if neither holds.
			bool isReadonly = table.IsReadonlyAt(ordinal);
			bool isAutoIncrement = table.IsDbGeneratedAt(ordinal);
			bool identity;
			if (isAutoIncrement == true) {
				identity = true;
			} else if (isReadonly == true) {
				identity = true;
			} else {
				identity = false;
			}
			return identity;
		}

		/// <summary>
		/// Builds a column definition and sets ColumnSize as text only when size is not 0. For
		/// example, 200 becomes "200", while 0 leaves the size unset.
		/// </summary>
		private static EvdeFen.Sql.SqlColumnDefinition new_column(string name, string type, bool key, int size) {
			var column = new EvdeFen.Sql.SqlColumnDefinition();
			column.ColumnName = name;
			column.DataType = type;
			column.IsKey = key;
			if (size != 0) {
				column.ColumnSize = "" + size;
			}
			return column;
		}

		private static EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> get_columns(EvdeFen.Sql.SqlColumnDefinition[] reference) {
			var columns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
			for (int i = 0; i < reference.Length; i++) {
				var column = new EvdeFen.Sql.SqlGeneralColumn(reference[i].ColumnName, new EvdeFen.Sql.SqlValueExpression("@p" + i));
				columns.Add(column);
			}
			return columns;
		}

		// Create an INSERT Statement based on a table, a column list, and the query parameters
		private static string CreateInsert(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns) {
			// Builds the INSERT text with a null dialect; values are supplied later as parameters,
			// not placed in the text.
			var statement = new EvdeFen.Sql.SqlInsertStatement((Dialect)null);
			statement.SetTable(table);
			statement.SetColumns(columns);
			var builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
			builder.SetStatement(statement);
			return builder.Build();
		}

		/// <summary>
		/// Maps a data type code to a type name. Any code not listed returns the fallback p; both
		/// callers pass "varchar", so for example 12 gives "bigint" and 2 gives "varchar".
		/// </summary>
		private static string ConvertDataType(int type, string p) {
			switch (type) {
				case 12:
					return "bigint";
				case 1:
					return "binary";
				case 3:
					return "bool";
				case 14:
					return "tinyint";
				case 5:
					return "date";
				case 7:
					return "decimal";
				case 8:
					return "real";
				case 11:
					return "int";
				case 15:
					return "float";
				case 10:
					return "smallint";
				case 17:
					return "time";
				case 6:
					return "datetime";
   				case 16:
    				return "varchar";
				case 9:
					return "uuid";
			default:
    			return p;
			}
		}
	}
}
