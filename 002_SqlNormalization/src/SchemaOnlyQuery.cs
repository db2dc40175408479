/*
 * Query variant without caching, where normalization only binds parameters and applies modifiers,
 * Normalize does nothing, and execution goes straight to data access. When the option-two flag is
 * set and the connection lacks native schema-only support, an empty result describing the columns
 * is built locally instead.
 */
using System;

using C=EvdeFen.Sql;
namespace SqlNormalization
{
internal  class SchemaOnlyQuery : AutoCacheQuery
{
public override void NormalizeStatement()
{
BindParameters();
ApplyModifiers();
}
public override C.IResultSet OpenResultSet()
{
    bool flag = OptionFlags.HasOptionTwo(ExecutionFlags);
    if(flag&&!Connection.GetBoolOption(C.DbOptions.@SupportSchemaOnlyQuery,false))
    {
    C.SqlParser parser=Parser;
    C.SqlTable table=GetTable3();
    var data=new KeyedMap<string,ColumnCollection>();
    if(table!=null && table.GetName()!=null)
    {
    // The column lookup runs with validation, caching, change tracking and error logging all
    // turned off.
    var log = new ConnectionFlags();
    log.ValidateInput = false;
    log.UseCache = false;
    log.TrackChanges = false;
    log.LogErrors = false;
    C.ColumnInfo[] indexes=Connection.GetColumns(table.GetCatalog(),table.GetSchema(),table.GetName(), log);
    var columns=new C.SqlCollection<C.SqlColumn>();
    for(int i=0;i<indexes.Length;i++)
    {
        if(indexes[i].GetIsKey())
        {
            columns.Add(new C.SqlGeneralColumn(indexes[i].GetColumnName()));
        }
    }
    // With key columns present, only the keys of TargetTable are projected, and the full column
    // list is registered under the lowercased table name. Without keys, the original parser is
    // used with an empty map.
    if(columns.Size()>0)
    {
        var projreq=new C.SqlSelectStatement((C.Dialect)null);
        projreq.SetColumns(columns);
        projreq.SetTable(TargetTable);
        parser=new C.SqlParser(projreq);
        data.Put(table.GetName().ToLower(),new ColumnCollection(indexes));
    }
}
var query=new MappedResultSet(Connection,parser.GetStatement(),new ItemCollection<IPropertyBag>());
query.Initialize(data);
return query;
    }
    return ExecuteUncached();
}
public override void Normalize(C.SqlParser info)
{
}
protected internal override C.IResultSet ExecuteUncached()
{
    var Oc = GetDataAccess();
    var Oa = new C.SQLQuery(Parser,GetAttempt(),null,null);
    int Lu = GetExecutionFlags();
    CurrentStatement=Oc.CreateStatement(Oa);
    return Oc.ExecuteQuery(CurrentStatement,Parameters,Lu);
}
}
} //namespace
