/*
 * Immutable set of four format strings. QueryParameter picks whichever one matches the value it is
 * formatting, and falls back to its own default when this object is absent or StringHelper.nx
 * rejects the format.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;


namespace EvdeFen.Sql
{
	public class SourceDataTimeFormats
	{

  public readonly string DateTimeFormat;
  public readonly string DateTimeFormatForQueryParameter;
  public readonly string DateFormat;
  public readonly string TimeFormat;

  public SourceDataTimeFormats(
    string dateTimeFormat,
    string dateTimeFormatForQP,
    string dateFormat,
    string timeFormat)
  {
    DateTimeFormat = dateTimeFormat;
    DateTimeFormatForQueryParameter = dateTimeFormatForQP;
    DateFormat = dateFormat;
    TimeFormat = timeFormat;
  }
	}
}
