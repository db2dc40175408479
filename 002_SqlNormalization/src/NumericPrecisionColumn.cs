/*
 * Reports the NumericPrecision value of a metadata row only for DataType 7, 8, 10, 11, 12, 14, 15
 * and 21. It returns null for other types and whenever the precision parses to -1 or lower. The
 * result type is fetched once and cached.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class NumericPrecisionColumn : ColumnFormulaBase
  {
    public NumericPrecisionColumn()
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      int num = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "NumericPrecision", 16), -1);
      int num2 = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "DataType", 16), -1);
      object result;
      // This check runs ahead of the switch, so a precision of -1 or below gives null regardless
      // of type. For example, precision "10" with DataType 11 gives 10, but with DataType 5 gives
      // null.
      bool flag = num <= -1;
      if (flag)
      {
        result = null;
      }
      else
      {
        switch (num2)
        {
          case 7:
          case 8:
          case 10:
          case 11:
          case 12:
          case 14:
          case 15:
          case 21:
            result = num;
            break;
          default:
            result = null;
            break;
        }
      }
      return result;
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      // Cached on first request, so later contexts are not consulted.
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
