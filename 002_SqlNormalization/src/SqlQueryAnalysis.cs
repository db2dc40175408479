/*
 * Static predicates over a parsed query. They ask whether select columns hold aggregations,
 * constants or window functions, whether a select reads more than one table, and whether a query
 * is a scalar aggregate. Others check whether a join chain meets the conditions for removal. The
 * column checks recurse through formula parameters. The join checks walk the links between
 * SqlTable and SqlJoin and step into nested joins through GetNestedJoin.
 */
using System.Data.OleDb;
using System.Data.SqlClient;

using EvdeFen.Sql;

namespace SqlNormalization {
  internal class SqlQueryAnalysis {


    /// <summary>
    /// Returns true as soon as any column contains an aggregation according to ContainsAggregation;
    /// an empty collection gives false.
    /// </summary>
    public static bool HasNonAggregateColumn(SqlCollection<SqlColumn> columns) {
      bool b = false;

      foreach (SqlColumn col in columns) {
        if (ContainsAggregation(col)) {
          b = true;
          break;
        }
      }

      return b;
    }

    public static bool ContainsAggregation(SqlExpression expression) {
      bool b = false;

      // Only formula columns are inspected; any other expression gives false. A formula whose name
      // is not a known aggregation has each parameter searched recursively, so an aggregation
      // nested inside another function is still found.
      if (expression is SqlFormulaColumn) {
        SqlFormulaColumn formula = (SqlFormulaColumn)expression;

        SqlCollection<SqlExpression> parameters = formula.GetParameters();

        bool aggregation = SqlUtilities.IsKnownAggragation(formula.GetColumnName());

        if (!aggregation) {
          foreach (SqlExpression expr in parameters) {
            if (ContainsAggregation(expr)) {
              b = true;
              break;
            }
          }
        } else {
          b = true;
        }
      }

      return b;
    }

