/*
 * Normalization steps and statement handlers that rewrite parsed SQL statements in place. They
 * resolve table catalogs and schemas from metadata, qualify references to columns of nested
 * tables, drop redundant IN-subquery predicates, and run predicate rewriters over WHERE, HAVING
 * and join conditions. A handler such as TableResolver or JoinCriteriaPromoter processes the
 * top-level statement itself and uses MetadataModifier to walk its nested statements, calling the
 * same handler on each with a child CommonTableScope. The two column qualifiers call each other:
 * TableColumnQualifier rewrites a matched nested column through a ColumnAliasQualifier, which
 * creates a TableColumnQualifier for formula columns. Failures inside modifiers are added to a
 * shared exception collection instead of being thrown.
 */
using System;
using EvdeFen.Sql;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
namespace SqlNormalization {
/// <summary>
/// Replaces references to columns of a nested-query table with the column definitions from that
/// query, qualified for the outer statement. A column is local when its name equals the alias of
/// one of the nested query's select columns.
/// </summary>
internal sealed class 
   TableColumnQualifier : ColumnAliasMapBase {
        /// <summary> The table being qualified </summary>
        private readonly EvdeFen.Sql.SqlTable table;
        public TableColumnQualifier(EvdeFen.Sql.SqlTable table) {
            this.table = table;
        }
        /// <summary>
        /// Accepts a single general column only when isLocalColumn matches it, and an expression
        /// list when at least one element matches; node is not consulted. For a list (a, t.x) where
        /// only x is a nested alias, this still returns true.
        /// </summary>
        public bool CanRewrite(EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression node) {
            if (left is EvdeFen.Sql.SqlGeneralColumn) {
                return isLocalColumn(left);
            }
            else if (left is EvdeFen.Sql.SqlExpressionList) {
                EvdeFen.Sql.SqlExpression[] exprs = ((EvdeFen.Sql.SqlExpressionList)left).GetExprList();
                for (int i = 0, n = exprs.Length; i < n; i++) {
                    if (isLocalColumn(exprs[i])) {
                        return true;
                    }
                }

                return false;
            }
            else {
                return false;
            }
        }

        /// <summary>
        /// Single columns go to qualifyColumn. List elements are rewritten recursively and written
        /// back into the array from GetExprList, and the same list object is returned; anything
        /// else comes back unchanged.
        /// </summary>
        public EvdeFen.Sql.SqlExpression Rewrite(EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression node) {
            if (left is EvdeFen.Sql.SqlGeneralColumn) {
                return qualifyColumn((EvdeFen.Sql.SqlGeneralColumn)left, node);
            }
            else if (left is EvdeFen.Sql.SqlExpressionList) {
                EvdeFen.Sql.SqlExpression[] exprs = ((EvdeFen.Sql.SqlExpressionList)left).GetExprList();
                for (int i = 0, n = exprs.Length; i < n; i++) {
                    exprs[i] = Rewrite(exprs[i], node);
                }

                return left;
            }
            else {
                return left;
            }
        }
        /// <summary>
        /// Returns true if the given expression is a column from this table
        /// </summary>
        /// <param name="expr"> The expression to check </param>
        /// <returns> True if and only if the expression is a column from this table </returns>
        private bool isLocalColumn(EvdeFen.Sql.SqlExpression expr) {
            // Only general columns can be local.
            if (!(expr is EvdeFen.Sql.SqlGeneralColumn)) {
                return false;
            }

            EvdeFen.Sql.SqlGeneralColumn col = (EvdeFen.Sql.SqlGeneralColumn)expr;
            // A column that names a table is rejected when the z check on this table's alias holds
            // and the two aliases differ under StringHelper.IsKeyMatch; an unqualified column
            // skips this test and is matched by name alone.
            if (col.GetTable() != null && SqlTableParser.z(table.GetAlias()) && !StringHelper.IsKeyMatch(col.GetTable().GetAlias(), table.GetAlias())) {
                return false;
            }

            // The column name is compared with each select column's alias, not its own name,
            // because the outer query refers to nested columns by alias.
            using (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> iterator = table.GetQuery().GetColumns().GetEnumerator()) {
                while (iterator.MoveNext()) {
                    EvdeFen.Sql.SqlColumn column = iterator.Current;
                    if (StringHelper.IsKeyMatch(col.GetColumnName(), column.GetAlias())) {
                        return true;
                    }
                }
            }

            return false;
        }
        /// <summary>
        /// Returns a qualified version of the given column
        /// </summary>
        /// <param name="col"> The column to qualify </param>
        /// <param name="node"> The full SqlExpression </param>
        /// <returns> A qualified version of the given column </returns>
        private EvdeFen.Sql.SqlExpression qualifyColumn(EvdeFen.Sql.SqlGeneralColumn col, EvdeFen.Sql.SqlExpression node) {
            // Takes the first nested select column whose alias matches the referenced name; with
            // no match the column is returned unchanged.
            EvdeFen.Sql.SqlColumn orig = null;
            EvdeFen.Sql.SqlQueryStatement query = table.GetQuery();
            using (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> iterator = query.GetColumns().GetEnumerator()) {
                while (iterator.MoveNext()) {
                    EvdeFen.Sql.SqlColumn column = iterator.Current;
                    if (StringHelper.IsKeyMatch(col.GetColumnName(), column.GetAlias())) {
                        orig = column;
                        break;
                    }
                }
            }

            if (null == orig) {
                return col;
            }
            // The matched definition is rewritten through a ColumnAliasQualifier on the same table
            // before it is placed in the outer query.
            EvdeFen.Sql.SqlColumn subbed = (EvdeFen.Sql.SqlColumn)NormalizationHelper.RewriteExpression(orig, null, new ColumnAliasQualifier(table));
            EvdeFen.Sql.SqlTable newTable;
            // With joins or CROSS APPLY in the nested query, the matched column's own table is
            // kept; otherwise the outer reference's alias is kept but catalog, schema and name
            // come from the nested query's FROM table. Example: t.x over (SELECT a AS x FROM
            // s.tbl) t yields a table built from s.tbl with alias t.
            if (query.GetJoins().Size() > 0 || query.IsCrossApply()) {
                newTable = orig.GetTable();
            } else {
                newTable = col.GetTable();
                // An unqualified outer reference stays unqualified.
                if (newTable != null) {
                    EvdeFen.Sql.SqlTable qAlias = query.GetTable();
                    newTable = EvdeFen.Sql.SqlTable.CreateBuilder(qAlias.GetCatalog(), qAlias.GetSchema(), qAlias.GetName()).SetAlias(newTable.GetAlias()).Build();
                }
            }
            // A column inside a larger expression (node not null) gets no alias; a top-level
            // column keeps the alias of the outer reference.
            string alias = node != null ? null : col.GetAlias();
            return new ColumnRebuilder().SetColumn(subbed).SetTable(newTable).SetAlias(alias).BuildColumn();
        }
    }

