/*
 * Abstract base for column binders. Subclasses implement ConvertValue, and Bind stores the column
 * with upper and lower converters. ReadUpper and ReadLower fall back to default converters when no
 * connection is given. ContainsListItem tests membership in a comma-separated list.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
    #region ExportAbstract
    internal abstract class ColumnBinderBase
    {
        protected internal ValueConverter2 LowerBound;
        protected internal ValueConverter2 UpperBound;
        protected internal ColumnInfo Column;
        protected internal bool IsNullable;

        public abstract object ConvertValue(object value, int type, int size);

        protected internal void Bind(ColumnInfo column, ValueConverter2 upper, ValueConverter2 lower)
        {
            this.Column = column;
            UpperBound = upper;
            LowerBound = lower;
        }

        protected internal void SetNullable(bool nullable)
        {
            IsNullable = nullable;
        }

        protected internal static ValueConverter2 ReadLower(ConnectionBase connection)
        {
            if (connection != null)
            {
                return connection.GetViewCommands();
            }

            return ValueConverter2.Default.Create();
        }

        protected internal static ValueConverter2 ReadUpper(ConnectionBase connection)
        {
            if (connection != null)
            {
                return connection.GetTableCommands();
            }

            return ValueConverter2.Default.Create();
        }

        /// <summary>
        /// Splits on commas, trims only spaces around each entry, and needs an exact-length match.
        /// Example: for list "a, bc ,d" and item "bc", entry two spans indices 3 to 4 after
        /// trimming, and its length 2 equals the item's, so it matches. An empty list or item
        /// returns false.
        /// </summary>
        protected internal static bool ContainsListItem(string list, string item)
        {
            if (StringHelper.IsNullOrEmpty(list) || StringHelper.IsNullOrEmpty(item))
            {
                return false;
            }

            int start = 0;
            while (start < list.Length)
            {
                int end = list.IndexOf(",", start);
                if (end == -1)
                {
                    end = list.Length;
                }

                int last = end - 1;
                while (start < end && list[start] == ' ')
                {
                    start++;
                }

                while (last >= start && list[last] == ' ')
                {
                    last--;
                }

                if (item.Length - 1 == last - start
                    && StringHelper.RegionMatches(item, 0, list, start, item.Length))
                {
                    return true;
                }

                start = end + 1;
            }

            return false;
        }
    } 

    #endregion
}
