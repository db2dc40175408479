/*
 * Base for table-function executors, holding the connection, query and parameters they run with;
 * SetQuery must come before Execute, since ExecSpTableFunction reads the query there.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
  internal abstract class TableFunctionExecutorBase {
    protected internal DataConnection connection;
    protected internal QueryParameterCollection parameters;
    protected internal SQLQuery query;

    public abstract IResultSet Execute(int folderInt);

    public TableFunctionExecutorBase(DataConnection dbconnection) {
      connection = dbconnection;
    }

    public void SetParameters(QueryParameterCollection value) {
      parameters = value;
    }

    public void SetQuery(SQLQuery value) {
      query = value;
    }
  }
}
