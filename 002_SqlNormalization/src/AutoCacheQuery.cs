/*
 * Runs a SELECT in one of several ways, chosen per execution: as stored-procedure or metadata-only
 * results, through passthrough for function-value tables, from already-completed cached
 * dependencies, or by replicating every source table into a cache and running a rewritten copy of
 * the query against those replicas. NormalizeStatement fixes cacheMode to 1 or 2 unless
 * SetCacheMode already set a nonzero value, and OpenResultSet later reads it, so normalization has
 * to run before opening. Subclasses supply ExecuteUncached, which is the fallback when no other
 * branch returns a result.
 */
using System;

using C=EvdeFen.Sql;
namespace SqlNormalization
{
    internal abstract class AutoCacheQuery : StatementBase
    {
/// <summary>
/// Fallback execution path for OpenResultSet when none of the metadata, passthrough,
/// completed-cache or replication branches produces a result.
/// </summary>
protected internal abstract C.IResultSet ExecuteUncached();
public void SetCacheMode(int mode)
{
cacheMode=mode;
}
protected internal override void OnBeforeExecute()
{
    // The connection checks run only when the value 2 bit is set in the retry count: a count of 2,
    // 3 or 6 triggers them, while 1 or 4 does not. Null is tested first so IsOpen is never called
    // on a missing connection.
    if((GetRetryCount()&2)>0)
    {
        if(Connection==null)
        {
            throw StatusErrors.Create(240);
        }
        if(!Connection.IsOpen())
        {
            throw StatusErrors.Create(201);
        }
    }
}
public override void ApplyPassThrough()
{
    base.ApplyPassThrough();
    if(!Connection.IsCatalogFilterDisabled())
    {
    ApplyCatalogSchemaFilter();
    }
    // SELECT INTO gets its own permission option on top of whatever the base pass-through applied.
    if(AllowPassThrough&&Parser.GetStatementType()==C.StatementType.SELECTINTO)
    {
        SetOption(ConnectionPermissions.SelectInto, "SELECTINTO");
    }
}
public override void NormalizeStatement()
{
    // The mode is resolved only while still 0, so a value set through SetCacheMode survives. Mode
    // 2 needs GetGetDeleted to return null and the session "autocache" property to be true
    // (default false); anything else gives mode 1.
    if(cacheMode==0)
    {
        if(Parser.GetGetDeleted()==null&&Session.GetBoolProperty("autocache",false))
        {
        cacheMode=2;
        }
        else
        {
        cacheMode=1;
        }
    }
    if (Parser.GetSelect()!=null && Parser.GetSelect().GetColumns()!=null)
        new ColumnCollectionFilter().Modify(Parser);

    // Base normalization is skipped while a cache context is active.
    if (!CacheContext.IsActive())
        base.NormalizeStatement();
}
public override C.IResultSet OpenResultSet()
{
    // Besides selecting the metadata and stored-procedure branch, this flag also blocks table
    // replication further down.
    bool flag = OptionFlags.HasOptionTwo(ExecutionFlags);
    if(flag)
    {
    // If the function table is not ExecSp, or the procedure returns null, control falls through to
    // the passthrough and cache logic below.
    if(HasFunctionTable(Parser.GetSelect()))
    {
        if(Parser.GetSelect()!=null && Parser.GetSelect().GetTable()!=null && StringHelper.IsKeyMatch("ExecSp", Parser.GetSelect().GetTable().GetName()))
        {
            var list = ExecuteStoredProcedure();
        if(list!=null)
        {
            return list;
        }
        }
    }
    else if(!Session.GetBoolOption(C.DbOptions.@SupportSchemaOnlyQuery,false))
    {
    // A SELECT with an empty table name is accepted only if every column is constant, so SELECT 1,
    // 'a' is evaluated locally by FormulaResultSet over an empty column set with source function
    // resolution disabled, while SELECT x throws.
    if(Parser.GetSelect()!=null && Parser.GetSelect().GetTableName().Equals(""))
    {
        var columns=Parser.GetSelect().GetColumns();
        foreach(C.SqlColumn column in columns)
        {
            if(!C.SqlUtilities.IsConstantColumn(column))
            {
                throw DriverExceptionFactory.CreateDriverException(C.ErrorSource.STMT, "The table name is not specified.");
            }
        }
        var query=new ResultSetBuilder(Session,null).WithColumns(new C.ColumnInfo[0],new ItemList2<DataTypeList>()).GetResultSet();
        var parameters=new StatementFormulaContext(Session,null,new C.ColumnInfo[0]);
        parameters.SetOption(C.DbOptions.@SourceResolvesFunctions, "Disable");
        var results=new FormulaResultSet(Session,Parser.GetStatement(),query);
        results.SetColumnInfoResolver(new ColumnResolver3(query.GetMetadata()));
        results.SetRowState(parameters);
        results.SetUseAliases(false);
        results.Initialize();
        return results;
    }
    var parser=Parser;
    // Column metadata is resolved without running the query, and the first resolution error stops
    // the loop and is thrown. Extra details are collected only for join queries.
    var an=new MetaInfoCollector(Session.GetBoolOption(C.DbOptions.@FlexibleSchema,false));
    an.SetIncludeDetails(parser.GetStatement().IsJoinQuery());
    an.SetPseudoColumnFilter(Connection.GetPseudoColumnFilter());
    var columns1=parser.GetStatement().GetColumns();
    var transformer=GetMetaQuery(Session,parser.GetStatement());
    for(int i=0;i<columns1.Size();i++)
    {
        transformer.ResolveColumn(columns1.Get(i),an);
        if(an.GetError()!=null)
        {
            throw an.GetError();
        }
    }
	// With no TargetTable the resolved columns become an empty result; when TargetTable is set,
	// the result is built from the parser and that table.
	if(TargetTable==null)
    {
		return new ResultSetBuilder(Connection,null).WithColumns(an.GetColumnList().ToArray(),new ItemList2<DataTypeList>()).GetResultSet();
	}
    return new ResultSetBuilder(Session,null).CreateFromParser(Parser,an.GetColumnList(),null,TargetTable);
    }
    }
	// Passthrough runs only when no cache context is active and the outer FROM table is a
	// function-value table.
	bool foundatransactionedcommand=CacheContext.IsActive()||!IsFunctionTable(Parser);
    if(!foundatransactionedcommand)
    {
    var ala=new PassthroughDataAccess(Connection,Session.GetFunctionNames());
    CurrentStatement=ala.CreateStatement(new C.SQLQuery(Parser,GetAttempt(),null,null));
    return ala.ExecuteQuery(CurrentStatement,Parameters,GetExecutionFlags());
    }
	// Once dependencies are completed, the result comes from a cached cursor over DependencyMap,
	// using the wildcard-expanded parser from GetCacheParser.
	if(IsCompleted)
	{
    var atr=GetCacheParser();
    var atq=new MappedResultSet(Session,atr.GetStatement(),new ItemCollection<IPropertyBag>());
    atq.Initialize(DependencyMap);
    return new ResultSetBuilder(Session,atq).WithCachedCursor(new ExpressionBuilder(),atr.GetStatement(),true).GetResultSet();
	}
    // If any table in the query lives in this schema (default "UserViews"), replication is
    // skipped.
    string aa = Connection.GetConnectionProperty("UserViewsSchemaName");
    if (StringHelper.IsNullOrEmpty(aa))
        aa = "UserViews";
    var ab=new SchemaTableFinder(aa);
    ab.Modify(Parser);
    // Replication needs all three conditions: the option-two flag unset, no table in the
    // user-views schema, and cacheMode 2. Every source table is replicated before the query runs,
    // and any failure is rethrown as a CACHE error that carries the original message.
    if (!flag && !ab.IsSchemaFound() && cacheMode == 2)
    {
        var abb = C.SqlUtilities.GetSourceTables(Parser.GetStatement());
    try
    {
        for (int i = 0; i < abb.Size();i++)
        ReplicateTable(abb.Get(i));
    }
    catch (Exception ex)
    {
        throw DriverExceptionFactory.CreateDriverException(C.ErrorSource.CACHE, "AutoCache execution failed. Please delete the cache data or disable AutoCache and try again. Error:{0}", new object[] { ex, StringHelper.GetMessage(ex) });
    }
    // The query is rewritten on a clone, so Parser stays untouched. Each column of each source
    // table receives an alias, stored under a hash of "fullname[column]" in abg and mapped back to
    // its column info in abh, and the filter and rename rules redirect column references to those
    // aliases.
    var abc = new CachedQuery();
    var abd=(C.SqlParser)Parser.Clone();
    var abe = QueryOptions.Create(Session.GetQueryOptions(),null,null);
    int abf = abb.Size();
    var abg = new KeyedMap<string, string>();
    var abh = new KeyedMap<string, C.ColumnInfo>();
    var abi = new ColumnMappingModifier2();
    for (int i = 0; i < abf; i++)
    {
        var abj = abb.Get(i);
        var abi1 = ConnectionHelpers.CreateColumnSet(Session, abj.GetCatalog(), abj.GetSchema(), abj.GetName());
        var abj1 = abi1.GetCount();
        for (int j = 0; j < abj1; j++)
        {
            var abk = abi1.GetItemAt(j);
            // The map of aliases assigned so far is passed in together with the naming style and
            // case sensitivity.
            var abl = RowLimitModifier.CreateAlias(abg, abj, abk.GetColumnName(), abe.NamingStyle, !abe.CaseSensitive);
            var abm = StringHelper.GetHashKey(abj.GetFullName() + "[" + abk.GetColumnName() + "]");
            abg.Put(abm, abl);
            abh.Put(abl, abk);
            abi.AddFilterRule(abj.GetCatalog(), abj.GetSchema(), abj.GetName(), abk.GetColumnName());
            abi.AddRenameRule(abj.GetCatalog(), abj.GetSchema(), abj.GetName(), abk.GetColumnName(), abl);
        }
    }
    abi.Modify(abd);
    // The rewritten clone runs with sync mode 1 and attempt 1, against the session's data access.
    var abn=new CacheSyncOptions();
    abn.SetMode(1);
    abn.Modify(abd);
    abc.SetConnection(Connection);
    abc.SetParser(abd);
    abc.SetAttempt(1);
    abc.ResolveTable();
    abc.SetDataAccess(Session.GetDataAccess(false));
    var abo=abc.Execute(Parameters);
    var abp=abo.GetMetadata();
    // Metadata is rebuilt by position, pairing result column i with column i of the
    // wildcard-expanded parser. A result column whose name is one of the generated aliases reports
    // its source table and either the query's table alias or that table's name; any other column
    // keeps its own result metadata with no table.
    var abq=new C.ColumnInfo[abp.Length];
    var abr=Parser;
    if (Parser.GetSelect() != null && Parser.GetSelect().IsAsteriskQuery())
        abr = WildcardExpander.ExpandForMetadataSource(Parser, this);
    var abs=abr.GetStatement().GetColumns();
    for(int i=0;i<abp.Length;i++)
    {
        var abt = abs.Get(i);
        var abu = abp[i];
        var abv = abh.Get(abu.GetColumnName());
        if (null == abv)
        {
            var abw = abt.HasAlias() ? abt.GetAlias() : abt.GetColumnName();
            abq[i] = C.MetaInfo.CreateFrom(i, null, null, abt.GetColumnName(), abw, abu);
        }
        else
        {
            var abw = abt.HasAlias() ? abt.GetAlias() : abt.GetColumnName();
            var abx = (abt.GetTable() == null) ? abv.GetTableName() : abt.GetTable().GetAlias();
            abq[i] = C.MetaInfo.CreateFrom(i, abv.GetTableName(), abx, abt.GetColumnName(), abw, abv);
        }
    }
    return new CachedTableResultSet(Session,abo,abq);
    }
    return ExecuteUncached();
}
public override void Normalize(C.SqlParser info)
{
    base.Normalize(info);
}
/// <summary>
/// Builds a REPLICATE statement for one table and runs it through ReplicateCommand. Staleness
/// tolerance comes from "CacheTolerance" (default 600), and the cache connection and provider are
/// taken from session settings only when the command's options leave them empty.
/// </summary>
private void ReplicateTable(C.SqlTable t)
{
    var builder = C.SqlBuilder.CreateBuilder();
    var replstatement = new C.SqlReplicateStatement((C.Dialect)null);
    replstatement.SetTable(t);
    builder.SetStatement(replstatement);
    var action = new ReplicateCommand(false);
    action.SetConnection(Connection);
    action.SetParser(C.SqlParser.Parse(builder.Build()));
    action.SetAttempt(1);
    action.ResolveTable();
    var pki = Connection.GetPrimaryKeys(t.GetCatalog(), t.GetSchema(), t.GetName());
    // A table with no primary key is always fully refreshed.
    if (pki.Length == 0 && action.Options != null)
    {
        action.Options.FullRefresh = true;
    }
    action.ToleranceSeconds = Session.GetIntProperty("CacheTolerance", 600);
    if (action.Options != null && StringHelper.IsNullOrEmpty(action.Options.CacheConnection))
    {
        action.Options.CacheConnection = Session.GetCacheSettings().GetConnection();
    }
    if (action.Options != null && StringHelper.IsNullOrEmpty(action.Options.CacheProvider))
    {
        action.Options.CacheProvider = Session.GetCacheSettings().GetProvider();
    }
    action.Execute(new C.QueryParameterCollection());
}
protected internal C.SqlParser GetCacheParser()
{
    return BuildCacheParser(null);
}
/// <summary>
/// Dependencies are loaded first, then the parser is returned as is, or as a wildcard-expanded copy
/// for asterisk selects.
/// </summary>
protected internal C.SqlParser BuildCacheParser(string tab)
{
    GetDependencies();
    var statement = Parser;
    if (Parser.GetSelect() != null && Parser.GetSelect().IsAsteriskQuery())
    {
        statement = WildcardExpander.ExpandForMetadataSource(Parser, this);
    }
    return statement;
}
/// <summary>
/// TargetTable is resolved from the first argument of the ExecSp function and throws when no
/// arguments exist, then it is used for the procedure query.
/// </summary>
C.IResultSet ExecuteStoredProcedure()
{
    if (Parser.GetSelect() != null)
    {
        var childselectstmt = Parser.GetSelect();
        var table = childselectstmt.GetTable();
        if (table != null && table.IsFunctionValueTable())
        {
            if (StringHelper.IsKeyMatch("ExecSp", table.GetName()))
            {
                var func = table.GetTableValueFunction().GetValues();
                if (func != null && func.Size() > 0)
                {
                    TargetTable = ExecSpTableFunction.ResolveTable(func.Get(0));
                }
                else
                {
                    throw DriverExceptionFactory.CreateDriverException(C.ErrorSource.STMT, "There are no parameters specified in the ExecSP TableValueFunction.");
                }

            }

        }
    }
    return ExecSpTableFunction.QueryProcedureResult(Connection, Parser, TargetTable);
}
/// <summary>
/// Recurses through nested query tables down to the innermost FROM table and returns true only when
/// that table is function-valued; a null statement or table gives false.
/// </summary>
private static bool HasFunctionTable(C.SqlQueryStatement statement)
{
bool f;
if (statement != null)
{
    var b = statement.GetTable();
    if (b != null)
    {
        if (b.IsNestedQueryTable())
        {
            f = HasFunctionTable(b.GetQuery());
            return f;
        }
        if (b.IsFunctionValueTable())
        {
            f = true;
            return f;
        }
    }
}
f = false;
return f;
}
/// <summary>
/// Unlike HasFunctionTable, this checks only the outer FROM table, without recursion.
/// </summary>
private static bool IsFunctionTable(C.SqlParser parser)
{
    if (parser.GetSelect() != null)
    {
        var cursel = parser.GetSelect();
        var ctabl = cursel.GetTable();
        if (ctabl != null && ctabl.IsFunctionValueTable())
        {
            return true;
        }
    }
    return false;
}
/// <summary>
/// 0 means not yet resolved, 1 means run directly, 2 means autocache with replication.
/// </summary>
protected internal int cacheMode = 0;
/// <summary>
/// Visits every table of the statement, and found stays true once any table's schema matches
/// schemaName through IsKeyMatch.
/// </summary>
internal sealed class SchemaTableFinder : C.SqlModifier
{
private bool found = false;
private string schemaName;
public SchemaTableFinder(string schemaName)
{
this.schemaName=schemaName;
}
public bool IsSchemaFound()
{
return found;
}
protected override C.SqlTable Visit(C.SqlTable table)
{
bool flag = StringHelper.IsKeyMatch(table.GetSchema(), schemaName);
if(flag)
{
found=true;
}
return base.Visit(table);
}
}
}
} //namespace
