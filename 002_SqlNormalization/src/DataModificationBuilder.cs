/*
 * Turns key and value column mappings into one parameterized DELETE, INSERT, upsert or UPDATE
 * statement and renders it as SQL text. BuildStatement chooses the statement kind from which
 * collections are filled. The chosen Build method then fills the column list and, for UPDATE and
 * DELETE, a WHERE clause from BuildCriteria. Each placeholder is named @_n, where n is the count
 * of Parameters at that moment, and a matching entry is appended at once, so the placeholders and
 * Parameters stay in the same order.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
  internal class DataModificationBuilder {
    public string Catalog = "";
    public string Schema = "";
    public string TableName = "";
    /// <summary>
    /// Columns that identify the row; each becomes an equality test in the WHERE clause of an
    /// UPDATE or DELETE.
    /// </summary>
    public ItemCollection<ColumnMapping3> KeyColumns = new ItemCollection<ColumnMapping3>();
    public ItemCollection<ColumnMapping3> ValueColumns = new ItemCollection<ColumnMapping3>();
    /// <summary>
    /// Output list that grows while a statement is built; nothing here clears it, so numbering
    /// continues from any entries it already holds.
    /// </summary>
    public ItemCollection<ColumnMapping3> Parameters = new ItemCollection<ColumnMapping3>();
    public bool IsUpsert = false;
    /// <summary>
    /// When set, non-empty Catalog and Schema are passed with the table name, and empty ones become
    /// null; otherwise only TableName is used.
    /// </summary>
    public bool SkipQualifier = false;


    public string BuildStatement() {
      return this.BuildStatement(null);
    }


    public string BuildStatement(SqlBuilder builder) {
      SqlStatement statement;
      // With both collections empty there is nothing to build, so it fails before any Parameters
      // entry is added.
      if (this.ValueColumns.GetCount() == 0 && this.KeyColumns.GetCount() == 0)
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Unable to execute command: either 'after' or 'before' must be present.", new object[0]);


      // Example: value and key columns with IsUpsert false give an UPDATE; no value columns give a
      // DELETE; value columns with no key columns give an INSERT.
      if (this.ValueColumns.GetCount() == 0) {
        statement = this.BuildDelete();
      } else if (IsUpsert || this.KeyColumns.GetCount() == 0) {
        statement = this.BuildInsert();
      } else {
        statement = this.BuildUpdate();
      }

      if (builder == null)
        builder = SqlBuilder.CreateBuilder();

      return builder.Build(statement);
    }


    private SqlStatement BuildUpdate() {
      SqlTable table;
      // Counts the value columns dropped so far because they match their key.
      int skipped = 0;
      SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
      using (ItemEnumerator<ColumnMapping3> values = this.ValueColumns.GetItemEnumerator()) {
        while (values.MoveNext()) {
          ColumnMapping3 column = values.Current;
          string value = column.ValueName;
          // Example with three value columns, each equal to its key: skipped becomes 1 and 2 for
          // the first two, which are dropped, and 3 for the third, which is not below 3 and stays.
          // A value column with no key of the same name is kept.
          bool unchanged = false;
          using (ItemEnumerator<ColumnMapping3> keys = this.KeyColumns.GetItemEnumerator()) {
            while (keys.MoveNext()) {
              ColumnMapping3 key = keys.Current;
              // Names are compared as given, before unquoting, and case-sensitively.
              if (key.ColumnName.Equals(column.ColumnName)) {
                string keyValue = key.ValueName;
                // A value column whose source matches its key column's source is dropped from the
                // SET list, so a key column that did not change is reassigned only when all match.
                if (keyValue.Equals(value))
                  unchanged = true;

                break;
              }
            }
          }

          // If every value column matches its key, the last one is kept so the SET list is not empty.
          if (unchanged && ++skipped < this.ValueColumns.GetCount())
            continue;
          // SET placeholders are numbered before BuildCriteria runs, so with two SET columns and
          // one key the WHERE test uses @_2.
          int index = Parameters.GetCount();
          columns.Add(new SqlGeneralColumn(UnquoteIdentifier(column.ColumnName), new SqlValueExpression("@_" + index)));
          Parameters.Add(new ColumnMapping3("_" + index, UnquoteIdentifier(column.ValueName), column.DataType));
        }
      }

      if (SkipQualifier) {
        string name = (StringHelper.IsNullOrEmpty(this.TableName) ? null : this.TableName);
        table = SqlTable.CreateBuilder((StringHelper.IsNullOrEmpty(Catalog) ? null : Catalog), (StringHelper.IsNullOrEmpty(Schema) ? null : Schema), name).Build();
      } else {
        table = SqlTable.CreateBuilder(this.TableName).Build();
      }

      SqlUpdateStatement statement = new SqlUpdateStatement(null);
      statement.SetTable(table);
      statement.SetCriteria(BuildCriteria());
      statement.SetColumns(columns);
      return statement;
    }


    private SqlStatement BuildInsert() {
      SqlTable table;
      SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
      using (ItemEnumerator<ColumnMapping3> values = this.ValueColumns.GetItemEnumerator()) {
        while (values.MoveNext()) {
          ColumnMapping3 column = values.Current;
          // Key columns play no part here; only value columns become inserted columns.
          int index = Parameters.GetCount();
          columns.Add(new SqlGeneralColumn(UnquoteIdentifier(column.ColumnName), new SqlValueExpression("@_" + index)));
          Parameters.Add(new ColumnMapping3("_" + index, UnquoteIdentifier(column.ValueName), column.DataType));
        }
      }

      if (SkipQualifier) {
        string name = (StringHelper.IsNullOrEmpty(this.TableName) ? null : this.TableName);
        table = SqlTable.CreateBuilder((StringHelper.IsNullOrEmpty(Catalog) ? null : Catalog), (StringHelper.IsNullOrEmpty(Schema) ? null : Schema), name).Build();
      } else {
        table = SqlTable.CreateBuilder(this.TableName).Build();
      }

      SqlStatement statement;
      if (this.IsUpsert) {
        statement = new SqlUpsertStatement(null);
      } else {
        statement = new SqlInsertStatement(null);
      }

      statement.SetTable(table);
      statement.SetColumns(columns);
      return statement;
    }


    /// <summary>
    /// Strips one pair of surrounding double quotes, so "Name" becomes Name; a bare "" of length
    /// two or an unquoted name comes back unchanged.
    /// </summary>
    protected internal static string UnquoteIdentifier(string name) {
      string retVal;
      if (name.Length > 2 && name.StartsWith("\"") && name.EndsWith("\"")) {
        retVal = StringSlicer.Slice(name, 1, name.Length - 1);
      } else {
        retVal = name;
      }

      return retVal;
    }


    private SqlStatement BuildDelete() {
      SqlTable table;
      SqlDeleteStatement statement = new SqlDeleteStatement(null);
      if (SkipQualifier) {
        string name = (StringHelper.IsNullOrEmpty(this.TableName) ? null : this.TableName);
        table = SqlTable.CreateBuilder((StringHelper.IsNullOrEmpty(Catalog) ? null : Catalog), (StringHelper.IsNullOrEmpty(Schema) ? null : Schema), name).Build();
      } else {
        table = SqlTable.CreateBuilder(this.TableName).Build();
      }

      statement.SetTable(table);
      statement.SetCriteria(BuildCriteria());
      return statement;
    }


    private SqlConditionNode BuildCriteria() {
      SqlConditionNode retVal = null;
      using (ItemEnumerator<ColumnMapping3> keys = this.KeyColumns.GetItemEnumerator()) {
        while (keys.MoveNext()) {
          ColumnMapping3 column = keys.Current;
          int index = Parameters.GetCount();
          if (retVal == null) {
            retVal = new SqlCriteria(new SqlGeneralColumn(UnquoteIdentifier(column.ColumnName)), ComparisonType.EQUAL, new SqlValueExpression("@_" + index));
          } else {
            retVal = new SqlCondition(retVal, SqlLogicalOperator.And,
              new SqlCriteria(new SqlGeneralColumn(UnquoteIdentifier(column.ColumnName)), ComparisonType.EQUAL, new SqlValueExpression("@_" + index)));
          }

          Parameters.Add(new ColumnMapping3("_" + index, UnquoteIdentifier(column.ValueName), column.DataType));
        }
      }

      return retVal;
    }
  }
}
