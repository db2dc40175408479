/*
 * Turns the rows of a VALUES table expression into an in-memory, forward-only result set. The
 * constructor evaluates every row expression once. The first row fixes the column count, types and
 * names, and every cell is converted with the type and scale taken from that metadata. Next,
 * GetValue and GetMetadata then read the stored rows through a cursor that starts before the first
 * row.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class ValuesResultSet : IResultSet {
        public static IResultSet Create(SqlTableValues value) {
            return new ValuesResultSet(value.GetColumns(), value.GetValues());
        }

                        private ValuesResultSet(SqlCollection<SqlExpression> columns, SqlCollection<SqlExpression> vakues) {
  
            // Created before Set, which uses it for every cell.
            values = new ValueConverter3();
            // A missing column list becomes an empty one, so names fall back to Column0, Column1
            // and so on.
            this.columns = (columns == null ? new SqlCollection<SqlExpression>() : columns);
            Set(vakues);
        }

        private void Set(SqlCollection<SqlExpression> vakues) {
  
            // The local values array in the loop hides the converter field, which is why
            // conversions go through this.values.
            int rows = vakues.Size();
            data = new ItemCollection<object[]>(rows);

            for (int row = 0; row < rows; row++) {
                SqlExpression vakue = vakues.Get(row);
                object[] values = null;

                                // A parenthesised list yields one cell per expression; any other
                                // non-null expression forms a single-column row.
                                if (vakue is SqlExpressionList) {
                    SqlExpressionList list = (SqlExpressionList) vakue;
                    SqlExpression[] exprs = list.GetExprList();
                    values = new object[exprs.Length];

                                        // Metadata comes from row 0 only. For VALUES (1, 'a'), (2,
                                        // 'b') with columns id and name, the types come from 1 and
                                        // 'a', and the names are id and name.
                                        if (row == 0) {
                        metadata = new ColumnInfo[exprs.Length];
                    }

                    for (int i = 0; i < exprs.Length; i++) {
                                                if (row == 0) {
                            int type = exprs[i].Evaluate().GetDataType();
                            string name = "Column" + i;

                            // Positions beyond the supplied column list keep the name Column plus
                            // the index.
                            if (i < this.columns.Size()) {
                                name = ((SqlGeneralColumn) this.columns.Get(i)).GetColumnName();
                            }

                            metadata[i] = MetaInfo.CreateFrom(i, null, null, name, name, new ColumnInfo(name, type, i));
                        }

                        object value = exprs[i].Evaluate().GetOriginalValue();

                        // A value that fails conversion leaves its cell null instead of failing
                        // the whole set.
                        try {
                            values[i] = this.values.GetValueAsObject(value, metadata[i].GetDataType(),
                                metadata[i].GetScale(), "");
                        } catch (System.Exception) {
          
                        }
                    }
                } else if (vakue != null) {
                                        if (row == 0) {
                        string name = "Column0";

                        if (this.columns.Size() > 0) {
                            name = ((SqlGeneralColumn) this.columns.Get(0)).GetColumnName();
                        }

                        metadata = new ColumnInfo[]
                        {
                            MetaInfo.CreateFrom(0, null, null, name, name,
                                new ColumnInfo(name, vakue.Evaluate().GetDataType(), 0))
                        };
                    }

                    values = new object[1];

                    object value = vakue.Evaluate().GetOriginalValue();

                    try {
                        values[0] = this.values.GetValueAsObject(value, metadata[0].GetDataType(),
                            metadata[0].GetScale(), "");
                    } catch (System.Exception) {
           
                    }
                }

                data.Add(values);
            }
        }
        public bool Previous() {
            return false;
        }

        public bool Next() {
  
            // The cursor starts at -1, so the first Next moves to row 0; with no rows it returns
            // false at once.
            current++;

            return current < data.GetCount();
        }

        /// <summary>
        /// Only -1 is accepted, rewinding to before the first row; any other position returns false
        /// and leaves the cursor unchanged.
        /// </summary>
        public bool Absolute(int pos) {
  
            bool ret;

            if (pos == -1) {
                current = pos;
                ret = true;
            } else {
                ret = false;
            }

            

            return ret;
        }

        public void Close() {
  

            

        }

        public ColumnInfo[] GetMetadata() {
  
            return metadata;
        }

        /// <summary>
        /// A column index out of range returns null; values are read from the cursor's current row.
        /// </summary>
        public object GetValue(int columnIndex) {
  
            return columnIndex < 0 || columnIndex >= GetColumnCount()
                ? null
                : data.ItemAt(current)[columnIndex];
        }

        public object GetValue(int columnIndex, int rowIndex) {
  
            return columnIndex < 0 || columnIndex >= GetColumnCount()
                ? null
                : data.ItemAt(current)[columnIndex];
        }

        public int GetColumnCount() {
  
            return metadata.Length;
        }

        public int GetRowsAffected() {
  
            return -1;
        }

        public void AddNextPageWatcher(INextPageWatcher watcher) {
  
            

            

        }

        private readonly ValueConverter3 values;
        private readonly SqlCollection<SqlExpression> columns;
        private ItemCollection<object[]> data;
        private int current = -1;
        private ColumnInfo[] metadata;
    }
}
