/*
 * Replaces the table on alias-qualified column references with the full FROM table they name. This
 * covers the select list, join conditions, WHERE, HAVING, GROUP BY and ORDER BY, plus select-list
 * and EXISTS subqueries. Handle splits unions, runs MetadataModifier, collects the query's tables
 * and builds one ClauseScope. NormalizeQuery passes each clause through
 * NormalizationHelper.RewriteExpression with that scope, where gb picks candidate expressions and
 * gD rewrites them. Nested join trees go back through Handle as temporary queries, each with its
 * own scope.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    //NestedOuterJoinSelectCriteria.

    /*
     * Qualifies column references with their tables, also within nested joins
     * and subqueries.
     */
    internal sealed class SubQueryFlattener : StatementHandler //@Ok
    {
        /*
         *	Constructs a handler for NestedOuterJoinsSelectCriteria.
         */
        public SubQueryFlattener(StatementHandler next, ItemCollection<System.Exception> errors) : base(next, errors) //@Ok
        {
        }

        //* Runs NestedOuterJoinSelectCriteria Regardless of Normalization.
        public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope) //@Ok
        {
            // Non-query statements pass through, and each UNION branch is handled on its own.
            if (!(statement is EvdeFen.Sql.SqlQueryStatement))
            {
                return;
            }

            if (statement is EvdeFen.Sql.SqlSelectUnionStatement)
            {
                Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
                Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
                return;
            }

            EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
            MetadataModifier modifier = new MetadataModifier(this, Errors, metadata, scope);
            modifier.ModifySafely(select);
            // A query without a FROM table has nothing to qualify.
            if (select.GetTable() == null)
            {
                return;
            }

            // gD searches this table list by alias. The select list is handed to the scope as
            // well.
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables = EvdeFen.Sql.SqlUtilities.GetTables(select, tableMatch);
            SubQueryFlattener.ClauseScope clauseScope = new SubQueryFlattener.ClauseScope(tables, select.GetColumns(), this, metadata);
            NormalizeQuery(select, clauseScope, metadata);
        }

        //* Normalizes one query.
        private void NormalizeQuery(EvdeFen.Sql.SqlSelectStatement select, SubQueryFlattener.ClauseScope clauseScope, EvdeFen.Sql.IDataMetadata metadata) //@Ok
        {
            // Select-list subqueries are normalized in place with the outer scope, so their
            // references resolve only against the outer query's tables; the subquery column itself
            // is kept. Other columns are rewritten into a fresh list that replaces the original.
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = select.GetColumns();
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> newColumns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
            for (int i = 0; i < columns.Size(); i++)
            {
                EvdeFen.Sql.SqlColumn column = columns.Get(i);
                if (column is EvdeFen.Sql.SqlSubQueryColumn)
                {
                    EvdeFen.Sql.SqlSubQueryExpression subQueryExpr = (EvdeFen.Sql.SqlSubQueryExpression)column.GetExpr();
                    EvdeFen.Sql.SqlQueryStatement subQuery = subQueryExpr.GetQuery();
                    if (subQuery.GetTable() != null)
                    {
                        NormalizeQuery((EvdeFen.Sql.SqlSelectStatement)subQuery, clauseScope, metadata);
                    }
                    newColumns.Add(column);
                }
                else
                {
                    EvdeFen.Sql.SqlColumn rewritten = (EvdeFen.Sql.SqlColumn)NormalizationHelper.RewriteExpression(column, null, clauseScope);
                    newColumns.Add(rewritten);
                }
            }
            select.SetColumns(newColumns);

            EvdeFen.Sql.SqlTable table = select.GetTable();
            EvdeFen.Sql.SqlJoin join = table.GetJoin();
            // Each join's table holds the next join, so the loop advances through
            // joinedTable.GetJoin().
            while (join != null)
            {
                EvdeFen.Sql.SqlConditionNode condition = join.GetCondition();
                EvdeFen.Sql.SqlTable joinedTable = join.GetTable();
                // The nested join tree is wrapped in a temporary column-less select with no
                // dialect and run through Handle, which scopes it to its own tables. Failures go
                // to Errors, so the rest of the query is still normalized.
                if (joinedTable.IsNestedJoinTable())
                {
                    EvdeFen.Sql.SqlSelectStatement nested = new EvdeFen.Sql.SqlSelectStatement((EvdeFen.Sql.Dialect)null);
                    nested.SetColumns(new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>());
                    nested.SetTable(joinedTable.GetNestedJoin());
                    try
                    {
                        this.Handle(nested, metadata, CommonTableScope.Create(nested));
                    }
                    catch (System.Exception ex)
                    {
                        this.Errors.Add(ex);
                    }
                    // If Handle rebuilt the nested tree, the joined table is rebuilt around it.
                    // Name, alias and following join are kept, while catalog, schema, query,
                    // table-valued function, cross apply and pivot are cleared.
                    if (joinedTable.GetNestedJoin() != nested.GetTable())
                    {
                        joinedTable = EvdeFen.Sql.SqlTable.CreateBuilder((string)null, (string)null, joinedTable.GetName()).SetAlias(joinedTable.GetAlias()).SetJoin(joinedTable.GetJoin()).SetNestedJoin(nested.GetTable()).SetQuery(null).SetTableValueFunction(null).SetCrossApply(null).SetPivot(null).Build();
                    }
                }

                // ReplaceJoin returns the outer table with the old join swapped out. join is
                // reassigned so the condition replacement below targets the new object.
                if (joinedTable != join.GetTable())
                {
                    EvdeFen.Sql.SqlJoin newJoin = new EvdeFen.Sql.SqlJoin(join.GetJoinType(), joinedTable, join.GetCondition(), join.IsEach(), join.HasOuter());
                    table = NormalizationHelper.ReplaceJoin(table, join, newJoin);
                    join = newJoin;
                }
                // Join conditions are qualified against the outer query's tables.
                EvdeFen.Sql.SqlConditionNode newCondition = (EvdeFen.Sql.SqlConditionNode)NormalizationHelper.RewriteExpression(condition, null, clauseScope);
                if (condition != newCondition)
                {
                    table = NormalizationHelper.ReplaceJoin(table, join, new EvdeFen.Sql.SqlJoin(join.GetJoinType(), join.GetTable(), newCondition, join.IsEach(), join.HasOuter()));
                }
                join = joinedTable.GetJoin();
            }
            select.SetTable(table);
            // WHERE uses whatever clause the shared scope holds. It starts at NONE, and SetClause
            // changes persist, including those made inside nested NormalizeQuery calls.
            if (select.GetCriteria() != null)
            {
                select.SetCriteria((EvdeFen.Sql.SqlConditionNode)NormalizationHelper.RewriteExpression(select.GetCriteria(), null, clauseScope));
            }
            // HAVING, GROUP BY and ORDER BY each set the clause before their rewrite, and the
            // value stays for later rewrites.
            if (select.GetHavingClause() != null)
            {
                select.SetHavingClause((EvdeFen.Sql.SqlConditionNode)NormalizationHelper.RewriteExpression(select.GetHavingClause(), null, clauseScope.SetClause(EvdeFen.Sql.CLAUSE_TYPE.HAVING)));
            }
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> groupBy = select.GetGroupBy();
            // Expressions are replaced only when the rewrite returns a new object. The list is
            // then stored back with the EACH GROUP BY setting.
            for (int i = 0; i < groupBy.Size(); i++)
            {
                EvdeFen.Sql.SqlExpression expr = groupBy.Get(i);
                EvdeFen.Sql.SqlExpression rewrittenExpr = NormalizationHelper.RewriteExpression(expr, null, clauseScope.SetClause(EvdeFen.Sql.CLAUSE_TYPE.GROUPBY));
                if (rewrittenExpr != expr)
                {
                    groupBy.Set(i, rewrittenExpr);
                }
            }
            select.SetGroupByClause(groupBy, select.GetEachGroupBy());
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> orderBy = select.GetOrderBy();
            for (int i = 0; i < orderBy.Size(); i++)
            {
                EvdeFen.Sql.SqlOrderSpec spec = orderBy.Get(i);
                EvdeFen.Sql.SqlExpression rewrittenExpr = NormalizationHelper.RewriteExpression(spec.GetExpr(), null, clauseScope.SetClause(EvdeFen.Sql.CLAUSE_TYPE.ORDERBY));
                if (rewrittenExpr != spec.GetExpr())
                {
                    // A changed expression gets a new spec that keeps direction and null-ordering
                    // settings.
                    orderBy.Set(i, new EvdeFen.Sql.SqlOrderSpec(rewrittenExpr, spec.GetOrder(), spec.IsNullsFirst(), spec.HasNulls()));
                }
            }
            select.SetOrderBy(orderBy);
        }
        /// <summary>
        /// Shared by every Handle call; decides which tables GetTables collects.
        /// </summary>
        private static EvdeFen.Sql.ITableMatch tableMatch = new UnaliasedTableMatch(true);

        /// <summary>
        /// Column-mapping scope for one query. It holds the collected tables, the select list, the
        /// owning flattener for recursing into EXISTS subqueries, and a mutable clause marker.
        /// </summary>
        internal sealed class ClauseScope : ColumnAliasMapBase //@Ok
        {
            private readonly EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables;
            private readonly EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns;
            private SubQueryFlattener owner;
            private EvdeFen.Sql.IDataMetadata metadata;
            /// <summary>
            /// Changes only through SetClause. SetClause returns this instance, so it can be passed
            /// inline to RewriteExpression.
            /// </summary>
            private EvdeFen.Sql.CLAUSE_TYPE clause = EvdeFen.Sql.CLAUSE_TYPE.NONE;

            //* Constructs an instance of NestedOuterJoinSelectCriteria ColumnMatch.
            public ClauseScope(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns, SubQueryFlattener owner, EvdeFen.Sql.IDataMetadata metadata) //@Ok
            {
                this.tables = tables;
                this.columns = columns;
                this.owner = owner;
                this.metadata = metadata;
            }

            //* Specifies the currently normalized clause type.
            public SubQueryFlattener.ClauseScope SetClause(EvdeFen.Sql.CLAUSE_TYPE clause) //@Ok
            {
                this.clause = clause;
                return this;
            }

            //* Determines if the provided expression represents a column reference.
            public bool gb(EvdeFen.Sql.SqlExpression expression, EvdeFen.Sql.SqlExpression parent) //@Ok
            {
                // EXISTS is accepted so gD can normalize its subquery.
                if (expression is EvdeFen.Sql.SqlConditionExists)
                {
                    return true;
                }

                bool isQualified;
                // Only columns already qualified by a table are candidates; unqualified ones stay
                // as they are.
                isQualified = expression is EvdeFen.Sql.SqlGeneralColumn && ((EvdeFen.Sql.SqlGeneralColumn)expression).GetTable() != null;
                if (!isQualified)
                {
                    return false;
                }

                EvdeFen.Sql.SqlTable table = ((EvdeFen.Sql.SqlGeneralColumn)expression).GetTable();
                // A qualifier with a schema or catalog is left alone. Only bare alias or name
                // qualifiers pass.
                if (table.GetSchema() != null || table.GetCatalog() != null)
                {
                    return false;
                }

                if (clause == EvdeFen.Sql.CLAUSE_TYPE.ORDERBY || clause == EvdeFen.Sql.CLAUSE_TYPE.GROUPBY || clause == EvdeFen.Sql.CLAUSE_TYPE.HAVING)
                {
                    bool isSelectAlias = false;
                    EvdeFen.Sql.SqlGeneralColumn reference = (EvdeFen.Sql.SqlGeneralColumn)expression;
                    foreach (EvdeFen.Sql.SqlColumn column in columns)
                    {
                        if (column.HasAlias() && StringHelper.IsKeyMatch(column.GetAlias(), reference.GetColumnName()) && reference.GetTable() == null)
                        {
                            isSelectAlias = true;
                            break;
                        }
                    }
                    if (isSelectAlias)
                    {
                        return false;
                    }
                }
                return true;
            }

            //*Clones a SqlColumn reference.
            public EvdeFen.Sql.SqlExpression gD(EvdeFen.Sql.SqlExpression expression, EvdeFen.Sql.SqlExpression parent) //@Ok
            {
                // The EXISTS subquery is normalized in place with this same scope, so it resolves
                // against the outer query's tables. Returning the same node leaves the tree
                // unchanged here.
                if (expression is EvdeFen.Sql.SqlConditionExists)
                {
                    var existsQuery = ((EvdeFen.Sql.SqlConditionExists)expression).GetSubQuery();
                    if (existsQuery is EvdeFen.Sql.SqlSelectStatement && ((EvdeFen.Sql.SqlSelectStatement)existsQuery).GetTable() != null)
                    {
                        this.owner.NormalizeQuery((EvdeFen.Sql.SqlSelectStatement)existsQuery, this, metadata);
                    }
                    return expression;
                }

                // Every other input is cast to a column, matching what gb accepts.
                EvdeFen.Sql.SqlGeneralColumn column = (EvdeFen.Sql.SqlGeneralColumn)expression;

                EvdeFen.Sql.SqlTable match = null;
                // The first table whose alias key-matches the qualifier wins. For example, s.x
                // with FROM sch.Sales s takes the full sch.Sales table object.
                foreach (EvdeFen.Sql.SqlTable table in tables)
                {
                    if (StringHelper.IsKeyMatch(column.GetTable().GetAlias(), table.GetAlias()))
                    {
                        match = table;
                        break;
                    }
                }
                // If no alias matches, the column is left untouched.
                if (match == null)
                {
                    return column;

                }

                // The column is rebuilt on the matched table, keeping its column alias when it has
                // one.
                return column.HasAlias() ? new ColumnRebuilder().SetColumn(column).SetTable(match).SetAlias(column.GetAlias()).BuildColumn() : new ColumnRebuilder().SetColumn(column).SetTable(match).BuildColumn();
            }
        }
    }
}
