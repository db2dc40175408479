/*
 * Negation function whose result type is the first argument's type, read once and cached; value
 * computation is left to the base function column.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class NegateFunction : FunctionColumn
  {
    private ResultDataType resultType;

    public NegateFunction(SqlFormulaColumn column, ItemCollection<ColumnMapping> expressions) : base(column, "NEGATE", expressions)
    {
      // empty
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      if (resultType == null)
      {
        resultType = GetArgument(0).GetResultType(context);
      }

      return resultType;
    }
  };
}
