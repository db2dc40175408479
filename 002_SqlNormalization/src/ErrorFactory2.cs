/*
 * Builds driver exceptions from numeric error ids. GetErrorMessage maps each id through a switch
 * to fixed English text, and the two Create methods wrap that text in a driver exception tagged
 * with the CORE error source.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
  internal class ErrorFactory2
  {
    /// <summary>
    /// Uses the message for the id as it is; an unknown id produces an exception with an empty
    /// message.
    /// </summary>
    public static System.Exception CreateError(int nErrorId)
    {
      String message = GetErrorMessage(nErrorId);
      return DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, message);
    }

    /// <summary>
    /// Joins the id's message and the extra text with a colon and no space, so id 0x65 with "30 s"
    /// gives "...within the specified timeout.:30 s".
    /// </summary>
    public static System.Exception CreateErrorWithDetail(int nErrorId, String message)
    {
      String msg = GetErrorMessage(nErrorId) + ":" + message;
      return DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, msg);
    }

    /// <summary>
    /// Ids are matched exactly, and each known id has its own fixed text.
    /// </summary>
    public static string GetErrorMessage(int nErrorId)
    {
      string message;
      switch (nErrorId)
      {
        case 0x65:
          message = "The command could not be executed within the specified timeout.";
          break;
        case 0xf0:
          message = "You must specify a connection object before executing the command.";
          break;
        case 0x12c:
          message = "Cannot read a closed data reader.";
          break;
        case 0x191:
          message = "Unable to resolve the function name.";
          break;
        case 0xc9:
          message = "Cannot execute a command on a closed connection.";
          break;
        case 0x1c2:
          message = "The specified command cannot be executed when offline.";
          break;
        case 0x192:
          message = "Cannot execute the command. SQL join is not supported.";
          break;
        case 0x193:
          message = "SQL Server requires OrderBy clause to be set when Limit is used.";
          break;
        case 0x194:
          message = "The cache database selected does not support for renaming a table.";
          break;
        case 0x195:
          message = "The primary key must be specified to make changes.";
          break;
        case 0x196:
          message = "The auto-increment field must be a primary key.";
          break;
        case 0x197:
          message = "The table can only have one auto-increment field.";
          break;
        case 0x198:
          message = "The auto-increment field must be an integer.";
          break;
        case 0x199:
          message = "The table can only have one primary key when there is a auto-increment field.";
          break;
        case 0xc8:
          message = "The connection is already open.";
          break;
        case 0x12d:
          message = "Cannot access values on result set without calling Read() at least once.";
          break;
        case 0x12e:
          message = "Cannot read past the last record in the result set.";
          break;
        // An unknown id maps to an empty string instead of throwing, so CreateErrorWithDetail then
        // produces just ":" followed by the detail.
        default:
          message = "";
          break;
      }
      return message;
    }

  }
}
