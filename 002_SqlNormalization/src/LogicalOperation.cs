/*
 * Evaluates AND or OR over two operand formulas with SQL three-valued logic and always reports a
 * boolean result type.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class LogicalOperation : ColumnFormulaBase
  {
    private readonly ColumnMapping leftOperand, rightOperand;
    private readonly SqlLogicalOperator logicalOperator;

    public LogicalOperation(ColumnMapping left, SqlLogicalOperator oper, ColumnMapping right)
    {
      leftOperand = left;
      logicalOperator = oper;
      rightOperand = right;
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      // Both operands are always computed with no short-circuit, so a NULL or false left side
      // still evaluates the right one.
      object left = leftOperand.ComputeValue(context, row);
      object right = rightOperand.ComputeValue(context, row);

      if (logicalOperator == SqlLogicalOperator.And)
        {
          // Support full ANSI semantics
          if (left == null || right == null)
            {
              if (left == null && right == null)
                {
                  return null;
                }

              // With exactly one NULL side, the known side decides: a false value makes AND false,
              // otherwise the answer is unknown. So NULL AND FALSE gives false and NULL AND TRUE
              // gives NULL.
              bool temp = (left != null) ? context.GetConverter().GetValueAsBoolean(left, false) : context.GetConverter().GetValueAsBoolean(right, false);
              return temp ? null : (object) false;
            }

          return context.GetConverter().GetValueAsBoolean(left, false) && context.GetConverter().GetValueAsBoolean(right, false);
        }
      else
        {
          // Support full ANSI semantics
          if (left == null || right == null)
            {
              if (left == null && right == null)
                {
                  return null;
                }

              // Any operator other than And takes this OR path. A true known side makes the result
              // true, otherwise NULL, so NULL OR TRUE gives true and NULL OR FALSE gives NULL.
              bool temp = (left != null) ? context.GetConverter().GetValueAsBoolean(left, false) : context.GetConverter().GetValueAsBoolean(right, false);
              return temp ? (object) true : null;
            }

          return context.GetConverter().GetValueAsBoolean(left, false) || context.GetConverter().GetValueAsBoolean(right, false);
        }
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      return ResultDataType.BOOLEAN;
    }

    public override bool IsSpecified()
    {
      return (leftOperand.IsSpecified() && rightOperand.IsSpecified());
    }
  };
}