    /// <summary>
    /// Returns true when any column is constant according to SqlUtilities.IsConstantColumn, and
    /// false when none is or the collection is empty.
    /// </summary>
    public static bool HasNonConstantColumn(SqlCollection<SqlColumn> columns) {
      foreach (SqlColumn col in columns) {
        if (SqlUtilities.IsConstantColumn(col)) {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Returns true if any column contains a window function, using the recursive search in
    /// ContainsWindowFunction.
    /// </summary>
    public static bool HasNonWindowColumn(SqlCollection<SqlColumn> columns) {
      bool b = false;

      foreach (SqlColumn col in columns) {
        if (ContainsWindowFunction(col)) {
          b = true;
          break;
        }
      }

      return b;
    }

    public static bool ContainsWindowFunction(SqlExpression expression) {
      bool b = false;

      if (expression is SqlFormulaColumn) {
        SqlFormulaColumn formula = (SqlFormulaColumn)expression;

        SqlCollection<SqlExpression> parameters = formula.GetParameters();

        // A formula named as a window function counts at once; its nested parameters are checked
        // with ContainsWindowFunction.
        bool windowFunctions = SqlUtilities.IsWindowFunctions(formula.GetColumnName());

        if (!windowFunctions) {
          foreach (SqlExpression expr in parameters) {
            if (ContainsWindowFunction(expr)) {
              b = true;
              break;
            }
          }
        } else {
          b = true;
        }
      }

      return b;
    }

    /// <summary>
    /// True only for a select statement whose table list has more than one entry; every other
    /// statement kind gives false.
    /// </summary>
    protected internal static bool HasMultipleTables(SqlQueryStatement stmt) {
      bool baseTableQuery = false;

      if (stmt is SqlSelectStatement) {
        SqlSelectStatement select = (SqlSelectStatement)stmt;
        if (select.GetTables().Size() > 1) {
          baseTableQuery = true;
        }
      }

      return baseTableQuery;
    }

    protected internal static bool IsScalarAggregateQuery(SqlQueryStatement stmt) {
      // Any GROUP BY entry rules out a scalar aggregate at once.
      if (stmt.GetGroupBy().Size() > 0) {
        return false;
      }

      bool b = false;
      bool countStarQuery = false;

      SqlCollection<SqlColumn> columns = stmt.GetColumns();
      foreach (SqlColumn col in columns) {
        if (col is SqlFormulaColumn) {
          SqlFormulaColumn formula = (SqlFormulaColumn)col;
          string functionName = formula.GetColumnName();

          // A SUM, COUNT or COUNT_BIG anywhere in the column list ends the check with false.
          if (StringHelper.IsKeyMatch("SUM", StringHelper.NormalizeName(functionName)) || StringHelper.IsKeyMatch("COUNT", StringHelper.NormalizeName(functionName)) || StringHelper.IsKeyMatch("COUNT_BIG", StringHelper.NormalizeName(functionName))) {
            return false;
          }

          // For another known aggregation, a literal first parameter marks the query as scalar,
          // while any other first parameter sets countStarQuery, which forces false at the end; an
          // aggregation with no parameters sets neither flag.
          if (SqlUtilities.IsKnownAggragation(functionName)) {
            SqlCollection<SqlExpression> parameters = formula.GetParameters();
            if (parameters.Size() > 0) {
              if (parameters.Get(0) is SqlValueExpression) {
                b = true;
              } else {
                countStarQuery = true;
              }
            }
          }
        } else if (col is SqlConstantColumn) {
          // A constant column counts only when the statement has no table or its table name
          // matches NO_TABLE_QUERY_TABLE.
          if (stmt.GetTable() == null || StringHelper.IsKeyMatch("NO_TABLE_QUERY_TABLE", stmt.GetTableName())) {
            b = true;
          }
        } else {
          // A column that is neither a formula nor a constant also forces false.
          countStarQuery = true;
        }
      }

      // Example: SELECT MAX(5) with no GROUP BY gives true if MAX is a known aggregation, while
      // SELECT MAX(5), price gives false because the plain column sets countStarQuery.
      return (countStarQuery) ? false : b;
    }

    /// <summary>
    /// True when the table is itself a nested join, or when following its join links reaches one
    /// that is; a chain that ends in a table with neither a join nor nesting gives false.
    /// </summary>
    protected internal static bool EndsInPlainTable(SqlTable table) {
      bool b = false;

      if (table.IsNestedJoinTable()) {
        b = true;
      } else if (table.HasJoin()) {
        SqlJoin join = table.GetJoin();
        b = EndsInPlainTable(join.GetTable());
      }

      return b;
    }

    /// <summary>
    /// A nested join is checked recursively first. For a table with a join, the left side is the
    /// table itself, or the last table of its nested chain, and the right side is the innermost
    /// table behind the join.
    /// </summary>
    protected internal static bool CanEliminateJoin(SqlTable table) {
      bool join = false;

      if (table.IsNestedJoinTable()) {
        join = CanEliminateJoin(table.GetNestedJoin());
      } else {
        join = true;
      }

      if (join) {
        if (table.HasJoin()) {
          SqlJoin tableJoin = table.GetJoin();

          SqlTable lt = table;
          if (table.IsNestedJoinTable()) {
            lt = LastTableInChain(table.GetNestedJoin());
          }
          SqlTable rt = InnermostTable(tableJoin.GetTable());

          // The join qualifies when it has no condition or its condition links the two tables, and
          // when the next join, if any, has the same type; the check then continues from the right
          // table, and a table with no join ends it with true.
          bool joinCondition = ConditionMatchesTables(tableJoin.GetCondition(), lt, rt) || null == tableJoin.GetCondition();
          bool joinType = (rt.HasJoin()) ? tableJoin.GetJoinType() == rt.GetJoin().GetJoinType() : true;

          if (joinCondition && joinType) {
            join = true;
          } else {
            join = false;
          }

          if (join) {
            join = CanEliminateJoin(rt);
          }
        } else {
          join = true;
        }
      }

      return join;
    }

    protected internal static bool ConditionMatchesTables(SqlConditionNode condition, SqlTable left, SqlTable right) {
      bool b = false;

      // Only a single SqlCriteria is accepted; the casts below assume both of its sides are
      // SqlGeneralColumn once HasOnlyColumnComparisons has passed.
      if (condition is SqlCriteria) {
        if (NormalizationHelper.HasOnlyColumnComparisons(condition)) {

          SqlGeneralColumn lc = (SqlGeneralColumn)((SqlCriteria)condition).GetLeft();
          SqlGeneralColumn rc = (SqlGeneralColumn)((SqlCriteria)condition).GetRight();

          bool x = StringHelper.IsKeyMatch(left.GetValidName(), lc.GetTableName()) && StringHelper.IsKeyMatch(right.GetValidName(), rc.GetTableName());
          bool y = StringHelper.IsKeyMatch(left.GetValidName(), rc.GetTableName()) && StringHelper.IsKeyMatch(right.GetValidName(), lc.GetTableName());
          bool z = StringHelper.IsKeyMatch(left.GetAlias(), lc.GetTable().GetAlias()) && StringHelper.IsKeyMatch(right.GetAlias(), rc.GetTable().GetAlias());
          bool w = StringHelper.IsKeyMatch(left.GetAlias(), rc.GetTable().GetAlias()) && StringHelper.IsKeyMatch(right.GetAlias(), lc.GetTable().GetAlias());

          // Tables match by valid name or by alias, in either order, so both ON a.id = b.id and ON
          // b.id = a.id match left a and right b.
          if (x || y || z || w) {
            b = true;
          }
        }
      }

      return b;
    }

    protected internal static bool IsJoinChainValid(SqlJoin join) {
      bool b = true;

      // A null join is valid; otherwise every condition along the chain must hold only column
      // comparisons, following each joined table's next join until none is left.
      if (join != null) {
        b = NormalizationHelper.HasOnlyColumnComparisons(join.GetCondition());
        if (b) {
          b = IsJoinChainValid(join.GetTable().GetJoin());
        }
      }

      return b;
    }

    /// <summary>
    /// Follows join links to the last table of the chain without entering nested joins.
    /// </summary>
    private static SqlTable LastTableInChain(SqlTable table) {
      SqlTable t = table;

      if (table.HasJoin()) {
        SqlJoin join = table.GetJoin();
        SqlTable tableJoin = join.GetTable();

        t = LastTableInChain(tableJoin);
      }
      return t;
    }

    /// <summary>
    /// Unwraps nested joins down to the innermost table without following join links.
    /// </summary>
    private static SqlTable InnermostTable(SqlTable table) {
      SqlTable t = table;

      if (table.IsNestedJoinTable()) {
        SqlTable nested = table.GetNestedJoin();

        t = InnermostTable(nested);
      }

      return t;
    }
  }
}
