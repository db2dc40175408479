/*
 * Turns the Direction value of a metadata row into a parameter mode string. The string result type
 * is fetched on first request and cached.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class ParameterModeColumn : ColumnFormulaBase
  {
    public ParameterModeColumn()
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      // Direction is cast to string, so GetValue must return a string or null here.
      int num = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "Direction", 16), -1);
      object result;
      // The mapping is: 0 and 2 give "INOUT", 1 gives "IN", 3 and 4 give "OUT", and 5 gives
      // "RETURN". Any other value, including -1, falls through to "IN". For example, Direction "4"
      // yields "OUT" and Direction "9" yields "IN".
      if (num != 0)
      {
        if (num != 1)
        {
          if (num != 2)
          {
            if (num != 3)
            {
              if (num != 4)
              {
                if (num != 5)
                {
                  result = "IN";
                }
                else
                {
                  result = "RETURN";
                }
              }
              else
              {
                result = "OUT";
              }
            }
            else
            {
              result = "OUT";
            }
          }
          else
          {
            result = "INOUT";
          }
        }
        else
        {
          result = "IN";
        }
      }
      else
      {
        result = "INOUT";
      }
      return result;
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      // Cached after the first call, so later contexts are ignored.
      bool flag = this.resultType == null;
      if (flag)
      {
        this.resultType = ColumnSizeCalculator.GetDataType(context, 16);
      }
      return this.resultType;
    }

    private ResultDataType resultType;
  }
}
