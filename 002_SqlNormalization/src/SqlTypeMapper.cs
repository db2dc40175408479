/*
 * Turns a numeric type code plus an optional column size, precision and scale into a
 * ResultDataType. Missing values are filled from defaults, and the result is clamped to limits
 * read from connection properties. Throughout, -1 means "not given": the object overloads turn
 * null into -1 through ToInt, and the int overloads then check or fill each -1 per type code.
 * Requests with nothing given get the baseline objects held by the static DefaultTypes instance;
 * the constructor builds those baselines only when handed a null connection. Each instance also
 * caches the first explicitly shaped object per type and hands it out again when a later request
 * matches its size, precision and scale.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
  /// <summary>
  /// Subclasses supply the provider name and the per-type default precision and scale through the
  /// three abstract methods. The rest of the mapping is shared. On the null-connection path this
  /// constructor calls those abstract methods, and in C# that happens before the subclass
  /// constructor body has run, so their results must not depend on state that body sets.
  /// </summary>
  internal abstract class SqlTypeMapper : ProviderHost {
    /// <summary>
    /// Shared baseline instance, read by every resolve and Get method for the all-unspecified case.
    /// Nothing in this class assigns it. It must point to an instance whose baseline fields were
    /// filled by the null-connection constructor before any resolve call, or the branches that read
    /// DefaultTypes.xxxType dereference null.
    /// </summary>
    public static SqlTypeMapper DefaultTypes;
    /// <summary>
    /// Per-type cache fields. Each starts null, unless the null-connection constructor fills it,
    /// and is set by the first request carrying explicit values for that type. A later request with
    /// the same size, precision and scale gets that same object back; any other shape gets a fresh
    /// one. Once set, a field is never replaced, so it keeps the first shape seen.
    /// </summary>
    private ResultDataType tinyIntType;
    private ResultDataType unsignedTinyIntType;
    private ResultDataType smallIntType;
    private ResultDataType unsignedSmallIntType;
    private ResultDataType intType;
    private ResultDataType unsignedIntType;
    private ResultDataType bigIntType;
    private ResultDataType unsignedBigIntType;
    private ResultDataType floatType;
    private ResultDataType doubleType;
    private ResultDataType decimalType;
    private ResultDataType numericType;
    private ResultDataType booleanType;
    private ResultDataType timeType;
    private ResultDataType dateType;
    private ResultDataType timestampType;
    private ResultDataType stringType;
    private ResultDataType wideStringType;
    private ResultDataType keyStringType;
    private ResultDataType wideKeyStringType;
    private ResultDataType binaryType;
    /// <summary>
    /// Connection-derived limits and defaults. In each one, -1 means not configured or no limit,
    /// and every use below tests for -1 first. On a null-connection instance they all stay at the
    /// int default of 0.
    /// </summary>
    protected internal int DefaultColumnSize;
    protected internal int MaxColumnSize;
    protected internal int DefaultBinarySize;
    protected internal int MaxBinarySize;
    protected internal int BooleanColumnSize;
    protected internal int DateTimeColumnSize;
    /// <summary>
    /// When above -1, a timestamp request with no size and no scale is rebuilt with this scale
    /// instead of getting the shared baseline back.
    /// </summary>
    protected internal int DefaultTimestampScale;
    protected internal int DateColumnSize;
    protected internal int TimeColumnSize;
    protected internal int DefaultDecimalPrecision;
    protected internal int DefaultDecimalScale;
    /// <summary>
    /// Floor for the scale when a decimal or numeric precision is cut down to MaxPrecision.
    /// </summary>
    protected internal int MinimumDecimalScale;
    protected internal int DefaultDecimalDisplaySize;
    /// <summary>
    /// Upper bound on float, double, decimal and numeric precision. For code 7 it is also the scale
    /// ceiling returned by GetPrecisionLimit.
    /// </summary>
    protected internal int MaxPrecision;
    /// <summary>
    /// Size cap for key string columns. GetKeyColumnSize replaces -1 here with 255.
    /// </summary>
    protected internal int MaxKeyColumnSize;
    /// <summary>
    /// GetDefaultPrecision and GetDefaultScale fill unspecified values and seed the baseline
    /// objects. GetDefaultPrecision also serves as the scale ceiling for every type code except 7.
    /// </summary>
    protected internal abstract string GetProviderName();
    protected internal abstract int GetDefaultPrecision(int dataType);
    protected internal abstract int GetDefaultScale(int dataType);
    /// <summary>
    /// Set by the constructor when the ignoretypes property lists UUID or uniqueidentifier. It
    /// makes ResolveDataType map code 9 to a code 16 type of size 32.
    /// </summary>
    private bool ignoreUuid = false;

    /// <summary>
    /// Works in two modes. With a connection, it reads limits and defaults from connection
    /// properties and leaves every type cache null. With null, it builds the baseline objects from
    /// fixed sizes and the subclass default precision and scale, leaving every limit at 0.
    /// </summary>
    protected internal SqlTypeMapper(DataConnection connection) {
      string ignoreTypes;
      string[] types;
      int index;

      if (connection != null) {
        // A zero maximum becomes -1, so later comparisons treat it as unlimited. A read that
        // throws already yields -1 through ReadIntProperty.
        MaxColumnSize = ReadIntProperty(connection, "MaximumColumnSize");

        if (MaxColumnSize == 0) {
          MaxColumnSize = -1;
        }

        DefaultColumnSize = ReadIntProperty(connection, "defaultcolumnsize");

        // Keeps the default no larger than the maximum. Example: MaximumColumnSize 4000 and
        // defaultcolumnsize 8000 leave DefaultColumnSize at 4000; with no maximum (-1) the default
        // stays as read.
        if (MaxColumnSize != -1 && MaxColumnSize < DefaultColumnSize) {
          DefaultColumnSize = MaxColumnSize;
        }

        MaxBinarySize = ReadIntProperty(connection, "maxbinarysize");

        if (MaxBinarySize == 0) {
          MaxBinarySize = -1;
        }

        DefaultBinarySize = ReadIntProperty(connection, "defaultbinarysize");

        // The same clamp is applied to binary sizes. A zero max is treated as no limit, as for
        // text sizes.
        if (MaxBinarySize != -1 && MaxBinarySize < DefaultBinarySize) {
          DefaultBinarySize = MaxBinarySize;
        }

        // DefaultDecimalPrecision and DefaultDecimalScale take effect only on a decimal or numeric
        // request with no size, precision or scale. MinimumDecimalScale and MaxPrecision hand 6
        // and 28 to ParseInt as its fallback values.
        DefaultDecimalPrecision = ReadIntProperty(connection, "defaultdecimalprecision");
        DefaultDecimalScale = ReadIntProperty(connection, "defaultdecimalscale");
        MinimumDecimalScale = ReadIntProperty(connection, "minimumdecimalscale", 6);
        DefaultDecimalDisplaySize = ReadIntProperty(connection, "defaultdecimaldisplaysize");
        MaxPrecision = ReadIntProperty(connection, "maxprecision", 28);
        DefaultTimestampScale = ReadIntProperty(connection, "defaulttimestampscale");
        DateTimeColumnSize = ReadIntProperty(connection, "datetimecolumnsize");
        DateColumnSize = ReadIntProperty(connection, "datecolumnsize");
        TimeColumnSize = ReadIntProperty(connection, "timecolumnsize");
        BooleanColumnSize = ReadIntProperty(connection, "booleancolumnsize");

        // The connection property wins. Only when it reads as -1 is the database option consulted,
        // and that falls back to -1, which GetKeyColumnSize later turns into 255.
        if ((MaxKeyColumnSize = ReadIntProperty(connection, "MaxKeyColumnSize")) == -1) {
          MaxKeyColumnSize = connection.GetDbOptionInt(DbOptions.MaxKeyColumnSize, -1);
        }

        // ignoretypes is a comma-separated list. Only a UUID or uniqueidentifier entry matters
        // here, and the loop stops at the first such match.
        ignoreTypes = connection.GetConnectionProperty("ignoretypes");

        if (!StringHelper.IsNullOrEmpty(ignoreTypes)) {
          types = StringHelper.Split(ignoreTypes, ',');

          for (index = 0; index < types.Length; index++) {
            if (StringHelper.IsKeyMatch(types[index], "UUID") || StringHelper.IsKeyMatch(types[index], "uniqueidentifier")) {
              ignoreUuid = true;
              break;
            }
          }
        }
      } else {
        // Baseline branch. Byte sizes are fixed per type code and match GetDefaultColumnSize: 1,
        // 2, 4 and 8 for the integer families, 17 for codes 7 and 21, 2000 for strings and binary.
        // Precision and scale come from the subclass. Key strings get 255, the same value
        // GetKeyColumnSize uses when no key limit is set.
        tinyIntType = new ResultDataType(14, 1, GetDefaultPrecision(14), 0);
        smallIntType = new ResultDataType(10, 2, GetDefaultPrecision(10), 0);
        intType = new ResultDataType(11, 4, GetDefaultPrecision(11), 0);
        bigIntType = new ResultDataType(12, 8, GetDefaultPrecision(12), 0);
        floatType = new ResultDataType(15, 4, GetDefaultPrecision(15), 0);
        doubleType = new ResultDataType(8, 8, GetDefaultPrecision(8), 0);
        decimalType = new ResultDataType(7, 17, GetDefaultPrecision(7), GetDefaultScale(7));
        numericType = new ResultDataType(21, 17, GetDefaultPrecision(21), GetDefaultScale(21));
        booleanType = new ResultDataType(3, 1, GetDefaultPrecision(3), 0);
        // Time and timestamp baselines carry precision 0 and a subclass default scale; the date
        // baseline has both precision and scale 0.
        timeType = new ResultDataType(17, 5, 0, GetDefaultScale(17));
        dateType = new ResultDataType(5, 3, 0, 0);
        timestampType = new ResultDataType(6, 8, 0, GetDefaultScale(6));
        stringType = new ResultDataType(16, 2000, 0, 0);
        wideStringType = new ResultDataType(23, 2000, 0, 0);
        keyStringType = new ResultDataType(16, 255, 0, 0);
        wideKeyStringType = new ResultDataType(23, 255, 0, 0);
        binaryType = new ResultDataType(1, 2000, 0, 0);
        // Unsigned integer codes share the sizes of their signed counterparts: 2 with 14, 18 with
        // 10, 19 with 11, 20 with 12.
        unsignedTinyIntType = new ResultDataType(2, 1, GetDefaultPrecision(2), 0);
        unsignedSmallIntType = new ResultDataType(18, 2, GetDefaultPrecision(18), 0);
        unsignedIntType = new ResultDataType(19, 4, GetDefaultPrecision(19), 0);
        unsignedBigIntType = new ResultDataType(20, 8, GetDefaultPrecision(20), 0);
      }
    }

    /// <summary>
    /// Non-key shortcut for the object overload. isKey changes the result only for codes 16 and 23.
    /// </summary>
    public override ResultDataType GetDataType(int dataType, object columnSize, object precision, object scale) {
      return ResolveDataType(dataType, columnSize, precision, scale, false);
    }

    /// <summary>
    /// Converts each boxed value with ToInt, where null becomes -1 and an unsupported type throws,
    /// then delegates to the int overload.
    /// </summary>
    public override ResultDataType ResolveDataType(int dataType, object columnSize, object precision, object scale, bool isKey) {
      int sizeValue = ToInt(columnSize);
      int precisionValue = ToInt(precision);
      int scaleValue = ToInt(scale);

      return ResolveDataType(dataType, sizeValue, precisionValue, scaleValue, isKey);
    }

    /// <summary>
    /// Non-key shortcut for the int overload.
    /// </summary>
    public override ResultDataType GetDataType(int dataType, int columnSize, int precision, int scale) {
      return ResolveDataType(dataType, columnSize, precision, scale, false);
    }

    /// <summary>
    /// Dispatches on the type code. Most cases first check the all-unspecified case and return the
    /// shared DefaultTypes object. Otherwise they validate with a Check method that throws when a
    /// required value is -1, fill the rest from defaults and apply the connection limits. Finally
    /// they reuse this instance's cached object when its shape matches. Codes 9 and any code
    /// without a case get a fresh object every call.
    /// </summary>
    public override ResultDataType ResolveDataType(int dataType, int columnSize, int precision, int scale, bool isKey) {
      ResultDataType defaultType;
      int excess, keySize;
      ResultDataType result;

      switch (dataType) {
      case 14:

        // Integer codes return the shared baseline when neither size nor precision is given. Once
        // either is given, precision must be explicit, since CheckPrecision throws on -1, while a
        // missing size falls back to GetDefaultColumnSize. Scale is always 0. Example: code 14
        // with size -1 and precision 3 gives size 1, precision 3.
        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.tinyIntType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          // The first explicit request fills the cache. Its size and precision are then compared,
          // so a matching later request gets the same object.
          if (tinyIntType == null) {
            tinyIntType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (tinyIntType.ColumnSize == columnSize && tinyIntType.Precision == precision) {
            result = tinyIntType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      // Same steps as code 14. Codes 10, 18, 11, 19, 12 and 20 below repeat them, each with its
      // own cache field and baseline.
      case 2:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.unsignedTinyIntType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (unsignedTinyIntType == null) {
            unsignedTinyIntType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (unsignedTinyIntType.ColumnSize == columnSize && unsignedTinyIntType.Precision == precision) {
            result = unsignedTinyIntType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      case 10:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.smallIntType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (smallIntType == null) {
            smallIntType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (smallIntType.ColumnSize == columnSize && smallIntType.Precision == precision) {
            result = smallIntType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      case 18:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.unsignedSmallIntType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (unsignedSmallIntType == null) {
            unsignedSmallIntType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (unsignedSmallIntType.ColumnSize == columnSize && unsignedSmallIntType.Precision == precision) {
            result = unsignedSmallIntType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      case 11:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.intType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (intType == null) {
            intType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (intType.ColumnSize == columnSize && intType.Precision == precision) {
            result = intType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      case 19:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.unsignedIntType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (unsignedIntType == null) {
            unsignedIntType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (unsignedIntType.ColumnSize == columnSize && unsignedIntType.Precision == precision) {
            result = unsignedIntType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      case 12:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.bigIntType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (bigIntType == null) {
            bigIntType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (bigIntType.ColumnSize == columnSize && bigIntType.Precision == precision) {
            result = bigIntType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      case 20:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.unsignedBigIntType;
        } else {
          CheckPrecision(precision, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (unsignedBigIntType == null) {
            unsignedBigIntType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (unsignedBigIntType.ColumnSize == columnSize && unsignedBigIntType.Precision == precision) {
            result = unsignedBigIntType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      case 15:

        // With nothing given, the baseline is returned only if its precision fits MaxPrecision.
        // Otherwise the request is rewritten to the baseline size with precision MaxPrecision and
        // continues down the normal path. Example: were the baseline precision 53 with
        // MaxPrecision 28, the result would be size 4, from the baseline, with precision 28.
        if (columnSize == -1 && precision == -1) {
          defaultType = DefaultTypes.floatType;

          if (MaxPrecision == -1 || !(defaultType.Precision > MaxPrecision)) {
            result = defaultType;

            break;
          } else {
            columnSize = defaultType.ColumnSize;
            precision = MaxPrecision;
          }
        }

        CheckPrecision(precision, dataType);

        if (columnSize == -1) {
          columnSize = GetDefaultColumnSize(dataType);
        }

        // An explicit precision above the maximum is cut down instead of rejected. The cache
        // comparison then uses the capped value.
        if (MaxPrecision != -1 && precision > MaxPrecision) {
          precision = MaxPrecision;
        }

        if (floatType == null) {
          floatType = new ResultDataType(dataType, columnSize, precision, 0);
        }

        if (floatType.ColumnSize == columnSize && floatType.Precision == precision) {
          result = floatType;
        } else {
          result = new ResultDataType(dataType, columnSize, precision, 0);
        }

        break;

      // Double follows the same cap-then-rebuild steps as float, with its own baseline and cache.
      case 8:

        if (columnSize == -1 && precision == -1) {
          defaultType = DefaultTypes.doubleType;

          if (MaxPrecision == -1 || !(defaultType.Precision > MaxPrecision)) {
            result = defaultType;

            break;
          } else {
            columnSize = defaultType.ColumnSize;
            precision = MaxPrecision;
          }
        }

        CheckPrecision(precision, dataType);

        if (columnSize == -1) {
          columnSize = GetDefaultColumnSize(dataType);
        }

        if (MaxPrecision != -1 && precision > MaxPrecision) {
          precision = MaxPrecision;
        }

        if (doubleType == null) {
          doubleType = new ResultDataType(dataType, columnSize, precision, 0);
        }

        if (doubleType.ColumnSize == columnSize && doubleType.Precision == precision) {
          result = doubleType;
        } else {
          result = new ResultDataType(dataType, columnSize, precision, 0);
        }

        break;

      case 21:

        // With no size, precision or scale, the configured decimal defaults can override the
        // baseline; if none applies, the shared baseline comes back at once. Otherwise the
        // remaining -1 values are filled so the check below passes. Example:
        // DefaultDecimalPrecision 18, DefaultDecimalScale -1, baseline precision 38 and
        // MaxPrecision 38 give precision 18, scale from GetDefaultScale(21) and size 17.
        if (columnSize == -1 && precision == -1 && scale == -1) {
          defaultType = DefaultTypes.numericType;

          if (DefaultDecimalPrecision > -1 && defaultType.Precision != DefaultDecimalPrecision) {
            precision = DefaultDecimalPrecision;
          }

          if (DefaultDecimalScale > -1 && defaultType.Scale != DefaultDecimalScale) {
            scale = DefaultDecimalScale;
          }

          // This cap runs after the DefaultDecimalPrecision override and replaces it whenever the
          // baseline precision exceeds MaxPrecision.
          if (MaxPrecision != -1 && defaultType.Precision > MaxPrecision) {
            precision = MaxPrecision;
          }

          if (columnSize == -1 && precision == -1 && scale == -1) {
            result = defaultType;

            break;
          }

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(21);
          }

          if (precision == -1) {
            precision = GetDefaultPrecision(21);
          }

          if (scale == -1) {
            scale = GetDefaultScale(21);
          }
        }

        // From here on, precision and scale must both be explicit. A size of -1 is still allowed
        // and gets a default.
        CheckPrecisionAndScale(precision, scale, dataType);

        if (columnSize == -1) {
          columnSize = GetDefaultColumnSize(dataType);
        }

        // Precision is cut to MaxPrecision, and the scale shrinks by the same amount but not below
        // MinimumDecimalScale; a scale already at or below the minimum is left alone. Example:
        // precision 38, scale 10, MaxPrecision 28, minimum 6 give excess 10 and scale 0, raised to
        // 6, so the result is (28, 6). With scale 4 it is (28, 4).
        if (MaxPrecision != -1 && precision > MaxPrecision) {
          excess = precision - MaxPrecision;
          precision = MaxPrecision;

          if (scale > MinimumDecimalScale) {
            scale -= excess;
            scale = scale < MinimumDecimalScale ? MinimumDecimalScale : scale;
          }
        }

        // The final scale cap uses GetPrecisionLimit, which for code 21 is the subclass default
        // precision rather than MaxPrecision.
        if (scale > GetPrecisionLimit(dataType)) {
          scale = GetPrecisionLimit(dataType);
        }

        if (numericType == null) {
          numericType = new ResultDataType(dataType, columnSize, precision, scale);
        }

        // The decimal and numeric caches compare scale too, because two requests can share size
        // and precision yet differ in scale.
        if (numericType.ColumnSize == columnSize && numericType.Precision == precision && numericType.Scale == scale) {
          result = numericType;
        } else {
          result = new ResultDataType(dataType, columnSize, precision, scale);
        }

        break;

      // Code 7 runs the same steps as code 21 with its own baseline and cache. Its scale ceiling
      // from GetPrecisionLimit is MaxPrecision.
      case 7:

        if (columnSize == -1 && precision == -1 && scale == -1) {
          defaultType = DefaultTypes.decimalType;

          if (DefaultDecimalPrecision > -1 && defaultType.Precision != DefaultDecimalPrecision) {
            precision = DefaultDecimalPrecision;
          }

          if (DefaultDecimalScale > -1 && defaultType.Scale != DefaultDecimalScale) {
            scale = DefaultDecimalScale;
          }

          if (MaxPrecision != -1 && defaultType.Precision > MaxPrecision) {
            precision = MaxPrecision;
          }

          if (columnSize == -1 && precision == -1 && scale == -1) {
            result = defaultType;

            break;
          }

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(7);
          }

          if (precision == -1) {
            precision = GetDefaultPrecision(7);
          }

          if (scale == -1) {
            scale = GetDefaultScale(7);
          }
        }

        CheckPrecisionAndScale(precision, scale, dataType);

        if (columnSize == -1) {
          columnSize = GetDefaultColumnSize(dataType);
        }

        if (MaxPrecision != -1 && precision > MaxPrecision) {
          excess = precision - MaxPrecision;
          precision = MaxPrecision;

          if (scale > MinimumDecimalScale) {
            scale -= excess;
            scale = scale < MinimumDecimalScale ? MinimumDecimalScale : scale;
          }
        }

        if (scale > GetPrecisionLimit(dataType)) {
          scale = GetPrecisionLimit(dataType);
        }

        if (decimalType == null) {
          decimalType = new ResultDataType(dataType, columnSize, precision, scale);
        }

        if (decimalType.ColumnSize == columnSize && decimalType.Precision == precision && decimalType.Scale == scale) {
          result = decimalType;
        } else {
          result = new ResultDataType(dataType, columnSize, precision, scale);
        }

        break;

      // Once either value is given, boolean requires an explicit size through CheckColumnSize,
      // while a missing precision is filled from the subclass default. Scale is always 0. Example:
      // size -1 with precision 1 throws; size 1 with precision -1 takes GetDefaultPrecision(3).
      case 3:

        if (columnSize == -1 && precision == -1) {
          result = DefaultTypes.booleanType;
        } else {
          CheckColumnSize(columnSize, dataType);

          if (precision == -1) {
            precision = GetDefaultPrecision(dataType);
          }

          if (booleanType == null) {
            booleanType = new ResultDataType(dataType, columnSize, precision, 0);
          }

          if (booleanType.ColumnSize == columnSize && booleanType.Precision == precision) {
            result = booleanType;
          } else {
            result = new ResultDataType(dataType, columnSize, precision, 0);
          }
        }

        break;

      // Time keys on size and scale, and its precision is fixed at 0. A given size with scale -1
      // throws through CheckScale, while a given scale with size -1 takes
      // GetDefaultColumnSize(17), which is 5.
      case 17:

        if (columnSize == -1 && scale == -1) {
          result = DefaultTypes.timeType;
        } else {
          CheckScale(scale, dataType);

          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (timeType == null) {
            timeType = new ResultDataType(dataType, columnSize, 0, scale);
          }

          if (timeType.ColumnSize == columnSize && timeType.Scale == scale) {
            result = timeType;
          } else {
            result = new ResultDataType(dataType, columnSize, 0, scale);
          }
        }

        break;

      // Date is the reverse of time: size is required and scale is defaulted. Size 3 with scale -1
      // takes GetDefaultScale(5).
      case 5:

        if (columnSize == -1 && scale == -1) {
          result = DefaultTypes.dateType;
        } else {
          CheckColumnSize(columnSize, dataType);

          if (scale == -1) {
            scale = GetDefaultScale(dataType);
          }

          if (dateType == null) {
            dateType = new ResultDataType(dataType, columnSize, 0, scale);
          }

          if (dateType.ColumnSize == columnSize && dateType.Scale == scale) {
            result = dateType;
          } else {
            result = new ResultDataType(dataType, columnSize, 0, scale);
          }
        }

        break;

      // With nothing given and DefaultTimestampScale configured, the request is rebuilt from the
      // baseline size with that scale and goes through the checks and the cache. Otherwise the
      // shared baseline comes back unchanged. Example: DefaultTimestampScale 3 gives size 8 from
      // the baseline and scale 3.
      case 6:

        if (columnSize == -1 && scale == -1) {
          defaultType = DefaultTypes.timestampType;

          if (DefaultTimestampScale > -1) {
            columnSize = defaultType.ColumnSize;
            scale = DefaultTimestampScale;
          } else {
            result = DefaultTypes.timestampType;

            break;
          }
        }

        CheckScale(scale, dataType);

        if (columnSize == -1) {
          columnSize = GetDefaultColumnSize(dataType);
        }

        if (timestampType == null) {
          timestampType = new ResultDataType(dataType, columnSize, 0, scale);
        }

        if (timestampType.ColumnSize == columnSize && timestampType.Scale == scale) {
          result = timestampType;
        } else {
          result = new ResultDataType(dataType, columnSize, 0, scale);
        }

        break;

      case 16:
        // The key size comes from GetKeyColumnSize, which is the configured MaxKeyColumnSize or
        // 255.
        keySize = GetKeyColumnSize();

        if (columnSize == -1) {
          // For an unsized request with a configured default, the default is clamped to
          // MaxColumnSize. A key column larger than the key size drops to the key size, reusing
          // the shared key baseline when its size matches. Example: DefaultColumnSize 4000, no
          // maximum, a key column and key size 255 return the 255 baseline, while the non-key path
          // builds a fresh 4000 object each call.
          if (DefaultColumnSize != -1) {
            columnSize = DefaultColumnSize;

            if (MaxColumnSize != -1 && columnSize > MaxColumnSize) {
              columnSize = MaxColumnSize;
            }

            if (isKey) {
              if (columnSize > keySize) {
                if (DefaultTypes.keyStringType.ColumnSize == keySize) {
                  result = DefaultTypes.keyStringType;
                } else {
                  result = new ResultDataType(dataType, keySize, 0, 0);
                }
              } else {
                result = new ResultDataType(dataType, columnSize, 0, 0);
              }
            } else {
              result = new ResultDataType(dataType, columnSize, 0, 0);
            }
          } else {
            if (!isKey) {
              columnSize = MaxKeyColumnSize == -1 ? DefaultTypes.keyStringType.ColumnSize : MaxKeyColumnSize;

              if (MaxColumnSize != -1 && columnSize > MaxColumnSize) {
                columnSize = MaxColumnSize;
              }

              if (columnSize == DefaultTypes.keyStringType.ColumnSize) {
                result = DefaultTypes.keyStringType;
              } else {
                result = new ResultDataType(dataType, columnSize, 0, 0);
              }
            } else {
              if (MaxColumnSize != -1 && DefaultTypes.stringType.ColumnSize > MaxColumnSize) {
                result = new ResultDataType(dataType, MaxColumnSize, 0, 0);
              } else {
                result = DefaultTypes.stringType;
              }
            }
          }
        } else {
          // Clamps to MaxColumnSize first, then, for key columns, to the key size. Example: size
          // 1000, MaxColumnSize 500 and key size 255 go to 500 and then 255; a non-key column
          // stays at 500.
          CheckColumnSize(columnSize, dataType);

          if (MaxColumnSize != -1 && MaxColumnSize < columnSize) {
            columnSize = MaxColumnSize;
          }

          // Key and non-key columns use separate caches, so a 255 key column and a 255 plain
          // column can come back as different objects.
          if (isKey) {
            if (columnSize > keySize) {
              columnSize = keySize;
            }

            if (keyStringType == null) {
              keyStringType = new ResultDataType(dataType, columnSize, 0, 0);
            }

            if (keyStringType.ColumnSize == columnSize) {
              result = keyStringType;
            } else {
              result = new ResultDataType(dataType, columnSize, 0, 0);
            }
          } else {
            if (stringType == null) {
              stringType = new ResultDataType(dataType, columnSize, 0, 0);
            }

            if (stringType.ColumnSize == columnSize) {
              result = stringType;
            } else {
              result = new ResultDataType(dataType, columnSize, 0, 0);
            }
          }
        }

        break;

      // Code 23 mirrors code 16 with the wide caches and baselines. Its key size is the same
      // GetKeyColumnSize value.
      case 23:
        keySize = GetKeyColumnSize();

        if (columnSize == -1) {
          if (DefaultColumnSize != -1) {
            columnSize = DefaultColumnSize;

            if (MaxColumnSize != -1 && columnSize > MaxColumnSize) {
              columnSize = MaxColumnSize;
            }

            if (isKey) {
              if (columnSize > keySize) {
                if (DefaultTypes.wideKeyStringType.ColumnSize == keySize) {
                  result = DefaultTypes.wideKeyStringType;
                } else {
                  result = new ResultDataType(dataType, keySize, 0, 0);
                }
              } else {
                result = new ResultDataType(dataType, columnSize, 0, 0);
              }
            } else {
              result = new ResultDataType(dataType, columnSize, 0, 0);
            }
          } else {
            if (!isKey) {
              columnSize = MaxKeyColumnSize == -1 ? DefaultTypes.keyStringType.ColumnSize : MaxKeyColumnSize;

              if (MaxColumnSize != -1 && columnSize > MaxColumnSize) {
                columnSize = MaxColumnSize;
              }

              if (columnSize == DefaultTypes.wideKeyStringType.ColumnSize) {
                result = DefaultTypes.wideKeyStringType;
              } else {
                result = new ResultDataType(dataType, columnSize, 0, 0);
              }
            } else {
              if (MaxColumnSize != -1 && DefaultTypes.wideStringType.ColumnSize > MaxColumnSize) {
                result = new ResultDataType(dataType, MaxColumnSize, 0, 0);
              } else {
                result = DefaultTypes.wideStringType;
              }
            }
          }
        } else {
          CheckColumnSize(columnSize, dataType);

          if (MaxColumnSize != -1 && MaxColumnSize < columnSize) {
            columnSize = MaxColumnSize;
          }

          if (isKey) {
            if (columnSize > keySize) {
              columnSize = keySize;
            }

            if (wideKeyStringType == null) {
              wideKeyStringType = new ResultDataType(dataType, columnSize, 0, 0);
            }

            if (wideKeyStringType.ColumnSize == columnSize) {
              result = wideKeyStringType;
            } else {
              result = new ResultDataType(dataType, columnSize, 0, 0);
            }
          } else {
            if (wideStringType == null) {
              wideStringType = new ResultDataType(dataType, columnSize, 0, 0);
            }

            if (wideStringType.ColumnSize == columnSize) {
              result = wideStringType;
            } else {
              result = new ResultDataType(dataType, columnSize, 0, 0);
            }
          }
        }

        break;

      // Binary follows the string outline without a key branch, using DefaultBinarySize and
      // MaxBinarySize. Example: unsized with DefaultBinarySize 1000 and MaxBinarySize 500 gives a
      // fresh 500 object. With no default, the 2000 baseline is returned unless MaxBinarySize is
      // smaller, in which case a fresh object of that size is built.
      case 1:

        if (columnSize == -1) {
          if (DefaultBinarySize != -1) {
            columnSize = DefaultBinarySize;

            if (MaxBinarySize != -1 && columnSize > MaxBinarySize) {
              columnSize = MaxBinarySize;
            }

            result = new ResultDataType(dataType, columnSize, 0, 0);
          } else {
            if (MaxBinarySize != -1 && DefaultTypes.binaryType.ColumnSize > MaxBinarySize) {
              result = new ResultDataType(dataType, MaxBinarySize, 0, 0);
            } else {
              result = DefaultTypes.binaryType;
            }
          }
        } else {
          CheckColumnSize(columnSize, dataType);

          if (MaxBinarySize != -1 && MaxBinarySize < columnSize) {
            columnSize = MaxBinarySize;
          }

          if (binaryType == null) {
            binaryType = new ResultDataType(dataType, columnSize, 0, 0);
          }

          if (binaryType.ColumnSize == columnSize) {
            result = binaryType;
          } else {
            result = new ResultDataType(dataType, columnSize, 0, 0);
          }
        }

        break;

      // Code 9 has no cache and no checks. With ignoreUuid set, it becomes a code 16 type of size
      // 32 whatever the inputs; otherwise each -1 is filled from the default methods.
      case 9:

        if (ignoreUuid) {
          result = new ResultDataType(16, 32, 0, 0);
        } else {
          if (columnSize == -1) {
            columnSize = GetDefaultColumnSize(dataType);
          }

          if (precision == -1) {
            precision = GetDefaultPrecision(dataType);
          }

          if (scale == -1) {
            scale = GetDefaultScale(dataType);
          }

          result = new ResultDataType(dataType, columnSize, precision, scale);
        }

        break;

      // Any other code is built fresh every call, with no validation and no limits applied.
      default:

        if (columnSize == -1) {
          columnSize = GetDefaultColumnSize(dataType);
        }

        if (precision == -1) {
          precision = GetDefaultPrecision(dataType);
        }

        if (scale == -1) {
          scale = GetDefaultScale(dataType);
        }

        result = new ResultDataType(dataType, columnSize, precision, scale);

        break;
      }

      return result;
    }

    /// <summary>
    /// Takes the same shape as the object ResolveDataType but never throws for a -1 value: where
    /// that method calls a Check method, this one fills the gap from GetDefaultPrecision,
    /// GetDefaultScale or GetDefaultColumnSize. It shares the per-instance caches with
    /// ResolveDataType, so whichever method first sees an explicit shape for a type sets that cache
    /// field. Code 9 has no case here and falls to the default branch, so ignoreUuid does not
    /// apply.
    /// </summary>
    public override ResultDataType ResolveSizedDataType(int dataType, object columnSize, object precision, object scale, bool isKey) {
      int sizeValue = ToInt(columnSize);
      int precisionValue = ToInt(precision);
      int scaleValue = ToInt(scale);

      ResultDataType defaultType;
      int excess, keySize, wideKeySize;
      ResultDataType result;

      switch (dataType) {
      case 14:

        // Example: code 14 with size 2 and precision -1 takes precision from
        // GetDefaultPrecision(14), where ResolveDataType would throw. Size -1 with precision 3
        // gives size 1 and precision 3 in both methods.
        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.tinyIntType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (tinyIntType == null) {
            tinyIntType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (tinyIntType.ColumnSize == sizeValue && tinyIntType.Precision == precisionValue) {
            result = tinyIntType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 2:

        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.unsignedTinyIntType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (unsignedTinyIntType == null) {
            unsignedTinyIntType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (unsignedTinyIntType.ColumnSize == sizeValue && unsignedTinyIntType.Precision == precisionValue) {
            result = unsignedTinyIntType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 10:

        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.smallIntType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (smallIntType == null) {
            smallIntType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (smallIntType.ColumnSize == sizeValue && smallIntType.Precision == precisionValue) {
            result = smallIntType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 18:

        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.unsignedSmallIntType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (unsignedSmallIntType == null) {
            unsignedSmallIntType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (unsignedSmallIntType.ColumnSize == sizeValue && unsignedSmallIntType.Precision == precisionValue) {
            result = unsignedSmallIntType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 11:

        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.intType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (intType == null) {
            intType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (intType.ColumnSize == sizeValue && intType.Precision == precisionValue) {
            result = intType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 19:

        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.unsignedIntType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (unsignedIntType == null) {
            unsignedIntType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (unsignedIntType.ColumnSize == sizeValue && unsignedIntType.Precision == precisionValue) {
            result = unsignedIntType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 12:

        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.bigIntType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (bigIntType == null) {
            bigIntType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (bigIntType.ColumnSize == sizeValue && bigIntType.Precision == precisionValue) {
            result = bigIntType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 20:

        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.unsignedBigIntType;
        } else {
          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (unsignedBigIntType == null) {
            unsignedBigIntType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (unsignedBigIntType.ColumnSize == sizeValue && unsignedBigIntType.Precision == precisionValue) {
            result = unsignedBigIntType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      // Same cap-then-rebuild steps as float in ResolveDataType. The only difference is that an
      // unspecified precision is defaulted instead of rejected.
      case 15:

        if (sizeValue == -1 && precisionValue == -1) {
          defaultType = DefaultTypes.floatType;

          if (MaxPrecision == -1 || !(defaultType.Precision > MaxPrecision)) {
            result = defaultType;

            break;
          } else {
            sizeValue = defaultType.ColumnSize;
            precisionValue = MaxPrecision;
          }
        }

        if (precisionValue == -1) {
          precisionValue = GetDefaultPrecision(dataType);
        }

        if (sizeValue == -1) {
          sizeValue = GetDefaultColumnSize(dataType);
        }

        if (MaxPrecision != -1 && precisionValue > MaxPrecision) {
          precisionValue = MaxPrecision;
        }

        if (floatType == null) {
          floatType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
        }

        if (floatType.ColumnSize == sizeValue && floatType.Precision == precisionValue) {
          result = floatType;
        } else {
          result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
        }

        break;

      case 8:

        if (sizeValue == -1 && precisionValue == -1) {
          defaultType = DefaultTypes.doubleType;

          if (MaxPrecision == -1 || !(defaultType.Precision > MaxPrecision)) {
            result = defaultType;

            break;
          } else {
            sizeValue = defaultType.ColumnSize;
            precisionValue = MaxPrecision;
          }
        }

        if (precisionValue == -1) {
          precisionValue = GetDefaultPrecision(dataType);
        }

        if (sizeValue == -1) {
          sizeValue = GetDefaultColumnSize(dataType);
        }

        if (MaxPrecision != -1 && precisionValue > MaxPrecision) {
          precisionValue = MaxPrecision;
        }

        if (doubleType == null) {
          doubleType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
        }

        if (doubleType.ColumnSize == sizeValue && doubleType.Precision == precisionValue) {
          result = doubleType;
        } else {
          result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
        }

        break;

      case 21:

        // Unlike ResolveDataType, the fill of precision, scale and size runs for every request
        // that isn't the baseline, not just after the default block. So a lone explicit size, as
        // in (20, -1, -1), becomes (20, default precision, default scale) before the excess trim.
        if (sizeValue == -1 && precisionValue == -1 && scaleValue == -1) {
          defaultType = DefaultTypes.numericType;

          if (DefaultDecimalPrecision > -1 && defaultType.Precision != DefaultDecimalPrecision) {
            precisionValue = DefaultDecimalPrecision;
          }

          if (DefaultDecimalScale > -1 && defaultType.Scale != DefaultDecimalScale) {
            scaleValue = DefaultDecimalScale;
          }

          if (MaxPrecision != -1 && defaultType.Precision > MaxPrecision) {
            precisionValue = MaxPrecision;
          }

          if (sizeValue == -1 && precisionValue == -1 && scaleValue == -1) {
            result = defaultType;

            break;
          }
        }

        if (precisionValue == -1) {
          precisionValue = GetDefaultPrecision(dataType);
        }

        if (scaleValue == -1) {
          scaleValue = GetDefaultScale(dataType);
        }

        if (sizeValue == -1) {
          sizeValue = GetDefaultColumnSize(dataType);
        }

        // Same excess trim and minimum-scale floor as in ResolveDataType.
        if (MaxPrecision != -1 && precisionValue > MaxPrecision) {
          excess = precisionValue - MaxPrecision;
          precisionValue = MaxPrecision;

          if (scaleValue > MinimumDecimalScale) {
            scaleValue -= excess;
            scaleValue = scaleValue < MinimumDecimalScale ? MinimumDecimalScale : scaleValue;
          }
        }

        if (scaleValue > GetPrecisionLimit(dataType)) {
          scaleValue = GetPrecisionLimit(dataType);
        }

        if (numericType == null) {
          numericType = new ResultDataType(dataType, sizeValue, precisionValue, scaleValue);
        }

        if (numericType.ColumnSize == sizeValue && numericType.Precision == precisionValue && numericType.Scale == scaleValue) {
          result = numericType;
        } else {
          result = new ResultDataType(dataType, sizeValue, precisionValue, scaleValue);
        }

        break;

      case 7:

        // Code 7 repeats the code 21 steps with its own baseline and cache, and its scale ceiling
        // is MaxPrecision.
        if (sizeValue == -1 && precisionValue == -1 && scaleValue == -1) {
          defaultType = DefaultTypes.decimalType;

          if (DefaultDecimalPrecision > -1 && defaultType.Precision != DefaultDecimalPrecision) {
            precisionValue = DefaultDecimalPrecision;
          }

          if (DefaultDecimalScale > -1 && defaultType.Scale != DefaultDecimalScale) {
            scaleValue = DefaultDecimalScale;
          }

          if (MaxPrecision != -1 && defaultType.Precision > MaxPrecision) {
            precisionValue = MaxPrecision;
          }

          if (sizeValue == -1 && precisionValue == -1 && scaleValue == -1) {
            result = defaultType;

            break;
          }
        }

        if (precisionValue == -1) {
          precisionValue = GetDefaultPrecision(dataType);
        }

        if (scaleValue == -1) {
          scaleValue = GetDefaultScale(dataType);
        }

        if (sizeValue == -1) {
          sizeValue = GetDefaultColumnSize(dataType);
        }

        if (MaxPrecision != -1 && precisionValue > MaxPrecision) {
          excess = precisionValue - MaxPrecision;
          precisionValue = MaxPrecision;

          if (scaleValue > MinimumDecimalScale) {
            scaleValue -= excess;
            scaleValue = scaleValue < MinimumDecimalScale ? MinimumDecimalScale : scaleValue;
          }
        }

        if (scaleValue > GetPrecisionLimit(dataType)) {
          scaleValue = GetPrecisionLimit(dataType);
        }

        if (decimalType == null) {
          decimalType = new ResultDataType(dataType, sizeValue, precisionValue, scaleValue);
        }

        if (decimalType.ColumnSize == sizeValue && decimalType.Precision == precisionValue && decimalType.Scale == scaleValue) {
          result = decimalType;
        } else {
          result = new ResultDataType(dataType, sizeValue, precisionValue, scaleValue);
        }

        break;

      case 3:

        // Boolean here defaults a missing size from GetDefaultColumnSize(3), which is 1, instead
        // of requiring it.
        if (sizeValue == -1 && precisionValue == -1) {
          result = DefaultTypes.booleanType;
        } else {
          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (precisionValue == -1) {
            precisionValue = GetDefaultPrecision(dataType);
          }

          if (booleanType == null) {
            booleanType = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }

          if (booleanType.ColumnSize == sizeValue && booleanType.Precision == precisionValue) {
            result = booleanType;
          } else {
            result = new ResultDataType(dataType, sizeValue, precisionValue, 0);
          }
        }

        break;

      case 17:

        // Time defaults whichever of scale or size is missing. A scale of 2 with size -1 becomes
        // (5, 2).
        if (sizeValue == -1 && scaleValue == -1) {
          result = DefaultTypes.timeType;
        } else {
          if (scaleValue == -1) {
            scaleValue = GetDefaultScale(dataType);
          }

          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (timeType == null) {
            timeType = new ResultDataType(dataType, sizeValue, 0, scaleValue);
          }

          if (timeType.ColumnSize == sizeValue && timeType.Scale == scaleValue) {
            result = timeType;
          } else {
            result = new ResultDataType(dataType, sizeValue, 0, scaleValue);
          }
        }

        break;

      case 5:

        // Date likewise fills a missing size with 3 and a missing scale from GetDefaultScale(5).
        if (sizeValue == -1 && scaleValue == -1) {
          result = DefaultTypes.dateType;
        } else {
          if (sizeValue == -1) {
            sizeValue = GetDefaultColumnSize(dataType);
          }

          if (scaleValue == -1) {
            scaleValue = GetDefaultScale(dataType);
          }

          if (dateType == null) {
            dateType = new ResultDataType(dataType, sizeValue, 0, scaleValue);
          }

          if (dateType.ColumnSize == sizeValue && dateType.Scale == scaleValue) {
            result = dateType;
          } else {
            result = new ResultDataType(dataType, sizeValue, 0, scaleValue);
          }
        }

        break;

      case 6:

        // The DefaultTimestampScale rebuild matches ResolveDataType. An explicit size with scale
        // -1 now takes GetDefaultScale(6) instead of throwing.
        if (sizeValue == -1 && scaleValue == -1) {
          defaultType = DefaultTypes.timestampType;

          if (DefaultTimestampScale > -1) {
            sizeValue = defaultType.ColumnSize;
            scaleValue = DefaultTimestampScale;
          } else {
            result = DefaultTypes.timestampType;

            break;
          }
        }

        if (scaleValue == -1) {
          scaleValue = GetDefaultScale(dataType);
        }

        if (sizeValue == -1) {
          sizeValue = GetDefaultColumnSize(dataType);
        }

        if (timestampType == null) {
          timestampType = new ResultDataType(dataType, sizeValue, 0, scaleValue);
        }

        if (timestampType.ColumnSize == sizeValue && timestampType.Scale == scaleValue) {
          result = timestampType;
        } else {
          result = new ResultDataType(dataType, sizeValue, 0, scaleValue);
        }

        break;

      // The unsized path matches ResolveDataType. The sized path skips the column size check and
      // applies only the MaxColumnSize and key-size clamps.
      case 16:
        keySize = GetKeyColumnSize();

        if (sizeValue == -1) {
          if (DefaultColumnSize != -1) {
            sizeValue = DefaultColumnSize;

            if (MaxColumnSize != -1 && sizeValue > MaxColumnSize) {
              sizeValue = MaxColumnSize;
            }

            if (isKey) {
              if (sizeValue > keySize) {
                if (DefaultTypes.keyStringType.ColumnSize == keySize) {
                  result = DefaultTypes.keyStringType;
                } else {
                  result = new ResultDataType(dataType, keySize, 0, 0);
                }
              } else {
                result = new ResultDataType(dataType, sizeValue, 0, 0);
              }
            } else {
              result = new ResultDataType(dataType, sizeValue, 0, 0);
            }
          } else {
            if (!isKey) {
              sizeValue = MaxKeyColumnSize == -1 ? DefaultTypes.keyStringType.ColumnSize : MaxKeyColumnSize;

              if (MaxColumnSize != -1 && sizeValue > MaxColumnSize) {
                sizeValue = MaxColumnSize;
              }

              if (sizeValue == DefaultTypes.keyStringType.ColumnSize) {
                result = DefaultTypes.keyStringType;
              } else {
                result = new ResultDataType(dataType, sizeValue, 0, 0);
              }
            } else {
              if (MaxColumnSize != -1 && DefaultTypes.stringType.ColumnSize > MaxColumnSize) {
                result = new ResultDataType(dataType, MaxColumnSize, 0, 0);
              } else {
                result = DefaultTypes.stringType;
              }
            }
          }
        } else {
          if (MaxColumnSize != -1 && MaxColumnSize < sizeValue) {
            sizeValue = MaxColumnSize;
          }

          if (isKey) {
            if (sizeValue > keySize) {
              sizeValue = keySize;
            }

            if (keyStringType == null) {
              keyStringType = new ResultDataType(dataType, sizeValue, 0, 0);
            }

            if (keyStringType.ColumnSize == sizeValue) {
              result = keyStringType;
            } else {
              result = new ResultDataType(dataType, sizeValue, 0, 0);
            }
          } else {
            if (stringType == null) {
              stringType = new ResultDataType(dataType, sizeValue, 0, 0);
            }

            if (stringType.ColumnSize == sizeValue) {
              result = stringType;
            } else {
              result = new ResultDataType(dataType, sizeValue, 0, 0);
            }
          }
        }

        break;

      case 23:
        // wideKeySize holds the same GetKeyColumnSize value as keySize in case 16.
        wideKeySize = GetKeyColumnSize();

        if (sizeValue == -1) {
          if (DefaultColumnSize != -1) {
            sizeValue = DefaultColumnSize;

            if (MaxColumnSize != -1 && sizeValue > MaxColumnSize) {
              sizeValue = MaxColumnSize;
            }

            if (isKey) {
              if (sizeValue > wideKeySize) {
                if (DefaultTypes.wideKeyStringType.ColumnSize == wideKeySize) {
                  result = DefaultTypes.wideKeyStringType;
                } else {
                  result = new ResultDataType(dataType, wideKeySize, 0, 0);
                }
              } else {
                result = new ResultDataType(dataType, sizeValue, 0, 0);
              }
            } else {
              result = new ResultDataType(dataType, sizeValue, 0, 0);
            }
          } else {
            if (!isKey) {
              sizeValue = MaxKeyColumnSize == -1 ? DefaultTypes.keyStringType.ColumnSize : MaxKeyColumnSize;

              if (MaxColumnSize != -1 && sizeValue > MaxColumnSize) {
                sizeValue = MaxColumnSize;
              }

              if (sizeValue == DefaultTypes.wideKeyStringType.ColumnSize) {
                result = DefaultTypes.wideKeyStringType;
              } else {
                result = new ResultDataType(dataType, sizeValue, 0, 0);
              }
            } else {
              if (MaxColumnSize != -1 && DefaultTypes.wideStringType.ColumnSize > MaxColumnSize) {
                result = new ResultDataType(dataType, MaxColumnSize, 0, 0);
              } else {
                result = DefaultTypes.wideStringType;
              }
            }
          }
        } else {
          if (MaxColumnSize != -1 && MaxColumnSize < sizeValue) {
            sizeValue = MaxColumnSize;
          }

          if (isKey) {
            if (sizeValue > wideKeySize) {
              sizeValue = wideKeySize;
            }

            if (wideKeyStringType == null) {
              wideKeyStringType = new ResultDataType(dataType, sizeValue, 0, 0);
            }

            if (wideKeyStringType.ColumnSize == sizeValue) {
              result = wideKeyStringType;
            } else {
              result = new ResultDataType(dataType, sizeValue, 0, 0);
            }
          } else {
            if (wideStringType == null) {
              wideStringType = new ResultDataType(dataType, sizeValue, 0, 0);
            }

            if (wideStringType.ColumnSize == sizeValue) {
              result = wideStringType;
            } else {
              result = new ResultDataType(dataType, sizeValue, 0, 0);
            }
          }
        }

        break;

      // Binary here ignores DefaultBinarySize and MaxBinarySize. An unsized request always gets
      // the shared baseline, and a sized one keeps its size unclamped.
      case 1:

        if (sizeValue == -1) {
          result = DefaultTypes.binaryType;
        } else {
          if (binaryType == null) {
            binaryType = new ResultDataType(dataType, sizeValue, 0, 0);
          }

          if (binaryType.ColumnSize == sizeValue) {
            result = binaryType;
          } else {
            result = new ResultDataType(dataType, sizeValue, 0, 0);
          }
        }

        break;

      // As in ResolveDataType, unknown codes get a fresh object with every -1 filled from the
      // default methods.
      default:

        if (sizeValue == -1) {
          sizeValue = GetDefaultColumnSize(dataType);
        }

        if (precisionValue == -1) {
          precisionValue = GetDefaultPrecision(dataType);
        }

        if (scaleValue == -1) {
          scaleValue = GetDefaultScale(dataType);
        }

        result = new ResultDataType(dataType, sizeValue, precisionValue, scaleValue);

        break;
      }

      return result;
    }

    /// <summary>
    /// Serves as the scale ceiling for decimal and numeric results. Code 7 is bounded by the
    /// connection MaxPrecision, which is 0 on a null-connection instance; every other code is
    /// bounded by the subclass default precision for that code.
    /// </summary>
    public override int GetPrecisionLimit(int dataType) {
      int result;

      switch (dataType) {
      case 7:
        result = MaxPrecision;

        break;

      default:
        result = GetDefaultPrecision(dataType);

        break;
      }

      return result;
    }

    /// <summary>
    /// Reads sizes from the shared baseline, not from this instance, so connection limits play no
    /// part. Code 23 has no case and, like any unknown code, gets 2000.
    /// </summary>
    public override int GetColumnSize(int dataType) {
      int result;

      switch (dataType) {
      case 14:
        result = DefaultTypes.tinyIntType.ColumnSize;

        break;

      case 10:
        result = DefaultTypes.smallIntType.ColumnSize;

        break;

      case 11:
        result = DefaultTypes.intType.ColumnSize;

        break;

      case 12:
        result = DefaultTypes.bigIntType.ColumnSize;

        break;

      case 15:
        result = DefaultTypes.floatType.ColumnSize;

        break;

      case 8:
        result = DefaultTypes.doubleType.ColumnSize;

        break;

      case 21:
        result = DefaultTypes.numericType.ColumnSize;

        break;

      case 7:
        result = DefaultTypes.decimalType.ColumnSize;

        break;

      case 3:
        result = DefaultTypes.booleanType.ColumnSize;

        break;

      case 17:
        result = DefaultTypes.timeType.ColumnSize;

        break;

      case 5:
        result = DefaultTypes.dateType.ColumnSize;

        break;

      case 6:
        result = DefaultTypes.timestampType.ColumnSize;

        break;

      case 16:
        result = DefaultTypes.stringType.ColumnSize;

        break;

      case 1:
        result = DefaultTypes.binaryType.ColumnSize;

        break;

      case 2:
        result = DefaultTypes.unsignedTinyIntType.ColumnSize;

        break;

      case 18:
        result = DefaultTypes.unsignedSmallIntType.ColumnSize;

        break;

      case 19:
        result = DefaultTypes.unsignedIntType.ColumnSize;

        break;

      case 20:
        result = DefaultTypes.unsignedBigIntType.ColumnSize;

        break;

      default:
        result = 2000;

        break;
      }

      return result;
    }

    /// <summary>
    /// Precision of the shared baseline per code. Time, date, timestamp, string and binary
    /// baselines carry 0, and unknown codes, including 9 and 23, also return 0.
    /// </summary>
    public override int GetPrecision(int dataType) {
      int result;

      switch (dataType) {
      case 14:
        result = DefaultTypes.tinyIntType.Precision;

        break;

      case 10:
        result = DefaultTypes.smallIntType.Precision;

        break;

      case 11:
        result = DefaultTypes.intType.Precision;

        break;

      case 12:
        result = DefaultTypes.bigIntType.Precision;

        break;

      case 15:
        result = DefaultTypes.floatType.Precision;

        break;

      case 8:
        result = DefaultTypes.doubleType.Precision;

        break;

      case 21:
        result = DefaultTypes.numericType.Precision;

        break;

      case 7:
        result = DefaultTypes.decimalType.Precision;

        break;

      case 3:
        result = DefaultTypes.booleanType.Precision;

        break;

      case 17:
        result = DefaultTypes.timeType.Precision;

        break;

      case 5:
        result = DefaultTypes.dateType.Precision;

        break;

      case 6:
        result = DefaultTypes.timestampType.Precision;

        break;

      case 16:
        result = DefaultTypes.stringType.Precision;

        break;

      case 1:
        result = DefaultTypes.binaryType.Precision;

        break;

      case 2:
        result = DefaultTypes.unsignedTinyIntType.Precision;

        break;

      case 18:
        result = DefaultTypes.unsignedSmallIntType.Precision;

        break;

      case 19:
        result = DefaultTypes.unsignedIntType.Precision;

        break;

      case 20:
        result = DefaultTypes.unsignedBigIntType.Precision;

        break;

      default:
        result = 0;

        break;
      }

      return result;
    }

    /// <summary>
    /// Scale of the shared baseline per code. The integer, float, double, boolean, date, string and
    /// binary baselines were built with 0; time, timestamp, decimal and numeric carry the subclass
    /// default. Unknown codes return 0.
    /// </summary>
    public override int GetScale(int dataType) {
      int result;

      switch (dataType) {
      case 14:
        result = DefaultTypes.tinyIntType.Scale;

        break;

      case 10:
        result = DefaultTypes.smallIntType.Scale;

        break;

      case 11:
        result = DefaultTypes.intType.Scale;

        break;

      case 12:
        result = DefaultTypes.bigIntType.Scale;

        break;

      case 15:
        result = DefaultTypes.floatType.Scale;

        break;

      case 8:
        result = DefaultTypes.doubleType.Scale;

        break;

      case 21:
        result = DefaultTypes.numericType.Scale;

        break;

      case 7:
        result = DefaultTypes.decimalType.Scale;

        break;

      case 3:
        result = DefaultTypes.booleanType.Scale;

        break;

      case 17:
        result = DefaultTypes.timeType.Scale;

        break;

      case 5:
        result = DefaultTypes.dateType.Scale;

        break;

      case 6:
        result = DefaultTypes.timestampType.Scale;

        break;

      case 16:
        result = DefaultTypes.stringType.Scale;

        break;

      case 1:
        result = DefaultTypes.binaryType.Scale;

        break;

      case 2:
        result = DefaultTypes.unsignedTinyIntType.Scale;

        break;

      case 18:
        result = DefaultTypes.unsignedSmallIntType.Scale;

        break;

      case 19:
        result = DefaultTypes.unsignedIntType.Scale;

        break;

      case 20:
        result = DefaultTypes.unsignedBigIntType.Scale;

        break;

      default:
        result = 0;

        break;
      }

      return result;
    }

    /// <summary>
    /// Fixed sizes that ignore connection settings and the baseline. Signed and unsigned integer
    /// codes share a size, decimal and numeric both use 17, and both string codes and any unknown
    /// code use 2000. The resolvers fill in these values whenever a size is -1, so changing one
    /// changes the result of every such request.
    /// </summary>
    public override int GetDefaultColumnSize(int dataType) {
      int result;

      switch (dataType) {
      case 2:
      case 14:
        result = 1;

        break;

      case 10:
      case 18:
        result = 2;

        break;

      case 11:
      case 19:
        result = 4;

        break;

      case 12:
      case 20:
        result = 8;

        break;

      case 15:
        result = 4;

        break;

      case 8:
        result = 8;

        break;

      case 7:
      case 21:
        result = 17;

        break;

      case 3:
        result = 1;

        break;

      case 5:
        result = 3;

        break;

      case 17:
        result = 5;

        break;

      case 6:
        result = 8;

        break;

      case 16:
      case 23:
        result = 2000;

        break;

      default:
        result = 2000;

        break;
      }

      return result;
    }

    /// <summary>
    /// MaxKeyColumnSize -1 becomes 255, which equals the key string baseline size, so an unset
    /// limit lets key string results reuse that baseline.
    /// </summary>
    protected internal int GetKeyColumnSize() {
      return MaxKeyColumnSize == -1 ? 255 : MaxKeyColumnSize;
    }

    /// <summary>
    /// Turns a boxed size, precision or scale into an int, with null becoming -1. Only int, string,
    /// short and byte are accepted; a long or decimal, for example, raises a driver exception.
    /// Strings go through StringHelper.ParseInt with -1 as the fallback, and any exception from it
    /// is handed to WrapDriverException.
    /// </summary>
    private static int ToInt(object value) {
      int parsed, result;

      if (value == null)
        result = -1;
      else if (value is int)
        result = (int)value;
      else if (value is string) {
        parsed = -1;

        try {
          parsed = StringHelper.ParseInt((string)value, -1);
        } catch (Exception ex) {
          throw DriverExceptionFactory.WrapDriverException(ErrorSource.CORE, ex, "The input columnSize, precison or scale can't be convert to Integer value.", new object[0]);
        }

        result = parsed;
      } else if (value is short)
        result = (short)value;
      else if (value is byte)
        result = (byte)value;
      else
        throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The input columnSize, precison or scale can't be convert to Integer value.", new object[0]);

      return result;
    }

    /// <summary>
    /// -1 means the provider gave no value. The exception names the type through
    /// ColumnFactory.GetTypeName, so the message points at the type that lacked it.
    /// </summary>
    private static void CheckColumnSize(int columnSize, int dataType) {
      if (columnSize == -1) {
        ErrorSource source = ErrorSource.CORE;
        string message = "The provider doesn't specify the columnsize value for type '{0}'";
        object[] args = new object[1];

        args[0] = ColumnFactory.GetTypeName(dataType);

        throw DriverExceptionFactory.CreateDriverException(source, message, args);
      }
    }
    /// <summary>
    /// Guards the integer, float and double paths of ResolveDataType, where precision is mandatory
    /// once any value is given.
    /// </summary>
    private static void CheckPrecision(int precision, int dataType) {
      if (precision == -1) {
        ErrorSource source = ErrorSource.CORE;
        string message = "The provider doesn't specify the precision value for type '{0}'";
        object[] args = new object[1];

        args[0] = ColumnFactory.GetTypeName(dataType);

        throw DriverExceptionFactory.CreateDriverException(source, message, args);
      }
    }
    /// <summary>
    /// Guards the time and timestamp paths of ResolveDataType, where scale is mandatory once a size
    /// or scale is given.
    /// </summary>
    private static void CheckScale(int scale, int dataType) {
      if (scale == -1) {
        ErrorSource source = ErrorSource.CORE;
        string message = "The provider doesn't specify the scale value for type '{0}'";
        object[] args = new object[1];

        args[0] = ColumnFactory.GetTypeName(dataType);

        throw DriverExceptionFactory.CreateDriverException(source, message, args);
      }
    }
    /// <summary>
    /// Precision is checked before scale, so when both are -1 only the precision error is reported.
    /// </summary>
    private static void CheckPrecisionAndScale(int precision, int scale, int dataType) {
      if (precision == -1) {
        ErrorSource precisionSource = ErrorSource.CORE;
        string precisionMessage = "The provider doesn't specify the precision value for type '{0}'";
        object[] precisionArgs = new object[1];

        precisionArgs[0] = ColumnFactory.GetTypeName(dataType);

        throw DriverExceptionFactory.CreateDriverException(precisionSource, precisionMessage, precisionArgs);
      }

      if (scale == -1) {
        ErrorSource scaleSource = ErrorSource.CORE;
        string scaleMessage = "The provider doesn't specify the scale value for type '{0}'";
        object[] scaleArgs = new object[1];

        scaleArgs[0] = ColumnFactory.GetTypeName(dataType);

        throw DriverExceptionFactory.CreateDriverException(scaleSource, scaleMessage, scaleArgs);
      }
    }

    /// <summary>
    /// Reads a connection property as an int. Any exception from parsing is swallowed and reported
    /// as -1, the not-configured marker every caller tests for.
    /// </summary>
    private int ReadIntProperty(DataConnection connection, string name) {
      string value = connection.GetConnectionProperty(name);

      try {
        return StringHelper.ParseInt(value, -1);
      } catch (Exception) {
        return -1;
      }
    }
    /// <summary>
    /// Same read with a caller-chosen fallback handed to ParseInt; used for MinimumDecimalScale
    /// with 6 and MaxPrecision with 28.
    /// </summary>
    private int ReadIntProperty(DataConnection connection, string name, int defaultValue) {
      string value = connection.GetConnectionProperty(name);

      try {
        return StringHelper.ParseInt(value, defaultValue);
      } catch (Exception) {
        return -1;
      }
    }
  }
}
