/*
 * Rewrites table references in table clauses of a SQL tree. It fills in the catalog and schema
 * from configured defaults when the matching keep bits are set, and cuts table names to a length
 * limit if one is positive. When any part changes, the table is rebuilt with its joins, query,
 * pivot and other attachments copied over. Subquery columns are cloned and run through the same
 * modifier.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class CacheSyncOptions : SqlModifier
  {
    private int maxNameLength;
    private int keepFlags;
    private string defaultCatalog;
    private string defaultSchema;

    public CacheSyncOptions()
    {
      this.maxNameLength = -1;
      // Bit 4 keeps the catalog and bit 2 keeps the schema; Visit never reads bit 1.
      this.keepFlags = 7;
      this.defaultCatalog = (string) null;
      this.defaultSchema = (string) null;
    }

    public void SetKeepFlags(int flags)
    {
      this.keepFlags = flags;
    }

    public void SetDefaultCatalog(string catalog)
    {
      this.defaultCatalog = catalog;
    }

    public void SetDefaultSchema(string schema)
    {
      this.defaultSchema = schema;
    }

    protected override SqlTable Visit(SqlTable table)
    {
      if (_clause == CLAUSE_TYPE.TABLE)
      {
        string str = (string) null;
        string catalog = table.GetCatalog();
        // str is still null here, so only the bit matters; a clear bit leaves str null and strips
        // any existing catalog.
        if ((this.keepFlags & 4) > 0 && str == null)
          str = catalog ?? this.defaultCatalog;
        string schema = (string) null;
        string name = table.GetSchema();
        if ((this.keepFlags & 2) > 0 && schema == null)
          schema = name ?? this.defaultSchema;
        string str2 = table.GetName();
        string tableName = str2;
        if (this.maxNameLength > 0 && tableName != null && tableName.Length > this.maxNameLength)
          tableName = StringSlicer.n(tableName, 0, this.maxNameLength);
        bool flag = false;
        if (!StringHelper.IsKeyMatch(catalog, str) || !StringHelper.IsKeyMatch(name, schema) || !StringHelper.IsKeyMatch(str2, tableName))
          flag = true;
        // Without an alias, the old untruncated name becomes the alias.
        if (flag)
          table = EvdeFen.Sql.SqlTable.CreateBuilder(str, schema, tableName).SetAlias(table.HasAlias() ? table.GetAlias() : str2).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
      }
      return base.Visit(table);
    }

    protected override SqlColumn Visit(SqlColumn column)
    {
      if (column is SqlSubQueryColumn)
      {
        // Cloning means the original subquery is replaced only when Modify reports a change.
        SqlQueryStatement sqlQueryStatement = (SqlQueryStatement) ((SqlSubQueryExpression) column.GetExpr()).GetQuery().Clone();
        if (this.Modify(new SqlParser((SqlStatement) sqlQueryStatement)))
          column = (SqlColumn) new SqlSubQueryColumn(column.GetAlias(), (SqlExpression) new SqlSubQueryExpression((SqlStatement) sqlQueryStatement));
      }
      return base.Visit(column);
    }
  }
}