    /// <summary>
    /// Qualifies columns with the alias of the nested table
    /// </summary>
    internal sealed class  ColumnAliasQualifier : ColumnAliasMapBase {
        /// <summary> The table being qualified </summary>
        private readonly EvdeFen.Sql.SqlTable table;
        /// <summary>
        /// Created on first use in Rewrite and reused for later formula columns of the same table.
        /// </summary>
        private TableColumnQualifier columnQualifier = null;
        /// <param name="table"> The table being qualified </param>
        public ColumnAliasQualifier(EvdeFen.Sql.SqlTable table) {
            this.table = table;
        }
        /// <summary>
        /// Only general columns qualify, and a wildcard whose parent node is a COUNT formula is
        /// refused explicitly, so COUNT(*) is left as written.
        /// </summary>
        public bool CanRewrite(EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression node) {
            return !((left is EvdeFen.Sql.SqlWildcardColumn) && (node is EvdeFen.Sql.SqlFormulaColumn) && StringHelper.IsKeyMatch("COUNT", ((EvdeFen.Sql.SqlFormulaColumn)node).GetColumnName())) && (left is EvdeFen.Sql.SqlGeneralColumn);
        }
        public EvdeFen.Sql.SqlExpression Rewrite(EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression node) {
            // With joins or CROSS APPLY in the nested query no qualification is done.
            if (table.GetQuery().GetJoins().Size() > 0 || table.GetQuery().IsCrossApply())
            {
                return left;
            } else {
                EvdeFen.Sql.SqlGeneralColumn col = (EvdeFen.Sql.SqlGeneralColumn)left;
                string qAlias = table.GetAlias();
                // Inside a larger expression the column is simply qualified with the table's
                // alias.
                if (node != null) {
                    return new ColumnRebuilder().SetColumn(col).SetTable(EvdeFen.Sql.SqlTable.CreateBuilder(qAlias).Build()).BuildColumn();
                } else {
                    // At top level the column's alias is looked up among the nested select
                    // columns' aliases, and the first match decides the result.
                    using (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> iterator = table.GetQuery().GetColumns().GetEnumerator()) {
                        while (iterator.MoveNext()) {
                            EvdeFen.Sql.SqlColumn column = iterator.Current;
                            if (StringHelper.IsKeyMatch(col.GetAlias(), column.GetAlias())) {
                                // A formula column is rewritten through TableColumnQualifier,
                                // which substitutes the nested definition; a plain column is
                                // rebuilt from the nested column and qualified with the alias.
                                if (column is EvdeFen.Sql.SqlFormulaColumn) {
                                    if (columnQualifier == null) {
                                        columnQualifier = new TableColumnQualifier(table);
                                    }

                                    return NormalizationHelper.RewriteExpression(col, node, columnQualifier);
                                }
                                else {
                                    return new ColumnRebuilder().SetColumn(column).SetTable(EvdeFen.Sql.SqlTable.CreateBuilder(qAlias).Build()).BuildColumn();
                                }
                            }
                        }
                    }

                    // No alias matched: qualify the original column with the table's alias.
                    return new ColumnRebuilder().SetColumn(col).SetTable(EvdeFen.Sql.SqlTable.CreateBuilder(qAlias).Build()).BuildColumn();
                }
            }
        }
    }


