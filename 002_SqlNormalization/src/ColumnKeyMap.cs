/*
 * Holds column metadata and derives which column positions are keys, along with their names.
 * ResolveKeyColumns fills KeyIndexes in one of two ways: when the reader's GetColumnTypes list is
 * not null, each of its strings is looked up with GetOrdinal; when it is null, the columns whose
 * IsKeyColumn test passes are used. SetKeyIndexes then rebuilds ColumnNames from those indexes, so
 * the two arrays stay parallel.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class ColumnKeyMap {
        public readonly EvdeFen.Sql.ColumnInfo[] Columns;
        public string[] ColumnNames;
        public int[] KeyIndexes;

        public virtual void Initialize() {
        }

        public virtual void SetPosition(int a) {
        }

        /// <summary>
        /// Precondition: each index must be valid in Columns and point to a non-null entry.
        /// </summary>
        public void SetKeyIndexes(int[] a) {
            KeyIndexes = a;
            this.ColumnNames = new string[KeyIndexes.Length];
            for (int c = 0; c < KeyIndexes.Length; c++) {
                this.ColumnNames[c] = Columns[KeyIndexes[c]].GetColumnName();
            }
        }

        protected internal virtual void ResolveKeyColumns(DataReaderBase a) {
            string[] c;
            bool f = !(Columns == null);
            // When Columns is null, nothing is resolved and both arrays keep their previous
            // values.
            if (f) {
                c = a.GetColumnTypes();
                f = !(c == null);
                if (!f) {
                    this.SetKeyIndexes(GetKeyIndexes());
                } else {
                    KeyIndexes = new int[c.Length];
                    for (int d = 0; d < c.Length; d++) {
                        KeyIndexes[d] = a.GetOrdinal(c[d]);
                    }
                    this.SetKeyIndexes(KeyIndexes);
                }
            }
        }

        /// <summary>
        /// Null entries are skipped and column order is kept; for example, keys at positions 0 and
        /// 3 give {0, 3}.
        /// </summary>
        private int[] GetKeyIndexes() {
            ItemCollection<int> a = new ItemCollection<int>();
            int[] d, f;
            for (int c = 0; c < Columns.Length; c++) {
                bool g = !(Columns[c] == null);
                if (g) {
                    g = !this.IsKeyColumn(Columns[c]);
                    if (!g) {
                        a.Add(c);
                    }
                }
            }
            d = new int[a.GetCount()];
            for (int c = 0; c < a.GetCount(); c++) {
                d[c] = a.ItemAt(c);
            }
            f = d;
            return f;
        }

        protected internal virtual bool IsKeyColumn(EvdeFen.Sql.ColumnInfo a) {
            return a.GetIsKey();
        }
    }

}
