/*
 * Decorates a possibly null result set with a fixed rows-affected count supplied at construction.
 * Other calls forward to the inner result set; without one they return neutral values: false for
 * moves, null for values, an empty metadata array and a column count of 0, while Close and
 * AddNextPageWatcher do nothing.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class ResultSetWrapper : EvdeFen.Sql.IResultSet
    {
        /// <summary>
        /// Returned as is by GetRowsAffected, whatever the inner result set reports.
        /// </summary>
        private int rowsAffected = -1;
        private EvdeFen.Sql.IResultSet resultSet = null;

        public ResultSetWrapper(int rowsAffected, EvdeFen.Sql.IResultSet resultSet)
        {
            this.rowsAffected = rowsAffected;
            this.resultSet = resultSet;
        }

        public bool Previous()
        {
            bool result;
            if (resultSet == null)
            {
                result = false;
            }
            else
            {
                result = resultSet.Previous();
            }
            return result;
        }

        public bool Next()
        {
            bool result;
            if (resultSet == null)
            {
                result = false;
            }
            else
            {
                result = resultSet.Next();
            }
            return result;
        }

        public bool Absolute(int rows)
        {
            bool result;
            if (resultSet == null)
            {
                result = false;
            }
            else
            {
                result = resultSet.Absolute(rows);
            }
            return result;
        }

        public void Close()
        {
            if (resultSet != null)
            {
                resultSet.Close();
            }
        }

        /// <summary>
        /// Gives an empty array rather than null when there is no inner result set, so Length can
        /// be read without a null check.
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetMetadata()
        {
            EvdeFen.Sql.ColumnInfo[] result;
            if (resultSet == null)
            {
                result = new EvdeFen.Sql.ColumnInfo[0];
            }
            else
            {
                result = resultSet.GetMetadata();
            }
            return result;
        }

        public object GetValue(int columnIndex)
        {
            object result;
            if (resultSet == null)
            {
                result = null;
            }
            else
            {
                result = resultSet.GetValue(columnIndex);
            }
            return result;
        }

        public object GetValue(int columnIndex, int dataType)
        {
            object result;
            if (resultSet == null)
            {
                result = null;
            }
            else
            {
                result = resultSet.GetValue(columnIndex, dataType);
            }
            return result;
        }

        public int GetColumnCount()
        {
            int result;
            if (resultSet == null)
            {
                result = 0;
            }
            else
            {
                result = resultSet.GetColumnCount();
            }
            return result;
        }

        /// <summary>
        /// E.g. built with 5 over an inner result set that reports -1, this returns 5.
        /// </summary>
        public int GetRowsAffected()
        {
            return rowsAffected;
        }

        public void AddNextPageWatcher(INextPageWatcher nextPageWatcher)
        {
            if (resultSet != null)
            {
                resultSet.AddNextPageWatcher(nextPageWatcher);
            }
        }
    }
}