    /// <summary>
    /// Runs a handler on every nested statement of a statement
    /// </summary>
    internal sealed class  MetadataModifier : EvdeFen.Sql.SqlModifier {
        /// <summary>
        /// Handler run on each nested statement; the owning handlers pass themselves.
        /// </summary>
        private readonly HandlerBase prep;
        /// <summary>
        /// Receives exceptions caught by ModifySafely.
        /// </summary>
        private readonly ItemCollection<System.Exception> modifierExceptions;

        private readonly EvdeFen.Sql.IDataMetadata metadata;
        /// <summary>
        /// Scope of the statement most recently entered; each nested statement replaces it with a
        /// child of the current value.
        /// </summary>
        private CommonTableScope scope;
        /// <summary> Whether or not this is the first thing being modified or it is nested </summary>
        private bool first = true;
        public MetadataModifier(HandlerBase prep, ItemCollection<System.Exception> modifierExceptions, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope table) {
            this.prep = prep;
            this.modifierExceptions = modifierExceptions;
            this.metadata = metadata;
            this.scope = table;
        }
        /// <summary>
        /// Starts modifying the statement
        /// </summary>
        /// <param name="statement"> The statement to modify </param>
        public void ModifySafely(EvdeFen.Sql.SqlStatement statement) {
            // Exceptions from the walk, including those thrown by prep.Handle on nested
            // statements, are collected instead of propagating.
            try {
                Modify(statement);
            } catch (System.Exception ex) {
                modifierExceptions.Add(ex);
            }
        }
        protected override EvdeFen.Sql.SqlColumn Visit(EvdeFen.Sql.SqlColumn column) {
            // Scalar subqueries in the select list are walked as statements, so their queries also
            // reach prep.
            if (column is EvdeFen.Sql.SqlSubQueryColumn) {
                EvdeFen.Sql.SqlQueryStatement statement = ((EvdeFen.Sql.SqlSubQueryExpression)column.GetExpr()).GetQuery();
                // This class's Modify returns false, so the existing column object is returned;
                // handlers change the subquery through its setters.
                if (Modify(statement)) {
                    return new EvdeFen.Sql.SqlSubQueryColumn(column.GetAlias(), column.HasAlias(), new EvdeFen.Sql.SqlSubQueryExpression(statement));
                }
                else {
                    return column;
                }
            }
            else {
                return base.Visit(column);
            }
        }
        protected override bool Modify(EvdeFen.Sql.SqlStatement stmt) {
            // The first call is the statement the owning handler is already processing, so only
            // later calls, for nested statements, get a child scope and a run of prep.
            if (first) {
                first = false;
            }
            else {
                scope = CommonTableScope.CreateChild(scope, stmt);
                prep.Handle(stmt, metadata, scope);
            }

            // The base walk then visits the statement's parts and reaches deeper nested statements
            // through this override.
            base.Modify(stmt);
            return false;
        }


    }

