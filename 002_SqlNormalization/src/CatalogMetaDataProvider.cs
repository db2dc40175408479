/*
 * Defines a 14-column metadata cache table and builds a select, delete and insert statement for
 * each object kind (catalog, schema, table, procedure and function), all keyed on the ObjectType
 * column. The constructor builds these templates once. The Get*Query and Delete*Query methods copy
 * a template's table, columns, base criteria and ordering into a new statement, AND in optional
 * name and type filters, and wrap the result in a MetadataQuery. The *InsertParser methods hand
 * out the insert templates, and the Read* methods turn rows of the matching select back into info
 * objects by column ordinal. ToDataTable lays TableInfo objects out in the cache table's own
 * column order.
 */
using System;
using System.Data;

using EvdeFen.Sql;

namespace SqlNormalization {
	/// <summary>
	/// Builds the statements that query, delete and insert cached catalog, schema, table, procedure and function metadata.
	/// </summary>
	internal sealed class CatalogMetaDataProvider : CacheTable {
		/// <summary>
		/// The five select templates are built once in the constructor and then only read. The
		/// query methods copy their table, columns, criteria and order-by into fresh statements, so
		/// per-call filters never land on a shared template.
		/// </summary>
		private readonly SqlSelectStatement selectCatalog; // SELECT CATALOG
		private readonly SqlSelectStatement selectSchema; // SELECT SCHEMA
		private readonly SqlSelectStatement selectTable; // SELECT TABLE
		private readonly SqlSelectStatement selectProcedure; // SELECT PROCEDURE
		private readonly SqlSelectStatement selectFunction; // SELECT FUNCTION
		/// <summary>
		/// The delete templates carry only the table and the ObjectType criterion. The Delete*Query
		/// methods reuse both, except DeleteCatalogQuery, which wraps the catalog template
		/// directly.
		/// </summary>
		private readonly SqlDeleteStatement deleteCatalog; // DELETE CATALOG
		private readonly SqlDeleteStatement deleteSchema; // DELETE SCHEMA
		private readonly SqlDeleteStatement deleteTable; // DELETE TABLE
		private readonly SqlDeleteStatement deleteProcedure; // DELETE PROCEDURE
		private readonly SqlDeleteStatement deleteFunction; // DELETE FUNCTION
		private readonly SqlInsertStatement insertCatalog; // INSERT CATALOG
		private readonly SqlInsertStatement insertSchema; // INSERT SCHEMA
		private readonly SqlInsertStatement insertTable; // INSERT TABLE
		private readonly SqlInsertStatement insertProcedure; // INSERT PROCEDURE
		private readonly SqlInsertStatement insertFunction; // INSERT FUNCTION

