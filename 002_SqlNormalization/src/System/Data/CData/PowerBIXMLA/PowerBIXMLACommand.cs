using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.PowerBIXMLA {
  /// <summary>
  /// A SQL statement (or, on a UseMDX connection, DAX/DMV) run over a PowerBIXMLAConnection.
  /// </summary>
  public class PowerBIXMLACommand : DbCommand {
    private PowerBIXMLAConnection connection;
    private readonly PowerBIXMLAParameterCollection parameters = new PowerBIXMLAParameterCollection();

    public PowerBIXMLACommand() {
    }

    public PowerBIXMLACommand(string commandText, PowerBIXMLAConnection connection) {
      CommandText = commandText;
      this.connection = connection;
    }

    public override string CommandText { get; set; }

    public override int CommandTimeout { get; set; } = 30;

    public override CommandType CommandType { get; set; } = CommandType.Text;

    public override bool DesignTimeVisible { get; set; }

    public override UpdateRowSource UpdatedRowSource { get; set; }

    public new PowerBIXMLAConnection Connection {
      get { return connection; }
      set { connection = value; }
    }

    protected override DbConnection DbConnection {
      get { return connection; }
      set { connection = (PowerBIXMLAConnection)value; }
    }

    public new PowerBIXMLAParameterCollection Parameters {
      get { return parameters; }
    }

    protected override DbParameterCollection DbParameterCollection {
      get { return parameters; }
    }

    protected override DbTransaction DbTransaction { get; set; }

    public new PowerBIXMLAParameter CreateParameter() {
      return new PowerBIXMLAParameter();
    }

    protected override DbParameter CreateDbParameter() {
      return CreateParameter();
    }

    public new PowerBIXMLADataReader ExecuteReader() {
      return (PowerBIXMLADataReader)ExecuteDbDataReader(CommandBehavior.Default);
    }

    /// <summary>
    /// Needs an open connection. The provider's query engine is not in the project.
    /// </summary>
    protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) {
      if (connection == null || connection.State != ConnectionState.Open) {
        throw new InvalidOperationException("Cannot execute a command on a closed connection.");
      }
      throw new NotSupportedException("The provider's query engine is not part of this build.");
    }

    public override int ExecuteNonQuery() {
      using (DbDataReader reader = ExecuteDbDataReader(CommandBehavior.Default)) {
        return reader.RecordsAffected;
      }
    }

    public override object ExecuteScalar() {
      using (DbDataReader reader = ExecuteDbDataReader(CommandBehavior.Default)) {
        return reader.Read() ? reader.GetValue(0) : null;
      }
    }

    public override void Prepare() {
    }

    public override void Cancel() {
    }
  }
}
