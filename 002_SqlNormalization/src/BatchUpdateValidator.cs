/*
 * Decides whether an UPDATE or DELETE may run as a batch, and maps connection options to update
 * flags. CanRunAsBatch first checks connection settings and whether the query evaluator fully
 * supports the statement. Only when neither allows it does it inspect the WHERE clause, where
 * ValidateKeyFilter walks the condition tree and throws unless each comparison it reaches equates
 * a key column with a value. GetUpdateOptionFlags turns cache option strings into a bit mask,
 * which ApplyEmptyValueOption then uses to rewrite null and empty values.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class BatchUpdateValidator {

        /// <summary>
        /// Returns true without looking at the filter when GetBoolSetting or the
        /// AllowNonKeyColumnInWhereClause property is true, or when AllowAdvancedBatch is on and
        /// the evaluator reports Complete CUD support. Otherwise an UPDATE or DELETE must pass
        /// ValidateKeyFilter; a null parser, a null statement or any other statement type also
        /// returns true. Any exception in that step is rethrown wrapped when advanced batch is off,
        /// and turns the result to false when it is on.
        /// </summary>
        public static bool CanRunAsBatch(EvdeFen.Sql.SqlParser a, DataConnection c, int d) {
            bool f = c.GetBoolSetting();
            bool g = c.GetBoolProperty("AllowNonKeyColumnInWhereClause", c.GetDbOptionBool(EvdeFen.Sql.DbOptions.AllowUpdatesWithoutKey, false));
            bool h = c.GetDbOptionBool(EvdeFen.Sql.DbOptions.AllowAdvancedBatch, false);
            EvdeFen.Sql.SqlStatement k;
            EvdeFen.Sql.SqlTable l;
            ColumnCollection m;
            bool p;
            bool q = !f && !g;
            if (!q) {
                p = true;
            } else {
                // Because of short-circuiting, IsCudSupported is only evaluated when
                // AllowAdvancedBatch is true.
                q = !h || !IsCudSupported(a, c, d);
                if (!q) {
                    p = true;
                } else {
                    try {
                        q = a == null;
                        if (!q) {
                            k = a.GetStatement();
                            q = k == null || EvdeFen.Sql.StatementType.UPDATE != a.GetStatementType() && !(EvdeFen.Sql.StatementType.DELETE == a.GetStatementType());
                            if (!q) {
                                l = k.GetTable();
                                // Column metadata of the statement's table is what
                                // ValidateKeyFilter checks names and key status against.
                                m = c.GetColumnSetFiltered(l.GetCatalog(), l.GetSchema(), l.GetName(), true);
                                ValidateKeyFilter(k.GetCriteria(), m);
                            }
                        }
                        p = true;
                    } catch (System.Exception o) {
                        // With advanced batch enabled, a failed key check is not an error; the
                        // caller just gets false.
                        q = h;
                        if (!q) {
                            object[] r = new object[1];
                            r[0] = a != null ? a.GetOriginal() : null;
                            throw DriverExceptionFactory.WrapDriverException(EvdeFen.Sql.ErrorSource.EXECUTION, o, "The query cannot be executed: {0} is not supported.", r);
                        }
                        p = false;
                    }
                }
            }
            return p;
        }

        private static bool IsCudSupported(EvdeFen.Sql.SqlParser a, DataConnection c, int d) {
            // Wraps the parser in an SQLQuery, passing d through StringHelper.nQ. Support counts
            // only when the evaluation is non-null and its result info is Complete.
            EvdeFen.Sql.SQLQuery f = new EvdeFen.Sql.SQLQuery(a, 1, (string)null, StringHelper.nQ(d));
            EvdeFen.Sql.IQueryEvaluationResult g = c.GetQueryEvaluation().CanExecuteCUD(f);
            return g != null && g.GetResultInfo() == EvdeFen.Sql.ResultInfo.Complete;
        }

        public static int GetUpdateOptionFlags(DataConnection a, int c) {
            int d = 0;
            string f = null;
            string g = null;
            int h;
            bool k = !(1 == c);
            if (!k) {
                f = a.GetSecondaryCache().ol();
                g = a.GetPrimaryCache().ol();
            } else {
                k = !(2 == c);
                if (!k) {
                    f = a.GetSecondaryCache().@or();
                    g = a.GetPrimaryCache().@or();
                }
            }
            k = StringHelper.IsNullOrEmpty(f);
            if (!k) {
                k = !f.Equals("IGNOREININSERT");
                if (!k) {
                    d |= 4;
                } else {
                    k = !f.Equals("INSERTASEMPTY");
                    if (!k) {
                        d |= 1;
                    }
                }
            }
            k = StringHelper.IsNullOrEmpty(g);
            if (!k) {
                k = !g.Equals("IGNOREININSERT");
                if (!k) {
                    d |= 8;
                } else {
                    k = !g.Equals("INSERTASNULL");
                    if (!k) {
                        d |= 2;
                    }
                }
            }
            k = StringHelper.IsNullOrEmpty(f);
            if (!k) {
                k = !f.Equals("IGNOREINUPDATE");
                if (!k) {
                    d |= 4;
                } else {
                    k = !f.Equals("UPDATETOEMPTY");
                    if (!k) {
                        d |= 1;
                    }
                }
            }
            k = StringHelper.IsNullOrEmpty(g);
            if (!k) {
                k = !g.Equals("IGNOREINUPDATE");
                if (!k) {
                    d |= 8;
                } else {
                    k = !g.Equals("UPDATETONULL");
                    if (!k) {
                        d |= 2;
                    }
                }
            }
            h = d;
            return h;
        }

        /// <summary>
        /// A null value becomes null when bit 4 is set, "" when bit 1 is set, and NullMarkers.l
        /// otherwise. An empty string becomes null when bit 8 or bit 2 is set, and any other value
        /// is returned unchanged. Example: null with flags 5 returns null, because bit 4 is tested
        /// before bit 1.
        /// </summary>
        public static object ApplyEmptyValueOption(object a, int c) {
            bool f = !(a == null);
            if (!f) {
                f = (c & 4) <= 0;
                if (!f) {
                    return null;
                }
                a = NullMarkers.l;
                f = (c & 1) <= 0;
                if (!f) {
                    a = "";
                }
            } else {
                f = !"".Equals(a);
                if (!f) {
                    f = (c & 8) <= 0;
                    if (!f) {
                        return null;
                    }
                    f = (c & 2) <= 0;
                    if (!f) {
                        a = null;
                    }
                }
            }
            return a;
        }

        /// <summary>
        /// Recursive check of a WHERE tree. And conditions recurse into both sides, while any other
        /// logical operator or node type throws with an empty column name. Each comparison must use
        /// '=' between a column and a value expression, with either on either side. The column must
        /// be in c and be a key, or have extra info under SqlUpdateCommand.c for which
        /// StringHelper.Qc returns true. A null c fails every comparison.
        /// </summary>
        private static void ValidateKeyFilter(EvdeFen.Sql.SqlConditionNode a, ColumnCollection c) {
            bool d, f, g;
            string h;
            EvdeFen.Sql.SqlCriteria k;
            string l;
            EvdeFen.Sql.SqlCondition m;
            bool o = !(a is EvdeFen.Sql.SqlCriteria);
            object[] p;
            if (!o) {
                d = false;
                f = false;
                g = false;
                h = "";
                k = (EvdeFen.Sql.SqlCriteria)a;
                o = !(k.GetOperator() == EvdeFen.Sql.ComparisonType.EQUAL);
                if (!o) {
                    f = true;
                }
                o = !(k.GetLeft() is EvdeFen.Sql.SqlGeneralColumn);
                if (!o) {
                    h = ((EvdeFen.Sql.SqlGeneralColumn)k.GetLeft()).GetColumnName();
                    o = !(k.GetRight() is EvdeFen.Sql.SqlValueExpression);
                    if (!o) {
                        g = true;
                    }
                } else {
                    o = !(k.GetRight() is EvdeFen.Sql.SqlGeneralColumn);
                    if (!o) {
                        h = ((EvdeFen.Sql.SqlGeneralColumn)k.GetRight()).GetColumnName();
                        o = !(k.GetLeft() is EvdeFen.Sql.SqlValueExpression);
                        if (!o) {
                            g = true;
                        }
                    }
                }
                o = c == null || !c.ContainsName(h);
                if (!o) {
                    o = !c.IsKeyOf(h);
                    if (!o) {
                        d = true;
                    } else {
                        l = c.GetExtraInfoByName(h, SqlUpdateCommand.c);
                        o = !StringHelper.Qc(l, false);
                        if (!o) {
                            d = true;
                        }
                    }
                }
                // All three must hold: an accepted column, the '=' operator, and a value on the
                // other side. The message names the column, or shows an empty name when neither
                // side was a column.
                o = !d || !f ? false : g;
                if (!o) {
                    p = new object[1];
                    p[0] = h;
                    throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.EXECUTION, "Unable to execute the batch query. The filter must only compare primary keys with an '='. The column [{0}] is either not a primary key or not compared with an '='.", p);
                }
            } else {
                o = !(a is EvdeFen.Sql.SqlCondition);
                if (!o) {
                    m = (EvdeFen.Sql.SqlCondition)a;
                    o = m.GetLogicOp() == EvdeFen.Sql.SqlLogicalOperator.And;
                    if (!o) {
                        p = new object[1];
                        p[0] = "";
                        throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.EXECUTION, "Unable to execute the batch query. The filter must only compare primary keys with an '='. The column [{0}] is either not a primary key or not compared with an '='.", p);
                    }
                    // Children that are not condition nodes are skipped without any check.
                    o = !(m.GetLeft() is EvdeFen.Sql.SqlConditionNode);
                    if (!o) {
                        ValidateKeyFilter((EvdeFen.Sql.SqlConditionNode)m.GetLeft(), c);
                    }
                    o = !(m.GetRight() is EvdeFen.Sql.SqlConditionNode);
                    if (!o) {
                        ValidateKeyFilter((EvdeFen.Sql.SqlConditionNode)m.GetRight(), c);
                    }
                } else {
                    p = new object[1];
                    p[0] = "";
                    throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.EXECUTION, "Unable to execute the batch query. The filter must only compare primary keys with an '='. The column [{0}] is either not a primary key or not compared with an '='.", p);
                }
            }
        }
    }

}
