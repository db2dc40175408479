/*
 * Base for the context a SQL function is evaluated in: subclasses supply the connection, comparer
 * and converters, while the base keeps the function's result data type in a plain field.
 */
namespace EvdeFen.Sql {
  public abstract class FunctionEvaluationContext {

    private ResultDataType _resultDataType;

    public abstract bool IsCaseSensitive();
    public abstract IDataConnection GetConnection();
    public abstract IValueComparer GetComparer();
    public abstract IValueConverter GetConverter();
    public abstract IValueConverter GetClientConverter();
    public abstract ICoreTypeConverter GetInvariantTypeConverter();

    /// <summary>
    /// Returns null when there is no connection, otherwise asks the connection for the named
    /// property.
    /// </summary>
    public virtual object GetProperty(string propertyName) {
      IDataConnection conn = GetConnection();
      if (conn == null) {
        return null;
      }
      return conn.GetConnectionProperty(propertyName);
    }

    public ResultDataType GetFunctionResultDataType() {
      return _resultDataType;
    }

    public void SetFunctionResultDataType(ResultDataType dataType) {
      _resultDataType = dataType;
    }

  }
}
