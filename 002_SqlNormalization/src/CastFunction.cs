/*
 * Implements the SQL CAST function: Evaluate converts a value to the type named by its second
 * argument and branches on the numeric type id that ResolveTypeId returns for that name. Precision
 * and scale come from the optional third and fourth arguments, read by GetPrecision and GetScale.
 * Prepare and GetCastMetaData use the same three helpers to derive result metadata before any rows
 * are evaluated. FunctionArgument wraps the MetaInfo that Prepare builds.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
  sealed class CastFunction : ScalarFunctionBase {
    /// <summary>
    /// Returned as-is by IsServerSideFunction; the parameterless constructor sets it to false.
    /// </summary>
    private bool isServerSide;
    /// <summary>
    /// Filled lazily by GetTimeParseOptions and reused by every later Evaluate call on this
    /// instance.
    /// </summary>
    private TimeSpanValue.Iq timeParseOptions;

    public CastFunction() : this(false) {
    }

    public CastFunction(bool serverSide) : base("CAST", -99, 2, 255) {
      this.isServerSide = serverSide;
    }

    /// <summary>
    /// Returns null when args is null, has fewer than two entries, or its first entry is null.
    /// Otherwise args[0] is the value, args[1] the type name, and args[2] and args[3] are optional
    /// numbers.
    /// </summary>
    public override object Evaluate(FunctionEvaluationContext context, object[] args) {
      ICoreTypeConverter typeConverter = context.GetInvariantTypeConverter();
      object result = null;

      if (args != null && 1 < args.Length) {
        int typeId = ResolveTypeId(args);
        int scale = GetScale(args);
        object value = args[0];

        if (value == null) {
          result = null;
        } else if (typeId == 5) {
          if (!(value is DateValue)) {
            string dateText = typeConverter.ConvertToString(value);
            value = typeConverter.ConvertToObject(dateText, 6, 0);
          }

          DateValue date = (DateValue) value;
          result = ValueConverter2.d(date.K(), date.Q(), date.L());
        } else if (typeId == 17) {
          // DbOptions.UseRSBTime, defaulting to false, decides whether ApplyTimeScale returns
          // TimeSpanValue objects or ValueConverter2 results.
          bool useTimeValue = GetBooleanDbOption(context.GetConnection(), DbOptions.UseRSBTime, false);
          if (value is TimeSpanValue || value is DateValue) {
            result = this.ApplyTimeScale(value, scale, useTimeValue);
          } else {
            string timeText = typeConverter.ConvertToString(value);
            // Any exception from the client converter's id 17 parse falls back to parsing the text
            // through id 6 into a DateValue.
            try {
              object parsed = context.GetClientConverter().GetValueAsObject(timeText, 17, scale, null);
              result = this.ApplyTimeScale(parsed, scale, useTimeValue);
            } catch (Exception) {
              DateValue fallback = (DateValue) typeConverter.ConvertToObject(timeText, 6, scale);
              result = this.ApplyTimeScale(fallback, scale, useTimeValue);
            }
          }
        } else if (typeId == 6) {
          if (value is DateValue) {
            DateValue dateTime = (DateValue) value;
            // A DateValue whose uF() is 2 keeps its ua, uO, uX and ud parts, but its date is
            // replaced by 1900-01-01.
            if (dateTime.uF() == 2) {
              value = new DateValue(1900, 1, 1, dateTime.ua(), dateTime.uO(), dateTime.uX(), dateTime.ud());
            }
          } else if (value is TimeSpanValue) {
            TimeSpanValue time = (TimeSpanValue) value;
            value = new DateValue(1900, 1, 1, time.bM(), time.bi(), time.bE(), time.br());
          } else {
            // A string is probed with TimeSpanValue.S first. A successful parse marks it
            // time-only, so its converted date is reset to 1900-01-01 below. A failed probe is
            // ignored.
            bool isTimeOnly = false;
            if (value is string) {
              try {
                TimeSpanValue.S((string) value, this.GetTimeParseOptions());
                isTimeOnly = true;
              } catch (Exception) {
              }
            }

            value = context.GetClientConverter().GetValueAsRSBDateTime(value, null);
            if (isTimeOnly) {
              DateValue parsedDateTime = (DateValue) value;
              value = new DateValue(1900, 1, 1, parsedDateTime.ua(), parsedDateTime.uO(), parsedDateTime.uX(), parsedDateTime.ud());
            }
          }

          // This re-reads the scale from args[2], which matches what GetScale returns for id 6.
          scale = -1;
          if (3 <= args.Length) {
            scale = ScalarFunctionBase.converter.GetValueAsInt(args[2], -1);
          }

          // A scale above 7 leaves the value untouched, and -1 means no scale was given. Any other
          // negative scale throws.
          if (7 < scale) {
            result = value;
          } else if (-1 < scale) {
            long ticks = ((DateValue) value).y();
            // Truncates the low digits of y(). For example, scale 3 gives factor 10^4, so
            // 123456789 becomes 123450000, and scale 7 gives factor 1 and changes nothing.
            int factor = (int) Math.Pow(10d, (double) (7 - scale));
            result = new DateValue(ticks / factor * factor);
          } else {
            if (scale != -1) {
              throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The scale value '{0}' is invalid in CAST function.", new object[] { scale });
            }

            result = value;
          }
        } else if (typeId == 7) {
          // Precision comes from args[2] and scale from args[3]. For example, CAST(x, 'decimal',
          // 10, 2) gives precision 10 and scale 2.
          int precision = GetPrecision(args);
          if (scale > precision) {
            throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The scale should be less than or equal to the precision.", new object[0]);
          }

          // A negative precision means none was given, and the text is then converted directly
          // without digit checks.
          if (-1 < precision) {
            string numberText = typeConverter.ConvertToString(value);
            // Null or empty text yields 0 instead of a conversion error.
            if (numberText == null || numberText.Equals("")) {
              result = new decimal(0);
            } else {
              bool isPositive = true;
              if (numberText[0] == '-') {
                isPositive = false;
              }

              int length = numberText.Length;
              int integerDigits = 0;
              bool inIntegerPart = true;
              // Counts the digits before the first '.', skipping a leading '-'. A lone 0 before
              // the point counts as zero digits. For example, "12.3" gives 2 and "-0.45" gives 0.
              for (int i = isPositive ? 0 : 1; i < length; i++) {
                char ch = numberText[i];
                if (ch == '.') {
                  if (integerDigits == 1 && 0 <= i - 1 && numberText[i - 1] == '0') {
                    integerDigits = 0;
                  }

                  inIntegerPart = false;
                } else if (inIntegerPart) {
                  integerDigits++;
                }
              }

              // For example, precision 3 with "1234.5" throws, because there are 4 integer digits.
              if (precision < integerDigits) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The precision '{0}' specified in the CAST function is invalid.", new object[] { precision });
              }

              decimal number = (decimal) context.GetConverter().GetValueAsObject(numberText, typeId, scale, null);
              // An unspecified scale is treated as 0 for the range check and for rounding.
              if (scale == -1) {
                scale = 0;
              }

              // The integer digits plus the scale must fit in the precision. For example,
              // precision 5 with "123.4" and scale 3 throws, because 5 - 3 = 2 < 3.
              if (precision - integerDigits < scale) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The scale '{0}' specified in the CAST function is invalid.", new object[] { scale });
              }

              // Math.Round with only a digit count uses banker's rounding, so 2.125 rounded to 2
              // places gives 2.12.
              if (StringHelper.Qc(context.GetConnection().GetConnectionProperty("AppendZeroSuffixToDecimal"), true)) {
                result = Math.Round(number, scale);
              } else {
                result = number;
              }
            }
          } else {
            string decimalText = typeConverter.ConvertToString(value);
            result = typeConverter.ConvertToObject(decimalText, typeId, scale);
          }
        } else if (typeId == 12 && value is long) {
          result = value;
        } else if (typeId == 12 && value is decimal) {
          // Math.Floor rounds toward negative infinity, so -2.5 becomes -3. Convert.ToInt64 throws
          // OverflowException when the result is outside the long range.
          result = Convert.ToInt64(Math.Floor((decimal) value));
        } else if (typeId == 12) {
          double longValue = Convert.ToDouble(value);
          result = Convert.ToInt64(Math.Floor(longValue));
        } else if (typeId == 11) {
          if (value is bool) {
            // A bool maps to 1 or 0 here, while other values are floored and then converted.
            // Convert.ToInt32 throws on overflow.
            result = (bool) value ? 1 : 0;
          } else {
            double intValue = Convert.ToDouble(value);
            result = Convert.ToInt32(Math.Floor(intValue));
          }
        } else if (typeId == 10) {
          if (value is bool) {
            // Same rule as the int branch, but the result is a short, and Convert.ToInt16 throws
            // on overflow.
            result = (short) ((bool) value ? 1 : 0);
          } else {
            double shortValue = Convert.ToDouble(value);
            result = Convert.ToInt16(Math.Floor(shortValue));
          }
        } else if (typeId == 8) {
          string doubleText = typeConverter.ConvertToString(value);
          // Only the exact lower-case texts "inf" and "-inf" map to infinities. Everything else
          // goes through the type converter.
          if ("inf".Equals(doubleText)) {
            result = double.PositiveInfinity;
          } else if ("-inf".Equals(doubleText)) {
            result = double.NegativeInfinity;
          } else {
            result = typeConverter.ConvertToObject(doubleText, typeId, scale);
          }
        } else if (typeId == 15) {
          string floatText = typeConverter.ConvertToString(value);
          // Mirrors the double branch, but produces float infinities.
          if ("inf".Equals(floatText)) {
            result = float.PositiveInfinity;
          } else if ("-inf".Equals(floatText)) {
            result = float.NegativeInfinity;
          } else {
            result = typeConverter.ConvertToObject(floatText, typeId, scale);
          }
        } else if (typeId == 16) {
          if (value is DateValue) {
            DateValue dateValue = (DateValue) value;
            // Values with uF() of 1 are formatted as date only. Values with uF() of 2 get
            // milliseconds only when ud() is nonzero. Other DateValues use the invariant
            // converter's text.
            if (1 == dateValue.uF()) {
              result = dateValue.oY("yyyy-MM-dd");
            } else if (2 == dateValue.uF()) {
              if (dateValue.ud() != 0) {
                result = dateValue.oY("HH:mm:ss.fff");
              } else {
                result = dateValue.oY("");
              }
            } else {
              result = typeConverter.ConvertToString(dateValue);
            }
          } else if (value is byte[]) {
            // Byte arrays are decoded with code page 1252, one character per byte.
            result = System.Text.Encoding.GetEncoding(1252).GetString((byte[]) value);
          } else {
            result = typeConverter.ConvertToString(value);
          }
        } else if (typeId == 9) {
          // Trimmed text of exactly 32 characters is cut at offsets 8, 12, 16 and 20, and the five
          // pieces are joined with hyphens. Text of any other length is returned trimmed but
          // otherwise unchanged.
          string text = typeConverter.ConvertToString(value).Trim();
          if (32 == text.Length) {
            string str1 = StringSlicer.n(text, 0, 8);
            string str2 = StringSlicer.n(text, 8, 12);
            string str3 = StringSlicer.n(text, 12, 16);
            string str4 = StringSlicer.n(text, 16, 20);
            string str5 = StringSlicer.n(text, 20);
            string[] strArray = new string[9] {
              str1,
              "-",
              str2,
              "-",
              str3,
              "-",
              str4,
              "-",
              str5
            };

            text = string.Concat(strArray);
          }

          result = text;
        } else if (typeId == 1) {
          result = context.GetClientConverter().GetValueAsBinary(value, null, null);
        } else if (typeId == 3) {
          string boolText = typeConverter.ConvertToString(value);
          // If the direct conversion fails, the text is retried as a decimal, and zero maps to
          // false while any other number maps to true. If the decimal parse also fails, the first
          // conversion error is rethrown.
          try {
            result = typeConverter.ConvertToObject(boolText, typeId, scale);
          } catch (Exception conversionError) {
            decimal num;
            try {
              num = (decimal) typeConverter.ConvertToObject(boolText, 7, scale);
            } catch (Exception) {
              throw conversionError;
            }

            if (new decimal(0).CompareTo(num) == 0) {
              result = false;
            }
            else {
              result = true;
            }
          }
        } else {
          // Every other type id is converted by way of the value's invariant string form.
          result = typeConverter.ConvertToObject(typeConverter.ConvertToString(value), typeId, scale);
        }
      }

      return result;
    }

    /// <summary>
    /// Slot 0 of array stays null, because only the type name, precision and scale from static
    /// bindings are needed. isKey comes from the first argument's dynamic binding, when there is
    /// one.
    /// </summary>
    public override IFunctionArg Prepare(IFunctionArg[] args) {
      int count = args.Length;
      object[] array = new object[args.Length];
      bool isKey = false;
      if (count >= 1 && args[0].GetDynamicBinding() != null) {
        isKey = args[0].GetDynamicBinding().GetIsKey();
      }

      if (count >= 2 && args[1].GetStaticBinding() != null) {
        array[1] = args[1].GetStaticBinding().GetOriginalValue();
      }

      if (count >= 3 && args[2].GetStaticBinding() != null) {
        array[2] = args[2].GetStaticBinding().GetOriginalValue();
      }

      if (count >= 4 && args[3].GetStaticBinding() != null) {
        array[3] = args[3].GetStaticBinding().GetOriginalValue();
      }

      int num = ResolveTypeId(array);
      int num2 = GetPrecision(array);
      // Negative precision or scale, meaning not given, is replaced by the defaults
      // ColumnSizeCalculator reports for the type id.
      if (num2 < 0) {
        num2 = ColumnSizeCalculator.f(num);
      }

      int num3 = GetScale(array);
      if (num3 < 0) {
        num3 = ColumnSizeCalculator.B(num);
      }

      int num4 = ColumnSizeCalculator.B(num, num2);
      MetaInfo metaInfo = new MetaInfo(-1, "", "", "", "", "CAST", "CAST", num, 0, num2, num4, num3, false, false, false, true, true, isKey, false, null, null, null);
      // The returned argument has column metadata but a null static value.
      return new FunctionArgument(metaInfo, null);
    }

    public override bool IsServerSideFunction() => this.isServerSide;

    public override bool IsSetFunction() => true;

    /// <summary>
    /// Evaluates the type name, precision and scale expressions of a CAST column. It returns them
    /// as {typeId, precision, scale}, with -1 for any value that is absent.
    /// </summary>
    public static int[] GetCastMetaData(SqlFormulaColumn column) {
      SqlCollection<SqlExpression> parameters = column.GetParameters();
      object[] values = new object[parameters.Size()];
      if (parameters.Size() >= 2) {
        values[1] = parameters.Get(1).Evaluate().GetValueAsString(null);
      }

      if (parameters.Size() >= 3) {
        values[2] = parameters.Get(2).Evaluate().GetValueAsInt(-1);
      }

      if (parameters.Size() >= 4) {
        values[3] = parameters.Get(3).Evaluate().GetValueAsInt(-1);
      }

      return new int[3] {
        ResolveTypeId(values),
        GetPrecision(values),
        GetScale(values)
      };
    }

    /// <summary>
    /// Maps the name in args[1] to a canonical name and then to a type id through ColumnFactory.e.
    /// Any name not listed throws.
    /// </summary>
    public static int ResolveTypeId(object[] args) {
      string text = StringHelper.fH((string) args[1]);
      string text2;
      if (text.Equals("varchar") || text.Equals("string") || text.Equals("nvarchar") || text.Equals("nchar") || text.Equals("char") || text.Equals("text") || text.Equals("ntext")) {
        text2 = "string";
      }
      else if (text.Equals("tinyint")) {
        text2 = "tinyint";
      }
      else if (text.Equals("short") || text.Equals("smallint") || text.Equals("int16")) {
        text2 = "short";
      }
      else if (text.Equals("int") || text.Equals("integer") || text.Equals("int32")) {
        text2 = "int";
      }
      else if (text.Equals("long") || text.Equals("bigint") || text.Equals("int64")) {
        text2 = "long";
      }
      else if (text.Equals("real")) {
        text2 = "float";
      }
      else if (text.Equals("double") || text.Equals("float")) {
        text2 = "double";
      }
      else if (text.Equals("decimal") || text.Equals("numeric") || text.Equals("number")) {
        text2 = "decimal";
      }
      else if (text.Equals("bool") || text.Equals("boolean") || text.Equals("bit")) {
        text2 = "boolean";
      }
      else if (text.StartsWith("datetime") || text.Equals("timestamp")) {
        text2 = "datetime";
      }
      else if (text.StartsWith("date")) {
        text2 = "date";
      }
      else if (text.Equals("time")) {
        text2 = "time";
      }
      else if (text.Equals("guid") || text.Equals("uuid")) {
        text2 = "uuid";
      }
      else if (text.Equals("binary")) {
        text2 = "binary";
      }
      else if (text.Equals("varbinary")) {
        text2 = "varbinary";
      }
      else {
        // "longvarbinary" gets its own message, and any other unknown name reports as an unknown
        // datatype.
        if (text.Equals("longvarbinary")) {
          throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "{0} is not supported as a target type for CAST.", new object[] { text });
        }

        throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "Unknown datatype: {0}.", new object[] { text });
      }

      return ColumnFactory.e(text2);
    }

    /// <summary>
    /// Returns args[2] as an int, or -1 when there are fewer than three arguments. Conversion
    /// errors are rethrown as SQL-source driver exceptions.
    /// </summary>
    public static int GetPrecision(object[] args) {
      try {
        return (3 <= args.Length) ? ScalarFunctionBase.converter.GetValueAsInt(args[2], -1) : (-1);
      } catch (Exception ex) {
        throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.SQL);
      }
    }

    /// <summary>
    /// For type ids 6 and 17, the scale shares slot args[2] with precision. For other types it is
    /// read from args[3]. In both cases -1 is returned when the slot is absent.
    /// </summary>
    public static int GetScale(object[] args) {
      int num;
      try {
        num = ResolveTypeId(args);
        return (6 == num || 17 == (num)) ? ((3 <= args.Length) ? ScalarFunctionBase.converter.GetValueAsInt(args[2], -1) : -1) : ((4 <= args.Length) ? ScalarFunctionBase.converter.GetValueAsInt(args[3], -1) : -1);
      } catch (Exception ex) {
        throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.SQL);
      }
    }

    /// <summary>
    /// Applies a fractional-second scale. DateValue input becomes a TimeSpanValue when useTimeValue
    /// is set, and otherwise a ValueConverter2 result. TimeSpanValue input has its fraction
    /// truncated. A scale below -1 always throws.
    /// </summary>
    private object ApplyTimeScale(object value, int scale, bool useTimeValue) {
      if (value is DateValue) {
        DateValue obj = (DateValue) value;
        if (useTimeValue) {
          if (-1 == scale) {
            // The remainder of y() modulo 10^7 is multiplied by 100 to form the fraction argument.
            // For example, a remainder of 1234567 becomes 123456700.
            return TimeSpanValue.e(obj.ua(), obj.uO(), obj.uX(), (int) (obj.y() % 10000000) * 100);
          }

          if (-1 < scale) {
            // For example, scale 3 clears the low 6 digits, so 123456700 becomes 123000000. A
            // scale above 9 leaves the fraction untouched.
            int num = (int) (obj.y() % 10000000) * 100;
            if (scale <= 9) {
              int num2 = (int) Math.Pow(10d, (double) (9 - scale));
              num = num / num2 * num2;
            }

            return TimeSpanValue.e(obj.ua(), obj.uO(), obj.uX(), num);
          }

          throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The scale value '{0}' is invalid in CAST function.", new object[] { scale });
        }

        if (scale == -1) {
          value = ValueConverter2.S(obj.ua(), obj.uO(), obj.uX(), obj.ud());
          // The part of y() below 10^4 is carried over with z when nonzero, because ud() alone
          // does not supply it.
          long num3 = obj.y() % 10000;
          if (0 != num3) {
            ((DateValue) value).z(num3);
          }

          return value;
        }

        if (-1 < scale) {
          // For example, a remainder of 1234567 at scale 2 becomes 1200000. That passes 120 to S
          // and carries no sub-10^4 part, since 1200000 % 10000 is 0.
          int num4 = (int) (obj.y() % 10000000);
          if (scale < 7) {
            int num5 = (int) Math.Pow(10d, (double) (7 - scale));
            num4 = num4 / num5 * num5;
          }

          value = ValueConverter2.S(obj.ua(), obj.uO(), obj.uX(), num4 / 10000);
          if (0 < num4 % 10000) {
            ((DateValue) value).z(num4 % 10000);
          }

          return value;
        }

        throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The scale value '{0}' is invalid in CAST function.", new object[] { scale });
      }

      // With no scale, a non-DateValue is returned unchanged. With a scale, it must be a
      // TimeSpanValue, or the cast throws.
      if (scale == -1) {
        return value;
      }

      if (-1 < scale) {
        TimeSpanValue obj2 = (TimeSpanValue) value;
        // bl() is truncated to scale digits out of 9, the same way as in the useTimeValue path
        // above.
        int num6 = (int) obj2.bl();
        if (scale <= 9) {
          int num7 = (int) Math.Pow(10d, (double) (9 - scale));
          num6 = num6 / num7 * num7;
        }

        return TimeSpanValue.e(obj2.bM(), obj2.bi(), obj2.bE(), num6);
      }

      throw DriverExceptionFactory.CreateDriverException(ErrorSource.SQL, "The scale value '{0}' is invalid in CAST function.", new object[] { scale });
    }

    /// <summary>
    /// Creates the options once from TimeSpanValue.K() with g set to false, then returns the cached
    /// instance.
    /// </summary>
    private TimeSpanValue.Iq GetTimeParseOptions() {
      if (this.timeParseOptions == null) {
        this.timeParseOptions = TimeSpanValue.K();
        this.timeParseOptions.g = false;
      }

      return this.timeParseOptions;
    }
  }

  /// <summary>
  /// Holds the column metadata as the dynamic binding and a SqlValue as the static binding,
  /// exposing both unchanged.
  /// </summary>
  class FunctionArgument : IFunctionArg {
    private EvdeFen.Sql.ColumnInfo columnInfo;
    private EvdeFen.Sql.SqlValue staticValue;
    internal static char[] trimChars;

    public FunctionArgument(EvdeFen.Sql.ColumnInfo column, EvdeFen.Sql.SqlValue value) {
      this.columnInfo = column;
      this.staticValue = value;
    }

    public EvdeFen.Sql.ColumnInfo GetDynamicBinding() => this.columnInfo;

    public EvdeFen.Sql.SqlValue GetStaticBinding() => this.staticValue;
  }
}
