using EvdeFen.Sql;

namespace SqlNormalization
{
  /// <summary>
  /// LEAST. The base call is constructed with the name "LEAST", which the base names in its
  /// "not supported" error; the evaluated function is resolved from the source column.
  /// </summary>
  internal sealed class LeastFunction : FunctionColumn
  {
    private ResultDataType resultType;

    public LeastFunction(SqlFormulaColumn column, ItemCollection<ColumnMapping> expressions) : base(column, "LEAST", expressions)
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      object smallest = base.ComputeValue(context, row);
      if (smallest == null)
      {
        return null;
      }

      ResultDataType resultSetDataType = GetResultType(context);
      return context.GetConverter().GetValueAsObject(smallest, resultSetDataType.DataType, resultSetDataType.Scale, null);
    }

    /// <summary>
    /// Type selection is the same as in GreatestFunction and is cached on first use; no arguments
    /// throws.
    /// </summary>
    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      if (resultType == null)
      {
        int          len            = ArgumentCount();
        for (int i = 0; i < len; ++i)
          {
            ResultDataType temp = GetArgument(i).GetResultType(context);
            if (resultType == null || ValueOrderChecker.PrefersSecond(resultType.DataType, temp.DataType))
              {
                resultType = temp;
              }
          }

        if (resultType == null)
          {
            throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Invalid LEAST expression.");
          }
      }

      return resultType;
    }
  };
}
