/*
 * Rewrites SQL expressions so that a column reference matching a table-qualified column of the
 * given select list becomes a literal holding that select item's current value. Each select item
 * used in a replacement is marked, and AllColumnsReplaced reports whether every item was used at
 * least once. Expressions that do not match are handed to the base visitor.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;

    internal sealed class OuterColumnRewriter : SqlModifier {
        private ItemCollection<ContextItem> columns;
        private int[] replaced;

        public OuterColumnRewriter(ExecutionContext selectList) {
            columns = selectList.c();
            this.replaced = new int[columns.GetCount()];
        }

        /// <summary>
        /// Only table-qualified columns are considered. Unqualified references, and select items
        /// whose expression has no table, fall through to the base visitor.
        /// </summary>
        protected override SqlExpression Visit(SqlExpression expression) {
            SqlExpression retValue;
            if (expression is SqlColumn) {
                SqlColumn column = (SqlColumn) expression;
                if (null != column.GetTable()) {
                    for (int i = 0; i < columns.GetCount(); ++i) {
                        ContextItem tmpColDef = columns.ItemAt(i);
                        SqlExpression tmpExpr = tmpColDef.e().Eb();
                        if (tmpExpr is SqlColumn) {
                            SqlColumn tmpColumn = (SqlColumn) tmpExpr;
                            if (null == tmpColumn.GetTable()) {
                                continue;
                            }

                            string tmpTable = tmpColumn.GetTable().GetAlias();
                            string tmpCol = tmpColumn.GetAlias();
                            // The table alias and column alias must both match, ignoring case, and
                            // the first matching select item wins. Its value, read by lw(null), is
                            // wrapped as a literal value expression and returned without visiting
                            // further.
                            if (StringComparisons.EqualsIgnoreCase(tmpTable, column.GetTable().GetAlias()) &&
                                StringComparisons.EqualsIgnoreCase(tmpCol, column.GetAlias())) {
                                IValueNode tmpVal = tmpColDef.lw(null);
                                SqlExpression tmpRetVal =
                                    new SqlValueExpression(new SqlValue(tmpVal.GetSentinel(), tmpVal.GetValue(), null));
                                this.replaced[i] = 1;
                                return tmpRetVal;
                            }
                        }
                    }
                }
            }

            retValue = base.Visit(expression);
            return retValue;
        }

        /// <summary>
        /// Returns true for an empty select list, since no item is left unmarked.
        /// </summary>
        public bool AllColumnsReplaced() {
            for (int i = 0; i < this.replaced.Length; ++i) {
                if (0 == this.replaced[i]) {
                    return false;
                }
            }

            return true;
        }
    }
}
