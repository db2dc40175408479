/*
 * Statement handlers that each build their result in OpenResultSet: a cache check that hands off
 * to a cache helper, an updategram runner, and two query statements that build a statement from
 * the parser and run it through the data access layer. The updategram path parses the parser's XML
 * into sync blocks and turns each block's updates into SQL plus parameters. It runs them either
 * directly or through a shared batch manager, sums the affected rows and gathers error text per
 * sync. The gathered errors are raised together only after all blocks have been tried; otherwise a
 * row-count result is returned.
 */
using System;
using System.Data.Common;
using EvdeFen.Sql;

namespace SqlNormalization {
  // check cache
  internal sealed class CheckCacheStatement : StatementBase {
    public override void ApplyPassThrough() {
      base.ApplyPassThrough();

      // The option is set only when the base pass-through handling, which has just run, leaves
      // pass-through allowed.
      if(AllowPassThrough){
        SetOption(ConnectionPermissions.W, "CACHECACHE");
      }
    }

    public override IResultSet OpenResultSet() {
      nur cache = new nur(Connection);
      return cache.gM(GetDataAccess(), Parser.GetCheckCache());
    }
  }

  internal sealed class UpdategramStatement : StatementBase {
    /// <summary>
    /// No API limits are checked, and the result set is passed back exactly as produced.
    /// </summary>
    protected internal override void CheckApiLimits(){
    }

    protected internal override IResultSet ProcessResultSet(IResultSet rs) {
      return rs;
    }

    public override IResultSet OpenResultSet(){
      IBatchOperationMgr childBatchOperationMgr = null;

      SqlXmlStatement xml = Parser.GetXml();

      UpdategramParser docPar = new UpdategramParser(xml.GetXmlString());
      SqlTextBuilder extraMessages = new SqlTextBuilder();

      int syncNum = 1;
      int totalUpdates = 0;
      SyncBlock[] syncs = docPar.L();

      // More than one block is rejected before anything executes; a single block is accepted
      // whatever the setting.
      if(syncs.Length > 1 && !IsMultipleSyncsEnabled()){
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Multiple sync blocks were detected but EnableMultipleSyncs was set to false.");
      }

      // One converter is fetched once and reused for every parameter conversion across all sync
      // blocks.
      ValueConverter2 converter = Connection.wi();

      foreach(SyncBlock sync in syncs){
        try{
          // When G() returns 1, the block's statement is built with a builder and executed at
          // once; otherwise each statement is parsed and queued on the batch manager.
          if(sync.G() == 1){
            // is updategram
            var ups = sync.u(0);
            SqlBuilder builder = SqlBuilder.CreateBuilder(GetConnection().po());
            string query = ups.BuildStatement(builder);
            var actions = ups.Parameters;

            // Parameters is the statement's shared collection, so it is cleared before each update
            // to keep values from an earlier update out of this one.
            Parameters.Clear();
            foreach(var act in actions.GetItemEnumerator()){
              int type = ColumnFactory.e(act.DataType);
              object obj = converter.ConvertToObject(act.ValueName, type, 0);
              Parameters.Add(new QueryParameter(act.ColumnName, obj));
            }

            IResultSet queryRes = null;
            try{
              queryRes = ExecuteUpdate(query, Parameters);
              // Only positive counts are added, so a driver reporting -1 leaves the total
              // unchanged.
              if(queryRes.GetRowsAffected() > 0){
                totalUpdates += queryRes.GetRowsAffected();
              }
            }finally{
              // The result is closed even when execution throws; the exception then reaches the
              // outer catch and is recorded against this sync.
              if(queryRes != null){
                queryRes.Close();
              }
            }
          }else{
            for(int i = 0; i < sync.G(); ++i){
              string sqlText = sync.u(i).BuildStatement();

              SqlParser parser = SqlParser.Parse(sqlText);
              // The batch manager comes from the first parsed statement and is reused for every
              // later statement, including those in later sync blocks.
              if(childBatchOperationMgr == null){
                childBatchOperationMgr = Connection.EE(parser.GetStatement()); 
              }

              var actions = sync.u(i).Parameters;
              Parameters.Clear();
              foreach(var act in actions.GetItemEnumerator()){
                int type = ColumnFactory.e(act.DataType);
                object obj = converter.ConvertToObject(act.ValueName, type, 0);
                Parameters.Add(new QueryParameter(act.ColumnName, obj));
              }

              childBatchOperationMgr.AddBatch(null, parser, Parameters);
            }
          }
        }catch(Exception e){
          // A failure is recorded as a line such as "Sync[2]: message", with newlines only between
          // entries, and processing continues with the next block.
          if(extraMessages.P() > 0){
            extraMessages.Append(Environment.NewLine);
          }
          extraMessages.Append("Sync[" + syncNum + "]: " + StringHelper.GetMessage(e));
        }

        if(childBatchOperationMgr != null){
          // The batch runs even when this sync's try block failed partway; each entry without a
          // batch error adds its count, and each failing entry adds a message.
          int[] res = childBatchOperationMgr.ExecuteBatch();

          if(res != null){
            for(int i = 0; i < res.Length; ++i){
              var error = childBatchOperationMgr.GetBatchError(i);

              if(error == null){
                totalUpdates += res[i];
              }else{
                if(extraMessages.P() > 0){
                  extraMessages.Append(Environment.NewLine);
                }
                extraMessages.Append("Sync[" + syncNum + "]: " + StringHelper.GetMessage(error));
              }
            }
          }
        }

        // Sync numbers start at 1, so messages are one-based.
        syncNum += 1;
      }

      // When any message was gathered, the exception takes the place of the row-count result.
      if(extraMessages.P() > 0){
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Updategrams error: {0}", extraMessages.ToString());
      }

      // The result carries only the summed count: syncs affecting 3 and 2 rows report 5.
      return new ResultSetBuilder(Connection,null).WithRowCount(totalUpdates).GetResultSet();
    }

