/*
 * Passes the TableType value of a metadata row through unchanged, except that a value
 * StringHelper.IsKeyMatch matches against "TABLE" is reported as "BASE TABLE". The string result
 * type is cached on first request.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class TableTypeColumn : ColumnFormulaBase
  {
    public TableTypeColumn()
    {
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      // The value is cast to string, so GetValue must return a string or null. A null passes
      // straight through unless IsKeyMatch matches it.
      string text = (string)ColumnSizeCalculator.GetValue(resultSet, "TableType", 16);
      object result;
      bool flag = StringHelper.IsKeyMatch(text, "TABLE");
      if (flag)
      {
        result = "BASE TABLE";
      }
      else
      {
        result = text;
      }
      return result;
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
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
