/*
 * Turns one table reference on the inner side of a join into a result set. BuildResult picks a
 * route and logs it through the statement tracer: pivot and nested-join tables are first rebuilt
 * into queries by the planner, and derived tables and CTEs keep their own query. It then hands off
 * to ExecuteStatement for statement objects, or to ExecuteTable for everything else. ExecuteTable
 * tries cheaper answers first (dummy and VALUES tables, sources from the statement context,
 * metadata-only replies, paging, vertical slicing, shared cursors) before a real pushed execution.
 * The base class then reads rows through ResetToStart, ReadRow and the paging overrides, which
 * share the canReadRow flag.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Transactions;
using System.Security;
using System.Runtime;
using EvdeFen.Sql;

namespace SqlNormalization {
internal class JoinPushdownResultSet : JoinResultSetBase<EvdeFen.Sql.IResultSet> {
/// <summary>
/// Executor for pushed queries when the join is not left-semi; it is also handed to PagedResultSet2
/// and used for direct pushes of plain aliased selects.
/// </summary>
private ChainedDataAccess chainedAccess;
/// <summary>
/// Supplies the connection, wraps parsers into executable statements and runs recursive and
/// re-entrant queries; for left-semi joins it also creates a separate executor.
/// </summary>
private IDataAccessor dataAccessor;
private bool isLeftSemi;
private bool useRsbTime;
/// <summary>
/// Gate for ReadRow: ResetToStart and MoveToNextPage set it, and ReadRow clears it once the cursor
/// is exhausted, so later reads return null until the result is repositioned.
/// </summary>
private bool canReadRow = false;
internal JoinPushdownResultSet(ChainedDataAccess access, IDataAccessor accessor, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.JoinType joinType, SourceAliases aliases, bool flag, IQueryContext context) : base(table, joinType, aliases, flag, context) {
this.chainedAccess=access;
this.dataAccessor=accessor;
this.isLeftSemi=joinType == EvdeFen.Sql.JoinType.LEFT_SEMI;
// Read once here and passed to every DataValueWrapper that ReadRow builds.
this.useRsbTime=accessor.GetDataConnection().GetBooleanOption(EvdeFen.Sql.DbOptions.UseRSBTime, false);
}

protected override EvdeFen.Sql.ColumnInfo[] ReadMetadata(EvdeFen.Sql.IResultSet result, IQueryPlanner planner) {
return result.GetMetadata();
}

protected override void CloseResult(EvdeFen.Sql.IResultSet result) {
if (result != null) {
result.Close();
}
}

/// <summary>
/// Picks the query to run and a log message, then chooses the executor. A null query always ends in
/// ExecuteTable, which builds its own pushed query from the table.
/// </summary>
protected override EvdeFen.Sql.IResultSet BuildResult(IQueryPlanner planner, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.ColumnInfo[] outerColumns, IExpressionCollection outerValues, int behavior) {
IStatementLogger logger=ExecModel.GetTracer((EvdeFen.Sql.IDataStatement)planner.GetContext().GetStatementSource());
string message="Composing individual query to push";
bool pushJoin=false;
EvdeFen.Sql.SqlQueryStatement query=null;
IParserSet parserSet;
// Pivot path: the planner builds the plain table query and the pivot column names are resolved,
// then the planner wraps that query into a pivot statement. If BuildPivotStatement returns null,
// query stays null and the table goes to ExecuteTable.
if (table.GetPivot() != null) {
parserSet=planner.BuildTableQuery(this.isLeftSemi, false, table);
query=parserSet.GetParsers()[0].GetSelect();
string[] pivotColumns=this.GetPivotColumnNames(query.GetColumns(), table, planner, outerColumns, outerValues);
query=planner.BuildPivotStatement(query, table, pivotColumns);
if (query != null) {
message=string.Concat("*** Construct and execute internal ", table.GetPivot().GetType() == EvdeFen.Sql.PIVOTType.PIVOT ? "pivot" : "unpivot", " query ***\n\t", query);
}
}
else if (table.GetNestedJoin() != null) {
string name=table.GetName();
// Tables whose name has this prefix get no query here, so they reach ExecuteTable; pushJoin only
// changes the log text.
if (!StringComparisons.IsBlank(name) && name.StartsWith("mj1234567890")) {
pushJoin=true;
}
else {
parserSet=planner.BuildTableQuery(this.isLeftSemi, false, table);
query=parserSet.GetParsers()[0].GetSelect();
}
message=pushJoin ? "*** Pushing join ***" : "*** Executing nested join ***";
}
else if (table.IsFunctionValueTable()) {
// Table-valued functions leave query null, so ExecuteTable performs the function checks.
message="*** Executing TVF-query ***";
}
else {
query=table.GetQuery();
if (query != null) {
if (query is NamedUnionStatement) {
// A union CTE whose IsAll is true is labelled recursive in the log.
bool isAll=((NamedUnionStatement)query).IsAll();
string alias=((NamedUnionStatement)query).GetAlias();
message=string.Concat("*** Executing ", isAll ? "recursive " : "union ", "CTE query of name '", alias, "' ***\n\t", query);
}
else {
message=string.Concat("*** Executing sub-query ***\n\t", query);
}
// Unless the behavior is already 2, the table is registered with the planner. If the planner
// reports that it can merge the table, the subquery runs with behavior 2, which the log describes
// as a schema-only parent.
if (behavior != 2) {
planner.RegisterTable(table);
if (planner.CanMergeTable(table)) {
behavior=2;
message=string.Concat("*** Executing sub-query (schema-only parent query detected) ***\n\t", query);
}
}
}
}
EvdeFen.Sql.IResultSet result=null;
System.Exception error=null;
// The exception is captured before rethrowing so EndOperation always receives the failure or the
// result. The bare throw keeps the original stack trace.
try {
if (query == null) {
logger.BeginRawQuery(message);
}
else {
logger.BeginQuery((EvdeFen.Sql.SqlStatement)query, message);
}
// Only select, select-union and composite statements run through ExecuteStatement; any other query
// type, or no query, goes to ExecuteTable.
result=query != null && (query is EvdeFen.Sql.SqlSelectStatement || query is EvdeFen.Sql.SqlSelectUnionStatement || query is CompositeQueryStatement) ? this.ExecuteStatement(query, outerValues, behavior, planner) : this.ExecuteTable(table, planner, behavior);
}
catch (System.Exception e) {
error=e;
throw;
}
finally {
logger.EndOperation(error, result);
}
return result;
}

/// <summary>
/// Returns the pivot source's column names, or null when none are needed. For PIVOT the full column
/// list is always fetched; for UNPIVOT it is fetched only if the base query selects a wildcard.
/// </summary>
private string[] GetPivotColumnNames(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns, EvdeFen.Sql.SqlTable table, IQueryPlanner planner, EvdeFen.Sql.ColumnInfo[] outerColumns, IExpressionCollection outerValues) {
bool selectsAll=table.GetPivot().GetType() == EvdeFen.Sql.PIVOTType.PIVOT;
if (!selectsAll) {
foreach (EvdeFen.Sql.SqlColumn column in columns) {
if (column is EvdeFen.Sql.SqlWildcardColumn || StringComparisons.EqualsIgnoreCase(column.GetColumnName(), "*")) {
selectsAll=true;
break;
}
}
}
EvdeFen.Sql.ColumnInfo[] metadata=null;
if (selectsAll) {
// A plain table's columns come from the catalog. Any other source is copied with its pivot removed
// and run with behavior 2 only to read its metadata, and it is closed in the finally block.
if (StringComparisons.IsPlainTable(table)) {
metadata=dataAccessor.GetDataConnection().GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
}
else {
EvdeFen.Sql.SqlTable source=EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot((EvdeFen.Sql.SqlPivot)null).Build();
EvdeFen.Sql.IResultSet sourceResult=this.BuildResult(planner, source, outerColumns, outerValues, 2);
try {
metadata=sourceResult.GetMetadata();
}
finally {
this.CloseResult(sourceResult);
}
}
}
if (metadata == null) {
return null;
}
string[] names=new string[metadata.Length];
System.Collections.Generic.HashSet<string> seen=new System.Collections.Generic.HashSet<string>();
for (int i=0; i < metadata.Length; i++) {
EvdeFen.Sql.ColumnInfo column=metadata[i];
// The alias wins over the column name when it is not blank.
string name=StringComparisons.IsBlank(column.GetColumnAlias()) ? column.GetColumnName() : column.GetColumnAlias();
// Duplicates are compared in lowercase, so columns "Id" and "ID" collide. The second one raises an
// ambiguous-column error that is reported against a table named by the pivot's source alias.
string key=name.ToLower();
if (seen.Contains(key)) {
string sourceAlias=table.GetPivot().GetSourceAlias();
SelectRewriter.ThrowAmbiguousColumn(name, EvdeFen.Sql.SqlTable.CreateBuilder(sourceAlias).Build());
}
seen.Add(key);
names[i]=name;
}
return names;
}

/// <summary>
/// Answers a query with behavior 2 from catalog metadata instead of running it. This happens only
/// for a plain table without a table-valued function whose selected columns are all
/// SqlGeneralColumn. A null return tells ExecuteTable to continue with normal execution.
/// </summary>
private EvdeFen.Sql.IResultSet TryMetadataOnly(ConnectionBase connection, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlParser[] parsers, IStatementLogger logger) {
if (!StringComparisons.IsPlainTable(table)) {
return null;
}
if (table.GetTableValueFunction() != null) {
return null;
}
EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns=parsers[0].GetSelect().GetColumns();
foreach (EvdeFen.Sql.SqlColumn column in columns) {
if (!(column is EvdeFen.Sql.SqlGeneralColumn)) {
return null;
}
}
string message=parsers.Length > 1 ? "Sliced pushed query replaced with metadata request" : string.Concat("Pushed query replaced with metadata request:\n\t", parsers[0].GetSelect());
logger.LogOperation(message, LogLevel.Verbose);
EvdeFen.Sql.ColumnInfo[] metadata=connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
return this.CreateMetadataResult(table.GetAlias(), columns, EvdeFen.Sql.InfoUtilities.ConvertToMetaInfos(metadata));
}

private EvdeFen.Sql.IResultSet ExecuteTable(EvdeFen.Sql.SqlTable table, IQueryPlanner planner, int behavior) {
// A dummy table becomes an empty dummy result unless some join condition for its alias is
// expandable. The enumerator is disposed in finally even when the scan stops early.
if (DummyResultSet.IsDummyTable(table)) {
bool hasExpandable=false;
ItemEnumerator<IJoinCondition> conditions=planner.GetColumnsForAlias(table.GetAlias()).GetItemEnumerator();
try {
while (conditions.MoveNext()) {
if (conditions.Current.IsExpandable()) {
hasExpandable=true;
break;
}
}
}
finally {
if (conditions != null) {
((System.IDisposable)conditions).Dispose();
}
}
if (!hasExpandable) {
return DummyResultSet.CreateDummy();
}
}
if (ValuesTableCheck.IsValuesTable(table)) {
return ValuesResultSet.Create(table.GetTableValueFunction());
}
EvdeFen.Sql.IDataStatement statement=planner.GetContext().GetStatementSource();
// The statement context may already hold a source registered under this table's name, and that
// source is returned as is.
if (statement is IStatementContext) {
IResultSetWriter source=((IStatementContext)statement).GetSource(table.GetName());
if (source != null) {
return source;
}
}
ConnectionBase connection=dataAccessor.GetDataConnection();
IParserSet parserSet=planner.BuildTableQuery(this.isLeftSemi, false, table);
// The parser set's row limit is stored before any of the following early returns.
this.SetRowLimit(parserSet.GetRowLimit());
EvdeFen.Sql.SqlParser[] parsers=parserSet.GetParsers();
IStatementLogger logger=ExecModel.GetTracer((EvdeFen.Sql.IDataStatement)planner.GetContext().GetStatementSource());
// A mergeable table is forced to behavior 2, which makes the metadata-only shortcut below
// possible.
if (planner.CanMergeTable(table)) {
behavior=2;
string message=string.Concat("Pushed query assigned with CCmdBehavior.SCHEMA_ONLY because the empty resultset is expected:\n\t", parsers[0].GetSelect());
logger.LogOperation(message, LogLevel.Verbose);
}
if (behavior == 2) {
EvdeFen.Sql.IResultSet metadataResult=this.TryMetadataOnly(connection, table, parsers, logger);
if (metadataResult != null) {
return metadataResult;
}
}
// Re-entry is chosen when the table is independent, the parser set needs a rewrite, or the table's
// slicing mode is block based.
bool reenter=planner.IsTableIndependent(table) || parserSet.GetRequiresRewrite();
object slicing;
if (!reenter) {
slicing=planner.GetContext().GetContext().GetSlicing(table);
reenter=slicing is SlicingMode && ((SlicingMode)slicing).IsBlockBased();
}
// Several parsers (a sliced push) or a completed subquery go to a paged result. If that result has
// no metadata, a metadata-only result built from catalog columns is returned instead.
if (parsers.Length > 1 || planner.GetContext().IsSubQueryComplete(table.GetAlias())) {
EvdeFen.Sql.IResultSet paged=new PagedResultSet2(planner, parsers, table, this.isLeftSemi, chainedAccess, dataAccessor, behavior, reenter);
if (paged.GetMetadata() == null) {
EvdeFen.Sql.ColumnInfo[] columns=connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
return this.CreateMetadataResult(table.GetAlias(), parsers[0].GetSelect().GetColumns(), EvdeFen.Sql.InfoUtilities.ConvertToMetaInfos(columns));
}
return paged;
}
// Vertical slicing applies only for block-based slicing. Array slicing wraps the select in a
// table-values statement over its rows, and any other mode wraps it in a numbered statement of the
// slice size. The table's limit is copied onto the inner select's table, and a null slice result
// falls through to the normal push.
if (behavior != 2) {
slicing=planner.GetContext().GetContext().GetSlicing(table);
if (slicing is SlicingMode && ((SlicingMode)slicing).IsBlockBased()) {
CompositeQueryStatement sliced=slicing is ArraySlicing ? (CompositeQueryStatement)new TableValuesQueryStatement(((ArraySlicing)slicing).GetRows(), table) : new NumberedQueryStatement(((SlicingMode)slicing).GetSize());
sliced.AddChild(parsers[0].GetSelect());
planner.GetContext().GetStatementSource().SetLimit(parsers[0].GetSelect().GetTable(), planner.GetContext().GetStatementSource().GetLimit(table));
logger.LogOperation(string.Concat("Slicing the pushed query vertically: ", parsers[0].GetSelect()), LogLevel.Info);
EvdeFen.Sql.IResultSet slicedResult=this.ExecuteSlicedQuery(sliced, behavior, planner, reenter);
if (slicedResult != null) {
return slicedResult;
}
logger.LogOperation(string.Concat("Slicing the pushed query vertically did not succeed: ", parsers[0].GetSelect()), LogLevel.Verbose);
}
}
// The first parser is wrapped into an executable statement. When it has no select, the logged text
// is the parser's original SQL.
IStatementContext pushed=dataAccessor.CreateWrappedStatement(planner.GetContext().GetStatementSource(), parsers[0], null, planner.GetContext().GetMapping());
EvdeFen.Sql.SqlQueryStatement select=parsers[0].GetSelect();
string queryText=select == null ? parsers[0].GetOriginal() : select.ToString();
logger.LogOperation(string.Concat("Composed query to push ", reenter ? "(re-entering ExecModel for evaluation) " : "", behavior == 2 ? "(schema only) " : "", ": \n", queryText), LogLevel.Info);
dataAccessor.LogQueryExecution(pushed);
if (reenter) {
return dataAccessor.ExecuteQuery(pushed, pushed.GetQueryParameters(), behavior);
}
// Left-semi joins use a freshly created executor; all other joins use the chained access.
EvdeFen.Sql.IDataAccess access=!this.isLeftSemi ? (EvdeFen.Sql.IDataAccess)chainedAccess : dataAccessor.CreateExecutor();
logger.LogParameters(pushed);
// Function tables: native-query tables are forced to pass-through. Otherwise, unless pass-through
// is already set, passthrough tables run through a top-of-chain wrapper, and any other function
// must appear in the ServerSideFunctions list or SQL_QUERY_NOT_SUPPORTED is thrown.
if (table.IsFunctionValueTable()) {
bool passThrough=connection.GetBooleanProperty("", false) || pushed.GetQueryPassThrough();
if (SelectRewriter.IsNativeQueryTable(table)) {
pushed.SetQueryPassThrough(true);
}
else if (!passThrough) {
if (PassthroughDataAccess.IsPassthroughTable(table)) {
EvdeFen.Sql.IDataAccess topOfChain=new TopOfChainDataAccess(connection, new PassthroughDataAccess(connection, connection.GetDataAccess()));
return topOfChain.ExecuteQuery(pushed, pushed.GetQueryParameters(), behavior);
}
string[] serverFunctions=connection.GetListOption(EvdeFen.Sql.DbOptions.ServerSideFunctions, null);
bool supported=false;
// Names are compared case-insensitively and the loop stops at the first match; for example, the
// list ["fnA","fnB"] accepts a table named "FNB". A null list leaves supported false.
for (int i=0; serverFunctions != null && i < serverFunctions.Length && !supported; i++) {
supported=StringComparisons.EqualsIgnoreCase(table.GetName(), serverFunctions[i]);
}
if (!supported) {
throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(ErrorCodes.SQL_QUERY_NOT_SUPPORTED, string.Concat("Table value function [", table.GetName(), "] is not supported")));
}
}
}
// System tables first try a metadata execution, and a null result falls through to the normal
// query.
if (ColumnFactory.IsSystemTable(table.GetCatalog(), table.GetSchema(), table.GetName())) {
EvdeFen.Sql.IResultSet metaResult=dataAccessor.TryExecuteMeta(pushed, pushed.GetQueryParameters(), behavior);
if (metaResult != null) {
return metaResult;
}
}
// A bound shared cursor hands out a node without running the query. An unbound one binds the new
// result, and if Bind returns null the unshared result is used.
ResultSetCursor shared=ExecModel.FindSharedResult((EvdeFen.Sql.IDataStatement)pushed, logger);
if (shared != null && shared.IsBound()) {
return shared.AcquireNode();
}
EvdeFen.Sql.IResultSet result=access.ExecuteQuery(pushed, pushed.GetQueryParameters(), behavior);
if (shared == null) {
return result;
}
EvdeFen.Sql.IResultSet bound=shared.Bind(result);
return bound == null ? result : bound;
}

private EvdeFen.Sql.IResultSet CreateMetadataResult(string alias, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns, EvdeFen.Sql.ColumnInfo[] metadata) {
return new JoinPushdownResultSet.MetadataResultSet(alias, columns, metadata);
}

/// <summary>
/// Wraps the composite statement in a new parser and lets the execution context run its slices. A
/// null result tells ExecuteTable that slicing failed.
/// </summary>
private EvdeFen.Sql.IResultSet ExecuteSlicedQuery(CompositeQueryStatement query, int behavior, IQueryPlanner planner, bool reenter) {
IStatementContext statement=dataAccessor.CreateWrappedStatement(planner.GetContext().GetStatementSource(), new EvdeFen.Sql.SqlParser((EvdeFen.Sql.SqlStatement)query), null, null);
return planner.GetContext().GetContext().ExecuteSlices(statement, behavior, dataAccessor, dataAccessor.GetDataConnection());
}

/// <summary>
/// The planner's context for this query, if any, is linked to the planner's query context.
/// </summary>
private ExecutionContext GetContextForStatement(EvdeFen.Sql.SqlQueryStatement query, IQueryPlanner planner) {
ExecutionContext context=planner.GetStatementContext(query);
if (context != null) {
context.SetQueryContext(planner.GetContext());
}
return context;
}

/// <summary>
/// The planner's context for this query, if any, receives the current outer row values.
/// </summary>
private ExecutionContext GetContextWithValues(EvdeFen.Sql.SqlQueryStatement query, IQueryPlanner planner, IExpressionCollection outerValues) {
ExecutionContext context=planner.GetStatementContext(query);
if (context != null) {
context.SetOuterValues(outerValues);
}
return context;
}

protected bool IsRsbTimeEnabled() {
return useRsbTime;
}

/// <summary>
/// A correlated join attaches an execution context, which carries the outer values when they exist,
/// and runs recursively. A plain aliased select that passes CanPushDirectly goes straight to the
/// chained access with behavior 0, ignoring the behavior argument. Other aliased selects run
/// recursively unless they are wrapped.
/// </summary>
protected EvdeFen.Sql.IResultSet ExecuteStatement(EvdeFen.Sql.SqlQueryStatement query, IExpressionCollection outerValues, int behavior, IQueryPlanner planner) {
IStatementContext statement=dataAccessor.CreateWrappedStatement(planner.GetContext().GetStatementSource(), new EvdeFen.Sql.SqlParser((EvdeFen.Sql.SqlStatement)query), null, null);
bool recursive=false;
if (this.IsCorrelated()) {
ExecutionContext context=outerValues == null ? this.GetContextForStatement(query, planner) : this.GetContextWithValues(query, planner, outerValues);
if (context != null) {
statement.SetContext(context);
}
recursive=true;
}
else if (query is AliasedSelectStatement) {
if (((AliasedSelectStatement)query).IsPlain() && this.CanPushDirectly(query)) {
IStatementLogger logger=ExecModel.GetTracer((EvdeFen.Sql.IDataStatement)statement);
logger.LogOperation(string.Concat("Part of the mocked query pushed directly to provider: ", query), LogLevel.Info);
logger.LogParameters(statement);
return chainedAccess.ExecuteQuery(statement, statement.GetQueryParameters(), 0);
}
recursive=!((AliasedSelectStatement)query).IsWrapped();
}
return dataAccessor.ExecuteRecursive(statement, behavior, recursive);
}

/// <summary>
/// Direct pushing is refused when any column is a scalar subquery over a dummy table, or a formula
/// column with an OVER clause.
/// </summary>
private bool CanPushDirectly(EvdeFen.Sql.SqlQueryStatement query) {
foreach (EvdeFen.Sql.SqlColumn column in query.GetColumns()) {
if (column is EvdeFen.Sql.SqlSubQueryColumn) {
EvdeFen.Sql.SqlSubQueryExpression expression=(EvdeFen.Sql.SqlSubQueryExpression)column.GetExpr();
EvdeFen.Sql.SqlQueryStatement subQuery=expression.GetQuery();
if (subQuery.GetTable() != null && EvdeFen.Sql.SqlUtilities.IsDummyTable(subQuery.GetTable().GetName())) {
return false;
}
}
if (column is EvdeFen.Sql.SqlFormulaColumn) {
if (((EvdeFen.Sql.SqlFormulaColumn)column).GetOverClause() != null) {
return false;
}
}
}
return true;
}

/// <summary>
/// Rewinds to before the first row and re-enables ReadRow.
/// </summary>
protected override void ResetToStart(EvdeFen.Sql.IResultSet result) {
result.Absolute(JoinResultSet.BeforeFirst);
this.canReadRow=true;
}

/// <summary>
/// Appends one wrapper per metadata column to the caller's row collection and returns that same
/// collection. A null result, a closed gate or an exhausted cursor returns null and keeps the gate
/// closed.
/// </summary>
protected override IExpressionCollection ReadRow(EvdeFen.Sql.IResultSet result, IExpressionCollection row) {
if (result == null || !this.canReadRow || !result.Next()) {
this.canReadRow=false;
return null;
}
EvdeFen.Sql.ColumnInfo[] metadata=result.GetMetadata();
for (int i=0; i < metadata.Length; i++) {
row.Add(new DataValueWrapper(result.GetValue(i), metadata[i].GetDataType(), this.useRsbTime));
}
return row;
}

/// <summary>
/// The result must implement IPageResult, otherwise the cast throws. It returns -1 when the page
/// index cannot be positioned.
/// </summary>
protected override int GetPageRowCount(EvdeFen.Sql.IResultSet result) {
if (((EvdeFen.Sql.IPageResult)result).SetIndexWithinPage(-1)) {
return ((EvdeFen.Sql.IPageResult)result).GetRowsInPage();
}
return -1;
}

/// <summary>
/// Moving to the next page reopens the read gate only if both the page move and the positioning
/// succeed; otherwise it returns -1.
/// </summary>
protected override int MoveToNextPage(EvdeFen.Sql.IResultSet result) {
if (((EvdeFen.Sql.IPageResult)result).NextPage() && ((EvdeFen.Sql.IPageResult)result).SetIndexWithinPage(-1)) {
this.canReadRow=true;
return ((EvdeFen.Sql.IPageResult)result).GetRowsInPage();
}
return -1;
}

protected override void RegisterNextPageWatcher(EvdeFen.Sql.IResultSet result, EvdeFen.Sql.INextPageWatcher watcher) {
result.AddNextPageWatcher(watcher);
}
/// <summary>
/// Result that carries column metadata but never any rows: navigation returns false, values are
/// null and Close does nothing.
/// </summary>
private sealed class MetadataResultSet : EvdeFen.Sql.IResultSet {
private EvdeFen.Sql.ColumnInfo[] columns;
/// <summary>
/// For each selected column in order, the table columns are scanned, skipping pseudo-columns. The
/// first name match adds that column under the select's alias and ends the scan, while a wildcard
/// adds each non-pseudo column under its own name. Ordinals are numbered in the order entries are
/// added.
/// </summary>
public MetadataResultSet(string alias, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> selectColumns, EvdeFen.Sql.ColumnInfo[] tableColumns) {
this.columns=tableColumns;
if (tableColumns == null) {
this.columns=new EvdeFen.Sql.ColumnInfo[0];
}
else {
ItemCollection<EvdeFen.Sql.ColumnInfo> matched=new ItemCollection<EvdeFen.Sql.ColumnInfo>();
int ordinal=0;
for (int i=0; i < selectColumns.Size(); i++) {
EvdeFen.Sql.SqlColumn selected=selectColumns.Get(i);
foreach (EvdeFen.Sql.ColumnInfo column in tableColumns) {
if (StringComparisons.EqualsIgnoreCase(column.GetExtraInfo("IsPseudoColumn"), "true")) {
continue;
}
if (StringComparisons.EqualsIgnoreCase(column.GetColumnName(), selected.GetColumnName())) {
EvdeFen.Sql.MetaInfo info=EvdeFen.Sql.MetaInfo.CreateFrom(ordinal++, column.GetTableName(), alias, column.GetColumnName(), selected.GetAlias(), column);
matched.Add(info);
break;
}
if (selected is EvdeFen.Sql.SqlWildcardColumn || StringComparisons.EqualsIgnoreCase("*", selected.GetColumnName())) {
EvdeFen.Sql.MetaInfo info=EvdeFen.Sql.MetaInfo.CreateFrom(ordinal++, column.GetTableName(), alias, column.GetColumnName(), column.GetColumnName(), column);
matched.Add(info);
}
}
}
// The matched list replaces the table columns only when it is shorter. For example, selecting b
// from columns (a, b) gives one entry, which replaces the two, while a match count equal to or
// above the table's count keeps the full table list.
if (matched.GetCount() < this.columns.Length) {
this.columns=(EvdeFen.Sql.ColumnInfo[])matched.ToArrayOf(typeof(EvdeFen.Sql.ColumnInfo));
}
}
}

public bool Previous() {
return false;
}

public bool Next() {
return false;
}

public bool Absolute(int row) {
return false;
}

public void Close() {
}

public EvdeFen.Sql.ColumnInfo[] GetMetadata() {
return this.columns;
}

public object GetValue(int column) {
return null;
}

public object GetValue(int column, int part) {
return null;
}

public int GetColumnCount() {
return this.columns.Length;
}

public int GetRowsAffected() {
return 0;
}

public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher watcher) {
}
}}
}
