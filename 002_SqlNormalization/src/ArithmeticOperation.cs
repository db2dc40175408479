/*
 * Evaluates a binary arithmetic or concatenation formula for one result row. The two operand
 * mappings are computed first, and a null on either side makes the result null. CONCAT joins both
 * values as strings. Every other operation asks GetResultType for a type code and picks one of
 * four evaluators by it: unsigned 64-bit, signed 64-bit, double or decimal. Narrower integer and
 * float codes reuse the 64-bit or double evaluator and cast the result down. The result type is
 * computed once from the operands' types and cached in resultType.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class ArithmeticOperation : ColumnFormulaBase
  {
    private readonly ColumnMapping leftOperand, rightOperand;
    private readonly SqlOperationType operationType;

    /// <summary>
    /// Null until the first GetResultType call; after that the cached value is returned, even when
    /// a later call passes a different context.
    /// </summary>
    private ResultDataType resultType;
    
    public ArithmeticOperation(ColumnMapping left, SqlOperationType type, ColumnMapping right)
    {
      leftOperand = left;
      operationType  = type;
      rightOperand = right;
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      // The left operand is evaluated first, and when it is null the right operand is never
      // evaluated.
      object left_tmp = leftOperand.ComputeValue(context, row);

      // For NULL values return NULL
      if (left_tmp == null)
        {
          return null;
        }
      else
        {
          object right_tmp = rightOperand.ComputeValue(context, row);

          if (right_tmp == null)
            {
              return null;
            }

          IValueConverter converter = context.GetConverter();
          // CONCAT does not depend on the result type: both sides become strings, using "" as the
          // fallback, and are joined left then right.
          if (SqlOperationType.CONCAT == operationType)
            {
              return converter.GetValueAsString(left_tmp, "") + converter.GetValueAsString(right_tmp, "");
            }
          else
            {
              ResultDataType resultSetDataType = GetResultType(context);
              // When the result type code is 16, PLUS also joins the two values as strings instead
              // of adding them.
              if (SqlOperationType.PLUS == operationType && 16 == resultSetDataType.DataType)
                {
                  return converter.GetValueAsString(left_tmp, "") + converter.GetValueAsString(right_tmp, "");
                }

              // Each code decides both which evaluator runs and the boxed type returned. For
              // example, code 11 with operands 7 and 5 under PLUS adds them as longs to get 12,
              // then casts to int 12. Any code not listed throws.
              switch(resultSetDataType.DataType)
                {
                  case 20:
                    return EvaluateAsUnsignedLong(context, left_tmp, right_tmp, operationType);
                  case 12:
                    return EvaluateAsLong(context, left_tmp, right_tmp, operationType);
                  case 19:
                    return (uint) EvaluateAsUnsignedLong(context, left_tmp, right_tmp, operationType);
                  case 11:
                    return (int) EvaluateAsLong(context, left_tmp, right_tmp, operationType);
                  case 18:
                    return (ushort) EvaluateAsUnsignedLong(context, left_tmp, right_tmp, operationType);
                  case 10:
                    return (short) EvaluateAsLong(context, left_tmp, right_tmp, operationType);
                  case 2:
                    return (byte) EvaluateAsUnsignedLong(context, left_tmp, right_tmp, operationType);
                  case 14:
                    return (sbyte) EvaluateAsLong(context, left_tmp, right_tmp, operationType);
                  case 8:
                    return EvaluateAsDouble(context, left_tmp, right_tmp, operationType);
                  case 15:
                    return (float) EvaluateAsDouble(context, left_tmp, right_tmp, operationType);
                  case 7:
                  case 21:
                    return EvaluateAsDecimal(context, left_tmp, right_tmp, operationType);
                  default:
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to evaluate the expression.");
                }
            }
        }
    }

    public override ResultDataType GetResultType(FormulaEvaluationContext context)
    {
      // The left operand's type is the starting point. The right operand's type replaces it only
      // when ValueOrderChecker.PrefersSecond returns true for the pair (left, right).
      if (resultType == null)
        {
          resultType = leftOperand.GetResultType(context);
          ResultDataType resultTwo = rightOperand.GetResultType(context);
          if (ValueOrderChecker.PrefersSecond(resultType.DataType, resultTwo.DataType))
            {
              resultType = resultTwo;
            }
        }

      return resultType;
    }

    public override bool IsSpecified()
    {
      // The formula counts as specified only when both operands are.
      return leftOperand.IsSpecified() && rightOperand.IsSpecified();
    }

    /// <summary>
    /// Both values are converted to long, with 0 as the fallback. Integer division truncates toward
    /// zero, so 7 / 2 gives 3 and -7 / 2 gives -3. Dividing or taking the modulus by 0 throws
    /// DivideByZeroException.
    /// </summary>
    private long EvaluateAsLong(FormulaEvaluationContext context, object left, object right, SqlOperationType type)
    {
      IValueConverter converter = context.GetConverter();
      long left_long = converter.GetValueAsLong(left, 0);
      long right_long = converter.GetValueAsLong(right, 0);
          
      if (SqlOperationType.PLUS == type)
        return right_long + left_long;
      else if (SqlOperationType.MINUS == type)
        return left_long - right_long;
      else if (SqlOperationType.MODULUS == type)
        return left_long % right_long;
      else if (SqlOperationType.MULTIPLY == type)
        return left_long * right_long;
      else if (SqlOperationType.DIVIDE == type)
        return left_long / right_long;
      else
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to evaluate the expression.");
    }

    private ulong EvaluateAsUnsignedLong(FormulaEvaluationContext context, object left, object right, SqlOperationType type)
    {
      IValueConverter converter = context.GetConverter();
      // The converter is asked for code 20, and its result is unboxed as ulong. Because the
      // arithmetic is unsigned, MINUS with 3 and 5 cannot give -2.
      ulong left_long = (ulong) converter.GetValueAsObject(left, 20, 0, 0);
      ulong right_long = (ulong) converter.GetValueAsObject(right, 20, 0, 0);
          
      if (SqlOperationType.PLUS == type)
        return right_long + left_long;
      else if (SqlOperationType.MINUS == type)
        return left_long - right_long;
      else if (SqlOperationType.MODULUS == type)
        return left_long % right_long;
      else if (SqlOperationType.MULTIPLY == type)
        return left_long * right_long;
      else if (SqlOperationType.DIVIDE == type)
        return left_long / right_long;
      else
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to evaluate the expression.");
    }

    private double EvaluateAsDouble(FormulaEvaluationContext context, object left, object right, SqlOperationType type)
    {
      IValueConverter converter = context.GetConverter();
      // Double arithmetic does not throw on a zero divisor; it gives infinity or NaN. The %
      // operator keeps the sign of the dividend, so -7.5 % 2 gives -1.5.
      double left_double = converter.GetValueAsDouble(left, 0);
      double right_double = converter.GetValueAsDouble(right, 0);
          
      if (SqlOperationType.PLUS == type)
        return right_double + left_double;
      else if (SqlOperationType.MINUS == type)
        return left_double - right_double;
      else if (SqlOperationType.MODULUS == type)
        return left_double % right_double;
      else if (SqlOperationType.MULTIPLY == type)
        return left_double * right_double;
      else if (SqlOperationType.DIVIDE == type)
        return left_double / right_double;
      else
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to evaluate the expression.");
    }

    private decimal EvaluateAsDecimal(FormulaEvaluationContext context, object left, object right, SqlOperationType type)
    {
      IValueConverter converter = context.GetConverter();
      // Decimal division or modulus by zero throws DivideByZeroException. Operation order here
      // differs from the other evaluators, but every operation it accepts is the same.
      decimal left_decimal = converter.GetValueAsDecimal(left, 0);
      decimal right_decimal = converter.GetValueAsDecimal(right, 0);
          
      if (SqlOperationType.PLUS == type)
        return left_decimal + right_decimal;
      else if (SqlOperationType.MINUS == type)
        return left_decimal - right_decimal;
      else if (SqlOperationType.MULTIPLY == type)
        return left_decimal * right_decimal;
      else if (SqlOperationType.DIVIDE == type)
        return left_decimal / right_decimal;
      else if (SqlOperationType.MODULUS == type)
        return left_decimal  % right_decimal;
      else
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unable to evaluate the expression.");
    }
  };
}
