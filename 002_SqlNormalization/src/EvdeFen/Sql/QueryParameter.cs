/*
 * Wraps one named SQL query parameter with a type code, direction, sign flag and value, and turns
 * that value into text or reads it in chunks. GetValueAsString passes non-string values to
 * ConvertToString, which picks a date or time format from the optional source formats, falling
 * back to DEFAULT_DATE_FORMAT, and hex-encodes byte streams and arrays. When the value is a
 * ByteStream, ReadValue treats _length as a remaining-byte budget, so repeated calls share and
 * consume that counter.
 */
using System;
using SqlNormalization;

using Guid = System.Guid;
using System.Data.SqlTypes;
using System.Globalization;

namespace EvdeFen.Sql
{
  public class QueryParameter
  {
    public const int DIR_IN = 0;
    public const int DIR_OUT = 1;
    public const int DIR_INOUT = 2;
    public const int DIR_RETURN = 3;

    private const string DEFAULT_DATE_FORMAT = "yyyy-MM-dd HH:mm:ss";

    /// <summary>
    /// Lowercase hex digits indexed by a 4-bit nibble value, used by GetHex and BytesToHex.
    /// </summary>
    private static char[] HEX_CODE = new char[] { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'a', 'b', 'c', 'd', 'e', 'f' };
    public static SourceDataTimeFormats DEFAULTDATETIMEFORMATS = new SourceDataTimeFormats(null, DEFAULT_DATE_FORMAT, null, null);

    private string _name;
    private int _dataType;
    private int _direction;
    private object _value;
    private int _length;  // only available if _value is a ByteStream
    /// <summary>
    /// When false, ConvertToString reads negative signed integers as their unsigned bit pattern.
    /// </summary>
    private bool _sign;
    private SourceDataTimeFormats _sourceDateTimeFormats = null;

    /// <summary>
    /// Uses type code 16 and DIR_IN; like the other object-value constructors, it leaves _length at
    /// 0 and sign true.
    /// </summary>
    public QueryParameter(string name, object value) : this(name, 16, DIR_IN, value)
    {
    }

    public QueryParameter(string name, int dataType, object value) : this(name, dataType, DIR_IN, value)
    {
    }

    public QueryParameter(string name, int dataType, int direction, object value) : this(name, dataType, direction, value, true)
    {
    }

    public QueryParameter(string name, int dataType, int direction, object value, bool sign)
    {
      _name = name;
      _dataType = dataType;
      _direction = direction;
      _value = value;
      _sign = sign;
    }

    /// <summary>
    /// Sets _length, the byte budget that ReadValue consumes, which the object-value constructors
    /// leave at 0; sign is fixed to true.
    /// </summary>
    public QueryParameter(string name, int dataType, int direction, ByteStream stream, int length)
    {
      _name = name;
      _dataType = dataType;
      _direction = direction;
      _value = stream;
      _length = length;
      _sign = true;
    }

    public string GetName() => _name;

    public void SetName(string val) => _name = val;

    public int GetDataType() => _dataType;

    public void SetDataType(int val) => _dataType = val;

    public int GetDirection() => _direction;

    public int GetLength() => _length;

    public bool GetSign() => _sign;

    public object GetOriginalValue() => _value;

    public void SetValue(object value) => _value = value;

    /// <summary>
    /// Resets the read budget together with the stream; SetValue(object) leaves _length unchanged
    /// even when the new value is a ByteStream.
    /// </summary>
    public void SetValue(ByteStream value, int length)
    {
    _value = value;
    _length = length;
    }

    public void SetDirection(int direction) => _direction = direction;

    public SourceDataTimeFormats GetSourceDateTimeFormats() => _sourceDateTimeFormats;

    public void SetSourceDateTimeFormats(SourceDataTimeFormats val) => _sourceDateTimeFormats = val;

