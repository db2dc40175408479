/*
 * Adapts the insert/update command pipeline to DELETE by overriding its hooks with a
 * delete-specific target, mode checks and SQL text. When the DELETE carries a sub-select,
 * temp-table mode is on, the target is that sub-select's table, and BuildInsertFromTemp emits a
 * DELETE whose select reads from a "#Temp" copy of the target.
 */
using C=EvdeFen.Sql;
namespace SqlNormalization
{
internal  class DeleteStatementBuilder : SqlUpdateCommand
{
private C.SqlCollection<C.SqlColumn> nonKeyColumns;
public DeleteStatementBuilder() : base()
{
// The base reads its optimization setting from this option, so deletes use the delete-specific
// behavior.
InsertOptimizationOption=C.DbOptions.@DeleteOptimizationBehavior;
}
public override void ApplyPassThrough()
{
    base.ApplyPassThrough();
    bool flag = !AllowPassThrough || Parser.GetDelete() == null;
    if (flag)
    {
        return;
    }
    SetOption(ConnectionPermissions.Delete, "DELETE");
}
protected internal override int GetInsertMethod(C.IDataMetadata metadata,C.SqlStatement statement)
{
    // Method 0 is used only for an unfiltered delete on a connection supporting delete-all, for
    // example DELETE FROM T with SupportDeleteAll true; every other case defers to the base.
    bool flag = Parser.GetStatement().GetCriteria() != null || !Connection.GetBoolOption(C.DbOptions.@SupportDeleteAll,false);
    if (!flag)
    {
        return 0;
    }
    return base.GetInsertMethod(metadata,statement);
}
protected internal override bool IsTempTableMode()
{
    return Parser != null && Parser.GetDelete() != null && Parser.GetDelete().GetSelect() != null;
}
protected internal override C.SqlTable GetTargetTable()
{
    if (Parser != null && Parser.GetDelete() != null && Parser.GetDelete().GetSelect() != null) return Parser.GetDelete().GetSelect().GetTable();
    return null;
}
protected internal override string BuildInsertFromTemp(C.SqlCollection<C.SqlColumn> columns,C.ColumnInfo[] infos)
{
    C.SqlCollection<C.SqlColumn> sublist=new C.SqlCollection<C.SqlColumn>();
    foreach(C.ColumnInfo info in infos)
    {
        // The alias is preferred over the column name, so the select lists the names as they
        // appear in the temp table.
        sublist.Add(new C.SqlGeneralColumn((!StringHelper.IsNullOrEmpty(info.GetColumnAlias())?info.GetColumnAlias():info.GetColumnName())));
    }
    C.SqlSelectStatement statement=new C.SqlSelectStatement((C.Dialect)null);
    // For a target named Orders this reads from Orders#Temp in the same catalog and schema.
    string name=TargetTable.GetName() + "#Temp";
    statement.SetTable(C.SqlTable.CreateBuilder(TargetTable.GetCatalog(),TargetTable.GetSchema(),name).Build());
    statement.SetColumns(sublist);
    C.SqlDeleteStatement deletestatement=new C.SqlDeleteStatement((C.Dialect)null);
    deletestatement.SetTable(TargetTable);
    deletestatement.SetSelect(statement);
    C.SqlBuilder query=C.SqlBuilder.CreateBuilder();
    query.SetStatement(deletestatement);
    return query.Build();
}
/// <summary>
/// Produces an unfiltered DELETE FROM of the whole target table.
/// </summary>
protected internal override string BuildDeleteSql(C.SqlCollection<C.SqlColumn> columns)
{
    C.SqlBuilder builder = C.SqlBuilder.CreateBuilder();
    string str = builder.BuildTable(TargetTable);
    SqlTextBuilder builder1=new SqlTextBuilder();
    builder1.Append("DELETE FROM ").Append(str);
    return builder1.ToString();
}
protected internal override bool IsBulkInsertMode()
{
    // Bulk mode applies when the batch operation mode is "General" or the statement hint contains
    // BULK_DELETE, ignoring case.
    return StringHelper.IsKeyMatch("General",Connection.GetOption(C.DbOptions.BatchOperationMode))||StringHelper.ContainsIgnoreCase(Connection.GetStatementHint(this.Parser.GetStatement()),"BULK_DELETE");
}
protected internal override int GetResultFlags()
{
    return ((InsertCommand3)this).ResultFlags;
}
protected internal override C.SqlCollection<C.SqlColumn> GetDeleteColumns()
{
    // Computed once from the IColumnSource service and reused on later calls.
    if (nonKeyColumns == null)
    {
        var statementcompiler = (IColumnSource)Session.GetService(typeof(IColumnSource));
        nonKeyColumns = statementcompiler.GetNonKeyColumns(Session,GetMetadata(),GetParser().GetStatement());
    }
    return nonKeyColumns;
}
}
} //namespace
