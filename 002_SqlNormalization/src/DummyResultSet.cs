/*
 * Supplies a one-row, one-column result set for queries against the dummy table, with a single
 * column named id that holds the string "1". Next succeeds once, Absolute(-1) rewinds so the row
 * can be read again, and every other move fails.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class DummyResultSet : IResultSet
	{

        private object [] m_aValues = null;
        private ColumnInfo[] m_aColumnInfo;

		public static DummyResultSet Create()
		{
            return new DummyResultSet();
		}

        private int m_cursor = -1;
        private DummyResultSet()
		{
            // Rows are held as an array of row arrays; only row 0 exists, and GetValue always
            // reads it.
            m_aValues = new object[1];
            m_aValues[0] = new object[] {"1" };
            m_aColumnInfo = new ColumnInfo[1]
            {
                MetaInfo.CreateFrom(0, "#dummy", "#dummy", "id", "id", new ColumnInfo("id", 16, 0))
            };
		}

        public static bool IsDummyTable(SqlTable t)
        {
            return IsDummyTableName(t.GetName());
        }

        public static bool IsDummyTableName(String tableName)
        {
            return SqlUtilities.IsDummyTable(tableName);
        }

        public static IResultSet CreateDummy()
		{
            return Create();
		}

        public bool Previous()
        {
            return false;
        }

        public bool Next()
        {
            // The cursor starts at -1, so the first call moves it to 0 and returns true; later
            // calls return false and keep advancing.
            return (++m_cursor) == 0;
        }

        public bool Absolute(int index)
        {
            if (index == -1)
            {
                m_cursor = -1;
                return true;
            }
            else
                return false;
        }

        public void Close()
        {
        }

        public ColumnInfo[] GetMetadata()
        {
            return m_aColumnInfo;
        }

        public object GetValue(int i)
        {
            // Out-of-range column indexes return null instead of throwing; the overload below
            // ignores its row index.
            return (i >= 0 && i < GetColumnCount())?((object[])m_aValues[0])[i]:null;
        }

        public object GetValue(int i, int index)
        {
            return (i >= 0 && i < GetColumnCount()) ? ((object[])m_aValues[0])[i] : null;
        }

        public int GetColumnCount()
        {
            return m_aColumnInfo.Length;
        }

        public int GetRowsAffected()
        {
            return -1;
        }

        public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher npw)
        {
        }

    }
}
