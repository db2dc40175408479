/*
 * Evaluates SQL NOT over one operand: NULL stays NULL, and any other value is converted to boolean
 * with false as fallback and inverted. The result type is always boolean.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class NotOperation : ColumnFormulaBase
  {
    private readonly ColumnMapping operand;

    public NotOperation(ColumnMapping value)
    {
      operand = value;
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      object value = operand.ComputeValue(context, row);

      if (value == null)
        {
          return null;
        }

      return ! context.GetConverter().GetValueAsBoolean(value, false);
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      return ResultDataType.BOOLEAN;
    }

    public override bool IsSpecified()
    {
      return (operand.IsSpecified());
    }
  };
}
