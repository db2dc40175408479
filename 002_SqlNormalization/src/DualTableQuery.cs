/*
 * Answers queries against the DUAL table without a data source. Normalization records the source
 * table, builds a dependency map for DUAL and expands wildcards. OpenResultSet evaluates the
 * select through a formula result set built over the shared DUAL column set.
 */
using System;
using System.Linq;

namespace SqlNormalization
{
    using C = EvdeFen.Sql;
internal class DualTableQuery : StatementBase
{
static C.ColumnInfo[] dualColumns;
protected internal C.SqlTable sourceTable;
public DualTableQuery() : base() { }
public override void NormalizeStatement()
{
    base.NormalizeStatement();
    Normalize(Parser);
    sourceTable=GetTable3();
    // The map stays empty unless the table is named DUAL in any letter case, and its key is
    // lower-cased.
    DependencyMap=CreateDualTableMap("","",sourceTable.GetName(),null);
    if (!StringHelper.IsNullOrEmpty(sourceTable.GetName())&&Parser.GetSelect()!=null)
    {
		ReplaceParser(WildcardExpander.ExpandForMetadataSource(Parser,this));
	}
}
public override EvdeFen.Sql.IResultSet OpenResultSet()
{
    EvdeFen.Sql.SqlQueryStatement select=Parser.GetSelect();
    string alias=sourceTable.HasAlias()?sourceTable.GetAlias():null;
    ColumnCollection parentinfo=GetDualColumns(null,null,"dual");
    ColumnCollection info=new ColumnCollection();
    foreach (var item in parentinfo.ToArray())
    {
        // Each column keeps its table name but takes the source table's alias as its table label
        // when one exists.
        info.AddItem(C.MetaInfo.CreateFrom(item.GetOrdinal(),item.GetTableName(),StringHelper.IsNullOrEmpty(alias)?item.GetTableName():alias,item.GetColumnName(),item.GetColumnName(),item));
    }
    var query=new DataTypeList();
    // The type list passed with the columns holds one null entry.
    query.Add(null);
    var metadata=new ResultSetBuilder(Connection,null).WithColumn(info.ToArray(), query).GetResultSet();
    var parameters=new StatementFormulaContext(Connection,null,new C.ColumnInfo[0]);
    parameters.SetOption(C.DbOptions.@SourceResolvesFunctions, "Disable");
    var results=new FormulaResultSet(Connection,select,metadata);
    results.SetColumnInfoResolver(new ColumnResolver3(metadata.GetMetadata()));
    results.SetRowState(parameters);
    results.SetUseAliases(false);
    results.Initialize();
    return results;
}
protected internal virtual KeyedMap<string, ColumnCollection> CreateDualTableMap(string catalog,string schema,string table,ItemCollection<C.SqlJoin> joins)
{
    var datasourceinfo = new KeyedMap<string,ColumnCollection>();
    if(StringSlicer.EqualsIgnoreCase(table,"DUAL"))
    {
        datasourceinfo.Put(table.ToLower(),GetDualColumns(catalog,schema,table.ToLower()));
    }
    return datasourceinfo;
}
/// <summary>
/// The column array is built once under syncLock from the first caller's arguments and shared by
/// all instances; arguments on later calls are ignored. Each call returns a new collection around
/// the shared array.
/// </summary>
private ColumnCollection GetDualColumns(string catalog,string schema,string table)
{
    lock (syncLock)
    {
        if (dualColumns == null)
        {
            dualColumns = ColumnFactory.CreateDualColumns(catalog, schema, table);
        }
    }
    return new ColumnCollection(dualColumns);
}

protected internal static object syncLock = new object();
}
} //namespace
