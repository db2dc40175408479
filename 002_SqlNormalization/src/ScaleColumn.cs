/*
 * Reports a scale for a metadata row only when DataType is 5, 6 or 17. A default replaces a
 * NumericScale of -1 or lower, and null is returned for any other type.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class ScaleColumn : ColumnFormulaBase
  {
    public ScaleColumn()
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      int num = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "NumericScale", 16), -1);
      int num2 = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "DataType", 16), -1);
      object result;
      // DataType 5 and 6 fall back to 6, and DataType 17 falls back to 0. For example, DataType 5
      // with scale -1 gives 6, and DataType 17 with scale "4" gives 4.
      if (num2 != 5)
      {
        if (num2 != 6)
        {
          if (num2 != 17)
          {
            result = null;
          }
          else
          {
            result = ((num <= -1) ? 0 : num);
          }
        }
        else
        {
          result = ((num <= -1) ? 6 : num);
        }
      }
      else
      {
        result = ((num <= -1) ? 6 : num);
      }
      return result;
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      // Cached on the first call, so later contexts are ignored.
      bool flag = this.resultType == null;
      if (flag)
      {
        this.resultType = ColumnSizeCalculator.GetDataType(context, 11);
      }
      return this.resultType;
    }

    private ResultDataType resultType;
  }
}
