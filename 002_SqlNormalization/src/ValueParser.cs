/*
 * Converts setting strings to int or bool, treating null as 0 or false and reporting malformed
 * text as a CodedException tagged rsb:StrFormat.
 */
using System;

namespace SqlNormalization 
{
  internal class ValueParser 
  {
    public static int ParseInt(string value)
    {
      if (value == null)
      {
        return 0;
      }
      try
      {
        // Any int.Parse failure, including overflow such as "3000000000", becomes the coded error.
        return int.Parse(value.Trim());
      }
      catch (Exception)
      {
        throw new CodedException("rsb:StrFormat", "Error parsing integer value [" + value + "]");
      }
    }

    public static bool ParseBool(string value)
    {
      if (value == null)
      {
        return false;
      }
      value = value.Trim();
      string lower = value.ToLower();
      // " YES " trims and lowercases to true, while "2" or an empty string matches neither set and
      // throws.
      if (value.Equals("1") || lower.Equals("yes") || lower.Equals("true"))
      {
        return true;
      }
      if (value.Equals("0") || lower.Equals("no") || lower.Equals("false"))
      {
        return false;
      }
      throw new CodedException("rsb:StrFormat", "Error parsing boolean value [" + value + "]");
    }
  }
}