    /// <summary>
    /// Returns -1 unless the type code is 1 and the value is a ByteStream. With a non-negative
    /// _length, each read is capped at the remaining budget and the count read is subtracted: with
    /// _length 100 and length 64, up to 64 bytes are requested and, if 64 come back, _length drops
    /// to 36, capping the next call at 36. A negative _length means no cap and is never
    /// decremented.
    /// </summary>
    public int ReadValue(byte[] buff, int offset, int length)
    {
    int num = -1;
    if (_dataType == 1)
    {
      if (_value is ByteStream)
      {
        ByteStream stream = (ByteStream)_value;
        if (_length >= 0)
        {
          int length1 = Math.Min(length, _length);
          num = QueryParameter.ReadValue(stream, buff, offset, length1);
          _length -= num;
          return num;
        }
        num = QueryParameter.ReadValue(stream, buff, offset, length);
      }
    }
    return num;
    }

    public string GetValueAsString()
    {
      return GetValueAsString(CultureInfo.InvariantCulture);
    }
    /// <summary>
    /// A null value gives null and a string is returned unchanged, so neither the source formats
    /// nor the culture apply to them.
    /// </summary>
    public string GetValueAsString(CultureInfo culture)
    {
      if (_value == null)
      {
        return null;
      }
      else if (_value is string)
      {
        return (string)_value;
      }
      else
      {
        return QueryParameter.ConvertToString(_value, culture, _sourceDateTimeFormats,_dataType,_sign);
      }
    }

    /// <summary>
    /// The clone loses the source formats, and it shares the value object.
    /// </summary>
    public object Clone() => new QueryParameter(_name, _dataType, _direction, _value,_sign) { _length = _length };

    private static int ReadValue(ByteStream stream, byte[] buff, int offset, int length) => stream.H(buff, offset, length);

