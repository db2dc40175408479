/*
 * Walks a parsed SQL condition tree depth first and gathers every SqlGeneralColumn it reaches into
 * a new ItemCollection. CollectColumns is the only entry point. The private methods call one
 * another by node kind: conditions lead to expressions, expressions to subqueries, and subqueries
 * to their select lists, criteria and tables. This means columns nested in EXISTS, IN (SELECT ...)
 * and joins are found too. Left operands are visited before right ones, so collection order
 * follows the tree.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class ColumnCollector
    {
        /// <summary>
        /// Returns a fresh collection on every call. A null condition matches none of the type
        /// tests in CollectFromCondition and yields an empty result.
        /// </summary>
        public static ItemCollection<SqlColumn> CollectColumns(SqlConditionNode condition) {
            ItemCollection<SqlColumn> ans = new ItemCollection<SqlColumn>();
            CollectFromCondition(ans, condition);
            return ans;
        }

        /// <summary>
        /// Only SqlGeneralColumn instances end up in the result. Formula, subquery and operation
        /// columns are unwrapped to reach the columns inside them, and any other column kind is
        /// dropped.
        /// </summary>
        private static void CollectFromColumn(ItemCollection<SqlColumn> ans, SqlColumn column) {
            if (column is SqlFormulaColumn) {
                foreach (SqlExpression expr in ((SqlFormulaColumn)column).GetParameters()) {
                    CollectFromExpression(ans, expr);
                }
            } else if (column is SqlSubQueryColumn || column is SqlOperationColumn) {
                CollectFromExpression(ans, column.GetExpr());
            } else if (column is SqlGeneralColumn) {
                ans.Add(column);
            }
        }

        /// <summary>
        /// Visits the table's own query first. Only when a join is present does it then visit the
        /// join condition, the joined table and the GetTableValueFunction() values. The joined
        /// table is handled recursively, so chains of joins are followed.
        /// </summary>
        private static void CollectFromTable(ItemCollection<SqlColumn> ans, SqlTable table) {
            CollectFromQuery(ans, table.GetQuery());

            SqlJoin join = table.GetJoin();
            if (join != null) {
                CollectFromCondition(ans, join.GetCondition());
                CollectFromTable(ans, join.GetTable());

                foreach (SqlExpression expr in table.GetTableValueFunction().GetValues())
                {
                    CollectFromExpression(ans, expr);
                }
            }
        }

        /// <summary>
        /// A union is split into its two sides, and each side may itself be a union. A plain select
        /// contributes its output columns, then its criteria, then its tables. Any other statement
        /// kind, including null, adds nothing.
        /// </summary>
        private static void CollectFromQuery(ItemCollection<SqlColumn> ans, SqlQueryStatement query) {
            if (query is SqlSelectUnionStatement) {
                SqlSelectUnionStatement unionStatement = (SqlSelectUnionStatement)query;
                CollectFromQuery(ans, unionStatement.GetLeft());
                CollectFromQuery(ans, unionStatement.GetRight());
            } else if (query is SqlSelectStatement) {
                SqlSelectStatement selectStatement = (SqlSelectStatement)query;

                foreach (SqlColumn column in selectStatement.GetColumns()) {
                    CollectFromColumn(ans, column);
                }

                CollectFromCondition(ans, selectStatement.GetCriteria());

                foreach (SqlTable table in selectStatement.GetTables()) {
                    CollectFromTable(ans, table);
                }
            }
        }

        /// <summary>
        /// Dispatches on runtime type, and SqlColumn is tested first, so a column never reaches the
        /// later branches. A null expression falls through every test and is ignored, which lets
        /// callers pass optional parts such as an escape clause unchecked.
        /// </summary>
        private static void CollectFromExpression(ItemCollection<SqlColumn> ans, SqlExpression expr) {
            if (expr is SqlColumn) {
                CollectFromColumn(ans, (SqlColumn)expr);
            } else if (expr is SqlSubQueryExpression) {
                CollectFromQuery(ans, ((SqlSubQueryExpression)expr).GetQuery());
            } else if (expr is SqlOperationExpression) {
                CollectFromExpression(ans, ((SqlOperationExpression)expr).GetLeft());
                CollectFromExpression(ans, ((SqlOperationExpression)expr).GetRight());
            } else if (expr is SqlConditionNode) {
                CollectFromCondition(ans, (SqlConditionNode)expr);
            } else if (expr is SqlExpressionList) {
                foreach (SqlExpression item in ((SqlExpressionList)expr).GetExprList())
                {
                    CollectFromExpression(ans, item);
                }
            }
        }

        private static void CollectFromCondition(ItemCollection<SqlColumn> ans, SqlConditionNode condition) {
            if (condition is SqlCondition) {
                SqlCondition sqlCondition = (SqlCondition)condition;
                CollectFromExpression(ans, sqlCondition.GetLeft());
                CollectFromExpression(ans, sqlCondition.GetRight());
            } else if (condition is SqlConditionNot) {
                SqlConditionNot conditionNot = (SqlConditionNot)condition;
                // The negated condition is routed through CollectFromExpression, which sends it
                // back here via its SqlConditionNode branch.
                CollectFromExpression(ans, conditionNot.GetCondition());
            } else if (condition is SqlConditionExists) {
                SqlConditionExists conditionExists = (SqlConditionExists)condition;
                CollectFromQuery(ans, conditionExists.GetSubQuery());
            } else if (condition is SqlConditionInSelect) {
                SqlConditionInSelect conditionInSelect = (SqlConditionInSelect)condition;
                CollectFromExpression(ans, conditionInSelect.GetLeft());
                SqlExpression right = conditionInSelect.GetRight();
                if (right != null) {
                    // A non-null right side must be a SqlSubQueryExpression, otherwise this cast
                    // throws.
                    CollectFromQuery(ans, ((SqlSubQueryExpression)right).GetQuery());
                }
            } else if (condition is SqlCriteria) {
                SqlCriteria criteria = (SqlCriteria)condition;
                if (criteria.GetLeft() != null) {
                    CollectFromExpression(ans, criteria.GetLeft());
                    // When the custom operator matches "PREDICT TRUE", the right operand is not
                    // walked. With a null left operand neither side is walked, but the escape
                    // expression below is still visited.
                    if (!StringHelper.IsKeyMatch("PREDICT TRUE", criteria.GetCustomOp()))
                    {
                        CollectFromExpression(ans, criteria.GetRight());
                    }
                }
                CollectFromExpression(ans, criteria.GetEscape());
            }
        }
    }
}
