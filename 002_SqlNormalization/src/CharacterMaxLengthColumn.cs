/*
 * Computes a character length for a metadata row. The Length value is returned only when the row's
 * DataType parses to 1 or 16, and null is returned otherwise. The result type is looked up once
 * and then cached.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class CharacterMaxLengthColumn : ColumnFormulaBase
  {
    public CharacterMaxLengthColumn()
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      // Both values are cast to string, so GetValue must return a string or null here; any other
      // type makes the cast throw.
      int num = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "Length", 16), -1);
      int num2 = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "DataType", 16), -1);
      object result;
      // DataType 1 and 16 both return num as it is, even when it is -1. For example, DataType 16
      // with Length "40" gives 40.
      if (num2 != 1)
      {
        if (num2 != 16)
        {
          result = null;
        }
        else
        {
          result = num;
        }
      }
      else
      {
        result = num;
      }
      return result;
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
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