    /// <summary>
    /// Resolves the catalog and schema of the tables in a statement from the metadata
    /// </summary>
    internal class  TableResolver : StatementHandler {
        /// <summary>
        /// Lowercased CTE names, read from the WITH clause of the first statement passed to Handle
        /// and reused for every later call, nested ones included.
        /// </summary>
        System.Collections.Generic.HashSet<string> cte = null;
        public TableResolver(StatementHandler delegate_, ItemCollection<System.Exception> modifierExceptions) : base(delegate_, modifierExceptions) {}
        /// <summary>
        /// A union is split and each side handled. A select first has its nested statements handled
        /// through MetadataModifier, then its FROM table and join chain resolved.
        /// SqlXsertStatement, update and delete statements get their target resolved and their
        /// embedded select handled.
        /// </summary>
        public override void Handle(EvdeFen.Sql.SqlStatement stmt, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope table) {
            if (cte == null) cte = GetCTENames(stmt.GetWithClause());
            if (stmt is EvdeFen.Sql.SqlQueryStatement)
            {
                if (stmt is EvdeFen.Sql.SqlSelectUnionStatement)
                {
                    Handle(((EvdeFen.Sql.SqlSelectUnionStatement)stmt).GetLeft(), metadata, table);
                    Handle(((EvdeFen.Sql.SqlSelectUnionStatement)stmt).GetRight(), metadata, table);
                }
                else
                {
                    EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)stmt;
                    // Nested statements are processed before this select's own tables, each with a
                    // child scope; their errors land in Errors.
                    MetadataModifier science = new MetadataModifier(this, this.Errors, metadata, table);
                    science.ModifySafely(stmt);
                    // Without metadata nested statements are still walked, but nothing is resolved
                    // here.
                    if (metadata == null) {
                        return;
                    }

                    EvdeFen.Sql.SqlTable from = select.GetTable();
                    if (from == null) {
                        return;
                    }
                    // Table-valued function sources are not looked up.
                    if (from.IsFunctionValueTable()) {
                        return;
                    }

                    // Each table in the join chain is resolved in turn; a changed joined table
                    // replaces its join with one of the same type, condition and flags. The walk
                    // continues from the resolved table's join, which carries the rest of the
                    // chain.
                    from = this.ResolveTable(from, metadata);
                    EvdeFen.Sql.SqlJoin join = from.GetJoin();
                    while (join != null) {
                        EvdeFen.Sql.SqlTable joinTable = this.ResolveTable(join.GetTable(), metadata);
                        if (joinTable != join.GetTable()) {
                            from = NormalizationHelper.ReplaceJoin(from, join, new EvdeFen.Sql.SqlJoin(join.GetJoinType(), joinTable, join.GetCondition(), join.IsEach(), join.HasOuter()));
                        }

                        join = joinTable.GetJoin();
                    }

                    // The chain is stored back even when nothing changed.
                    select.SetTable(from);
                }
            }
            else if (((stmt is EvdeFen.Sql.SqlXsertStatement) || (stmt is EvdeFen.Sql.SqlUpdateStatement)) || (stmt is EvdeFen.Sql.SqlDeleteStatement)) {
                // The target is resolved only when metadata exists, but the embedded select is
                // handled either way.
                if (metadata != null) {
                    stmt.SetTable(this.ResolveTable(stmt.GetTable(), metadata));
                }
                EvdeFen.Sql.SqlQueryStatement query;
                if (stmt is EvdeFen.Sql.SqlXsertStatement) {
                    query = ((EvdeFen.Sql.SqlXsertStatement)stmt).GetSelect();
                } else if (stmt is EvdeFen.Sql.SqlUpdateStatement) {
                    query = ((EvdeFen.Sql.SqlUpdateStatement)stmt).GetSelect();
                } else {
                    query = ((EvdeFen.Sql.SqlDeleteStatement)stmt).GetSelect();
                }
                if (query != null)
                {
                    Handle(query, metadata, table);
                }
            }
        }