    private IResultSet ExecuteUpdate(string query, QueryParameterCollection actions){
      // Each direct update runs through a separate statement object created for this query,
      // executed with the given parameters.
      StatementBase processor = new DefaultOptions().DT(Connection, 1, query);
      return processor.Execute(actions);
    }

    private bool IsMultipleSyncsEnabled(){
      string prop = Connection.GetConnectionProperty("enablemultiplesyncs");
      // A missing or empty property leaves multiple syncs enabled by default.
      bool ret = true;
      if(prop != null && prop.Length > 0){
        ret = StringHelper.Qc(prop, false);
      }
      return ret;
    }
  }

  internal sealed class SqlQueryStatement2 : StatementBase {
    protected internal override void CheckApiLimits(){
    }

    protected internal override IResultSet ProcessResultSet(IResultSet rs) {
      return rs;
    }

    public override IResultSet OpenResultSet() {
      IDataAccess dataAccess = this.GetDataAccess();
      SQLQuery query = new SQLQuery(Parser, Attempt, (string) null, (string) null);
      // The query is built from the parser and current attempt with two null strings, stored as
      // CurrentStatement, then run with the statement's parameters and execution flags.
      CurrentStatement = CreateStatement2(dataAccess, query);

      IResultSet
      rs = this.GetDataAccess().ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
      return rs;
    }
  }

  internal sealed class DirectQueryStatement : StatementBase {
    protected internal override void CheckApiLimits(){
    }

    protected internal override IResultSet ProcessResultSet(IResultSet rs) {
      return rs;
    }

    public override IResultSet OpenResultSet() {
      IDataAccess dataAccess = this.GetDataAccess();
      SQLQuery query = new SQLQuery(Parser, Attempt, (string) null, (string) null);
      // The query is built from the parser and current attempt with two null strings, stored as
      // CurrentStatement, then run with the statement's parameters and execution flags.
      CurrentStatement = CreateStatement2(dataAccess, query);

      IResultSet
      rs = this.GetDataAccess().ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
      return rs;
    }
  }
}
