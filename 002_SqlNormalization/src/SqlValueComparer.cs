/*
 * Evaluates SQL comparison predicates between two boxed values using three-valued logic: most
 * checks return true, false, or null for unknown. Compare dispatches on the ComparisonType.
 * Equality and ordering first pick a comparison kind from the runtime types of both operands, then
 * convert both through valueConverter to that kind and compare the converted values. IN and NOT IN
 * repeat the equality test over each element of an object array. IS, CONTAINS and LIKE return
 * plain booleans and never null.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class SqlValueComparer : IValueComparer
  {
    /// <summary>
    /// Comparison kinds chosen by GetComparisonKind. Every comparison branch below tests for these
    /// values.
    /// </summary>
    private const int KIND_STRING    = 1;
    private const int KIND_LONG      = 2;
    private const int KIND_DOUBLE    = 3;
    private const int KIND_TIMESTAMP = 4;
    private const int KIND_DATE      = 5;
    private const int KIND_DECIMAL   = 6;
    private const int KIND_ULONG     = 7;

    /// <summary>
    /// Every conversion in this class goes through this wrapper, built around the converter passed
    /// to the constructor.
    /// </summary>
    private readonly ValueConverter3 valueConverter;

    public SqlValueComparer(ValueConverter2 converter)
    {
      valueConverter = new ValueConverter3(converter);
    }

    /// <summary>
    /// The result is a boxed bool or null. Null means unknown, for example when one side of an
    /// ordering comparison is null. An unlisted type gives false.
    /// </summary>
    public object Compare(object left, object right, ComparisonType type)
    {
      object lE;

      switch(type)
        {
          case ComparisonType.EQUAL:
              lE = AreEqual(left, right);
              break;
          case ComparisonType.NOT_EQUAL:
              object cs = AreEqual(left, right);
              // The negation applies only to a known result, so NULL <> 1 stays null rather than
              // becoming true.
              if (cs == null) { lE = cs; } else { lE = (!(bool) cs); }
              break;
          case ComparisonType.BIGGER:
              lE = IsGreater(left, right, false);
              break;
          case ComparisonType.BIGGER_EQUAL:
              lE = IsGreater(left, right, true);
              break;
          case ComparisonType.SMALLER:
              lE = IsSmaller(left, right, false);
              break;
          case ComparisonType.SMALLER_EQUAL:
              lE = IsSmaller(left, right, true);
              break;
          case ComparisonType.IN:
              lE = IsIn(left, right);
              break;
          case ComparisonType.NOT_IN:
              lE = IsNotIn(left, right);
              break;
          case ComparisonType.CONTAINS:
              lE = Contains(left, right);
              break;
          case ComparisonType.LIKE:
              lE = IsLike(left, right);
              break;
          case ComparisonType.IS:
              lE = Is(left, right);
              break;
          case ComparisonType.IS_NOT:
              // Is never returns null, so its result can be negated directly.
              lE = !Is(left, right);
              break;
          case ComparisonType.DISTINCT_FROM:
              lE = IsDistinctFrom(left, right);
              break;
          case ComparisonType.NOT_DISTINCT_FROM:
              lE = IsNotDistinctFrom(left, right);
              break;
          default:
              lE = false;
              break;
        }

      return lE;
    }

    /// <summary>
    /// The first matching test wins, in this order: bool, date-only, any DateValue, decimal,
    /// floating point, ulong, other integers, then string. For example, int with double gives
    /// KIND_DOUBLE; decimal with double gives KIND_DECIMAL; int with ulong gives KIND_ULONG; bool
    /// with string gives KIND_LONG. Anything not matched, including two strings, is compared as
    /// strings.
    /// </summary>
    private int GetComparisonKind(object left, object right)
    {
      int lE;

      if (IsBoolean(left) || IsBoolean(right))
        {
          lE = KIND_LONG;
        }
      else if (IsDateOnly(left) || IsDateOnly(right))
        {
          lE = KIND_DATE;
        }
      else if (IsDateTime(left) || IsDateTime(right))
        {
          lE = KIND_TIMESTAMP;
        }
      else if (IsDecimal(left) || IsDecimal(right))
        {
          lE = KIND_DECIMAL;
        }
      else if (IsFloatingPoint(left) || IsFloatingPoint(right))
        {
          lE = KIND_DOUBLE;
        }
      else if (IsUnsignedLong(left) || IsUnsignedLong(right))
        {
          lE = KIND_ULONG;
        }
      else if (IsInteger(left) || IsInteger(right))
        {
          lE = KIND_LONG;
        }
      else
        {
          lE = KIND_STRING;
        }

      return lE;
    }

    private bool IsUnsignedLong(object obj)
    {
      return (obj is ulong);
    }

    private bool IsInteger(object obj)
    {
      return (obj is sbyte || obj is byte || obj is short || obj is ushort || obj is int || obj is uint || obj is long);
    }

    private bool IsFloatingPoint(object obj)
    {
      return (obj is double || obj is float);
    }

    private bool IsDecimal(object obj)
    {
      return (obj is decimal);
    }

    private bool IsDateOnly(object obj)
    {
      return (obj is DateValue && ((DateValue)obj).uF() == 1);
    }

    private bool IsDateTime(object obj)
    {
      return (obj is DateValue);
    }

    private bool IsBoolean(object obj)
    {
      return (obj is bool);
    }

    /// <summary>
    /// Returns null when either side is null, otherwise a bool from the chosen kind. For example,
    /// int 1 and double 1.0 are both converted to double and compare equal.
    /// </summary>
    private object AreEqual(object left, object right)
    {
      if (left == null || right == null)
        {
          return null;
        }

      int type = GetComparisonKind(left, right);
      if (type == KIND_STRING)
        {
          string str_left = valueConverter.GetValueAsString(left, "");
          string str_right = valueConverter.GetValueAsString(right, "");
          return StringHelper.Qg(str_left, str_right);
        }
      else if (type == KIND_LONG)
        {
          long long_left = valueConverter.GetValueAsLong(left, 0);
          long long_right = valueConverter.GetValueAsLong(right, 0);
          return (long_left == long_right);
        }
      else if (type == KIND_DECIMAL)
        {
          decimal decimal_left = valueConverter.GetValueAsDecimal(left, 0);
          decimal decimal_right = valueConverter.GetValueAsDecimal(right, 0);
          return (decimal_left == decimal_right);
        }
      else if (type == KIND_ULONG)
        {
          ulong ulong_left = (ulong) valueConverter.GetValueAsObject(left, 20, 0, 0UL);
          ulong ulong_right = (ulong) valueConverter.GetValueAsObject(right, 20, 0, 0UL);
          return (ulong_left == ulong_right);
        }
      else if (type == KIND_DOUBLE)
        {
          double double_left = valueConverter.GetValueAsDouble(left, 0);
          double double_right = valueConverter.GetValueAsDouble(right, 0);
          return (double_left == double_right);
        }
      else if (type == KIND_DATE)
        {
          DateValue date_left = valueConverter.ToRsbDateTime(left, null);
          DateValue date_right = valueConverter.ToRsbDateTime(right, null);

          // A date or timestamp that fails to convert makes the result false, not null.
          if (date_left == null || date_right == null)
            {
              return false;
            }

          long rsb_left = date_left.y();
          long rsb_right = date_right.y();
          return (rsb_left == rsb_right);
        }
      else if (type == KIND_TIMESTAMP)
        {
          DateValue timestamp_left = valueConverter.GetValueAsRSBDateTime(left, null);
          DateValue timestamp_right = valueConverter.GetValueAsRSBDateTime(right, null);

          if (timestamp_left == null || timestamp_right == null)
            {
              return false;
            }

          long rsb_left = timestamp_left.y();
          long rsb_right = timestamp_right.y();
          return (rsb_left == rsb_right);
        }
      else
        {
          return left == right;
        }
    }

    /// <summary>
    /// Each kind is converted the same way AreEqual converts it, so ordering and equality agree.
    /// For example, 2 &gt; 1.5 compares 2.0 with 1.5 as doubles and gives true. The equal flag
    /// turns &gt; into &gt;=.
    /// </summary>
    private object IsGreater(object left, object right, bool equal)
    {
      if (left == null || right == null)
        {
          return null;
        }

      int type = GetComparisonKind(left, right);
      if (type == KIND_STRING)
        {
          string str_left = valueConverter.GetValueAsString(left, "");
          string str_right = valueConverter.GetValueAsString(right, "");
          // string.CompareTo compares using the current culture's rules, not ordinal code points.
          return (equal) ? str_left.CompareTo(str_right) >= 0 : str_left.CompareTo(str_right) > 0;
        }
      else if (type == KIND_LONG)
        {
          long long_left = valueConverter.GetValueAsLong(left, 0);
          long long_right = valueConverter.GetValueAsLong(right, 0);
          return (equal) ? long_left >= long_right : long_left > long_right;
        }
      else if (type == KIND_DECIMAL)
        {
          decimal decimal_left = valueConverter.GetValueAsDecimal(left, 0);
          decimal decimal_right = valueConverter.GetValueAsDecimal(right, 0);
          return (equal) ? decimal_left >= decimal_right : decimal_left > decimal_right;
        }
      else if (type == KIND_ULONG)
        {
          ulong ulong_left = (ulong) valueConverter.GetValueAsObject(left, 20, 0, 0UL);
          ulong ulong_right = (ulong) valueConverter.GetValueAsObject(right, 20, 0, 0UL);
          return (equal) ? ulong_left >= ulong_right : ulong_left > ulong_right;
        }
      else if (type == KIND_DOUBLE)
        {
          double double_left = valueConverter.GetValueAsDouble(left, 0);
          double double_right = valueConverter.GetValueAsDouble(right, 0);
          return (equal) ? double_left >= double_right : double_left > double_right;
        }
      else if (type == KIND_DATE || type == KIND_TIMESTAMP)
        {
          // Date-only kinds use ToRsbDateTime and timestamps use GetValueAsRSBDateTime, the same
          // split AreEqual makes. A failed conversion on either side gives false.
          DateValue timestamp_left = (type == KIND_TIMESTAMP) ? valueConverter.GetValueAsRSBDateTime(left, null) : valueConverter.ToRsbDateTime(left, null);
          DateValue timestamp_right = (type == KIND_TIMESTAMP) ? valueConverter.GetValueAsRSBDateTime(right, null) : valueConverter.ToRsbDateTime(right, null);

          if (timestamp_left == null || timestamp_right == null)
            {
              return false;
            }

          long rsb_left = timestamp_left.y();
          long rsb_right = timestamp_right.y();
          return (equal) ? rsb_left >= rsb_right : rsb_left > rsb_right;
        }
      else
        {
          return false;
        }
    }

    /// <summary>
    /// Mirror of IsGreater using &lt; and &lt;=. A null on either side gives null.
    /// </summary>
    private object IsSmaller(object left, object right, bool equal)
    {
      if (left == null || right == null)
        {
          return null;
        }

      int type = GetComparisonKind(left, right);
      if (type == KIND_STRING)
        {
          string str_left = valueConverter.GetValueAsString(left, "");
          string str_right = valueConverter.GetValueAsString(right, "");
          return (equal) ? str_left.CompareTo(str_right) <= 0 : str_left.CompareTo(str_right) < 0;
        }
      else if (type == KIND_LONG)
        {
          long long_left = valueConverter.GetValueAsLong(left, 0);
          long long_right = valueConverter.GetValueAsLong(right, 0);
          return (equal) ? long_left <= long_right : long_left < long_right;
        }
      else if (type == KIND_DECIMAL)
        {
          decimal decimal_left = valueConverter.GetValueAsDecimal(left, 0);
          decimal decimal_right = valueConverter.GetValueAsDecimal(right, 0);
          return (equal) ? decimal_left <= decimal_right : decimal_left < decimal_right;
        }
      else if (type == KIND_ULONG)
        {
          ulong ulong_left = (ulong) valueConverter.GetValueAsObject(left, 20, 0, 0UL);
          ulong ulong_right = (ulong) valueConverter.GetValueAsObject(right, 20, 0, 0UL);
          return (equal) ? ulong_left <= ulong_right : ulong_left < ulong_right;
        }
      else if (type == KIND_DOUBLE)
        {
          double double_left = valueConverter.GetValueAsDouble(left, 0);
          double double_right = valueConverter.GetValueAsDouble(right, 0);
          return (equal) ? double_left <= double_right : double_left < double_right;
        }
      else if (type == KIND_DATE || type == KIND_TIMESTAMP)
        {
          DateValue timestamp_left = (type == KIND_TIMESTAMP) ? valueConverter.GetValueAsRSBDateTime(left, null) : valueConverter.ToRsbDateTime(left, null);
          DateValue timestamp_right = (type == KIND_TIMESTAMP) ? valueConverter.GetValueAsRSBDateTime(right, null) : valueConverter.ToRsbDateTime(right, null);

          if (timestamp_left == null || timestamp_right == null)
            {
              return false;
            }

          long rsb_left = timestamp_left.y();
          long rsb_right = timestamp_right.y();
          return (equal) ? rsb_left <= rsb_right : rsb_left < rsb_right;
        }
      else
        {
          return false;
        }
    }

    /// <summary>
    /// Only the string kind is searched; any other kind gives false. For example, 5 CONTAINS 1
    /// compares two ints and gives false.
    /// </summary>
    private bool Contains(object left, object right)
    {
      int type = GetComparisonKind(left, right);
      if (type == KIND_STRING)
        {
          string left_str = valueConverter.GetValueAsString(left, "");
          string right_str = valueConverter.GetValueAsString(right, "");
          return left_str.Contains(right_str);
        }
      else
        {
          return false;
        }
    }

    /// <summary>
    /// Only the string kind is matched. The right value is the pattern and passes through
    /// StringHelper.fe before LikeMatcher.H is called.
    /// </summary>
    private bool IsLike(object left, object right)
    {
      int type = GetComparisonKind(left, right);
      if (type == KIND_STRING)
        {
          string left_str = valueConverter.GetValueAsString(left, "");
          string right_str = valueConverter.GetValueAsString(right, "");
          return LikeMatcher.H(left_str, StringHelper.fe(right_str));
        }
      else
        {
          return false;
        }
    }

    /// <summary>
    /// Returns true on the first element equal to left. Otherwise it returns null if any element
    /// comparison was null, and false if none was. For example, 2 IN (1, NULL) gives null, 2 IN (2,
    /// NULL) gives true, 2 IN (1, 3) gives false, and an empty array gives false.
    /// </summary>
    private object IsIn(object left, object right)
    {
      if (left == null)
        {
          return null;
        }

      bool hasNull = false;
      // A right value that is not an object array gives false.
      if (right is object[])
        {
          foreach (object value in ((object[]) right))
            {
              object val = AreEqual(left, value);

              if (val == null)
                {
                  hasNull = true;
                }
              else if ((bool) val)
                {
                  return true;
                }
            }

          if (hasNull)
            {
              return null;
            }
          return false;
        }

      return false;
    }

    /// <summary>
    /// Inverse of IsIn with the same null rule. For example, 2 NOT IN (1, NULL) gives null, 2 NOT
    /// IN (2, NULL) gives false, and an empty or non-array right value gives true.
    /// </summary>
    private object IsNotIn(object left, object right)
    {
      if (left == null)
        {
          return null;
        }

      bool hasNull = false;
      if (right is object[])
        {
          foreach (object value in ((object[]) right))
            {
              object val = AreEqual(left, value);

              if (val == null)
                {
                  hasNull = true;
                }
              else if ((bool) val)
                {
                  return false;
                }
            }

          if (hasNull)
            {
              return null;
            }
          return true;
        }

      return true;
    }

    /// <summary>
    /// A null right value tests whether left is null. A boolean right value compares both sides as
    /// booleans, with false as the conversion fallback. Any other right value gives false.
    /// </summary>
    private bool Is(object left, object right)
    {
      if (right == null)
        {
          return (left == null);
        }
      else if (right is bool)
        {
          bool a = valueConverter.GetValueAsBoolean(left, false);
          bool b = valueConverter.GetValueAsBoolean(right, false);
          return a == b;
        }
      else
        {
          return false;
        }
    }

    /// <summary>
    /// Nulls count as ordinary values here. Two nulls are not distinct, and one null is distinct
    /// from any value. Two non-null values give the negation of AreEqual.
    /// </summary>
    private object IsDistinctFrom(object left, object right)
    {
      // ANSI compliant notion of distinctness used in queries
      if (left == null && right == null)
        {
          return false;
        }
      if (left == null || right == null)
        {
          return true;
        }

      object val = AreEqual(left, right);
      return val is bool ? (object)!(bool) val : val;
    }

    /// <summary>
    /// Exact complement of IsDistinctFrom: two nulls give true, one null gives false, and two
    /// non-null values give the AreEqual result.
    /// </summary>
    private object IsNotDistinctFrom(object left, object right)
    {
      // ANSI compliant notion of non-distinctness used in queries
      if (left == null && right == null)
        {
          return true;
        }
      if (left == null || right == null)
        {
          return false;
        }

      return AreEqual(left, right);
    }
  };
}
