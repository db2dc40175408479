/*
 * Turns raw column values into .NET types by passing them to a ValueConverter2, which is either
 * supplied to the constructor or created on first use by conn() and then kept for every later
 * call. Most getters return the caller's default for a null value. A string is parsed through
 * TryConvertToObjectGeneric with a SqlDecimal, SqlInt32 or other type token, and the result is
 * unboxed. Values already of the target type are returned as they are for int, long, short, byte
 * and bool. Anything else goes to the matching typed conversion. GetValueAsObject picks one of
 * these routes from a numeric type token.
 */
using SqlNormalization;
using System;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /*
    * This class provides a wrapper around the setter and getter
    * conversions. It allows the column data to be consumed by .NET.
    */
    internal class ValueConverter3 : IValueConverter
    {

        /// <summary>
        /// Shared converter that all getters use through conn(); it stays null until the first
        /// conversion that needs it.
        /// </summary>
        private ValueConverter2 m_DataConnectionProps;


        /**
		* Build a new value converter
		*/
        public ValueConverter3() 
        {   
            // Left null so conn() builds a converter from ValueConverter2.Factory only when a
            // conversion first needs one.
            m_DataConnectionProps = null;
        }

        /**
		* Build a new value converter over the given converter
		*/
        public ValueConverter3(ValueConverter2 connProps)
        {      
            m_DataConnectionProps = connProps;
        }

        /*
        * Return a decimal value from the column.
        */
        public decimal GetValueAsDecimal(object val, decimal defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                // The text is parsed against the SqlDecimal token; this getter passes -1 where the
                // other numeric string paths pass 0.
                object convertedVal = conn().TryConvertToObjectGeneric(val.ToString(), (int)DataReproTokens.SqlDecimal, -1);
                // A null result means the text did not convert. Otherwise the cast is an unboxing,
                // so the result must be a boxed decimal or it throws InvalidCastException.
                return convertedVal == null ? defaultvalue : (decimal)convertedVal;           
            }

            // The caller's default is not passed on here, so it is used only for null input or a
            // string that converts to null.
            return conn().TryConvertToDecimalGeneric(val, -1);
        }

        /*
        * Return a double value from the column.
        */
        public double GetValueAsDouble(object val, double defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                object convertedVal = conn().TryConvertToObjectGeneric(val.ToString(), (int)DataReproTokens.SqlDouble, 0);
                return convertedVal == null ? defaultvalue : (double)convertedVal;           
            }

            return conn().TryConvertToDoubleGeneric(val, 0);
        }

        /*
        * Return a float value from the column.
        */
        public float GetValueAsFloat(object val, float defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                object convertedVal = conn().TryConvertToObjectGeneric(val.ToString(), (int)DataReproTokens.SqlReal, 0);
                return convertedVal == null ? defaultvalue : (float)convertedVal;            
            }

            return conn().TryConvertToFloatGeneric(val, 0);
        }

        /*
        * Return an integer value from the column.
        */
        public int GetValueAsInt(object val, int defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                object convertedVal = conn().TryConvertToObjectGeneric(val.ToString(), (int)DataReproTokens.SqlInt32, 0);
                return convertedVal == null ? defaultvalue : (int)convertedVal;
            }
            else if ((val is int))
            {
                // A boxed int is returned without calling conn(), so this path never creates a
                // converter.
                return (int)val;
            }
            // For a value such as a long or a decimal, the result comes from the converter;
            // defaultvalue is not passed on.
            return conn().TryConvertToInt32Generic(val);
        }

        /*
        * Return a long value from the column.
        */
        public long GetValueAsLong(object val, long defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                object convertedVal = conn().TryConvertToObjectGeneric(val.ToString(), (int)DataReproTokens.SqlInt64, 0);
                return convertedVal == null ? defaultvalue : (long)convertedVal;

            }
            else if ((val is long))
            {
                return (long)val;
            }
            return conn().TryConvertToInt64Generic(val);
        }

        /*
        * Return a short value from the column.
        */
        public short GetValueAsShort(object val, short defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                // The value is cast to string rather than calling ToString(); for a string both
                // give the same text.
                object convertedVal = conn().TryConvertToObjectGeneric(((string)val), (int)DataReproTokens.SqlInt16, 0);
                return convertedVal == null ? defaultvalue : (short)convertedVal;   
            }
            else if ((val is short))
            {
                return (short)val;
            }

            return conn().TryConvertToInt16Generic(val);
        }

        /*
        * Return a byte value from the column.
        */
        public byte GetValueAsByte(object val, byte defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                object convertedVal = conn().TryConvertToObjectGeneric(val.ToString(), (int)DataReproTokens.SqlUInt8, 0);
                return convertedVal == null ? defaultvalue : (byte)convertedVal; 
            }
            else if ((val is byte))
            {
                return (byte)val;
            }

            return conn().TryConvertToUInt8Generic(val);
        }

        /*
        * Return a binary value from the column.
        */
        public byte[] GetValueAsBinary(object val, Encoding encoding, byte[] defaultvalue)
        {
            // There is no null check here, so null input and the default are handled entirely by
            // ConvertToBinaryGeneric.
            return conn().ConvertToBinaryGeneric(val, encoding, defaultvalue);
        }

        /*
        * Return a boolean value from the column.
        */
        public bool GetValueAsBoolean(object val, bool defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if ((val is string))
            {
                object convertedVal = conn().TryConvertToObjectGeneric(val.ToString(), (int)DataReproTokens.SqlBoolean, 0);
                return convertedVal == null ? defaultvalue : (bool)convertedVal;   
            }
            else if ((val is bool))
            {
                return (bool)val;
            }

            return conn().TryConvertToBooleanGeneric(val);
        }

        /*
        * Return a DateTime object from the column.
        */
        public DateValue GetValueAsRSBDateTime(object val, DateValue defaultvalue)
        {
            // The default is passed down and is also returned again if the converter gives null,
            // so a null result never reaches the cast.
            object convertedVal = conn().TryConvertToDateTimeGeneric(val, defaultvalue);
            return convertedVal == null ? defaultvalue : (DateValue)convertedVal;            
        }

        /*
		* Return a DateTime object from the column.
		*/
        public DateValue ToRsbDateTime(object val, DateValue defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            if (val is DateValue)
            {
                DateValue dt = (DateValue)val;
                // Builds a new DateValue from only the year, month and day of the input, rather
                // than returning the same instance.
                return new DateValue(dt.GetYear(), dt.GetMonth(), dt.GetDay());
            }

            // Any value that is not a DateValue is converted from its ToString() text.
            return conn().TryConvertToRSBDateTime(val.ToString());
        }

        /*
        * Return a string object from the column.
        */
        public string GetValueAsString(object val, string defaultvalue)
        {
            if (val == null)
            {
               return defaultvalue;
            }
                
            // Any non-null value, whatever its type, is turned into text by the converter.
            return conn().ConvertToString(val);
        }

        /*
        * Return a generic object from the column.
        */
        public object GetValueAsObject(object val, int type, int scale, object defaultvalue)
        {
            if (val == null)
                return defaultvalue;

            // The caller's defaultvalue applies only to null input. Every case below supplies its
            // own fallback, such as 0, false or null.
            switch (type)
            {
                case (int)DataReproTokens.SqlTimestamp:
                case (int)DataReproTokens.SqlTime:
                case (int)DataReproTokens.SqlDate:
                case (int)DataReproTokens.SqlDateTimeOffset:
                    {
                        // Date and time types keep the scale argument; none of the numeric cases
                        // pass it on.
                        return conn().ConvertToObject(val, type, scale);
                    }
                case (int)DataReproTokens.SqlVarchar:
                    {
                        // Reuses GetValueAsString, so SqlVarchar with the value 42 gives
                        // conn().ConvertToString(42).
                        return GetValueAsString(val, null);
                    }
                case (int)DataReproTokens.SqlInt64:
                    {
                        // Uses the overload that takes 0L as the fallback, unlike GetValueAsLong,
                        // which passes none.
                        return conn().TryConvertToInt64Generic(val, 0L);
                    }
                case (int)DataReproTokens.SqlInt16:
                    {
                        return conn().TryConvertToInt16Generic(val, 0);
                    }
                case (int)DataReproTokens.SqlInt32:
                    {
                        return conn().TryConvertToInt32Generic(val, 0);
                    }
                case (int)DataReproTokens.SqlUInt8:
                    {
                        return conn().TryConvertToUInt8Generic(val, 0);
                    }
                case (int)DataReproTokens.SqlBoolean:
                    {
                        return conn().TryConvertToBooleanGeneric(val, false);
                    }
                case (int)DataReproTokens.SqlDouble:
                    {
                        return conn().TryConvertToDoubleGeneric(val, 0.0);
                    }
                case (int)DataReproTokens.SqlReal:
                    {
                        return conn().TryConvertToFloatGeneric(val, 0.0f);
                    }
                case (int)DataReproTokens.SqlBinary:
                    {
                        // Binary values are converted without an encoding, unlike
                        // GetValueAsBinary.
                        return conn().TryConvertToBinaryGeneric(val, null);
                    }
                case (int)DataReproTokens.SqlDateTime:
                    {
                        return conn().TryConvertToDateTimeGeneric(val, null);
                    }
                case (int)DataReproTokens.SqlUniqueIdentifier:
                    {
                        return conn().TryConvertToGuid(val, null);
                    }
                default:
                    {
                        //Fall back for the types not covered explicitly
                        ValueConverter2 converter = conn();
                        string strVal = converter.ConvertToString(val);
                        // Each unlisted token goes through text first: the value is turned into a
                        // string, then parsed with the given type and scale.
                        return converter.ConvertToObject(strVal, type, scale);
                    }
            }
        }

        /// <summary>
        /// Lazily creates the converter on first use and stores it in the field, so later calls
        /// reuse that same instance.
        /// </summary>
        private ValueConverter2 conn()
        {            
            if (m_DataConnectionProps == null)
            {
               m_DataConnectionProps = ValueConverter2.Factory.Create();
            }
            
            return m_DataConnectionProps;
        }
    }
}
