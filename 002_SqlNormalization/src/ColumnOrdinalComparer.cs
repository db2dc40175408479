/*
 * Orders columns by ascending ordinal. For example, ordinals 3 and 5 compare as -2, so 3 sorts
 * first.
 */
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class ColumnOrdinalComparer : IComparer<ColumnInfo>
  {
    public int Compare(ColumnInfo first, ColumnInfo second)
    {
      return first.GetOrdinal() - second.GetOrdinal();
    }

    public ColumnOrdinalComparer()
    {
    }
  }
}
