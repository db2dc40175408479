/*
 * Reports a character set for a metadata row. It returns the fixed text "UNICODE" when DataType
 * parses to 16, and null for every other value, including -1.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class CharacterSetColumn : ColumnFormulaBase
  {
    public CharacterSetColumn()
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      int num = StringHelper.ToInt((string)ColumnSizeCalculator.GetValue(resultSet, "DataType", 16), -1);
      object result;
      if (num != 16)
      {
        result = null;
      }
      else
      {
        result = "UNICODE";
      }
      return result;
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      bool flag = this.resultType == null;
      if (flag)
      {
        // Built on the first call and reused afterwards, so the context passed on later calls is
        // never consulted.
        this.resultType = ColumnSizeCalculator.GetDataType(context, 16);
      }
      return this.resultType;
    }

    private ResultDataType resultType;
  }
}
