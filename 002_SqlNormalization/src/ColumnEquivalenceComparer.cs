/*
 * Decides column equivalence by checking the owning tables first and then matching one column's
 * name against the other column's alias.
 */
using System.Data.OleDb;
using System.Data.SqlClient;

using EvdeFen.Sql;

namespace SqlNormalization {
  internal sealed class ColumnEquivalenceComparer : ColumnComparerBase {
    private TableEquivalenceComparer tableComparer = new TableEquivalenceComparer();

    /// <summary>
    /// Two plain names or two aliases are never compared; with columns x and y AS x, the name x
    /// matches the alias x, so the result is true if the tables pass too.
    /// </summary>
    public bool AreEquivalentColumns(SqlColumn leftCol, SqlColumn rightCol) {
      if (!tableComparer.AreEquivalentTables(leftCol.GetTable(), rightCol.GetTable())) {
        return false;
      }

      bool bothLeftColsTest = StringHelper.IsKeyMatch(leftCol.GetColumnName(), rightCol.GetAlias());
      bool bothRightColsTest = StringHelper.IsKeyMatch(rightCol.GetColumnName(), leftCol.GetAlias());

      return bothLeftColsTest || bothRightColsTest;
    }
  }
}
