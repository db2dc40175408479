/*
 * Statement handlers and a query-tree visitor for the SQL layer. The kill statement clears a
 * ResultCache2 flag for a query id, and the use statement changes catalog on relational data
 * access; both return a zero-row result instead of data. The visitor walks a parsed query and
 * records whether it reads a cache or temp table or uses a known aggregation, and IsPlainQuery is
 * true only when neither was seen.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
  internal sealed class KillStatement : StatementBase {
    protected internal override void CheckApiLimits(){
    }

    protected internal override IResultSet ProcessResultSet(IResultSet rs) {
      return rs;
    }

    public override IResultSet OpenResultSet() {
      SqlKillStatement stmt = Parser.GetKill();
      string queryId = stmt.GetQueryId();
      // A null or empty id skips the flag change, but a zero-row result is still returned.
      if(!StringHelper.IsNullOrEmpty(queryId)){
        ResultCache2.SetFlag(queryId, false);
      }
      return new ResultSetBuilder(Connection,null).WithRowCount(0).GetResultSet();
    }
  }

  // handle :use QueryStatement
  internal sealed class UseStatement : StatementBase {
    public override IResultSet OpenResultSet() {
      IDataAccess da = this.GetDataAccess();
      if(da is IRelationalDataAccess){
        try{
          SqlUseStatement stmt = Parser.GetUseStatement();
          if(stmt != null){
            ((IRelationalDataAccess)da).ChangeCatalog(stmt.GetDatabaseName());
          }
        }catch(CodedException nsEx){
          // Errors marked as unsupported behavior are logged and the use is ignored; any other
          // coded error propagates.
          if(!DriverErrors.HasUnsupportedBehavior(nsEx)){
            throw;
          } else {
            Session.bl(0, LogModule.SqlMessage, "Query Ignored: \"{0}\". {1}", Parser.GetOriginal(), ErrorFormatter.K(nsEx));
          }
        }
      }else{
        // Without relational data access no catalog change is attempted; the statement is only
        // logged.
        Session.bl(0, LogModule.SqlMessage, "Query Ignored: \"{0}\". ", Parser.GetOriginal());
      }

      return new ResultSetBuilder(this.Connection,null).WithRowCount(0).GetResultSet();
    }
  }

  internal sealed class CacheTableVisitor : SqlModifier {
    private bool usesCacheTable = false;
    private bool usesAggregation = false;

    public bool IsPlainQuery(){
      return !usesCacheTable && !usesAggregation;
    }

    protected override SqlTable Visit(SqlTable table){
      if(table != null){
        // Nested query and join tables skip the name check and go to the base visitor.
        if(!table.IsNestedQueryTable() && !table.IsNestedJoinTable()){
          var name = table.GetName();
          if(SqlUtilities.IsCacheTable(name) || SqlUtilities.IsTempTable(name)){
            usesCacheTable = true;
            // A matching table is returned without calling base.Visit.
            return table;
          }
        }
      }
      return base.Visit(table);
    }

    protected override SqlColumn Visit(SqlColumn expression){
      if(expression is SqlFormulaColumn){
        var fname = ((SqlFormulaColumn)expression).GetColumnName();
        // A known aggregation is returned without calling base.Visit; other columns go to the base
        // visitor.
        if(SqlUtilities.IsKnownAggragation(fname)){
          usesAggregation = true;
          return expression;
        }
      }
      return base.Visit(expression);
    }
  }
}
