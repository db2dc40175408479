/*
 * Keeps a cached table of function and procedure parameter metadata: it defines the columns and
 * builds a select, delete and insert template once, then hands out parsers for them.
 * SelectParameters and DeleteParameters copy parts of these templates into fresh statements and
 * add filters on catalog, schema and function name. GetInsertParser supplies the insert used to
 * fill the cache. ReadParameterInfos turns the rows from the select back into SpParameterInfo
 * objects, so its column indices depend on the order of the select list built in the constructor.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using System.Transactions;

using EvdeFen;
using EvdeFen.Sql;

namespace SqlNormalization {
  /// <summary>
  /// The three statement fields are templates built once; each query method copies their table,
  /// columns, criteria or order into a new statement instead of changing them, so the templates
  /// stay the same across calls.
  /// </summary>
  internal sealed class FuncParamsTable : CacheTable {
    SqlSelectStatement selectStatement;
    SqlDeleteStatement deleteStatement;
    SqlInsertStatement insertStatement;

    public FuncParamsTable(SqlTable table) {
          // The 20 passed to Initialize equals the number of column definitions added below.
          Initialize(table, 20);
          ColumnDefinitions.Add(BuildColumnDefinition("Index", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Ordinal", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Id", "VARCHAR", "2000"));
          ColumnDefinitions.Add(BuildColumnDefinition("CatalogName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("SchemaName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("FunctionName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("ParameterName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("ParamType", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("DataType", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("ColumnSize", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Precision", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Scale", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("IsNullable", "BIT", null));
          ColumnDefinitions.Add(BuildColumnDefinition("IsRequired", "BIT", null));
          ColumnDefinitions.Add(BuildColumnDefinition("DataTypeName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("Description", "TEXT", "5000"));
          ColumnDefinitions.Add(BuildColumnDefinition("ExtraInfo", "TEXT", "10000"));
          ColumnDefinitions.Add(BuildColumnDefinition("CreateTime", "TIMESTAMP", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Version", "VARCHAR", "50"));
          ColumnDefinitions.Add(BuildColumnDefinition("Edition", "VARCHAR", "50"));

      // Selects every column except Index, Version and Edition, ordered by Index; the position of
      // each name here is the column index ReadParameterInfos reads, so Ordinal is 0 and
      // CreateTime is 16.
      selectStatement = BuildSelect(new string[] {"Ordinal", "Id", "CatalogName", "SchemaName", "FunctionName", "ParameterName", "ParamType", "DataType", "ColumnSize", "Precision", 
        "Scale", "IsNullable", "IsRequired", "DataTypeName", "Description", "ExtraInfo", "CreateTime"}, null, null, new string[] {"Index"});
      deleteStatement = BuildDelete(null, null);
      // The first eighteen columns take placeholders @p0 to @p17 in list order, so values must be
      // bound in that order; Version and Edition are filled from this table's own Version and
      // Edition instead of parameters.
      insertStatement = BuildInsert(new string[] {"Index", "Ordinal", "Id", "CatalogName", "SchemaName", "FunctionName", "ParameterName", "ParamType", "DataType", "ColumnSize", 
        "Precision", "Scale", "IsNullable", "IsRequired", "DataTypeName", "Description", "ExtraInfo", "CreateTime", "Version", "Edition"}, 
        new object[] { new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), new SqlValueExpression("@p3"), new SqlValueExpression("@p4"), new SqlValueExpression("@p5"), new SqlValueExpression("@p6"), new SqlValueExpression("@p7"), new SqlValueExpression("@p8"), new SqlValueExpression("@p9"), 
        new SqlValueExpression("@p10"), new SqlValueExpression("@p11"), new SqlValueExpression("@p12"), new SqlValueExpression("@p13"), new SqlValueExpression("@p14"), new SqlValueExpression("@p15"), new SqlValueExpression("@p16"), new SqlValueExpression("@p17"), this.Version, this.Edition });
    }

    /// <summary>
    /// Builds a parameterised select whose criteria use named placeholders, with the matching
    /// values collected in queryParameters and passed through CollectParameters.
    /// </summary>
    public MetadataQuery SelectParameters(string catalog, string schema, string procedure) {
      SqlSelectStatement select = new SqlSelectStatement();
      select.SetTable(this.selectStatement.GetTable());
      select.SetColumns(this.selectStatement.GetColumns());

      QueryParameterCollection queryParameters = new QueryParameterCollection();
      ItemCollection<SqlConditionNode> criteria = new ItemCollection<SqlConditionNode>();

      // A null argument adds no condition, so that column is not filtered; an empty string is not
      // null and still adds an exact-match condition.
      if (catalog != null) {
        criteria.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression("@CatalogName")));
        queryParameters.Add(new QueryParameter("CatalogName", catalog));
      }
      if (schema != null) {
        criteria.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression("@SchemaName")));
        queryParameters.Add(new QueryParameter("SchemaName", schema));
      }
      if (procedure != null) {
        criteria.Add(new SqlCriteria(new SqlGeneralColumn("FunctionName"), ComparisonType.EQUAL, new SqlValueExpression("@FunctionName")));
        queryParameters.Add(new QueryParameter("FunctionName", procedure));
      }

      // With all three arguments null no WHERE clause is set and every cached row is returned,
      // still ordered by Index.
      if (criteria.GetCount() > 0) {
        select.SetCriteria(SqlUtilities.JoinConditions(criteria, SqlLogicalOperator.And));
      }

      select.SetOrderBy(this.selectStatement.GetOrderBy());

      SqlParser parser = new SqlParser(select);
      return new MetadataQuery(parser, CollectParameters(select, queryParameters));
    }

    /// <summary>
    /// Unlike SelectParameters, the filter values are embedded as string literals rather than
    /// placeholders, which is why the returned parameter collection is empty.
    /// </summary>
    public MetadataQuery DeleteParameters(string catalog, string schema, string procedure) {
      SqlDeleteStatement delete = new SqlDeleteStatement();
      delete.SetTable(this.deleteStatement.GetTable());

      ItemCollection<SqlConditionNode> criteria = new ItemCollection<SqlConditionNode>();
      // The template's own criteria come first and the non-null filters are ANDed after it.
      criteria.Add(this.deleteStatement.GetCriteria());

      if (catalog != null) {
        criteria.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalog)));
      }
      if (schema != null) {
        criteria.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, schema)));
      }
      if (procedure != null) {
        criteria.Add(new SqlCriteria(new SqlGeneralColumn("FunctionName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, procedure)));
      }

      delete.SetCriteria(SqlUtilities.JoinConditions(criteria, SqlLogicalOperator.And));

      return new MetadataQuery(new SqlParser(delete), new QueryParameterCollection());
    }

    /// <summary>
    /// Returns a new parser over the shared insert template on each call.
    /// </summary>
    public SqlParser GetInsertParser() {
      return new SqlParser(this.insertStatement);
    }

    public SpParameterInfo[] ReadParameterInfos(IResultSet reader) {
      ProcedureParameterCollection parameters = new ProcedureParameterCollection();
      
      ValueConverter4 converter = new ValueConverter4();

      // Only the first row's CreateTime, column 16, goes through ValidateNotExpired; a result with
      // no rows skips the check and returns an empty array.
      bool columnInfoVerified = false;
      while (reader.Next()) {
        if (!columnInfoVerified) {
          ValidateNotExpired(reader.GetValue(16, 6));
          columnInfoVerified = true;
        }
        
        // Columns 0 to 15 are read in select order, and the last argument of each helper is the
        // fallback it may use, for example 16 for DataType, 255 for ColumnSize and Precision, and
        // true for IsNullable; ExtraInfo is passed through ValueConverter4 before the item is
        // built.
        parameters.AddItem(new SpParameterInfo(
            GetIntOrDefault(reader, 0, 0), 
            GetStringOrDefault(reader, 1, null), 
            GetStringOrDefault(reader, 2, null), 
            GetStringOrDefault(reader, 3, null), 
            GetStringOrDefault(reader, 4, null), 
            GetStringOrDefault(reader, 5, null), 
            GetIntOrDefault(reader, 6, 0), 
            GetIntOrDefault(reader, 7, 16), 
            GetIntOrDefault(reader, 8, 255), 
            GetIntOrDefault(reader, 9, 255), 
            GetIntOrDefault(reader, 10, 0), 
            GetBoolOrDefault(reader, 11, true), 
            GetBoolOrDefault(reader, 12, false), 
            GetStringOrDefault(reader, 13, null), 
            GetStringOrDefault(reader, 14, null), 
            converter.Convert(GetStringOrDefault(reader, 15, null))));
      }

      return parameters.ToParameterArray();
    }
  }
}