        /// <summary>
        /// Handles three cases: nested join, plain table, and nested query, which is returned
        /// unchanged.
        /// </summary>
        private EvdeFen.Sql.SqlTable ResolveTable(EvdeFen.Sql.SqlTable sqlTable, EvdeFen.Sql.IDataMetadata metadata) {
            if (sqlTable.IsNestedJoinTable()) {
                // A parenthesised join is wrapped in a temporary select with an empty column list
                // and its own root scope, so Handle resolves every table inside it.
                EvdeFen.Sql.SqlSelectStatement select = new EvdeFen.Sql.SqlSelectStatement((Dialect)null);
                select.SetTable(sqlTable.GetNestedJoin());
                select.SetColumns(new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>());
                Handle(select, metadata, CommonTableScope.Create(select));
                // Only when Handle replaced the select's table is the nested-join table rebuilt;
                // it keeps name, alias and outer join and drops catalog, schema, query and
                // table-valued function.
                if (sqlTable.GetNestedJoin() != select.GetTable()) {
                    sqlTable = EvdeFen.Sql.SqlTable.CreateBuilder((string)null, (string)null, sqlTable.GetName()).SetAlias(sqlTable.GetAlias()).SetJoin(sqlTable.GetJoin()).SetNestedJoin(select.GetTable()).SetQuery(null).SetTableValueFunction(null).Build();
                }

                return sqlTable;
            } else if (!sqlTable.IsNestedQueryTable())
            {
                bool isCTE = IsCTETable(sqlTable);
                // CTE references and tables with both catalog and schema are left alone; a table
                // with only one of them is still looked up. Example: with WITH recent AS (...),
                // FROM Recent matches through lowercase comparison and is not looked up.
                if (isCTE || (sqlTable.GetCatalog() != null && sqlTable.GetSchema() != null))
                {
                    return sqlTable;
                }

                // No metadata match leaves the table unchanged.
                EvdeFen.Sql.TableInfo metaTable = FindTableInfo(sqlTable, metadata);
                if (metaTable != null)
                {
                    // Only catalog and schema are set on a builder that starts from the existing
                    // table.
                    sqlTable = new EvdeFen.Sql.SqlTable.Builder(sqlTable).SetCatalog(metaTable.GetCatalogName()).SetSchema(metaTable.GetSchemaName()).Build();
                }
                return sqlTable;
            }
            else {
                return sqlTable;
            }
        }

        /// <summary>
        /// Tables are tried before views, so an ambiguous table match throws before any view
        /// lookup, and views are consulted only when no single table matched.
        /// </summary>
        private static EvdeFen.Sql.TableInfo FindTableInfo(EvdeFen.Sql.SqlTable sqlTable, EvdeFen.Sql.IDataMetadata metadata) {
            EvdeFen.Sql.TableInfo[] matcheTableInfos = metadata.GetTableMetadata(sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName());
            EvdeFen.Sql.TableInfo metaTable = FindSingleMatch(sqlTable, matcheTableInfos);
            if (metaTable != null) {
                return metaTable;
            }

            EvdeFen.Sql.TableInfo[] matchedViewInfos = metadata.GetViewMetadata(sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName());
            return FindSingleMatch(sqlTable, matchedViewInfos);
        }

        /// <summary>
        /// More than one candidate throws an ambiguity error naming the table's full name; one
        /// candidate is returned; null or empty gives null. Under MetadataModifier the throw is
        /// collected in Errors; from the top-level select or target table it leaves Handle.
        /// </summary>
        private static EvdeFen.Sql.TableInfo FindSingleMatch(EvdeFen.Sql.SqlTable sqlTable, EvdeFen.Sql.TableInfo[] infos) {
            if (infos != null && infos.Length > 1) {
                EvdeFen.Sql.ErrorRecord.Builder builder = new EvdeFen.Sql.ErrorRecord.Builder().WithCode(0).WithSource(EvdeFen.Sql.ErrorSource.SQL);
                throw DriverErrors.CreateFromRecord(builder.WithMessage("Table '{0}' is ambiguous.", new object[] { sqlTable.GetFullName() }).WithProperty("exception.code", "Table Ambiguous Exception").Build());
            }

            if (infos != null && infos.Length == 1) {
                return infos[0];
            }

            return null;
        }

