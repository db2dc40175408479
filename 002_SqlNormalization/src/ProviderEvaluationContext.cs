/*
 * Supplies function evaluation with settings and converters drawn from one connection, all fixed
 * at construction except the invariant converter, which is fetched on each call. Case sensitivity
 * is on only when QueryEngineMode matches CaseSensitive, and the default column size is the first
 * size the column factory reports for type 16.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
  internal class ProviderEvaluationContext : FunctionEvaluationContext {

    private readonly ConnectionBase _agentConnection;
    private readonly IValueComparer _comparer;
    private readonly ValueConverter3 _valueClientTypeConverter;
    private readonly ValueConverter3 _openTransferStreamConverter;
    private readonly bool _isCaseSensitive;
    private readonly int _defaultColumnSize;

    public ProviderEvaluationContext(ConnectionBase connection) {
      _agentConnection = connection;
      string qe = _agentConnection.GetConnectionProperty("QueryEngineMode");
      if (StringHelper.IsKeyMatch(qe, "CaseSensitive")) {
        _isCaseSensitive = true;
      } else {
        _isCaseSensitive = false;
      }

      _defaultColumnSize = ColumnFactory.GetColumnSizes(_agentConnection, 16, null, null, false)[0];
      // The client converter wraps the connection's table commands, while the plain converter and
      // the comparer both use its view commands.
      _valueClientTypeConverter = new ValueConverter3(connection.GetTableCommands());
      _openTransferStreamConverter = new ValueConverter3(connection.GetViewCommands());
      _comparer = new SqlValueComparer(connection.GetViewCommands());
    }

    public override bool IsCaseSensitive() {
      return _isCaseSensitive;
    }

    /// <summary>
    /// Answers defaultcolumnsize, matched by IsKeyMatch, from the cached value; other names go to
    /// the connection through the base.
    /// </summary>
    public override object GetProperty(string propertyName) {
      if (StringHelper.IsKeyMatch("defaultcolumnsize", propertyName)) {
        return _defaultColumnSize;
      } else {
        return base.GetProperty(propertyName);
      }
    }

    public override IDataConnection GetConnection() {
      return _agentConnection;
    }

    public override IValueComparer GetComparer() {
      return _comparer;
    }

    public override IValueConverter GetConverter() {
      return _openTransferStreamConverter;
    }

    public override IValueConverter GetClientConverter() {
      return _valueClientTypeConverter;
    }

    public override ICoreTypeConverter GetInvariantTypeConverter() {
      return _agentConnection.GetProcCommands();
    }

  }

}
