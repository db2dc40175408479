/*
 * Base for computed metadata columns. Every virtual member returns null or false until a subclass
 * overrides it, so a subclass that does not override GetResultType reports no type.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal abstract class ColumnFormulaBase : ColumnMapping
  {
    protected internal ColumnFormulaBase()
    {
    }

    public virtual object ComputeValue(FormulaEvaluationContext context, IResultSet resultSet)
    {
      return null;
    }

    public virtual ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      return null;
    }

    public virtual IFunction GetFunction(FormulaEvaluationContext context)
    {
      return null;
    }

    public virtual bool IsSpecified()
    {
      return false;
    }
  }
}
