/*
 * Runs the base ISNULL evaluation and converts a non-null result to the first argument's type,
 * which is read once and cached. A NULL result is returned without conversion.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class IsNullFunction2 : FunctionColumn
  {
    private ResultDataType resultType;

    public IsNullFunction2(SqlFormulaColumn column, ItemCollection<ColumnMapping> expressions) : base(column, "ISNULL", expressions)
    {
      // empty
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      object isNull = base.ComputeValue(context, row);

      if (isNull == null)
        {
          return null;
        }

      ResultDataType resultSetDataType = GetResultType(context);
      return context.GetConverter().GetValueAsObject(isNull, resultSetDataType.DataType, resultSetDataType.Scale, null);
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      if (resultType == null)
        {
          // Only the first argument decides the type, so a replacement value of another type is
          // converted to it.
          resultType = GetArgument(0).GetResultType(context);
        }

      return resultType;
    }
  };
}
