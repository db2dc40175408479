/*
 * Applies the base MOD evaluation and converts its non-null result to a type derived from the two
 * argument types. That type is built once with connection-dependent precision values and cached.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class ModFunction : FunctionColumn
  {
    private ResultDataType resultType;

    public ModFunction(SqlFormulaColumn column, ItemCollection<ColumnMapping> expressions) : base(column, "MOD", expressions)
    {
      // empty
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      object result = base.ComputeValue(context, row);

      if (result == null)
        {
          return null;
        }

      ResultDataType resultSetDataType = GetResultType(context);
      return context.GetConverter().GetValueAsObject(result, resultSetDataType.DataType, resultSetDataType.Scale, null);
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      if (resultType == null)
        {
          // Both arguments are read by index, so the function needs at least two.
          int type1 = GetArgument(0).GetResultType(context).DataType;
          int type2 = GetArgument(1).GetResultType(context).DataType;

          int resultSetType = -99;
          // Codes 8, 7 and 15 win if found on either side, checked in that order, so types 12 and
          // 8 give 8. Past those, only the second argument's code picks the integer result, so
          // types 20 and 11 give 11.
          if (type1 == 8 || type2 == 8)
            {
              resultSetType = 8;
            }
          else if (type1 == 7 || type2 == 7)
            {
              resultSetType = 7;
            }
          else if (type1 == 15 || type2 == 15)
            {
              resultSetType = 15;
            }
          else if (type2 == 20)
            {
              resultSetType = 20;
            }
          else if (type2 == 12)
            {
              resultSetType = 12;
            }
          else if (type2 == 19)
            {
              resultSetType = 19;
            }
          else if (type2 == 11)
            {
              resultSetType = 11;
            }
          else if (type2 == 18)
            {
              resultSetType = 18;
            }
          else if (type2 == 10)
            {
              resultSetType = 10;
            }
          else if (type2 == 2)
            {
              resultSetType = 2;
            }
          else if (type2 == 14)
            {
              resultSetType = 14;
            }

          // The -99 sentinel remains when no rule matched, such as a second argument whose code is
          // not listed, and the expression is rejected.
          if (resultSetType == -99)
            {
              throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Invalid MOD expression.");
            }

          // The first three returned values fill the remaining ResultDataType fields for the
          // chosen code.
          int[] temp = ColumnFactory.v(context.GetConnection(), resultSetType, null, null, null, false);
          resultType = new ResultDataType(resultSetType, temp[0], temp[1], temp[2]);
        }

      return resultType;
    }
  };
}