    /// <summary>
    /// Chooses a rendering by the value's runtime type, checked in this order: DateValue,
    /// DateTimeValue, TimeSpanValue, DateTime, then integers, IFormattable, ByteStream, byte[] and
    /// finally ToString. In each date or time case, a non-empty source format wins over
    /// DEFAULT_DATE_FORMAT.
    /// </summary>
    private static string ConvertToString(object obj, CultureInfo culture, SourceDataTimeFormats sourceDataTimeFormats, int dataType,bool sign)
    {
      string s;
      if (obj == null)
      {
        return "";
      }
      if (obj is DateValue)
      {
        DateValue dateValue = (DateValue)obj;
        // A DateValue whose kind is not 0, 1 or 2 matches none of these branches and continues on
        // to the later type checks.
        int kind = dateValue.uF();
        if (kind == 0)
        {
          if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.DateTimeFormatForQueryParameter))
            s = ((DateValue)obj).oY(sourceDataTimeFormats.DateTimeFormatForQueryParameter);
          else
            s = ((DateValue)obj).oY(DEFAULT_DATE_FORMAT);
          return s;
        }
        if (kind == 1)
        {
          if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.DateFormat))
            s = ((DateValue)obj).oY(sourceDataTimeFormats.DateFormat);
          else
            s = ((DateValue)obj).oY(DEFAULT_DATE_FORMAT);
          return s;
        }
        if (kind == 2)
        {
          if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.TimeFormat))
            s = ((DateValue)obj).oY(sourceDataTimeFormats.TimeFormat);
          else
            s = ((DateValue)obj).oY(DEFAULT_DATE_FORMAT);
          return s;
        }
      }
      if (obj is DateTimeValue)
      {
        // DateTimeValue is rendered with the query-parameter date-time format.
        if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.DateTimeFormatForQueryParameter))
          return ((DateTimeValue)obj).S(sourceDataTimeFormats.DateTimeFormatForQueryParameter);
        return ((DateTimeValue)obj).S(DEFAULT_DATE_FORMAT);
      }
      else if (obj is TimeSpanValue)
      {
        TimeSpanValue.TimeFormatOptions options = TimeSpanValue.e();
        if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.TimeFormat))
          options.L = sourceDataTimeFormats.TimeFormat;
        else
          options.L = DEFAULT_DATE_FORMAT;
        return ((TimeSpanValue)obj).Tg(options);
      }
      else
      {
        if (obj is DateTime)
        {
          string s1 = null;
          // The type code selects which source format applies: 6 uses DateTimeFormat, 5 uses
          // DateFormat and 17 uses TimeFormat; any other code, or an empty source format, uses
          // DEFAULT_DATE_FORMAT.
          if (6 == dataType)
          {
            if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.DateTimeFormat))
              s1 = sourceDataTimeFormats.DateTimeFormat;
            else
              s1 = DEFAULT_DATE_FORMAT;
          }
          else if (5 == dataType)
          {
            if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.DateFormat))
              s1 = sourceDataTimeFormats.DateFormat;
            else
              s1 = DEFAULT_DATE_FORMAT;
          }
          else if (17 == dataType)
          {
            if (sourceDataTimeFormats != null && !StringHelper.IsNullOrEmpty(sourceDataTimeFormats.TimeFormat))
              s1 = sourceDataTimeFormats.TimeFormat;
            else
              s1 = DEFAULT_DATE_FORMAT;
          }
          else
          {
            s1 = DEFAULT_DATE_FORMAT;
          }

          return ((DateTime)obj).ToString(s1, culture);
        }
        else
        {
          // Masking widens a negative value to its unsigned reading: sbyte -1 becomes int 255,
          // short -2 becomes 65534, int -1 becomes long 4294967295, and long -1 becomes ulong
          // 18446744073709551615. Non-negative values and other types are left as they are.
          if (!sign)
          {
            // These branches run before the formattable check, so integers are converted first.
            if (obj is sbyte && (sbyte)obj < 0)
              obj = (sbyte)obj & 0xff;
            else if(obj is short && (short)obj < 0)
                obj = (short)obj & 0xffff;
            else if(obj is int && (int)obj < 0)
                obj = (int)obj & 0xffffffffL;
            else if(obj is long && (long)obj < 0)
                obj = (ulong)(long)obj;
          }
          // Numbers, including the widened values above, and any other IFormattable values are
          // formatted with the given culture and no format string.
          if (obj is IFormattable)
            return ((IFormattable)obj).ToString(null, culture);
          if (obj is ByteStream)
          {
            // If GetHex throws, the exception is dropped and the stream falls through to
            // obj.ToString().
            try
            {
              return QueryParameter.GetHex((ByteStream)obj);
            }
            catch (Exception)
            {
            }
          }
          if (obj is byte[])
            return BytesToHex((byte[])obj);
          return obj.ToString();
        }
      }
    }

    /// <summary>
    /// Each positive count returned by H is taken as the number of buff bytes to encode, and the
    /// loop stops at the first count of zero or less.
    /// </summary>
    private static string GetHex(ByteStream stream)
    {
      int length;
      SqlTextBuilder builder = new SqlTextBuilder();
      byte[] buff = new byte[1024];
      while ((length = stream.H(buff, 0, buff.Length)) > 0)
      {
        for (int index = 0; index < length; ++index)
        {
          // The high nibble comes first: byte 0xAB gives (171 & 240) >> 4 = 10, so 'a', then 171 &
          // 15 = 11, so 'b'.
          builder.Append(QueryParameter.HEX_CODE[((int)buff[index] & 240) >> 4]);
          builder.Append(QueryParameter.HEX_CODE[(int)buff[index] & 15]);
        }
      }
      return builder.ToString();
    }

    private static string BytesToHex(byte[] data)
    {
      // A null array gives an empty string; otherwise the result has two lowercase hex digits per
      // byte, in array order.
      if (data == null)
        return "";
      SqlTextBuilder builder = new SqlTextBuilder();
      for (int index = 0; index < data.Length; ++index)
      {
        builder.Append(QueryParameter.HEX_CODE[((int)data[index] & 240) >> 4]);
        builder.Append(QueryParameter.HEX_CODE[(int)data[index] & 15]);
      }
      return builder.ToString();
    }
  }
}
