/*
 * Replaces GROUP BY, ORDER BY or HAVING expressions that repeat an aliased SELECT column with a
 * reference to that alias. Handle walks both sides of unions, skips SELECTs without a table or
 * without the target clause, collects the aliased columns and loads them into the shared
 * ColumnAliasMap. Each clause expression is then passed with that map to
 * NormalizationHelper.RewriteExpression, and changed results are written back to the select. The
 * map is reloaded for every SELECT handled, so its column set and replacements do not carry over
 * between union branches.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// GROUP BY, ORDER BY, HAVING句の書き換えを代替するエイリアスの候補を抽出するビジター
    /// </summary>
    internal sealed class ClauseAliasRewriter : StatementHandler {
        /// <summary>
        /// 式から別名付きSELECT句列への置換表
        /// </summary>
        internal sealed class ColumnAliasMap : ColumnAliasMapBase {
            /// <summary>
            /// Aliased SELECT columns of the select currently being rewritten; assigned by
            /// BuildColumnExpressions.
            /// </summary>
            private SqlCollection<SqlColumn> columns;
            /// <summary>
            /// Rendered text of each entry in columns, index-aligned with it; an entry is null when
            /// the column is not a formula or operation column or could not be rendered.
            /// </summary>
            private ItemCollection<string> columnExpressions;
            /// <summary>
            /// Filled through v in TryMapToColumn and read through v in MapExpression; recreated on
            /// every BuildColumnExpressions call.
            /// </summary>
            private KeyedMap<SqlExpression, SqlExpression> replacements;
            /// <summary>
            /// Renders expressions to SQL text for comparison; stays null when creation failed,
            /// which makes every TryMapToColumn call return false.
            /// </summary>
            private SqlBuilder builder;

            public ColumnAliasMap() {
                // A failure to create the builder is swallowed; the map then matches nothing
                // rather than throwing.
                try {
                    builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
                } catch (Exception) {
                }
            }

            /// <summary>
            /// 行コレクションを取得
            /// </summary>
            /// <param name="aliasedColumns">行コレクション</param>
            public void BuildColumnExpressions(SqlCollection<SqlColumn> aliasedColumns) {
                this.columns = aliasedColumns;
                columnExpressions = new ItemCollection<string>();
                // Replacements are recreated with each new column set, so mappings from an earlier
                // select do not leak into this one.
                this.replacements = new KeyedMap<SqlExpression, SqlExpression>();
                foreach (SqlColumn column in aliasedColumns) {
                    bool built = false;
                    // Formula columns are rendered whole and operation columns by their inner
                    // expression; other column kinds, a missing builder or a rendering error leave
                    // built false.
                    try {
                        if ((builder != null) && (column is SqlFormulaColumn)) {
                            columnExpressions.Add(builder.BuildExpr(column));
                            built = true;
                        } else if ((builder != null) && (column is SqlOperationColumn)) {
                            SqlOperationColumn operationColumn = (SqlOperationColumn)column;
                            columnExpressions.Add(builder.BuildExpr(operationColumn.GetExpr()));
                            built = true;
                        }
                    } catch (Exception) {
                    }
                    // Adding null keeps columnExpressions aligned with columns, which
                    // TryMapToColumn relies on when it indexes both with the same counter.
                    if (!built) {
                        columnExpressions.Add(null);
                    }
                }
            }

            /// <summary>
            /// 式に一致する別名付きSELECT句列があれば置換対象として登録
            /// </summary>
            /// <param name="expression">SqlExpression</param>
            /// <param name="parent">SqlExpression</param>
            /// <returns>登録時 true</returns>
            public bool TryMapToColumn(SqlExpression expression, SqlExpression parent) {
                if (builder == null) {
                    return false;
                }
                // The match strategy depends on the expression kind: DISTINCT FROM forms compare
                // both operands, formula and operation expressions compare rendered text, and
                // general columns compare table and column names; any other kind stays unmatched.
                SqlColumn match = null;
                if (expression is SqlDistinctFromColumn) {
                    match = FindDistinctColumn((SqlDistinctFromColumn)expression);
                } else if (expression is SqlCriteria) {
                    SqlCriteria criteria = (SqlCriteria)expression;
                    ComparisonType comparison = criteria.GetOperator();
                    // Only DISTINCT FROM and NOT DISTINCT FROM criteria can match an aliased
                    // column; other comparison operators leave match null.
                    if ((comparison == ComparisonType.DISTINCT_FROM) || (comparison == ComparisonType.NOT_DISTINCT_FROM)) {
                        match = FindDistinctColumn(criteria);
                    }
                } else if (expression is SqlFormulaColumn || expression is SqlOperationExpression) {
                    string built;
                    try {
                        // If the target cannot be rendered it cannot be compared, so it is
                        // reported as not mapped.
                        built = builder.BuildExpr(expression);
                    } catch (Exception) {
                        return false;
                    }
                    // Linear scan where the first aliased column with equal rendered text wins;
                    // for example GROUP BY a + b with SELECT a + b AS total maps to total when
                    // both render to the same text.
                    for (int index = 0; index < this.columns.Size(); index++) {
                        string columnExpression = columnExpressions.ItemAt(index);
                        // Entries left null by BuildColumnExpressions are skipped, so columns of
                        // other kinds never match in this branch.
                        if (StringHelper.IsNullOrEmpty(columnExpression)) {
                            continue;
                        }
                        if (built.Equals(columnExpression)) {
                            SqlColumn column = this.columns.Get(index);
                            match = column;
                            break;
                        }
                    }
                } else if (expression is SqlGeneralColumn) {
                    SqlGeneralColumn generalColumn = (SqlGeneralColumn)expression;
                    for (int index = 0; index < this.columns.Size(); index++) {
                        SqlColumn column = this.columns.Get(index);
                        // A column is skipped unless it is a general column and, when the target
                        // names a table, the column also has a table whose full name matches by
                        // StringHelper.IsKeyMatch. An unqualified target accepts any table, so
                        // ORDER BY t.x matches t.x AS tx but not u.x AS ux, while ORDER BY x
                        // matches either.
                        if (!(column is SqlGeneralColumn) || ((generalColumn.GetTable() != null) && ((column.GetTable() == null) || !StringHelper.IsKeyMatch(generalColumn.GetTable().GetFullName(), column.GetTable().GetFullName())))) {
                            continue;
                        }
                        // After the table check, column names are compared with Equals and the
                        // first match wins.
                        if (column.GetColumnName().Equals(((SqlGeneralColumn)expression).GetColumnName())) {
                            match = column;
                            break;
                        }
                    }
                }
                if (match != null) {
                    // Passes the expression and a new general column named by the matched column's
                    // alias to v, then reports success.
                    this.replacements.v(expression, new SqlGeneralColumn(match.GetAlias()));
                    return true;
                } else {
                    return false;
                }
            }

            /// <summary>
            /// 指定した検索条件を満たすSELECT句列を返す
            /// </summary>
            /// <param name="criteria">検索条件</param>
            private SqlColumn FindDistinctColumn(SqlCriteria criteria) {
                // A column matches only when its negation agrees with the operator and both
                // operands render to equal text in the same order, so a IS DISTINCT FROM b does
                // not match b IS DISTINCT FROM a.
                ComparisonType comparison = criteria.GetOperator();
                SqlExpression left = criteria.GetLeft();
                SqlExpression right = criteria.GetRight();
                for (int index = 0; index < this.columns.Size(); index++) {
                    SqlColumn column = this.columns.Get(index);
                    if (column is SqlDistinctFromColumn) {
                        SqlDistinctFromColumn distinctColumn = (SqlDistinctFromColumn)column;
                        if ((distinctColumn.IsNotDistinct() && (comparison == ComparisonType.NOT_DISTINCT_FROM)) || (!distinctColumn.IsNotDistinct() && (comparison == ComparisonType.DISTINCT_FROM))) {
                            if (ExpressionsEqual(left, distinctColumn.GetLeft()) && ExpressionsEqual(right, distinctColumn.GetRight())) {
                                SqlColumn found = column;
                                return found;
                            }
                        }
                    }
                }
                return null;
            }

            /// <summary>
            /// 指定した検索条件を満たすSELECT句列を返す
            /// </summary>
            /// <param name="target">検索条件</param>
            private SqlColumn FindDistinctColumn(SqlDistinctFromColumn target) {
                // Same matching as the criteria overload, but the negation comes from the target
                // column itself instead of a comparison operator.
                SqlExpression left = target.GetLeft();
                SqlExpression right = target.GetRight();
                bool notDistinct = target.IsNotDistinct();
                for (int index = 0; index < this.columns.Size(); index++) {
                    SqlColumn column = this.columns.Get(index);
                    if (column is SqlDistinctFromColumn) {
                        SqlDistinctFromColumn distinctColumn = (SqlDistinctFromColumn)column;
                        // The two sides agree when both are NOT DISTINCT or both are plain
                        // DISTINCT.
                        if ((distinctColumn.IsNotDistinct() && notDistinct) || (!distinctColumn.IsNotDistinct() && !notDistinct)) {
                            if (ExpressionsEqual(left, distinctColumn.GetLeft()) && ExpressionsEqual(right, distinctColumn.GetRight())) {
                                SqlColumn found = column;
                                return found;
                            }
                        }
                    }
                }
                return null;
            }

            /// <summary>
            /// 式一致チェック
            /// </summary>
            /// <param name="first">first</param>
            /// <param name="second">second</param>
            /// <returns>一致時 true</returns>
            private bool ExpressionsEqual(SqlExpression first, SqlExpression second) {
                // Equality is textual: both sides are rendered by builder and compared as strings,
                // and a rendering failure on either side counts as unequal. builder is not null
                // here because this method is reached only from TryMapToColumn after its null
                // check.
                string firstText;
                try {
                    firstText = builder.BuildExpr(first);
                } catch (Exception) {
                    return false;
                }
                string secondText;
                try {
                    secondText = builder.BuildExpr(second);
                } catch (Exception) {
                    return false;
                }
                return firstText.Equals(secondText);
            }

            /// <summary>
            /// 置換対象式を返す
            /// </summary>
            /// <param name="expression">ターゲット式</param>
            /// <param name="parent">ターゲット式</param>
            /// <returns>置換対象式</returns>
            public SqlExpression MapExpression(SqlExpression expression, SqlExpression parent) {
                // An expression with no replacement is returned as the same object.
                SqlExpression replacement = replacements.v(expression);
                if (replacement != null) {
                    // A matched criteria sits where a condition is expected, so the alias column
                    // is wrapped in an IS comparison with the true value instance instead of being
                    // returned bare.
                    if (expression is SqlCriteria) {
                        return new SqlCriteria(replacement, ComparisonType.IS, "PREDICT TRUE", SqlValueExpression.GetTrueValueInstance());
                    } else {
                        return replacement;
                    }
                } else {
                    return expression;
                }
            }
        }
        /// <summary>
        /// Chooses the single clause Handle rewrites; fixed at construction.
        /// </summary>
        private readonly CLAUSE_TYPE clauseType;
        /// <summary>
        /// Shared by all selects this instance handles, including both union branches;
        /// BuildColumnExpressions reloads it for each select.
        /// </summary>
        private readonly ClauseAliasRewriter.ColumnAliasMap aliasMap = new ClauseAliasRewriter.ColumnAliasMap();

        public ClauseAliasRewriter(StatementHandler next, ItemCollection<System.Exception> errors, CLAUSE_TYPE clauseType) : base(next, errors) {
            this.clauseType = clauseType;
        }

        public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope) {
            // Non-query statements are left alone; for a union each side is handled recursively,
            // which also reaches nested unions.
            if (!(statement is SqlQueryStatement)) {
                return;
            }
            if (statement is SqlSelectUnionStatement) {
                this.Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
                this.Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
                return;
            }
            SqlSelectStatement select = (SqlSelectStatement)statement;
            if (select.GetTable() == null) {
                return;
            }
            // ModifySafely runs before the clause checks, so it happens even when the target
            // clause turns out to be empty.
            MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
            modifier.ModifySafely(statement);
            // Stops early when the chosen clause is absent: an empty GROUP BY or ORDER BY list, or
            // a null HAVING.
            if ((clauseType == CLAUSE_TYPE.GROUPBY) && (select.GetGroupBy().Size() == 0)) {
                return;
            }
            if ((clauseType == CLAUSE_TYPE.ORDERBY) && (select.GetOrderBy().Size() == 0)) {
                return;
            }
            if ((clauseType == CLAUSE_TYPE.HAVING) && (select.GetHavingClause() == null)) {
                return;
            }
            SqlCollection<SqlColumn> aliasedColumns = new SqlCollection<SqlColumn>();
            // Only columns with an alias can serve as replacements, so only those are loaded into
            // the map.
            foreach (SqlColumn column in select.GetColumns()) {
                if (column.HasAlias()) {
                    aliasedColumns.Add(column);
                }
            }
            this.aliasMap.BuildColumnExpressions(aliasedColumns);
            if (clauseType == CLAUSE_TYPE.GROUPBY) {
                SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
                // Each GROUP BY item is rewritten separately and written back only when a
                // different object comes back.
                for (int index = 0; index < groupBy.Size(); index++) {
                    SqlExpression rewritten = NormalizationHelper.RewriteExpression(groupBy.Get(index), null, this.aliasMap);
                    if (rewritten != groupBy.Get(index)) {
                        groupBy.Set(index, rewritten);
                    }
                }
                // The list is set back together with the existing GetEachGroupBy value, so that
                // setting is kept.
                select.SetGroupByClause(groupBy, select.GetEachGroupBy());
            }
            if (clauseType == CLAUSE_TYPE.ORDERBY) {
                SqlCollection<SqlOrderSpec> orderBy = select.GetOrderBy();
                for (int index = 0; index < orderBy.Size(); index++) {
                    SqlOrderSpec orderSpec = orderBy.Get(index);
                    SqlExpression original = orderSpec.GetExpr();
                    SqlExpression rewritten = NormalizationHelper.RewriteExpression(original, null, this.aliasMap);
                    if (rewritten != original) {
                        // SqlOrderSpec is rebuilt to take the new expression while carrying over
                        // its sort order and null ordering flags.
                        orderBy.Set(index, new SqlOrderSpec(rewritten, orderSpec.GetOrder(), orderSpec.IsNullsFirst(), orderSpec.HasNulls()));
                    }
                }
                select.SetOrderBy(orderBy);
            }
            if (clauseType == CLAUSE_TYPE.HAVING) {
                SqlConditionNode having = select.GetHavingClause();
                // The whole HAVING tree is rewritten in one call; the cast back to
                // SqlConditionNode throws InvalidCastException if the rewrite returns another
                // kind.
                having = (SqlConditionNode)NormalizationHelper.RewriteExpression(having, null, this.aliasMap);
                select.SetHavingClause(having);
            }
        }
    }
}
