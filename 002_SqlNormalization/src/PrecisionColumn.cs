/*
 * Reports the NumericPrecision value of a metadata row only for DataType 7, 8, 10, 11, 12, 14, 15
 * and 21. It returns null for other types and whenever the precision parses to -1 or lower. The
 * result type is looked up once and kept.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class PrecisionColumn : ColumnFormulaBase
  {
    public PrecisionColumn()
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      int num = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "NumericPrecision", 16), -1);
      int num2 = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "DataType", 16), -1);
      object result;
      // Evaluated before the type switch, so a precision of -1 or below gives null for every type.
      // For example, precision "18" with DataType 12 gives 18, and with DataType 17 gives null.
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
      // Cached after the first call, so later contexts are ignored.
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
