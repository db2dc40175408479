/*
 * Treats two tables as equivalent when one table's name matches the other's alias, in either
 * direction.
 */
using System.Data.OleDb;
using System.Data.SqlClient;

using EvdeFen.Sql;

namespace SqlNormalization {
  internal sealed class TableEquivalenceComparer : TableComparerBase {
    public bool AreEquivalentTables(SqlTable leftTable, SqlTable rightTable) {
      // A missing table on either side counts as a match, which lets columns without a table be
      // compared by name and alias alone.
      if (leftTable == null || rightTable == null) {
        return true;
      }

      bool bothLeftNamesTest = StringHelper.IsKeyMatch(leftTable.GetName(), rightTable.GetAlias());
      bool bothRightNamesTest = StringHelper.IsKeyMatch(rightTable.GetName(), leftTable.GetAlias());

      return bothLeftNamesTest || bothRightNamesTest;
    }
  }
}
