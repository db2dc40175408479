/*
 * Runs an ExecSP table-valued function from a query's FROM clause as a stored procedure call.
 * Execute first calls validateTableValueParams, which stores the resolved procedure, its full name
 * and the argument list in fields. createExecSPQueryExpression and createParams read those fields
 * later, so the validation step must come first. When Execute is given 2, it first tries to answer
 * from procedure metadata alone through QueryProcedureResult, which builds columns from the
 * procedure's type 3 parameters. Otherwise, or when that returns null, it builds a CALL with one
 * placeholder per argument after the first, binds the evaluated arguments and runs the call
 * through a StoredProcedureQuery.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
  internal class ExecSpTableFunction : TableFunctionExecutorBase {
    /// <summary>
    /// Procedure resolved from the first function argument; null until validateTableValueParams
    /// runs.
    /// </summary>
    private SqlTable _tableValueFunctionName;
    private string _procedureName;
    /// <summary>
    /// Every function argument, with the procedure name at index 0, so later loops start at index
    /// 1.
    /// </summary>
    private SqlCollection<SqlExpression> _tableValueFunctionInput;

    public ExecSpTableFunction(DataConnection dbconnection) : base(dbconnection) {
    }

    public override IResultSet Execute(int value) {
      validateTableValueParams();
      SQLQuery tempSqlQuery;

      IResultSet value2;
      // Only value 2 tries the metadata-only result; a null from it means no columns matched while
      // EnableExecSpSchemaOnlyQuery is on, so control falls through to a real call.
      if (value == 2) {
        value2 = QueryProcedureResult(connection, query.GetQuery(), _tableValueFunctionName);
        if (value2 != null) {
          return value2;
        }
      }
      SqlParser queryExpression = createExecSPQueryExpression();
      // The rebuilt query keeps the original command type, query id and batch id; only the
      // statement changes.
      tempSqlQuery = new SQLQuery(queryExpression, query.GetCommandType(), query.GetQueryId(), query.GetBatchId());
      // Assigns the inherited parameters field, which is then handed to the stored procedure call.
      parameters = createParams();
      StoredProcedureQuery tempEndpoint = new StoredProcedureQuery();
      tempEndpoint.SetConnection(connection);
      tempEndpoint.SetParser(tempSqlQuery.GetQuery());
      tempEndpoint.SetAttempt(1);
      tempEndpoint.ResolveTable();
      value2 = tempEndpoint.Execute(parameters);
      return value2;
    }

    /// <summary>
    /// Evaluates the expression to a string and parses it as a possibly qualified table name. It
    /// throws on a null or empty string and returns a new table that holds only the parsed catalog,
    /// schema and name.
    /// </summary>
    public static SqlTable ResolveTable(SqlExpression tableValueFunctionName) {
      SqlValue val = tableValueFunctionName.Evaluate();
      String procDescription = val.GetValueAsString(null);
      if (StringHelper.IsNullOrEmpty(procDescription)) {
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The first parameter of TabelValueFunction ExecSP should be the procedure name.", new object[0]);
      }
      SqlTokenizer tokenizer = new SqlTokenizer(procDescription);
      SqlTable tempTable = SqlTableParser.ParseTable(tokenizer);
      return SqlTable.CreateBuilder(tempTable.GetCatalog(), tempTable.GetSchema(), tempTable.GetName()).Build();
    }

    /// <summary>
    /// Answers from the column metadata of the procedure's parameters without calling it. When
    /// nothing matches, it throws unless EnableExecSpSchemaOnlyQuery is true, in which case it
    /// returns null so the caller executes the procedure.
    /// </summary>
    public static IResultSet QueryProcedureResult(DataConnection connection, SqlParser query, SqlTable table) {
      SqlQueryStatement select = query.GetSelect();
      SqlCollection<SqlColumn> selectedColumnsNames = select.GetColumns();
      ColumnCollection metaColInfos = getCallSPParameters(connection, table, selectedColumnsNames);
      if (metaColInfos.GetCount() == 0) {
        if (!connection.GetBoolProperty("EnableExecSpSchemaOnlyQuery", false)) {
          throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The procedure '{0}' is dynamic and must be executed multiple times to determine its outputs. Enable the '{1}' connection property if you want to allow this.", new object[] { table.GetName(), "EnableExecSpSchemaOnlyQuery" });
        }
        return null;
      }
      return new ResultSetBuilder(connection, null).CreateFromTable(metaColInfos, null, table);
    }

    /// <summary>
    /// Walks the selected columns in order. A wildcard adds every type 3 parameter, numbered by a
    /// running count. For parameters [in, type 3, in, type 3] the wildcard gives ordinals 0 and 1,
    /// while naming the second type 3 parameter gives ordinal 3, its index in the full list.
    /// Selecting a column twice adds it twice.
    /// </summary>
    private static ColumnCollection getCallSPParameters(DataConnection connection, SqlTable table, SqlCollection<SqlColumn> selectedColumnsNames) {
      ProcedureParameterCollection inputParams = connection.GetParameterSetWithDefaults(table.GetCatalog(), table.GetSchema(), table.GetName());
      ColumnCollection resultSpParamsAdapter = new ColumnCollection();
      SqlCollectionEnum<SqlColumn> selColumnsEnum = selectedColumnsNames.GetEnumerator();
      try {
        while (selColumnsEnum.MoveNext()) {
          SqlColumn selectedColName = selColumnsEnum.Current;
          if (selectedColName is SqlWildcardColumn) {
            int tempInt2 = 0;

            foreach (SpParameterInfo tempSpParamInfo in inputParams.ToArray()) {
              if (tempSpParamInfo.GetParamType() == 3) {
                // The parameter name serves as both column name and alias here, since a wildcard
                // carries no alias.
                resultSpParamsAdapter.AddItem(new MetaInfo(tempInt2++, tempSpParamInfo.GetCatalogName(), tempSpParamInfo.GetSchemaName(), tempSpParamInfo.GetProcedureName(), tempSpParamInfo.GetProcedureName(), tempSpParamInfo.GetParameterName(), tempSpParamInfo.GetParameterName(), tempSpParamInfo.GetDataType(), 0, tempSpParamInfo.GetColumnSize(), tempSpParamInfo.GetPrecision(), tempSpParamInfo.GetScale(), false, false, false, true, true, false, false, null, null, null));
              }
            }
          } else {
            string selectedColNameVariable = selectedColName.GetColumnName();
            string aliasName = selectedColName.GetAlias();
            bool isValidColumnFound = false;

            for (int k = 0; k < inputParams.GetCount(); k++) {
              SpParameterInfo tempSpParamInfo = ((ColumnCollectionBase<SpParameterInfo>)inputParams).GetItemAt(k);
              // A named column needs a type 3 parameter whose name matches its name, and it keeps
              // that parameter's index as its ordinal; no match is an error.
              if (tempSpParamInfo.GetParamType() == 3 && StringHelper.IsKeyMatch(tempSpParamInfo.GetParameterName(), selectedColNameVariable)) {
                resultSpParamsAdapter.AddItem(new MetaInfo(k, tempSpParamInfo.GetCatalogName(), tempSpParamInfo.GetSchemaName(), tempSpParamInfo.GetProcedureName(), tempSpParamInfo.GetProcedureName(), selectedColNameVariable, aliasName, tempSpParamInfo.GetDataType(), 0, tempSpParamInfo.GetColumnSize(), tempSpParamInfo.GetPrecision(), tempSpParamInfo.GetScale(), false, false, false, true, true, false, false, null, null, null));

                isValidColumnFound = true;
                break;
              }
            }

            if (!isValidColumnFound) {
              throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The column [{0}] does not exist.", new object[] { selectedColNameVariable });
            }
          }
        }
      } finally {
        // Runs even when a missing column throws, so the enumerator is always released.
        if (selColumnsEnum != null) {
          selColumnsEnum.Dispose();
        }
      }
      return resultSpParamsAdapter;
    }


    /// <summary>
    /// Reads the arguments of the FROM clause's table-valued function and requires at least one,
    /// the procedure name.
    /// </summary>
    private void validateTableValueParams() {
      SqlTable fromClause = query.GetQuery().GetSelect().GetTable();
      SqlCollection<SqlExpression> funcInputParams = fromClause.GetTableValueFunction().GetValues();
      if (funcInputParams.Size() < 1) {
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "There are no parameters specified in the ExecSP TableValueFunction.", new object[0]);
      }
      // convert sql expression into a string (the string should be the function name).
      String procDescription = funcInputParams.Get(0).Evaluate().GetValueAsString(null);
      if (StringHelper.IsNullOrEmpty(procDescription)) {
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The first parameter of TableValueFunction ExecSP should be the procedure name.", new object[0]);
      }
      // ResolveTable evaluates the same first argument again and parses it into catalog, schema
      // and name.
      _tableValueFunctionName = ResolveTable(funcInputParams.Get(0));
      _procedureName = _tableValueFunctionName.GetFullName();
      _tableValueFunctionInput = funcInputParams;
    }

    /// <summary>
    /// With a name and three more arguments, i runs 1 to 3 and yields "CALL name (?, ?, ?)"; with
    /// only the name it yields "CALL name ()".
    /// </summary>
    private SqlParser createExecSPQueryExpression() {
      SqlTextBuilder execSPQueryString = new SqlTextBuilder();
      execSPQueryString.Append("CALL ");
      execSPQueryString.Append(_procedureName);
      execSPQueryString.Append(" (");
      for (int i = 1; i < _tableValueFunctionInput.Size(); i++) {
        if (i > 1) {
          execSPQueryString.Append(", ");
        }
        execSPQueryString.Append("?");
      }
      execSPQueryString.Append(")");
      var tokenizer = new SqlTokenizer(execSPQueryString.ToString());
      return new SqlParser(execSPQueryString.ToString(), new SqlCallSPStatement(tokenizer, connection.GetDialect()), StatementType.CALL);
    }

    private QueryParameterCollection createParams() {
      ProcedureParameterCollection inputParams = getProcedureParameters(_tableValueFunctionName.GetCatalog(), _tableValueFunctionName.GetSchema(), _tableValueFunctionName.GetName());
      // Arguments after the name may not outnumber the procedure's parameters. For example, five
      // arguments (four values) against three parameters throws, reporting 4 as the allowed total
      // because the name counts too.
      if (_tableValueFunctionInput.Size() - 1 > inputParams.GetCount()) {
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Invalid parameters. The table value function {'0'} should have no more than {1} parameters.", new object[] { _tableValueFunctionName.GetName(), inputParams.GetCount() + 1 });
      }
      QueryParameterCollection ppc = new QueryParameterCollection();
      for (int paramCounter = 1; paramCounter < _tableValueFunctionInput.Size(); paramCounter++) {
        SqlExpression expr = _tableValueFunctionInput.Get(paramCounter);
        SqlValue value = expr.Evaluate();
        // SQL NULL becomes a null object; any other value passes its original value rather than a
        // string form.
        Object newValue = value.GetValueType() == SqlValueType.NULL ? null : value.GetOriginalValue();
        // Parameters are named "1", "2", ... by argument position, matching the order of the
        // placeholders.
        QueryParameter qp = new QueryParameter("" + paramCounter, newValue);
        qp.SetSourceDateTimeFormats(connection.GetTimeFormats());
        ppc.Add(qp);
      }
      return ppc;
    }

    private ProcedureParameterCollection getProcedureParameters(string catalog, string schema, string name) {
      return connection.GetParameterSetPlain(catalog, schema, name);
    }

  }

}
