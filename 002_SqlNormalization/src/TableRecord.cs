/*
 * Buffers a query result in a DataTable and exposes it through a forward-only cursor with typed
 * getters, by column name or by 1-based position. Read advances the cursor, and each getter reads
 * the current row through a RealDbDataAccess conversion helper, falling back to a default when the
 * column cannot be resolved.
 */
using System.Data.Common;
using System.Data;

namespace SqlNormalization
{
    internal class TableRecord
    {
        private System.Data.DataTable table = null;
        private ItemCollection<string> columnNames = null;
        /// <summary>
        /// Starts before the first row; the first Read moves it to row 0.
        /// </summary>
        private int rowIndex = -1;

        /// <summary>
        /// Loads every row from the reader up front, then closes and disposes it, so the caller's
        /// reader cannot be used afterwards. A ConstraintException during Load is caught, and
        /// construction goes on with whatever the table then holds.
        /// </summary>
        public TableRecord(System.Data.Common.DbDataReader reader)
        {
            table = new System.Data.DataTable();
            try
            {
                table.Load(reader);
            }
            catch (System.Data.ConstraintException)
            {
            }
            LoadColumnNames();
            reader.Close();
            reader.Dispose();
        }

        /// <summary>
        /// Keeps a reference to the given table itself, so later changes to that table show through
        /// this record.
        /// </summary>
        public TableRecord(System.Data.DataTable source)
        {
            table = source;
            LoadColumnNames();
        }

        private void LoadColumnNames()
        {
            columnNames = new ItemCollection<string>();
            foreach (System.Data.DataColumn column in table.Columns)
                columnNames.Add(column.ColumnName);
        }

        public bool Read()
        {
            // With 2 rows, Read returns true, true, then false, and the cursor keeps growing on
            // later calls. The getters index the row with the cursor directly, so each needs a
            // preceding Read that returned true.
            rowIndex++;
            return rowIndex < table.Rows.Count;
        }

        /// <summary>
        /// Does nothing: the reader was already closed in the constructor, and a wrapped table is
        /// left as it is.
        /// </summary>
        public void Close() { }

        public string GetString(string name)
        {
            return GetString(name, null);
        }

        public string GetString(string name, string defaultValue)
        {
            name = ResolveColumnName(name);
            if (StringHelper.IsNullOrEmpty(name))
                return defaultValue;
            return RealDbDataAccess.ToStringOrDefault(table.Rows[rowIndex][name], defaultValue);
        }

        public bool GetBool(string name)
        {
            return GetBool(name, false);
        }

        public bool GetBool(string name, bool defaultValue)
        {
            name = ResolveColumnName(name);
            if (StringHelper.IsNullOrEmpty(name))
                return defaultValue;
            return RealDbDataAccess.ToBooleanOrDefault(table.Rows[rowIndex][name], defaultValue);
        }

        public int GetInt(string name)
        {
            // A missing column yields -1, which cannot be told apart from a stored -1; GetShort
            // uses the same default.
            return GetInt(name, -1);
        }

        public int GetInt(string name, int defaultValue)
        {
            name = ResolveColumnName(name);
            if (StringHelper.IsNullOrEmpty(name))
                return defaultValue;
            return RealDbDataAccess.ToInt32OrDefault(table.Rows[rowIndex][name], defaultValue);
        }

        public short GetShort(string name)
        {
            return GetShort(name, -1);
        }

        public short GetShort(string name, short defaultValue)
        {
            name = ResolveColumnName(name);
            if (StringHelper.IsNullOrEmpty(name))
                return defaultValue;
            return RealDbDataAccess.ToInt16OrDefault(table.Rows[rowIndex][name], defaultValue);
        }

        public string GetStringAt(int index)
        {
            return GetStringAt(index, null);
        }

        public string GetStringAt(int index, string defaultValue)
        {
            // Positions are 1-based: with three columns, index 3 reads column 2, while 0 or 4
            // return defaultValue without touching the row.
            if (IsIndexOutOfRange(index))
                return defaultValue;
            index--;
            return RealDbDataAccess.ToStringOrDefault(table.Rows[rowIndex][index], defaultValue);
        }

        public bool GetBoolAt(int index)
        {
            return GetBoolAt(index, false);
        }

        public bool GetBoolAt(int index, bool defaultValue)
        {
            if (IsIndexOutOfRange(index))
                return defaultValue;
            index--;
            return RealDbDataAccess.ToBooleanOrDefault(table.Rows[rowIndex][index], defaultValue);
        }

        public int GetIntAt(int index)
        {
            return GetIntAt(index, -1);
        }

        public int GetIntAt(int index, int defaultValue)
        {
            if (IsIndexOutOfRange(index))
                return defaultValue;
            index--;
            return RealDbDataAccess.ToInt32OrDefault(table.Rows[rowIndex][index], defaultValue);
        }

        public ItemCollection<string> GetColumnNames()
        {
            return columnNames;
        }

        private string ResolveColumnName(string name)
        {
            // Null or empty names resolve to null, which the getters turn into their default.
            if (columnNames == null || StringHelper.IsNullOrEmpty(name))
                return null;
            if (columnNames.Contains(name))
                return name;
            // With no exact match, the first column for which StringHelper.Qg holds is used. Its
            // stored spelling is returned, so the row lookup finds it.
            for (int i = 0; i < columnNames.GetCount(); i++)
                if (StringHelper.Qg(columnNames.ItemAt(i), name))
                    return columnNames.ItemAt(i);
            return null;
        }

        private bool IsIndexOutOfRange(int index)
        {
            // Checks the 1-based range 1..count, before the caller shifts the index down by one.
            return index <= 0 || index > columnNames.GetCount();
        }
    }
}