		/// <summary>
		/// Initializes a new instance of the <see cref="CatalogMetaDataProvider"/> class.
		/// </summary>
		public CatalogMetaDataProvider(SqlTable table) {
			// The 14 passed to m equals the number of column definitions added right after. m runs
			// before this.b and base.N are read for the insert statements below.
			m(table, 14);

			// The order of these definitions is the order ToDataTable uses for its DataColumns, so
			// inserting or moving one shifts that layout.
			base.C.Add(L("Index", "INTEGER", "10"));
			base.C.Add(L("CatalogName", "VARCHAR", "512"));
			base.C.Add(L("SchemaName", "VARCHAR", "512"));
			base.C.Add(L("Name", "VARCHAR", "512"));
			base.C.Add(L("Type", "VARCHAR", "50"));
			base.C.Add(L("Properties", "VARCHAR", "512"));
			base.C.Add(L("Remark", "TEXT", "5000"));
			base.C.Add(L("IsHidden", "BIT", "5"));
			base.C.Add(L("Description", "TEXT", "5000"));
			base.C.Add(L("ExtraInfo", "TEXT", "10000"));
			base.C.Add(L("ObjectType", "VARCHAR", "50"));
			// CreateTime is the only column defined with a null size argument. It is the column
			// every Read* method reads at ordinal 0.
			base.C.Add(L("CreateTime", "TIMESTAMP", null));
			base.C.Add(L("Version", "VARCHAR", "50"));
			base.C.Add(L("Edition", "VARCHAR", "50"));

			// SELECT
			this.selectCatalog = u(new string[] { "CreateTime", "Name", "ExtraInfo", "ObjectType" }, new string[] { "ObjectType" }, new object[] { "CATALOG" }, new string[] { "Index" });
			// For schemas, the Name column holds the schema name. ReadSchemas reads it at ordinal
			// 2 and ExtraInfo at ordinal 3.
			this.selectSchema = u(new string[] { "CreateTime", "CatalogName", "Name", "ExtraInfo", "ObjectType" }, new string[] { "ObjectType" }, new object[] { "SCHEMA" }, new string[] { "Index" });
			// The ten table columns map to ordinals 0 through 9, and ReadTables reads 0 through 8.
			// Moving IsHidden, for example, would make its BOOLEAN read at ordinal 7 hit a
			// different column.
			this.selectTable = u(new string[] { "CreateTime", "CatalogName", "SchemaName", "Name", "Type", "Properties", "Remark", "IsHidden", "ExtraInfo", "ObjectType" }, new string[] { "ObjectType" }, new object[] { "TABLE" }, new string[] { "Index" });
			// Procedures and functions select the same seven columns, so ReadProcedures and
			// ReadFunctions share one ordinal layout (Description at 5, ExtraInfo at 6).
			this.selectProcedure = u(new string[] { "CreateTime", "CatalogName", "SchemaName", "Name", "Type", "Description", "ExtraInfo" }, new string[] { "ObjectType" }, new object[] { "PROCEDURE" }, new string[] { "Index" });
			this.selectFunction = u(new string[] { "CreateTime", "CatalogName", "SchemaName", "Name", "Type", "Description", "ExtraInfo" }, new string[] { "ObjectType" }, new object[] { "FUNCTION" }, new string[] { "Index" });

			// DELETE
			this.deleteCatalog = y(new string[] { "ObjectType" }, new string[] { "CATALOG" }); // delete CATALOG
			this.deleteSchema = y(new string[] { "ObjectType" }, new string[] { "SCHEMA" }); // delete SCHEMA
			this.deleteTable = y(new string[] { "ObjectType" }, new object[] { "TABLE" }); // delete TABLE
			this.deleteProcedure = y(new string[] { "ObjectType" }, new object[] { "PROCEDURE" }); // delete PROCEDURE
			this.deleteFunction = y(new string[] { "ObjectType" }, new object[] { "FUNCTION" }); // delete FUNCTION

			// INSERT
			this.insertCatalog = L(new string[] { "Index", "Name", "ExtraInfo", "ObjectType", "CreateTime", "Version", "Edition" }, new object[] { new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), "CATALOG", new SqlValueExpression("@p3"), this.b, base.N }); // insert CATALOG
			// The schema insert has one more placeholder than the catalog insert, because
			// CatalogName takes @p1. That shifts Name to @p2, ExtraInfo to @p3 and CreateTime to
			// @p4.
			this.insertSchema = L(new string[] { "Index", "CatalogName", "Name", "ExtraInfo", "ObjectType", "CreateTime", "Version", "Edition" }, new object[] { new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), new SqlValueExpression("@p3"), "SCHEMA", new SqlValueExpression("@p4"), this.b, base.N }); // insert SCHEMA
			// Tables use ten placeholders: @p0 to @p8 cover Index through ExtraInfo in column
			// order, the literal TABLE fills ObjectType, and @p9 is CreateTime.
			this.insertTable = L(new string[] { "Index", "CatalogName", "SchemaName", "Name", "Type", "Properties", "Remark", "IsHidden", "ExtraInfo", "ObjectType", "CreateTime", "Version", "Edition" }, new object[] { new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), new SqlValueExpression("@p3"), new SqlValueExpression("@p4"), new SqlValueExpression("@p5"), new SqlValueExpression("@p6"), new SqlValueExpression("@p7"), new SqlValueExpression("@p8"), "TABLE", new SqlValueExpression("@p9"), this.b, base.N }); // insert TABLE
			// Procedure and function inserts share one layout: @p0 to @p6 for Index through
			// ExtraInfo, the kind literal for ObjectType, and @p7 for CreateTime. Description is
			// set here but not in the catalog, schema or table inserts.
			this.insertProcedure = L(new string[] { "Index", "CatalogName", "SchemaName", "Name", "Type", "Description", "ExtraInfo", "ObjectType", "CreateTime", "Version", "Edition" }, new object[] { new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), new SqlValueExpression("@p3"), new SqlValueExpression("@p4"), new SqlValueExpression("@p5"), new SqlValueExpression("@p6"), "PROCEDURE", new SqlValueExpression("@p7"), this.b, base.N }); // insert PROCEDURE
			this.insertFunction = L(new string[] { "Index", "CatalogName", "SchemaName", "Name", "Type", "Description", "ExtraInfo", "ObjectType", "CreateTime", "Version", "Edition" }, new object[] { new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), new SqlValueExpression("@p3"), new SqlValueExpression("@p4"), new SqlValueExpression("@p5"), new SqlValueExpression("@p6"), "FUNCTION", new SqlValueExpression("@p7"), this.b, base.N }); // insert FUNCTION
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for querying all catalogs.
		/// </summary>
		public MetadataQuery GetCatalogQuery() {
			// The catalog query takes no filters, so the template is wrapped as it is and no
			// parameters are added.
			return new MetadataQuery(new SqlParser(selectCatalog), new QueryParameterCollection(0));
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for querying schemas in the specified catalog.
		/// </summary>
		public MetadataQuery GetSchemaQuery(string catalogName) {
			// The statement is built fresh and filled from the template, so the CatalogName
			// criterion below is never attached to selectSchema itself.
			SqlSelectStatement select = new SqlSelectStatement(null);
			select.SetTable(selectSchema.GetTable());
			select.SetColumns(selectSchema.GetColumns());

			QueryParameterCollection parameters = new QueryParameterCollection();

			// WHERE (SCHEMA)
			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			// The base criterion is added only when the template has one. GetTableQuery and the
			// other builders add it without this check.
			if (selectSchema.GetCriteria() != null)
				conditions.Add(selectSchema.GetCriteria());

			// A null catalogName means no catalog filter, and the query returns the schemas of
			// every catalog. The @CatalogName placeholder and the parameter named CatalogName must
			// keep matching names.
			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression("@CatalogName")));
				parameters.Add(new QueryParameter("CatalogName", catalogName));
			}

			// All collected conditions are combined with AND. With catalogName "Sales", for
			// example, the criteria become the ObjectType test AND CatalogName = @CatalogName.
			select.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			select.SetOrderBy(selectSchema.GetOrderBy());

			// Unlike GetCatalogQuery, the second MetadataQuery argument here is the result of u
			// called with the finished statement and its parameters.
			return new MetadataQuery(new SqlParser(select), u(select, parameters));
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for querying the specified tables.
		/// </summary>
		public MetadataQuery GetTableQuery(string catalogName, string schemaName, string tableName, string[] types) {
			SqlSelectStatement select = new SqlSelectStatement(null);
			select.SetTable(selectTable.GetTable());
			select.SetColumns(selectTable.GetColumns());

			QueryParameterCollection parameters = new QueryParameterCollection();

			// Every filter below is optional and is ANDed onto the ObjectType criterion. With all
			// arguments null, the query returns every cached table.
			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			conditions.Add(selectTable.GetCriteria());

			// Catalog, schema and table name are each bound through a named parameter, never
			// embedded as a literal. Each placeholder name matches the QueryParameter name added
			// beside it.
			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression("@CatalogName")));
				parameters.Add(new QueryParameter("CatalogName", catalogName));
			}

			if (schemaName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression("@SchemaName")));
				parameters.Add(new QueryParameter("SchemaName", schemaName));
			}

			if (tableName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression("@Name")));
				parameters.Add(new QueryParameter("Name", tableName));
			}

			// A null or empty types array adds no Type filter. One type gives Type = @Type.
			// Several types give an IN list: for example, {"TABLE","VIEW"} becomes Type IN
			// (@Type0, @Type1), with Type0 bound to TABLE and Type1 bound to VIEW.
			if (types != null && types.Length > 0) {
				if (types.Length == 1) {
					conditions.Add(new SqlCriteria(new SqlGeneralColumn("Type"), ComparisonType.EQUAL, new SqlValueExpression("@Type")));
					parameters.Add(new QueryParameter("Type", types[0]));
				}
				else {
					SqlExpression[] exprs = new SqlExpression[types.Length];

					for (int i = 0; i < types.Length; i++) {
						// The suffix i keeps every placeholder and parameter name unique within
						// the list, so each type value is bound separately.
						exprs[i] = new SqlValueExpression("@Type" + i);
						parameters.Add(new QueryParameter("Type" + i, types[i]));
					}

					conditions.Add(new SqlCriteria(new SqlGeneralColumn("Type"), ComparisonType.IN, new SqlExpressionList(exprs)));
				}
			}

			// Conditions are ANDed in the order added, but only the ObjectType criterion is always
			// present.
			select.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			select.SetOrderBy(selectTable.GetOrderBy());

			// As in GetSchemaQuery, the statement and the filled parameter collection are passed
			// through u to form the MetadataQuery's second argument.
			return new MetadataQuery(new SqlParser(select), u(select, parameters));
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for querying the specified stored procedures.
		/// </summary>
		public MetadataQuery GetProcedureQuery(string catalogName, string schemaName, string spName) {
			SqlSelectStatement select = new SqlSelectStatement(null);
			select.SetTable(selectProcedure.GetTable());
			select.SetColumns(selectProcedure.GetColumns());

			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			// Unlike the table query, the procedure filters embed their values as STRING value
			// expressions rather than placeholders, so no parameters are collected.
			conditions.Add(selectProcedure.GetCriteria());

			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalogName)));
			}

			if (schemaName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, schemaName)));
			}

			if (spName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, spName)));
			}

			select.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			select.SetOrderBy(selectProcedure.GetOrderBy());

			// The values already sit in the statement as literals, so the MetadataQuery carries a
			// parameter collection with nothing added.
			return new MetadataQuery(new SqlParser(select), new QueryParameterCollection(0));
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for querying the specified functions.
		/// </summary>
		public MetadataQuery GetFunctionQuery(string catalogName, string schemaName, string funcName) {
			SqlSelectStatement select = new SqlSelectStatement(null);
			select.SetTable(selectFunction.GetTable());
			select.SetColumns(selectFunction.GetColumns());

			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			// GetFunctionQuery follows the same steps as GetProcedureQuery, with the function
			// template and its ObjectType value.
			conditions.Add(selectFunction.GetCriteria());

			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalogName)));
			}

			if (schemaName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, schemaName)));
			}

			// A null funcName leaves the name unfiltered, so all functions matching the catalog
			// and schema filters are selected.
			if (funcName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, funcName)));
			}

			select.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			select.SetOrderBy(selectFunction.GetOrderBy());

			return new MetadataQuery(new SqlParser(select), new QueryParameterCollection(0));
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for deleting all catalogs.
		/// </summary>
		public MetadataQuery DeleteCatalogQuery() {
			// The catalog delete template is used directly, so this removes every row whose
			// ObjectType matches the catalog value, with no further filter.
			return new MetadataQuery(new SqlParser(deleteCatalog), new QueryParameterCollection());
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for deleting schemas in the specified catalog.
		/// </summary>
		public MetadataQuery DeleteSchemaQuery(string catalogName) {
			// A fresh delete statement keeps the per-call catalog filter off the shared
			// deleteSchema template.
			SqlDeleteStatement delete = new SqlDeleteStatement(null);
			delete.SetTable(deleteSchema.GetTable());

			// WHERE (SCHEMA)
			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			conditions.Add(deleteSchema.GetCriteria());

			// With catalogName null, the delete is limited only by the ObjectType criterion and
			// removes all cached schemas.
			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalogName)));
			}

			delete.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			return new MetadataQuery(new SqlParser(delete), new QueryParameterCollection());
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for deleting the specified tables.
		/// </summary>
		public MetadataQuery DeleteTableQuery(string catalogName, string schemaName, string tableName, string[] types) {
			SqlDeleteStatement delete = new SqlDeleteStatement(null);
			delete.SetTable(deleteTable.GetTable());

			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			conditions.Add(deleteTable.GetCriteria());

			// The Type filter follows the same rule as in GetTableQuery, but it embeds each type
			// as a STRING value expression instead of binding @Type parameters. One type gives an
			// equality and several give an IN list.
			if (types != null && types.Length > 0) {
				if (types.Length == 1) {
					conditions.Add(new SqlCriteria(new SqlGeneralColumn("Type"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, types[0])));
				}
				else {
					SqlExpression[] exprs = new SqlExpression[types.Length];

					for (int i = 0; i < types.Length; i++) {
						exprs[i] = new SqlValueExpression(SqlValueType.STRING, types[i]);
					}

					SqlExpressionList elist = new SqlExpressionList(exprs);

					conditions.Add(new SqlCriteria(new SqlGeneralColumn("Type"), ComparisonType.IN, elist));
				}
			}

			// Adding the type filter before the name filters does not change the result, because
			// every condition is joined with AND.
			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalogName)));
			}

			if (schemaName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, schemaName)));
			}

			if (tableName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, tableName)));
			}

			// With every argument null and types null or empty, only the ObjectType criterion
			// remains, so all cached table rows are deleted.
			delete.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			return new MetadataQuery(new SqlParser(delete), new QueryParameterCollection());
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for deleting the specified stored procedures.
		/// </summary>
		public MetadataQuery DeleteProcedureQuery(string catalogName, string schemaName, string spName) {
			SqlDeleteStatement delete = new SqlDeleteStatement(null);
			delete.SetTable(deleteProcedure.GetTable());

			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			// DeleteProcedureQuery and DeleteFunctionQuery build the same shape of statement: the
			// template's table and ObjectType criterion plus optional literal name filters.
			conditions.Add(deleteProcedure.GetCriteria());

			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalogName)));
			}

			if (schemaName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, schemaName)));
			}

			if (spName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, spName)));
			}

			delete.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			return new MetadataQuery(new SqlParser(delete), new QueryParameterCollection());
		}

		/// <summary>
		/// Creates a <see cref="MetadataQuery"/> for deleting the specified functions.
		/// </summary>
		public MetadataQuery DeleteFunctionQuery(string catalogName, string schemaName, string funcName) {
			SqlDeleteStatement delete = new SqlDeleteStatement(null);
			delete.SetTable(deleteFunction.GetTable());

			ItemCollection<SqlConditionNode> conditions = new ItemCollection<SqlConditionNode>();
			// The function delete mirrors the procedure delete, so any filter change should be
			// made in both places.
			conditions.Add(deleteFunction.GetCriteria());

			if (catalogName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalogName)));
			}

			if (schemaName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, schemaName)));
			}

			if (funcName != null) {
				conditions.Add(new SqlCriteria(new SqlGeneralColumn("Name"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, funcName)));
			}

			delete.SetCriteria(SqlUtilities.JoinConditions(conditions, SqlLogicalOperator.And));

			return new MetadataQuery(new SqlParser(delete), new QueryParameterCollection());
		}

		/// <summary>
		/// Creates a parser for the statement that inserts a catalog.
		/// </summary>
		public SqlParser CatalogInsertParser() {
			// Each InsertParser call wraps the shared insert template in a new SqlParser.
			return new SqlParser(insertCatalog);
		}

		/// <summary>
		/// Creates a parser for the statement that inserts a schema.
		/// </summary>
		public SqlParser SchemaInsertParser() {
			return new SqlParser(insertSchema);
		}

		/// <summary>
		/// Creates a parser for the statement that inserts a table.
		/// </summary>
		public SqlParser TableInsertParser() {
			return new SqlParser(insertTable);
		}

		/// <summary>
		/// Creates a parser for the statement that inserts a procedure.
		/// </summary>
		public SqlParser ProcedureInsertParser() {
			return new SqlParser(insertProcedure);
		}

		/// <summary>
		/// Creates a parser for the statement that inserts a function.
		/// </summary>
		public SqlParser FunctionInsertParser() {
			return new SqlParser(insertFunction);
		}

		public CatalogInfo[] ReadCatalogs(IResultSet results) {
			// The readers expect rows laid out like the matching select template. Values are
			// fetched by ordinal, so the constructor's column lists and these indexes must change
			// together.
			ItemCollection<CatalogInfo> catalogs = new ItemCollection<CatalogInfo>();
			ValueConverter4 encoder = new ValueConverter4();

			// Only the first row's CreateTime value is passed to A. When the result set is empty,
			// A is not called and no items are collected.
			bool first = true;
			while (results.Next()) {
				if (first) {
					A(results.GetValue(0, ColumnType.TIMESTAMP));
					first = false;
				}

				string name = (string)results.GetValue(1, ColumnType.STRING); // Name: pass by column index
				string extraInfo = (string)results.GetValue(2, ColumnType.STRING); // ExtraInfo: pass by ordinal

				// The raw ExtraInfo string is passed through encoder.d before it reaches the
				// CatalogInfo constructor. Name is passed as read.
				catalogs.Add(new CatalogInfo(name, encoder.d(extraInfo)));
			}

			return catalogs.ToArray();
		}

		public SchemaInfo[] ReadSchemas(IResultSet results) {
			ItemCollection<SchemaInfo> schemas = new ItemCollection<SchemaInfo>();
			ValueConverter4 encoder = new ValueConverter4();

			bool first = true;
			while (results.Next()) {
				if (first) {
					A(results.GetValue(0, ColumnType.TIMESTAMP));
					first = false;
				}

				// For schemas, ordinal 2 is the template's Name column, which holds the schema
				// name.
				string catalogName = (string)results.GetValue(1, ColumnType.STRING); // CatalogName: pass by column index
				string schemaName = (string)results.GetValue(2, ColumnType.STRING); // SchemaName: pass by column index
				string extraInfo = (string)results.GetValue(3, ColumnType.STRING); // ExtraInfo: pass by ordinal

				// Each row becomes one SchemaInfo, in the order the select template's ordering
				// returned the rows.
				schemas.Add(new SchemaInfo(catalogName, schemaName, encoder.d(extraInfo)));
			}

			return schemas.ToArray();
		}

		public TableInfo[] ReadTables(IResultSet results) {
			ItemCollection<TableInfo> tables = new ItemCollection<TableInfo>();
			ValueConverter4 encoder = new ValueConverter4();

			bool first = true;
			while (results.Next()) {
				if (first) {
					// As in the other readers, A receives the CreateTime of the first row only.
					A(results.GetValue(0, ColumnType.TIMESTAMP));
					first = false;
				}

				string catalogName = (string)results.GetValue(1, ColumnType.STRING); // CatalogName: pass by column index
				string schemaName = (string)results.GetValue(2, ColumnType.STRING); // SchemaName: pass by column index
				string tableName = (string)results.GetValue(3, ColumnType.STRING); // Name: pass by column index
				string tableType = (string)results.GetValue(4, ColumnType.STRING); // Type: pass by column index
				string properties = (string)results.GetValue(5, ColumnType.STRING); // Properties: pass by column index
				string remark = (string)results.GetValue(6, ColumnType.STRING); // Remark: pass by column index
				// IsHidden is unboxed straight to bool, so a null value in that column would make
				// this cast throw. The string casts above accept null.
				bool hidden = (bool)results.GetValue(7, ColumnType.BOOLEAN); // IsHidden: pass by column index
				string extraInfo = (string)results.GetValue(8, ColumnType.STRING); // ExtraInfo: pass by ordinal

				// TableInfo receives the eight values in the same order as the selected columns,
				// with ExtraInfo passed through encoder.d last.
				tables.Add(new TableInfo(catalogName, schemaName, tableName, tableType, properties, remark, hidden, encoder.d(extraInfo)));
			}

			return tables.ToArray();
		}

		public SpInfo[] ReadProcedures(IResultSet results) {
			ItemCollection<SpInfo> sps = new ItemCollection<SpInfo>();
			// Each call to a reader creates its own ValueConverter4, so no converter instance is
			// shared across calls.
			ValueConverter4 encoder = new ValueConverter4();

			bool first = true;
			while (results.Next()) {
				if (first) {
					A(results.GetValue(0, ColumnType.TIMESTAMP));
					first = false;
				}

				string catalogName = (string)results.GetValue(1, ColumnType.STRING); // CatalogName: pass by column index
				string schemaName = (string)results.GetValue(2, ColumnType.STRING); // SchemaName: pass by column index
				string spName = (string)results.GetValue(3, ColumnType.STRING); // Name: pass by column index
				string spType = (string)results.GetValue(4, ColumnType.STRING); // Type: pass by column index
				string description = (string)results.GetValue(5, ColumnType.STRING); // Description: pass by column index
				string extraInfo = (string)results.GetValue(6, ColumnType.STRING); // ExtraInfo: pass by ordinal

				// Procedure rows become SpInfo objects carrying the Description column, which
				// ReadTables does not read.
				sps.Add(new SpInfo(catalogName, schemaName, spName, spType, description, encoder.d(extraInfo)));
			}

			return sps.ToArray();
		}

		public SpInfo[] ReadFunctions(IResultSet results) {
			ItemCollection<SpInfo> funcs = new ItemCollection<SpInfo>();
			ValueConverter4 encoder = new ValueConverter4();

			bool first = true;
			while (results.Next()) {
				if (first) {
					A(results.GetValue(0, ColumnType.TIMESTAMP));
					first = false;
				}

				string catalogName = (string)results.GetValue(1, ColumnType.STRING); // CatalogName: pass by column index
				string schemaName = (string)results.GetValue(2, ColumnType.STRING); // SchemaName: pass by column index
				string funcName = (string)results.GetValue(3, ColumnType.STRING); // Name: pass by column index
				string funcType = (string)results.GetValue(4, ColumnType.STRING); // Type: pass by column index
				string description = (string)results.GetValue(5, ColumnType.STRING); // Description: pass by column index
				string extraInfo = (string)results.GetValue(6, ColumnType.STRING); // ExtraInfo: pass by ordinal

				// Functions are returned as SpInfo too, built from the same six values as
				// procedures.
				funcs.Add(new SpInfo(catalogName, schemaName, funcName, funcType, description, encoder.d(extraInfo)));
			}

			return funcs.ToArray();
		}

		public DataTable ToDataTable(TableInfo[] tables) {
			// Each DataColumn's data type comes from mapping the definition's DataType through
			// ColumnFactory.e and then ColumnSizeCalculator.Q. The two-argument DataColumn
			// constructor takes that result as the column's Type.
			DataTable table = new DataTable();

			// The loop walks base.C in the order the constructor added the definitions, so the
			// DataTable has the same 14 columns in the same order.
			for (int i = 0; i < base.C.Count; i++) {
				SqlColumnDefinition def = base.C[i];
				int type = ColumnFactory.e(def.DataType);
				table.Columns.Add(new DataColumn(def.ColumnName, ColumnSizeCalculator.Q(type)));
			}

			ValueConverter4 encoder = new ValueConverter4(); // for ExtraInfo

			for (int i = 0; i < tables.Length; i++) {
				TableInfo ti = tables[i];

				DataRow row = table.NewRow();
				// Index is numbered from 1 in array order. For three tables, the rows get 1, 2 and
				// 3.
				row["Index"] = i + 1;
				row["CatalogName"] = ti.GetCatalogName();
				row["SchemaName"] = ti.GetSchemaName();
				row["Name"] = ti.GetTableName();
				row["Type"] = ti.GetTableType();
				row["Properties"] = ti.GetProperties();
				row["Remark"] = ti.GetRemark();
				// Description is never assigned, so it keeps the DataColumn default, which for a
				// new DataRow is DBNull.
				row["IsHidden"] = ti.GetIsHidden();
				// Here the whole TableInfo goes to encoder.u. The readers, by contrast, pass only
				// the ExtraInfo string to encoder.d.
				row["ExtraInfo"] = encoder.u(ti);
				row["ObjectType"] = "TABLE";
				// DateTime.Now is read separately for each row, so rows built in one call can
				// carry slightly different times.
				row["CreateTime"] = DateTime.Now;
				// Version and Edition take the same this.b and base.N values the insert templates
				// were given in the constructor.
				row["Version"] = this.b;
				row["Edition"] = base.N;

				table.Rows.Add(row);
			}

			return table;
		}
	}
}
