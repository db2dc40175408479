/*
 * Keeps a cached table of index metadata, one row per index column, built on the column-table base
 * class. The constructor defines the columns and stores select, delete and insert templates in
 * properties inherited from ColumnsTable. ReadIndexInfos turns rows from that select back into
 * IndexInfo objects, reading columns by their position in the select list.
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
  /// Unlike FuncParamsTable, it keeps its statements in SelectStatement, TableDeleteStatement and
  /// InsertStatement inherited from ColumnsTable rather than its own fields.
  /// </summary>
  internal sealed class IndexesTable : ColumnsTable {
    public IndexesTable(SqlTable table) {
          // The 15 passed to Initialize equals the number of column definitions added below.
          Initialize(table, 15);
          ColumnDefinitions.Add(BuildColumnDefinition("Index", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Ordinal", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("CatalogName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("SchemaName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("TableName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("ColumnName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("IndexName", "VARCHAR", "512"));
          ColumnDefinitions.Add(BuildColumnDefinition("SortOrder", "VARCHAR", "20"));
          ColumnDefinitions.Add(BuildColumnDefinition("IsUnique", "BIT", null));
          ColumnDefinitions.Add(BuildColumnDefinition("IsPrimary", "BIT", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Type", "INTEGER", null));
          ColumnDefinitions.Add(BuildColumnDefinition("ExtraInfo", "TEXT", "10000"));
          ColumnDefinitions.Add(BuildColumnDefinition("CreateTime", "TIMESTAMP", null));
          ColumnDefinitions.Add(BuildColumnDefinition("Version", "VARCHAR", "50"));
          ColumnDefinitions.Add(BuildColumnDefinition("Edition", "VARCHAR", "50"));

      // Positions in this list are the indices ReadIndexInfos reads, from Ordinal at 0 to
      // ExtraInfo at 10 and CreateTime at 11; Version and Edition are selected but never read
      // there.
      this.SelectStatement = BuildSelect(new string[] {"Ordinal", "CatalogName", "SchemaName", "TableName", "ColumnName", "IndexName", "SortOrder", "IsUnique", "IsPrimary", "Type", 
        "ExtraInfo", "CreateTime", "Version", "Edition"}, null, null, new string[] {"Index"});
      TableDeleteStatement = BuildDelete(null, null);
      // @p0 to @p12 bind the first thirteen columns in list order, while Version and Edition take
      // this table's own values.
      this.InsertStatement = BuildInsert(new string[] {"Index", "Ordinal", "CatalogName", "SchemaName", "TableName", "ColumnName", "IndexName", "SortOrder", "IsUnique", "IsPrimary", 
        "Type", "ExtraInfo", "CreateTime", "Version", "Edition"}, 
        new object[] { new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), new SqlValueExpression("@p3"), new SqlValueExpression("@p4"), new SqlValueExpression("@p5"), new SqlValueExpression("@p6"), new SqlValueExpression("@p7"), new SqlValueExpression("@p8"), new SqlValueExpression("@p9"), 
        new SqlValueExpression("@p10"), new SqlValueExpression("@p11"), new SqlValueExpression("@p12"), this.Version, this.Edition });
    }

    public IndexInfo[] ReadIndexInfos(IResultSet reader) {
      IndexCollection indexes = new IndexCollection();
      
      ValueConverter4 converter = new ValueConverter4();

      bool columnInfoVerified = false;
      while (reader.Next()) {
        if (!columnInfoVerified) {
          // Only the first row's CreateTime, column 11, is validated; with no rows nothing is
          // checked and an empty array is returned.
          ValidateNotExpired(reader.GetValue(11, 6));
          columnInfoVerified = true;
        }
        // These are direct casts with no fallback, so a null returned for Ordinal, IsUnique,
        // IsPrimary or Type makes the unboxing cast throw.
        int ordinal = (int)reader.GetValue(0, 11);
        string catalog = (string)reader.GetValue(1, 16);
        string schema = (string)reader.GetValue(2, 16);
        string table = (string)reader.GetValue(3, 16);
        string column = (string)reader.GetValue(4, 16);
        string index = (string)reader.GetValue(5, 16);
        string sortOrder = (string)reader.GetValue(6, 16);
        bool unique = (bool)reader.GetValue(7, 3);
        bool primary = (bool)reader.GetValue(8, 3);
        int type = (int)reader.GetValue(9, 11);
        string extraInfo = (string)reader.GetValue(10, 16);
        
        // The constructor takes the index name before the column name and the ordinal near the
        // end, so its argument order differs from the select order.
        indexes.AddItem(new IndexInfo(catalog, schema, table, index, column, unique, primary, type, sortOrder, ordinal, converter.Convert(extraInfo)));
      }

      return indexes.ToIndexArray();
    }

  }
}
