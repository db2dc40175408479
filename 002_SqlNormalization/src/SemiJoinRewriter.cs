/*
 * Rewrites IN-subquery and EXISTS predicates in a SELECT's WHERE clause into joins on the first
 * FROM table. Handle splits unions, skips queries that use common table expressions, and passes
 * the first table and the criteria to Rewrite through one-element arrays that act as in/out cells.
 * Rewrite descends through logical and NOT nodes and replaces each convertible predicate with a
 * join. For IN, the subquery's own WHERE takes the predicate's place; for EXISTS, the predicate is
 * removed. ResolveJoinType and ResolveConditionJoinType can turn a semi join into an inner join
 * when key metadata allows. Handle then requalifies the new criteria and moves the subquery's
 * LIMIT and OFFSET outward.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using EvdeFen.Sql;

namespace SqlNormalization
{
    //Normalization of SqlConditionInSelect and SqlConditionExists.	
    internal sealed class SemiJoinRewriter : StatementHandler //@Ok
    {
        /// <summary>
        /// Starting join type for Rewrite. LEFT_SEMI also enables the NOT branch, which switches to
        /// LEFT_ANTI.
        /// </summary>
        private readonly EvdeFen.Sql.JoinType joinType; //Join Type for the transformations.
        /// <summary>
        /// Gates Rewrite's branches. IN subqueries convert under SemiAntiJoinIN or
        /// CriteriaWithSubQuery, and EXISTS under SemiAntiJoinEXISTS or CriteriaWithSubQuery. Any
        /// other value converts nothing.
        /// </summary>
        private readonly EvdeFen.Sql.NormalizationOptions options; //Normalization Options.
        private readonly AliasQualifier aliasQualifier = new AliasQualifier(); //Adds a table to column references that have none.
        public SemiJoinRewriter(EvdeFen.Sql.NormalizationOptions options, StatementHandler next, ItemCollection<System.Exception> errors) : base(next, errors) //@Ok
        {
            // Either SemiAntiJoin option starts from a semi join. Every other option starts from
            // INNER, so converted subqueries become plain inner joins.
            if (options == EvdeFen.Sql.NormalizationOptions.SemiAntiJoinIN || options == EvdeFen.Sql.NormalizationOptions.SemiAntiJoinEXISTS)
            {
                joinType = EvdeFen.Sql.JoinType.LEFT_SEMI;
            }
            else
            {
                joinType = EvdeFen.Sql.JoinType.INNER;
            }
            this.options = options;
        }

        //Normalize subqueries.
        public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope) //@Ok
        {
            // Statements other than queries pass through untouched.
            if (!(statement is EvdeFen.Sql.SqlQueryStatement))
            {
                return;
            }
            // Each UNION branch is normalized on its own, with the same metadata and scope.
            if (statement is EvdeFen.Sql.SqlSelectUnionStatement)
            {
                Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
                Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
                return;
            }
            if (NormalizationHelper.UsesCommonTableExpression(statement, scope))
            {
                return;
            }
            // Runs before the select is read, so the columns, criteria and tables below reflect
            // its changes.
            MetadataModifier modifier = new MetadataModifier(this, Errors, metadata, scope);
            modifier.ModifySafely(statement);
            EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = select.GetColumns();
            EvdeFen.Sql.SqlConditionNode criteria = select.GetCriteria();
            EvdeFen.Sql.SqlTable table = select.GetTable();
            // Without a FROM table there is nothing to join a subquery onto.
            if (table == null)
            {
                return;
            }
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables = select.GetTables();
            // Rewrite replaces element 0 of tableRef and criteriaRef. limits receives the subquery
            // LIMIT in slot 0 and OFFSET in slot 1, and both stay null when no IN subquery is
            // converted.
            EvdeFen.Sql.SqlTable[] tableRef = new EvdeFen.Sql.SqlTable[] { table };
            EvdeFen.Sql.SqlConditionNode[] criteriaRef = new EvdeFen.Sql.SqlConditionNode[] { criteria };
            EvdeFen.Sql.SqlExpression[] limits = new EvdeFen.Sql.SqlExpression[2];

            Rewrite(columns, tableRef, criteriaRef, joinType, limits, metadata, scope);

            table = tableRef[0];
            criteria = criteriaRef[0];
            // A different reference means Rewrite changed the WHERE tree. Unqualified columns in
            // the new criteria are then given a table built from the outer alias alone, e.g. T11
            // after an alias conflict.
            if (criteria != select.GetCriteria())
            {
                string alias = table.GetAlias();
                criteria = ((EvdeFen.Sql.SqlConditionNode)NormalizationHelper.RewriteExpression(criteria, null, aliasQualifier.UseTable(EvdeFen.Sql.SqlTable.CreateBuilder(alias).Build())));
            }

            // The rebuilt table, now carrying the join, replaces the first FROM entry.
            tables.Set(0, table);
            select.SetTables(tables);
            select.SetCriteria(criteria);
            // The subquery's LIMIT and OFFSET move outward only when the outer query has none of
            // its own.
            if (null == select.GetLimitExpr())
            {
                select.SetLimitExpr(limits[0]);
            }

            if (null == select.GetOffsetExpr())
            {
                select.SetOffsetExpr(limits[1]);
            }
        }

        /// <summary>
        /// Turns LEFT_SEMI into INNER only when metadata is given, each table reports exactly one
        /// key column, and the joined columns are those keys. Example: T(id key) with T.id IN
        /// (SELECT sid FROM S), where S has key sid, gives INNER. A composite or missing key, or a
        /// non-key column, keeps defaultType. Any other defaultType, LEFT_ANTI included, is
        /// returned unchanged.
        /// </summary>
        private EvdeFen.Sql.JoinType ResolveJoinType(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlGeneralColumn column, EvdeFen.Sql.SqlTable otherTable, EvdeFen.Sql.SqlGeneralColumn otherColumn, EvdeFen.Sql.IDataMetadata metadata, EvdeFen.Sql.JoinType defaultType)
        {
            if (metadata == null)
            {
                return defaultType;
            }
            if (defaultType != EvdeFen.Sql.JoinType.LEFT_SEMI)
            {
                return defaultType;
            }
            ItemCollection<EvdeFen.Sql.ColumnInfo> keys = GetKeyColumns(metadata, null, table.GetSchema(), table.GetName());
            // A null result here means the metadata lookup failed.
            if (keys == null || keys.GetCount() != 1)
            {
                return defaultType;
            }
            ItemCollection<EvdeFen.Sql.ColumnInfo> otherKeys = GetKeyColumns(metadata, null, otherTable.GetSchema(), otherTable.GetName());
            if (otherKeys == null || otherKeys.GetCount() != 1)
            {
                return defaultType;
            }
            bool keysMatch = StringHelper.IsKeyMatch(column.GetColumnName(), keys.ItemAt(0).GetColumnName()) && StringHelper.IsKeyMatch(otherColumn.GetColumnName(), otherKeys.ItemAt(0).GetColumnName());
            return (keysMatch) ? EvdeFen.Sql.JoinType.INNER : defaultType;
        }

        /// <summary>
        /// Applies ResolveJoinType to an EXISTS subquery's criteria. A comparison of two columns is
        /// checked directly, and any other comparison keeps defaultType. For a logical node, INNER
        /// wins if either side, checked left first, resolves to INNER.
        /// </summary>
        private EvdeFen.Sql.JoinType ResolveConditionJoinType(EvdeFen.Sql.SqlExpression condition, EvdeFen.Sql.IDataMetadata metadata, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlTable otherTable, EvdeFen.Sql.JoinType defaultType)
        {
            if (condition is EvdeFen.Sql.SqlCriteria)
            {
                EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)condition;
                if (!(criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn) || !(criteria.GetRight() is EvdeFen.Sql.SqlGeneralColumn))
                {
                    return defaultType;
                }
                EvdeFen.Sql.SqlGeneralColumn left = (EvdeFen.Sql.SqlGeneralColumn)criteria.GetLeft();
                EvdeFen.Sql.SqlGeneralColumn right = (EvdeFen.Sql.SqlGeneralColumn)criteria.GetRight();
                // Orients the pair so the column qualified by otherTable's alias goes with
                // otherTable. With otherTable aliased S, S.sid = T.id passes T.id with table; an
                // unqualified left column takes the second call.
                return (left.GetTable() != null && StringHelper.IsKeyMatch(left.GetTable().GetAlias(), otherTable.GetAlias())) ? ResolveJoinType(table, right, otherTable, left, metadata, defaultType) : ResolveJoinType(table, left, otherTable, right, metadata, defaultType);
            }
            else if (condition is EvdeFen.Sql.SqlCondition)
            {
                EvdeFen.Sql.SqlExpression left = ((EvdeFen.Sql.SqlCondition)condition).GetLeft();
                EvdeFen.Sql.SqlExpression right = ((EvdeFen.Sql.SqlCondition)condition).GetRight();
                EvdeFen.Sql.JoinType leftType = ResolveConditionJoinType(left, metadata, table, otherTable, defaultType);
                if (leftType == EvdeFen.Sql.JoinType.INNER)
                {
                    return EvdeFen.Sql.JoinType.INNER;
                }
                EvdeFen.Sql.JoinType rightType = ResolveConditionJoinType(right, metadata, table, otherTable, defaultType);
                if (rightType == EvdeFen.Sql.JoinType.INNER)
                {
                    return EvdeFen.Sql.JoinType.INNER;
                }
                return defaultType;
            }
            return (defaultType);
        }

        /// <summary>
        /// Collects the columns that metadata marks as keys, and swallows any exception. If
        /// GetColumnMetadata throws, the result is null; a failure while iterating returns the keys
        /// gathered so far.
        /// </summary>
        private ItemCollection<EvdeFen.Sql.ColumnInfo> GetKeyColumns(EvdeFen.Sql.IDataMetadata metadata, string catalog, string schema, string table)
        {
            ItemCollection<EvdeFen.Sql.ColumnInfo> keys = null;
            try
            {
                EvdeFen.Sql.ColumnInfo[] infos = metadata.GetColumnMetadata(catalog, schema, table);
                keys = new ItemCollection<EvdeFen.Sql.ColumnInfo>();
                foreach (EvdeFen.Sql.ColumnInfo info in infos)
                {
                    if (info.GetIsKey())
                    {
                        keys.Add(info);
                    }
                }
            }
            catch (System.Exception)
            {
            }
            return keys;
        }

        //Transform a SqlConditionInSelect/SqlConditionExists into an inner/Left semi join.
        private void Rewrite(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns, EvdeFen.Sql.SqlTable[] tableRef, EvdeFen.Sql.SqlConditionNode[] criteriaRef, EvdeFen.Sql.JoinType type, EvdeFen.Sql.SqlExpression[] limits, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope)
        {
            // Every branch reports back only through criteriaRef and tableRef, so recursive calls
            // on child nodes share one table cell.
            EvdeFen.Sql.SqlConditionNode condition = criteriaRef[0];
            //SqlConditionInSelect = SqlCriteria[SqlInCriteria] + SqlSubQueryExpression
            if ((condition is EvdeFen.Sql.SqlConditionInSelect) || (condition is EvdeFen.Sql.SqlCriteria))
            {
                EvdeFen.Sql.SqlTable table = tableRef[0];
                EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)condition;

                // Only a comparison whose right side is a subquery is converted. Any other
                // comparison leaves both cells unchanged.
                if ((criteria.GetRight() is EvdeFen.Sql.SqlSubQueryExpression) && (this.options == EvdeFen.Sql.NormalizationOptions.SemiAntiJoinIN || this.options == EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery))
                {
                    EvdeFen.Sql.SqlSubQueryExpression subQueryExpr = (EvdeFen.Sql.SqlSubQueryExpression)criteria.GetRight();
                    EvdeFen.Sql.SqlQueryStatement subQuery = subQueryExpr.GetQuery();
                    bool supported;
                    // Requires: HasNonAggregateColumn false, no GROUP BY, source tables on both
                    // sides, no common table expression in the subquery's child scope, and plain
                    // columns on the IN's left and as the first subquery column. A subquery LIMIT
                    // is allowed only when the incoming type is INNER. Anything else throws rather
                    // than keeping the predicate.
                    supported = !SqlQueryAnalysis.HasNonAggregateColumn(subQuery.GetColumns()) && subQuery.GetGroupBy().Size() == 0 && subQuery.GetTable().IsSourceTable() && !NormalizationHelper.UsesCommonTableExpression(subQuery, CommonTableScope.CreateChild(scope, subQuery)) && table.IsSourceTable() && (criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn) && (subQuery.GetColumns().Get(0) is EvdeFen.Sql.SqlGeneralColumn) &&
                        ((subQuery.GetLimitExpr() == null) || (subQuery.GetLimitExpr() != null && type == EvdeFen.Sql.JoinType.INNER));
                    if (!supported)
                    {
                        throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder().WithCode(0).WithSource(ErrorSource.SQL).WithMessage("Normalization is not supported for the SQL statement '{0}'.", new object[] { subQuery.ToString() }).WithProperty("exception.code", "Normalization No Support Exception").Build());
                    }

                    String tableAlias = table.GetAlias(), subAlias = subQuery.GetTable().GetAlias();
                    //Table Alias Conflict T1 JOIN (SELECT T1.b FROM T1 ...) T1 ON (T1.a = T1.b)
                    if (tableAlias.Equals(subAlias))
                    {
                        tableAlias = tableAlias + "1";
                        subAlias = subAlias + "2";
                    }

                    // subTable is the subquery's real table under the new alias. outerRef and
                    // subRef hold only an alias, in the name slot, for qualifying columns.
                    EvdeFen.Sql.SqlTable subTable = EvdeFen.Sql.SqlTable.CreateBuilder(subQuery.GetTable().GetCatalog(), subQuery.GetTable().GetSchema(), subQuery.GetTable().GetName()).SetAlias(subAlias).Build();
                    EvdeFen.Sql.SqlTable outerRef = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), tableAlias).Build();
                    // This reference takes the schema from the subquery table.
                    EvdeFen.Sql.SqlTable subRef = EvdeFen.Sql.SqlTable.CreateBuilder(subTable.GetCatalog(), subTable.GetSchema(), subAlias).Build();

                    // Example: T.a IN (SELECT b FROM S) yields T.a = S.b, keeping the IN's custom
                    // operator.
                    EvdeFen.Sql.SqlCriteria joinCriteria = new EvdeFen.Sql.SqlCriteria(NormalizationHelper.RewriteExpression(criteria.GetLeft(), criteria, aliasQualifier.UseTable(outerRef)), EvdeFen.Sql.ComparisonType.EQUAL, criteria.GetCustomOp(), NormalizationHelper.RewriteExpression(subQuery.GetColumns().Get(0), null, aliasQualifier.UseTable(subRef)));


                    // Uses the original tables and columns, so the key lookup sees real table
                    // names, not renamed aliases.
                    type = ResolveJoinType(table, (EvdeFen.Sql.SqlGeneralColumn)criteria.GetLeft(), subQuery.GetTable(), (EvdeFen.Sql.SqlGeneralColumn)subQuery.GetColumns().Get(0), metadata, type);
                    EvdeFen.Sql.SqlJoin join = new EvdeFen.Sql.SqlJoin(type, subTable, joinCriteria);
                    // The outer table is rebuilt under the possibly renamed alias with the new
                    // join set as its join. Its nested join, query, table-valued function, cross
                    // apply and pivot are kept.
                    table = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(tableAlias).SetJoin(join).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
                    tableRef[0] = table;

                    // The IN predicate gives way to the subquery's WHERE, qualified by the
                    // subquery alias. T.a IN (SELECT b FROM S WHERE c > 1) leaves S.c > 1.
                    criteriaRef[0] = ((EvdeFen.Sql.SqlConditionNode)NormalizationHelper.RewriteExpression(subQuery.GetCriteria(), null, aliasQualifier.UseTable(subRef)));
                    // A later conversion in the same tree overwrites these slots.
                    limits[0] = subQuery.GetLimitExpr();
                    limits[1] = subQuery.GetOffsetExpr();

                    // Select-list columns are qualified with the outer alias so they still name
                    // the outer table after a rename. Only columns the rewrite replaced are
                    // written back.
                    for (int i = 0; i < columns.Size(); i++)
                    {
                        EvdeFen.Sql.SqlColumn column = columns.Get(i);
                        EvdeFen.Sql.SqlColumn rewritten = (EvdeFen.Sql.SqlColumn)NormalizationHelper.RewriteExpression(column, null, aliasQualifier.UseTable(outerRef));
                        if (rewritten != column)
                        {
                            columns.Set(i, rewritten);
                        }
                    }
                }
            }
            //SqlConditionExists = SqlConditionExists + SqlSubQueryExpression
            else if ((condition is EvdeFen.Sql.SqlConditionExists) && (this.options == EvdeFen.Sql.NormalizationOptions.SemiAntiJoinEXISTS || this.options == EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery))
            {
                EvdeFen.Sql.SqlConditionExists exists = (EvdeFen.Sql.SqlConditionExists)condition;
                EvdeFen.Sql.SqlQueryStatement subQuery = exists.GetSubQuery();
                // Name-and-alias copies of the outer and subquery tables; the subquery criteria
                // must link this pair.
                EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> pair = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable>();
                EvdeFen.Sql.SqlTable table = tableRef[0];
                pair.Add(EvdeFen.Sql.SqlTable.CreateBuilder(table.GetName()).SetAlias(table.GetAlias()).Build());
                pair.Add(EvdeFen.Sql.SqlTable.CreateBuilder(subQuery.GetTable().GetName()).SetAlias(subQuery.GetTable().GetAlias()).Build());
                bool linked = NormalizationHelper.AreAdjacentTablesLinked(subQuery.GetCriteria(), pair);

                // Same subquery checks as for IN, then the link found above decides.
                bool supported = (SqlQueryAnalysis.HasNonAggregateColumn(subQuery.GetColumns())) || subQuery.GetGroupBy().Size() != 0 || !subQuery.GetTable().IsSourceTable() || NormalizationHelper.UsesCommonTableExpression(subQuery, CommonTableScope.CreateChild(scope, subQuery)) ? false : linked;
                if (!supported)
                {
                    throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder().WithCode(0).WithSource(ErrorSource.SQL).WithMessage("Normalization is not supported for the SQL statement '{0}'.", new object[] { subQuery.ToString() }).WithProperty("exception.code", "Normalization No Support Exception").Build());
                }

                type = ResolveConditionJoinType(subQuery.GetCriteria(), metadata, table, subQuery.GetTable(), type);
                // The subquery's WHERE becomes the ON condition of a join appended to the outer
                // table.
                table = NormalizationHelper.AppendJoin(table, subQuery.GetTable(), type, false, false, subQuery.GetCriteria());
                tableRef[0] = table;

                // Null tells the enclosing logical node that this predicate was absorbed into the
                // join.
                criteriaRef[0] = null;
            }
            else if (condition is EvdeFen.Sql.SqlCondition)
            {
                // Both children are rewritten on the shared table cell, so the right child sees
                // the table the left produced. The casts require condition nodes on both sides.
                EvdeFen.Sql.SqlCondition logical = (EvdeFen.Sql.SqlCondition)condition;
                EvdeFen.Sql.SqlExpression left = logical.GetLeft();
                EvdeFen.Sql.SqlConditionNode[] leftRef = new EvdeFen.Sql.SqlConditionNode[] { (EvdeFen.Sql.SqlConditionNode)left };
                EvdeFen.Sql.SqlExpression right = logical.GetRight();
                EvdeFen.Sql.SqlConditionNode[] rightRef = new EvdeFen.Sql.SqlConditionNode[] { (EvdeFen.Sql.SqlConditionNode)right };

                this.Rewrite(columns, tableRef, leftRef, type, limits, metadata, scope);
                this.Rewrite(columns, tableRef, rightRef, type, limits, metadata, scope);

                // When both sides changed, or one side changed without collapsing to null, the
                // logical node is rebuilt. When one side collapsed to
                // null, the other side replaces the node. If nothing changed, the original node is
                // kept.
                if (leftRef[0] != left && rightRef[0] != right)
                {
                    criteriaRef[0] = new EvdeFen.Sql.SqlCondition(leftRef[0], logical.GetLogicOp(), rightRef[0]);
                }
                else if (leftRef[0] != null && rightRef[0] == null)
                {
                    criteriaRef[0] = leftRef[0];
                }
                else if (rightRef[0] != null && leftRef[0] == null)
                {
                    // Example: EXISTS(...) AND x = 1 leaves just x = 1.
                    criteriaRef[0] = rightRef[0];
                }
                else if (leftRef[0] != left || rightRef[0] != right)
                {
                    // Example: T.a IN (SELECT b FROM S WHERE c > 1) AND x = 1 changes only the
                    // left side, giving S.c > 1 AND x = 1 under the same operator.
                    criteriaRef[0] = new EvdeFen.Sql.SqlCondition(leftRef[0], logical.GetLogicOp(), rightRef[0]);
                }
            }
            else if (condition is EvdeFen.Sql.SqlConditionNot && type == EvdeFen.Sql.JoinType.LEFT_SEMI)
            {
                // Runs only under a LEFT_SEMI start, outside another NOT. The inner node is
                // rewritten as LEFT_ANTI, where ResolveJoinType keeps the type and a subquery
                // LIMIT makes the IN case throw. If the inner node changed, the NOT node is
                // dropped and the anti join stands in for the negation.
                EvdeFen.Sql.SqlExpression inner = ((EvdeFen.Sql.SqlConditionNot)condition).GetCondition();
                if (inner is EvdeFen.Sql.SqlConditionNode)
                {
                    EvdeFen.Sql.SqlConditionNode[] innerRef = new EvdeFen.Sql.SqlConditionNode[] { (EvdeFen.Sql.SqlConditionNode)inner };
                    this.Rewrite(columns, tableRef, innerRef, EvdeFen.Sql.JoinType.LEFT_ANTI, limits, metadata, scope);
                    if (innerRef[0] != inner)
                    {
                        criteriaRef[0] = innerRef[0];
                    }
                }
            }
        }
    }
}
