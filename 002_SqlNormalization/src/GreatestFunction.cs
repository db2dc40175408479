/*
 * Wraps the base GREATEST evaluation and converts its non-null result to one common result type.
 * That type is chosen across all arguments and cached on first use.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class GreatestFunction : FunctionColumn
  {
    private ResultDataType resultType;

    public GreatestFunction(SqlFormulaColumn column, ItemCollection<ColumnMapping> expressions) : base(column, "GREATEST", expressions)
    {
      // empty
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      object greatest = base.ComputeValue(context, row);

      if (greatest == null)
        {
          return null;
        }

      ResultDataType resultSetDataType = GetResultType(context);
      // The chosen type's code and scale drive the conversion, with null as the fallback.
      return context.GetConverter().GetValueAsObject(greatest, resultSetDataType.DataType, resultSetDataType.Scale, null);
    }

    /// <summary>
    /// Starts from the first argument's type and switches whenever ValueOrderChecker.PrefersSecond
    /// favours a later one. With zero arguments nothing is chosen and a driver exception is thrown.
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
              throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Invalid GREATEST expression.");
            }
        }

      return resultType;
    }
  };
}
