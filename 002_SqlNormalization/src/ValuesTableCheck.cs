/*
 * Recognises a VALUES-derived table: a function-value table named VALUES_DERIVED_TABLE, compared
 * without regard to case.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class ValuesTableCheck {
        public static bool IsValuesTable(SqlTable table) {
  
            return table.IsFunctionValueTable() &&
                       StringComparisons.EqualsIgnoreCase(table.GetName(), "VALUES_DERIVED_TABLE");
        }
        public ValuesTableCheck() {  }
    }
}
