/*
 * Provides a scrollable, in-memory result set over rows added through AddRow, described by a fixed
 * ColumnInfo array. A cursor starts before the first row at -1, and Next, Previous and Absolute
 * move it. The GetValue methods read from the row at the cursor. The typed GetValue converts a
 * value through the ValueConverter2 only when the requested type differs from the column's own
 * type. Close empties the rows and resets the cursor but keeps the metadata.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal sealed class MetadataResultSet : IResultSet
    {
        public MetadataResultSet(ColumnInfo[] metadata, ValueConverter2 formatSettings)
        {
            this.columns = metadata;
            this.formatSettings = formatSettings;
        }

        public void AddRow(object[] row)
        {
            this.rows.Add(row);
        }

        public bool Previous()
        {
            bool result;
            bool flag = this.position == 0;
            if (flag)
            {
                result = false;
            }
            else
            {
                this.position--;
                result = true;
            }
            return result;
        }

        public bool Next()
        {
            bool result;
            // Next stops at the last row. With no rows, the count minus one equals the starting
            // position of -1, so the first Next already returns false.
            bool flag = this.position == this.rows.GetCount() - 1;
            if (flag)
            {
                result = false;
            }
            else
            {
                this.position++;
                result = true;
            }
            return result;
        }

        public bool Absolute(int rowIndex)
        {
            // Accepts -1, meaning before the first row, up to the last row index. Any other index
            // leaves the cursor where it was and returns false.
            bool flag = rowIndex >= -1 && rowIndex < this.rows.GetCount();
            if (flag)
            {
                this.position = rowIndex;
            }
            return flag;
        }

        public void Close()
        {
            this.position = -1;
            this.rows = new ItemCollection<object[]>();
        }

        public ColumnInfo[] GetMetadata()
        {
            return this.columns;
        }

        public object GetValue(int column)
        {
            return this.rows.ItemAt(this.position)[column];
        }

        public object GetValue(int column, int type)
        {
            object value = this.rows.ItemAt(this.position)[column];
            bool flag = value == null;
            object result;
            if (flag)
            {
                result = value;
            }
            else
            {
                // Non-null values of another type are turned into a string first, then converted
                // with the column's scale. A null value is returned without conversion.
                flag = type != this.columns[column].GetDataType();
                if (flag)
                {
                    int scale = this.columns[column].GetScale();
                    result = this.formatSettings.ConvertToObject(Convert.ToString(value), type, scale);
                }
                else
                {
                    result = value;
                }
            }
            return result;
        }

        public int GetColumnCount()
        {
            return this.columns.Length;
        }

        public int GetRowsAffected()
        {
            // Always -1.
            return -1;
        }

        public void AddNextPageWatcher(INextPageWatcher watcher)
        {
        }

        private ColumnInfo[] columns;

        private int position = -1;

        private ValueConverter2 formatSettings;

        private ItemCollection<object[]> rows = new ItemCollection<object[]>();
    }
}
