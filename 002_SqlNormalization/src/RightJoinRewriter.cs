/*
 * Turns each RIGHT JOIN in a SELECT's FROM list into an equivalent LEFT JOIN by swapping the two
 * sides. Handle recurses through unions and runs MetadataModifier.ModifySafely. Each FROM item
 * that ContainsRightJoin reports is first reshaped into left-deep nesting by FlattenJoins and then
 * has its sides swapped by ConvertRightJoin. The table list is set back on the select only if at
 * least one item changed, and tables are rebuilt through builders rather than edited in place.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// A RIGHT JOIN B → B LEFT JOIN A
    /// </summary>
    internal sealed class RightJoinRewriter : StatementHandler {
        public RightJoinRewriter(StatementHandler next, ItemCollection<System.Exception> errors) : base(next, errors) {
        }

        public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope) {
            // Non-query statements are ignored; the two sides of a union are handled one after the
            // other.
            if (!(statement is SqlQueryStatement)) {
                return;
            }
            if (statement is SqlSelectUnionStatement) {
                this.Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
                this.Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
                return;
            }
            SqlSelectStatement select = (SqlSelectStatement)statement;
            MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
            modifier.ModifySafely(select);
            SqlCollection<SqlTable> tables = select.GetTables();
            bool changed = false;
            for (int index = 0; index < tables.Size(); index++) {
                SqlTable table = tables.Get(index);
                // Items without any RIGHT JOIN keep their original object and structure.
                if (!ContainsRightJoin(table)) {
                    continue;
                }
                changed = true;
                // Flattening comes first because ConvertRightJoin looks at one join per level, and
                // FlattenJoins leaves each right-hand table without a join of its own.
                SqlTable flattened = FlattenJoins(table);
                SqlTable converted = ConvertRightJoin(flattened);
                tables.Set(index, converted);
            }
            if (changed) {
                select.SetTables(tables);
            }
        }

        /// <summary>
        /// 結合を再帰的に左深くなるように順序入れ替え
        /// </summary>
        /// <param name="table">SqlTable</param>
        /// <returns>SqlTable</returns>
        private static SqlTable FlattenJoins(SqlTable table) {
            // A table without a join needs no reshaping and is returned as is; null passes
            // through.
            if (table == null || table.GetJoin() == null) {
                return table;
            }
            SqlTable result;
            // The starting left side depends on the table kind: a nested join contributes its
            // inner tree, while a nested query or plain table is rebuilt from its name parts,
            // query and alias without the join.
            if (table.IsNestedJoinTable()) {
                result = table.GetNestedJoin();
            } else if (table.IsNestedQueryTable()) {
                result = EvdeFen.Sql.SqlTable.CreateNestedQueryBuilder(table.GetQuery()).SetAlias(table.GetAlias()).Build();
            } else {
                result = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).Build();
            }
            SqlJoin join = table.GetJoin();
            // Walks the join chain. For A JOIN B JOIN C, where A holds a join to B and B a join to
            // C, the first pass gives A JOIN B; at C the result already has a join, so it is
            // wrapped as a nested join and becomes (A JOIN B) JOIN C.
            do {
                SqlTable joined = join.GetTable();
                // The joined table is copied with its join removed, keeping nested join, query,
                // table-valued function, cross apply and pivot, so it can serve as a plain
                // right-hand side.
                SqlTable detached = EvdeFen.Sql.SqlTable.CreateBuilder(joined.GetCatalog(), joined.GetSchema(), joined.GetName()).SetAlias(joined.GetAlias()).SetJoin(null).SetNestedJoin(joined.GetNestedJoin()).SetQuery(joined.GetQuery()).SetTableValueFunction(joined.GetTableValueFunction()).SetCrossApply(joined.GetCrossApply()).SetPivot(joined.GetPivot()).Build();
                if (result.HasJoin()) {
                    result = EvdeFen.Sql.SqlTable.CreateNestedJoinBuilder(result).Build();
                }
                // Join type, outer flag, each flag and condition come from the current SqlJoin, so
                // each original join keeps its own settings.
                result = NormalizationHelper.AppendJoin(result, detached, join.GetJoinType(), join.HasOuter(), join.IsEach(), join.GetCondition());
                // The next join hangs off the joined table, not off the accumulated result.
                join = joined.GetJoin();
            } while (join != null);
            return result;
        }

        /// <summary>
        /// RIGHT JOINを持つかの検査
        /// </summary>
        /// <param name="table">SqlTable</param>
        /// <returns>RIGHT JOINを持つ場合 true</returns>
        private static bool ContainsRightJoin(SqlTable table) {
            // Depth-first search that stops at the first RIGHT join: a table's nested join is
            // searched before its own join, and a non-RIGHT join continues into the joined table.
            // A null table gives false.
            bool found = false;
            if (table != null) {
                if (table.IsNestedJoinTable()) {
                    found = ContainsRightJoin(table.GetNestedJoin());
                }
                if (found == false && table.HasJoin()) {
                    SqlJoin join = table.GetJoin();
                    if (EvdeFen.Sql.JoinType.RIGHT == join.GetJoinType()) {
                        found = true;
                    } else {
                        found = ContainsRightJoin(join.GetTable());
                    }
                }
            }
            return found;
        }

        /// <summary>
        /// RIGHT JOINを左結合に変換
        /// </summary>
        /// <param name="table">SqlTable</param>
        /// <returns>SqlTable</returns>
        private static SqlTable ConvertRightJoin(SqlTable table) {
            // Tables with neither a join nor a nested join, and null, are returned unchanged.
            if (table == null || (!table.HasJoin() && !table.IsNestedJoinTable())) {
                return table;
            }
            // The nested tree is converted first, and the outer table is rebuilt only when that
            // returned a different object, so a new reference signals a change.
            if (table.IsNestedJoinTable()) {
                SqlTable nested = table.GetNestedJoin();
                SqlTable convertedNested = ConvertRightJoin(nested);
                if (nested != convertedNested) {
                    table = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(convertedNested).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
                }
            }
            if (table.GetJoin() != null) {
                SqlJoin join = table.GetJoin();
                // For A RIGHT JOIN B ON c the result is B LEFT JOIN A ON c: the right table
                // becomes the new left, and the current table without its join becomes the new
                // right.
                if (EvdeFen.Sql.JoinType.RIGHT == join.GetJoinType()) {
                    SqlTable rightTable = join.GetTable();
                    // A nested right-hand side is converted before it moves to the left.
                    if (rightTable.IsNestedJoinTable()) {
                        rightTable = ConvertRightJoin(rightTable);
                    }
                    SqlTable newLeft = rightTable;
                    SqlTable newRight;
                    // The new right is rebuilt by kind: a nested join is wrapped again, a nested
                    // query keeps its name, query and alias, a table-valued function keeps its
                    // function, and a plain table is copied with its join cleared.
                    if (table.IsNestedJoinTable()) {
                        SqlTable nested = table.GetNestedJoin();
                        newRight = EvdeFen.Sql.SqlTable.CreateNestedJoinBuilder(nested).Build();
                    } else if (table.IsNestedQueryTable()) {
                        newRight = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetName()).SetQuery(table.GetQuery()).SetAlias(table.GetAlias()).Build();
                    } else if (table.IsFunctionValueTable()) {
                        SqlTableValues tableValues = table.GetTableValueFunction();
                        newRight = EvdeFen.Sql.SqlTable.CreateBuilder(tableValues.GetName()).SetTableValueFunction(tableValues).Build();
                    } else {
                        newRight = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(null).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
                    }
                    // Condition, each flag and outer flag carry over; only the join type becomes
                    // LEFT.
                    join = new SqlJoin(EvdeFen.Sql.JoinType.LEFT, newRight, join.GetCondition(), join.IsEach(), join.HasOuter());
                    // The new left gets the new join in place of any join it had; in FlattenJoins
                    // output a right-hand table has none.
                    table = EvdeFen.Sql.SqlTable.CreateBuilder(newLeft.GetCatalog(), newLeft.GetSchema(), newLeft.GetName()).SetAlias(newLeft.GetAlias()).SetJoin(join).SetNestedJoin(newLeft.GetNestedJoin()).SetQuery(newLeft.GetQuery()).SetTableValueFunction(newLeft.GetTableValueFunction()).SetCrossApply(newLeft.GetCrossApply()).SetPivot(newLeft.GetPivot()).Build();
                } else if (join.GetTable() != null && join.GetTable().IsNestedJoinTable()) {
                    SqlTable rightTable = join.GetTable();
                    SqlTable convertedRight = ConvertRightJoin(rightTable);
                    if (rightTable != convertedRight) {
                        join = new SqlJoin(join.GetJoinType(), convertedRight, join.GetCondition(), join.IsEach(), join.HasOuter());
                        table = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(join).SetNestedJoin(table.GetNestedJoin()).SetQuery(table.GetQuery()).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
                    }
                }
            }
            return table;
        }
    }
}