        /// <summary>
        /// Names are lowercased so IsCTETable can match without regard to case; a null WITH clause
        /// gives an empty set.
        /// </summary>
        private System.Collections.Generic.HashSet<string> GetCTENames(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> withClause) {
            System.Collections.Generic.HashSet<string> ret = new System.Collections.Generic.HashSet<string>();
            if (withClause != null) {
                for (int i = 0; i < withClause.Size(); i++) {
                    EvdeFen.Sql.SqlCommonTableExpression cte = withClause.Get(i);
                    ret.Add(cte.GetName().ToLower());
                }
            }
            return ret;
        }

        private bool IsCTETable(EvdeFen.Sql.SqlTable t) {
            // Only simple tables without catalog or schema count as CTE references; cte must
            // already have been set by Handle.
            return EvdeFen.Sql.SqlUtilities.IsSimpleTable(t) && t.GetCatalog() == null && t.GetSchema() == null && cte.Contains(t.GetName().ToLower());
        }
    }

    /// <summary>
    /// Under the OffsetNormalizer option, runs OffsetFormulaModifier, given the connection, over
    /// the statement wrapped in a SqlParser, and collects any exception in Errors.
    /// </summary>
    internal sealed class  ConnectionNormalizer : NormalizationStep {
        private EvdeFen.Sql.IDataConnection connection;
        public ConnectionNormalizer(EvdeFen.Sql.IDataMetadata metadata, EvdeFen.Sql.IDataConnection connection, ItemCollection<System.Exception> modifierExceptions) : base(EvdeFen.Sql.NormalizationOptions.OffsetNormalizer, metadata, modifierExceptions) {
            this.connection = connection;
        }

        public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope table) {
            try {
                new OffsetFormulaModifier(connection).Modify(new EvdeFen.Sql.SqlParser(statement));
            } catch (System.Exception ex) {
                Errors.Add(ex);
            }
        }
        /// <summary>
        /// Applies only when IsSelectWithColumnsAndTable accepts the statement.
        /// </summary>
        protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }


    /// <summary>
    /// Under the OperationExpression option, runs NegationModifier over query and update
    /// statements; failures are collected, not thrown.
    /// </summary>
    internal sealed class  OperationExpressionNormalizer : NormalizationStep {
        public OperationExpressionNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> modifierExceptions) : base(EvdeFen.Sql.NormalizationOptions.OperationExpression, metadata, modifierExceptions) { }

        public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope table) {
            try {
                new NegationModifier().Modify(new EvdeFen.Sql.SqlParser(statement));
            } catch (System.Exception ex) {
                Errors.Add(ex);
            }
        }

        protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement) {
            return statement is EvdeFen.Sql.SqlQueryStatement || statement is EvdeFen.Sql.SqlUpdateStatement;
        }
    }

    /// <summary>
    /// Removes WHERE conditions of the form col IN (SELECT col FROM T) when T is the statement's
    /// own table. Example: FROM t WHERE a &gt; 1 AND id IN (SELECT id FROM t) becomes WHERE a &gt;
    /// 1.
    /// </summary>
    internal sealed class CriteriaSimplifier : StatementHandler {
        public CriteriaSimplifier(StatementHandler delegate_, ItemCollection<System.Exception> modifierExceptions) : base(delegate_, modifierExceptions) { }
        public override void Handle(EvdeFen.Sql.SqlStatement stmt, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope table) {
            EvdeFen.Sql.SqlConditionNode criteria = stmt.GetCriteria();
            EvdeFen.Sql.SqlConditionNode newCriteria = remove(criteria, stmt.GetTable());
            // Criteria are replaced only when remove returned a different reference, including
            // null when every condition was removed.
            if (newCriteria != criteria) {
                stmt.SetCriteria(newCriteria);
            }
        }
        /// <summary>
        /// Recurses only through AND nodes; an OR node or any other condition is kept whole even if
        /// it contains a matching IN.
        /// </summary>
        private EvdeFen.Sql.SqlConditionNode remove(EvdeFen.Sql.SqlConditionNode n, EvdeFen.Sql.SqlTable sqlTable) {
            if (n is EvdeFen.Sql.SqlCondition) {
                EvdeFen.Sql.SqlCondition condition = (EvdeFen.Sql.SqlCondition)n;
                if (condition.GetLogicOp() == EvdeFen.Sql.SqlLogicalOperator.And) {
                    EvdeFen.Sql.SqlExpression left = condition.GetLeft();
                    EvdeFen.Sql.SqlExpression right = condition.GetRight();
                    EvdeFen.Sql.SqlExpression newLeft = left;
                    EvdeFen.Sql.SqlExpression newRight = right;
                    if (left is EvdeFen.Sql.SqlConditionNode) {
                        newLeft = remove((EvdeFen.Sql.SqlConditionNode)left, sqlTable);
                    }

                    if (right is EvdeFen.Sql.SqlConditionNode) {
                        newRight = remove((EvdeFen.Sql.SqlConditionNode)right, sqlTable);
                    }

                    bool change = false;
                    if (newLeft != left) {
                        change = true;
                    }

                    if (newRight != right) {
                        change = true;
                    }

                    // When one side disappears the other takes the AND's place; when both do, null
                    // removes the whole node. An unchanged AND keeps its original object.
                    if (change) {
                        if (newLeft == null && newRight == null) {
                            return null;
                        }

                        if (newLeft == null) {
                            return (EvdeFen.Sql.SqlConditionNode)newRight;
                        }

                        if (newRight == null) {
                            return (EvdeFen.Sql.SqlConditionNode)newLeft;
                        }

                        return new EvdeFen.Sql.SqlCondition(newLeft, condition.GetLogicOp(), newRight);
                    }
                }
            }
            else if (n is EvdeFen.Sql.SqlCriteria && doesMatchExists((EvdeFen.Sql.SqlCriteria)n, sqlTable)) {
                return null;
            }

            return n;
        }
        /// <summary>
        /// Requires an IN whose right side is a subquery with no criteria, no joins, no positive
        /// limit or offset, exactly one select column whose name matches the left column, and a
        /// FROM table equal to the statement's table.
        /// </summary>
        private bool doesMatchExists(EvdeFen.Sql.SqlCriteria n, EvdeFen.Sql.SqlTable base_) {
            if (n != null && n.GetOperator() == EvdeFen.Sql.ComparisonType.IN) {
                if (n.GetLeft() is EvdeFen.Sql.SqlGeneralColumn && n.GetRight() is EvdeFen.Sql.SqlSubQueryExpression) {
                    EvdeFen.Sql.SqlGeneralColumn gc = (EvdeFen.Sql.SqlGeneralColumn)n.GetLeft();
                    EvdeFen.Sql.SqlSubQueryExpression sub = (EvdeFen.Sql.SqlSubQueryExpression)n.GetRight();
                    EvdeFen.Sql.SqlQueryStatement q = sub.GetQuery();
                    if (q.GetCriteria() != null) {
                        return false;
                    }

                    if (q.GetJoins() != null && q.GetJoins().Size() > 0) {
                        return false;
                    }

                    if (q.GetLimit() > 0) {
                        return false;
                    }

                    if (q.GetOffset() > 0) {
                        return false;
                    }

                    EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> cols = q.GetColumns();
                    if (cols == null || cols.Size() != 1) {
                        return false;
                    }

                    if (!StringHelper.IsKeyMatch(gc.GetColumnName(), cols.Get(0).GetColumnName())) {
                        return false;
                    }

                    if (doesMatchTable(base_, q.GetTable())) {
                        return true;
                    }
                }
            }

            return false;
        }
        /// <summary>
        /// Tables match on catalog, schema and name under StringHelper.IsKeyMatch; aliases are
        /// ignored, so FROM t AS a matches a subquery over t.
        /// </summary>
        private bool doesMatchTable(EvdeFen.Sql.SqlTable tbl1, EvdeFen.Sql.SqlTable tbl2) {
            if (tbl1 == null || tbl2 == null) {
                return false;
            }

            if (!StringHelper.IsKeyMatch(tbl1.GetCatalog(), tbl2.GetCatalog())) {
                return false;
            }

            if (!StringHelper.IsKeyMatch(tbl1.GetSchema(), tbl2.GetSchema())) {
                return false;
            }

            if (!StringHelper.IsKeyMatch(tbl1.GetName(), tbl2.GetName())) {
                return false;
            }

            return true;
        }
    }



    /// <summary>
    /// For each select, including union branches and nested statements, passes WHERE, HAVING and
    /// every join condition through PredictTrueRewriter.
    /// </summary>
    internal sealed class  JoinCriteriaPromoter : StatementHandler {
        public JoinCriteriaPromoter(StatementHandler delegate_, ItemCollection<System.Exception> modifierExceptions) : base(delegate_, modifierExceptions) { }

        public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope table) {
            if (!(statement is EvdeFen.Sql.SqlQueryStatement)) {
                return;
            }
            if (statement is EvdeFen.Sql.SqlSelectUnionStatement)
            {
                Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetLeft(), metadata, table);
                Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetRight(), metadata, table);
            }
            else
            {
                EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
                // Nested statements are processed first through MetadataModifier, which calls this
                // handler on each with a child scope.
                MetadataModifier science = new MetadataModifier(this, this.Errors, metadata, table);
                science.ModifySafely(select);

                // One rewriter serves WHERE and HAVING; each result is read right after its
                // Rewrite call, before the next call.
                PredictTrueRewriter condition = new PredictTrueRewriter();
                EvdeFen.Sql.SqlConditionNode where = select.GetCriteria();
                if (where != null)
                {
                    condition.Rewrite(where);
                    // The result is stored whether or not Rewrite reported a change.
                    select.SetCriteria((EvdeFen.Sql.SqlConditionNode)condition.GetResult());
                }

                EvdeFen.Sql.SqlConditionNode having = select.GetHavingClause();
                if (having != null)
                {
                    condition.Rewrite(having);
                    select.SetHavingClause((EvdeFen.Sql.SqlConditionNode)condition.GetResult());
                }

                EvdeFen.Sql.SqlTable from = select.GetTable();
                if (from != null && from.GetJoin() != null)
                {
                    // RewriteJoin returns null when nothing in the chain changed, leaving the FROM
                    // table untouched.
                    EvdeFen.Sql.SqlJoin join = this.RewriteJoin(from.GetJoin());
                    if (join != null)
                    {
                        select.SetTable(EvdeFen.Sql.SqlTable.CreateBuilder(from).SetJoin(join).Build());
                    }
                }
            }
        }

        /// <summary>
        /// The rest of the chain is rewritten first, then this join's condition; a new join is
        /// built when either changed, and null means neither did. Example: in A JOIN B ON c1 JOIN C
        /// ON c2 where only c2 changes, the join to C is rebuilt, B is rebuilt with it, and the
        /// join to B is rebuilt keeping c1.
        /// </summary>
        private EvdeFen.Sql.SqlJoin RewriteJoin(EvdeFen.Sql.SqlJoin join) {
            if (join != null) {
                EvdeFen.Sql.SqlTable joinTable = join.GetTable();
                bool changed = false;
                if (joinTable != null && joinTable.GetJoin() != null) {
                    EvdeFen.Sql.SqlJoin newJoin = this.RewriteJoin(joinTable.GetJoin());
                    if (newJoin != null) {
                        changed = true;
                        joinTable = EvdeFen.Sql.SqlTable.CreateBuilder(joinTable).SetJoin(newJoin).Build();
                    }
                }

                bool conditionChanged = false;
                PredictTrueRewriter converter = null;
                if (join.GetCondition() != null) {
                    converter = new PredictTrueRewriter();
                    EvdeFen.Sql.SqlConditionNode condition = join.GetCondition();
                    // Rewrite's return value reports whether the condition changed; GetResult is
                    // read only in that case.
                    conditionChanged = converter.Rewrite(condition);
                }

                if (conditionChanged) {
                    return new EvdeFen.Sql.SqlJoin(join.GetJoinType(), joinTable, (EvdeFen.Sql.SqlConditionNode)converter.GetResult(), join.IsEach(), join.HasOuter());
                }

                if (changed) {
                    return new EvdeFen.Sql.SqlJoin(join.GetJoinType(), joinTable, join.GetCondition(), join.IsEach(), join.HasOuter());
                }
            }

            return null;
        }
    }

    /// <summary>
    /// Under the PredictTrue option, runs a JoinCriteriaPromoter with no delegate over statements
    /// accepted by IsSelectWithColumnsAndTable; its errors go to this step's Errors.
    /// </summary>
    internal sealed class  PredictTrueNormalizer : NormalizationStep {
        public PredictTrueNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> modifierExceptions) : base(EvdeFen.Sql.NormalizationOptions.PredictTrue, metadata, modifierExceptions) { }

        public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope table) {
            JoinCriteriaPromoter prep = new JoinCriteriaPromoter((StatementHandler)null, Errors);
            prep.Process(statement, Metadata, table);
        }

        protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement) {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }

}
