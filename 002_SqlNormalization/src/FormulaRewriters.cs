/*
 * Rewrites parsed SQL column formulas and conditions into simpler equivalent forms. A static
 * registry keeps column rewriters, each pairing a Matches test with a Rewrite. NULLIF, COALESCE,
 * IIF and IF are turned into CASE formulas, and STDDEV, STDDEV_POP, VARIANCE and VAR_POP are given
 * other function names. Two SqlModifier visitors work on conditions: one turns LIKE criteria whose
 * pattern has no wildcard into equality or inequality, and the other folds constant parts of AND,
 * OR, NOT and criteria nodes. The visitors mostly return the very node they were given when
 * nothing changed and build new nodes otherwise, so change is detected by reference comparison
 * throughout.
 */
using System;
using System.Linq;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary> Central location for dispatcher formula handlers </summary>
    internal sealed class FormulaRewriters
    {

        /// <summary>
        /// Holds the rewriters in registration order; KeyedRewriters and DefaultRewriters are
        /// filled from it and start with the same entries.
        /// </summary>
        public static ItemCollection<ColumnMapping2> Rewriters;

        public static ItemCollection<ColumnMapping2> DefaultRewriters;

        public static ItemCollection<ColumnMapping2> KeyedRewriters;



        /// <summary>
        /// Runs once before first use of the class, registering nine rewriter instances into
        /// Rewriters and then handing that list to the other two collections.
        /// </summary>
        static FormulaRewriters()
        {
            Rewriters = new ItemCollection<ColumnMapping2>();
            KeyedRewriters = new ItemCollection<ColumnMapping2>();
            DefaultRewriters = new ItemCollection<ColumnMapping2>();

            Rewriters.Add(new NullIfRewriter());
            Rewriters.Add(new CoalesceRewriter());
            Rewriters.Add(new ColumnExpressionChecker());
            Rewriters.Add(new IifRewriter());
            Rewriters.Add(new IfRewriter());
            Rewriters.Add(new StdDevRewriter());
            Rewriters.Add(new StdDevPopRewriter());
            Rewriters.Add(new VarianceRewriter());
            Rewriters.Add(new VarPopRewriter());
            // Placed after all Adds, so the other two collections receive the full set of nine
            // rewriters in the same order.
            KeyedRewriters.AddAll(Rewriters);
            DefaultRewriters.AddAll(Rewriters);
        }

        /// <summary>
        /// A private constructor blocks instances, so the class is reached only through its static
        /// collections.
        /// </summary>
        private FormulaRewriters()
        {
        }

    }



    /// <summary>
    /// Replaces a two-argument NULLIF(a, b) with a CASE formula built only from null tests and an
    /// inequality between a and b.
    /// </summary>
    internal sealed class NullIfRewriter : ColumnMapping2
    {

        /// <summary>
        /// Expects a column for which Matches returned true: it casts to SqlFormulaColumn and reads
        /// parameters 0 and 1. A column whose name is not NULLIF is returned unchanged.
        /// </summary>
        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlFormulaColumn formula;
            SqlCollection<SqlExpression> parameters;
            SqlExpression translation;

            if (!StringHelper.IsKeyMatch("NULLIF", original.GetColumnName()))
            {
                translation = original;
            }
            else
            {
                formula = (SqlFormulaColumn)original;
                parameters = new SqlCollection<SqlExpression>();
                // The leading null fills the first CASE slot, and the entries after it follow the
                // layout used by the other CASE rewrites: condition, result pairs and then a final
                // result.
                parameters.Add(null);
                // For a = x and b = y the list becomes: (x IS NULL AND y IS NULL) then NULL; (x IS
                // NULL OR y IS NULL) then x; x <> y then x; otherwise NULL. The order matters,
                // since each pair is tested only when the earlier ones failed.
                parameters.Add(new SqlCondition(new SqlCriteria(formula.GetParameters().Get(0), ComparisonType.IS, new SqlValueExpression(SqlValue.GetNullValueInstance())), SqlLogicalOperator.And, new SqlCriteria(formula.GetParameters().Get(1), ComparisonType.IS, new SqlValueExpression(SqlValue.GetNullValueInstance()))));
                parameters.Add(new SqlValueExpression(SqlValue.GetNullValueInstance()));
                parameters.Add(new SqlCondition(new SqlCriteria(formula.GetParameters().Get(0), ComparisonType.IS, new SqlValueExpression(SqlValue.GetNullValueInstance())), SqlLogicalOperator.Or, new SqlCriteria(formula.GetParameters().Get(1), ComparisonType.IS, new SqlValueExpression(SqlValue.GetNullValueInstance()))));
                parameters.Add(formula.GetParameters().Get(0));
                parameters.Add(new SqlCriteria(formula.GetParameters().Get(0), ComparisonType.NOT_EQUAL, formula.GetParameters().Get(1)));
                parameters.Add(formula.GetParameters().Get(0));
                parameters.Add(new SqlValueExpression(SqlValue.GetNullValueInstance()));

                // The alias is copied only when the column has one, so an unaliased NULLIF stays
                // unaliased.
                if (original.HasAlias())
                {
                    translation = new SqlFormulaColumn("CASE", formula.GetAlias(), parameters);
                }
                else
                {
                    translation = new SqlFormulaColumn("CASE", parameters);
                }
            }

            return translation;
        }



        public bool Matches(SqlColumn col)
        {
            SqlFormulaColumn formula;
            bool isNullIf;

            if (!(col is SqlFormulaColumn))
            {
                isNullIf = false;
            }
            else
            {
                formula = (SqlFormulaColumn)col;
                // Requires exactly two parameters, so NULLIF calls with any other count are left
                // for other rewriters or left alone.
                isNullIf = StringHelper.IsKeyMatch("NULLIF", formula.GetColumnName()) && 2 == formula.GetParameters().Size();
            }

            return isNullIf;
        }

    }

    /// <summary>
    /// Turns IIF(condition, then, else) into a CASE formula with one condition, result pair and a
    /// final result.
    /// </summary>
    internal sealed class IifRewriter : ColumnMapping2
    {

        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlFormulaColumn formula;
            SqlCollection<SqlExpression> parameters;
            SqlExpression translation;

            if (!StringHelper.IsKeyMatch("IIF", original.GetColumnName()))
            {
                translation = original;
            }
            else
            {
                formula = (SqlFormulaColumn)original;
                parameters = new SqlCollection<SqlExpression>();
                // Example: IIF(c, x, y) becomes the parameter list [null, c, x, y]. Matches
                // guarantees exactly three parameters, so the three Get calls are in range.
                parameters.Add(null);
                parameters.Add(formula.GetParameters().Get(0));
                parameters.Add(formula.GetParameters().Get(1));
                parameters.Add(formula.GetParameters().Get(2));

                if (original.HasAlias())
                {
                    translation = new SqlFormulaColumn("CASE", formula.GetAlias(), parameters);
                }
                else
                {
                    translation = new SqlFormulaColumn("CASE", parameters);
                }
            }

            return translation;
        }



        public bool Matches(SqlColumn col)
        {
            SqlFormulaColumn formula;
            bool isIif;

            if (!(col is SqlFormulaColumn))
            {
                isIif = false;
            }
            else
            {
                formula = (SqlFormulaColumn)col;
                isIif = StringHelper.IsKeyMatch("IIF", formula.GetColumnName()) && 3 == formula.GetParameters().Size();
            }

            return isIif;
        }

    }

    /// <summary>
    /// Turns COALESCE(p0 … pn) into a CASE formula that returns the first operand that is not null.
    /// </summary>
    internal sealed class CoalesceRewriter : ColumnMapping2
    {

        internal static byte[] CoalesceBytes;

        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlCollection<SqlExpression> parameters;
            SqlFormulaColumn formula;
            SqlExpression unit;
            SqlCriteria comp;
            SqlExpression translation;

            if (!StringHelper.IsKeyMatch("COALESCE", original.GetColumnName()))
            {
                translation = original;
            }
            else
            {
                parameters = new SqlCollection<SqlExpression>();
                parameters.Add(null);

                formula = (SqlFormulaColumn)original;

                for (int i = 0; i < formula.GetParameters().Size() - 1; i++)
                {
                    unit = formula.GetParameters().Get(i);
                    comp = new SqlCriteria(unit, ComparisonType.IS_NOT, new SqlValueExpression(SqlValue.GetNullValueInstance()));
                    parameters.Add(comp);
                    parameters.Add(unit);
                }

                // The last operand is added untested, since it is the value when all earlier ones
                // are null, null included.
                parameters.Add(formula.GetParameters().Get(formula.GetParameters().Size() - 1));
                if (formula.HasAlias())
                    translation = new SqlFormulaColumn("CASE", formula.GetAlias(), parameters);
                else
                    translation = new SqlFormulaColumn("CASE", parameters);
            }
            return translation;
        }



        public bool Matches(SqlColumn col)
        {
            SqlFormulaColumn formula;
            bool isCoalesce;

            if (!(col is SqlFormulaColumn))
            {
                isCoalesce = false;
            }
            else
            {
                formula = (SqlFormulaColumn)col;
                // At least two parameters are required. With one parameter the loop would add no
                // pairs, and CASE would hold only that operand.
                isCoalesce = StringHelper.IsKeyMatch("COALESCE", formula.GetColumnName()) && 1 < formula.GetParameters().Size();
            }

            return isCoalesce;
        }

    }

    /// <summary>
    /// Maps IF(...) to CASE by copying every parameter, in order, after a leading null.
    /// </summary>
    internal sealed class IfRewriter : ColumnMapping2
    {

        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlFormulaColumn orig = (SqlFormulaColumn)original;
            SqlCollection<SqlExpression> trans_parm = new SqlCollection<SqlExpression>();

            trans_parm.Add(null);
            foreach (SqlExpression e in orig.GetParameters())
                trans_parm.Add(e);

            // Unlike the NULLIF, IIF and COALESCE rewriters, this passes GetAlias() whether or not
            // HasAlias() is true.
            return new SqlFormulaColumn("CASE", orig.GetAlias(), trans_parm);
        }



        /// <summary>
        /// Matches on the name alone; the parameter count is not checked, so the CASE list receives
        /// as many entries as the call had.
        /// </summary>
        public bool Matches(SqlColumn col)
        {
            return (col is SqlFormulaColumn) && StringHelper.IsKeyMatch("IF", col.GetColumnName());
        }

    }

    /// <summary>
    /// Renames STDDEV to STDEV, keeping every parameter in order and the alias.
    /// </summary>
    internal sealed class StdDevRewriter : ColumnMapping2
    {

        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlFormulaColumn orig = (SqlFormulaColumn)original;
            SqlCollection<SqlExpression> trans_parm = new SqlCollection<SqlExpression>();

            foreach (SqlExpression e in orig.GetParameters())
                trans_parm.Add(e);

            return new SqlFormulaColumn("STDEV", orig.GetAlias(), trans_parm);
        }



        public bool Matches(SqlColumn col)
        {
            return (col is SqlFormulaColumn) && StringHelper.IsKeyMatch("STDDEV", col.GetColumnName());
        }

    }

    /// <summary>
    /// Renames STDDEV_POP to STDEVP, keeping every parameter in order and the alias.
    /// </summary>
    internal sealed class StdDevPopRewriter : ColumnMapping2
    {

        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlFormulaColumn orig = (SqlFormulaColumn)original;
            SqlCollection<SqlExpression> trans_parm = new SqlCollection<SqlExpression>();

            foreach (SqlExpression e in orig.GetParameters())
                trans_parm.Add(e);

            return new SqlFormulaColumn("STDEVP", orig.GetAlias(), trans_parm);
        }



        public bool Matches(SqlColumn col)
        {
            return (col is SqlFormulaColumn) && StringHelper.IsKeyMatch("STDDEV_POP", col.GetColumnName());
        }

    }

    /// <summary>
    /// Renames VARIANCE to VAR, keeping every parameter in order and the alias.
    /// </summary>
    internal sealed class VarianceRewriter : ColumnMapping2
    {

        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlFormulaColumn orig = (SqlFormulaColumn)original;
            SqlCollection<SqlExpression> trans_parm = new SqlCollection<SqlExpression>();

            foreach (SqlExpression e in orig.GetParameters())
                trans_parm.Add(e);

            return new SqlFormulaColumn("VAR", orig.GetAlias(), trans_parm);
        }



        public bool Matches(SqlColumn col)
        {
            return (col is SqlFormulaColumn) && StringHelper.IsKeyMatch("VARIANCE", col.GetColumnName());
        }

    }

    /// <summary>
    /// Renames VAR_POP to VARP, keeping every parameter in order and the alias.
    /// </summary>
    internal sealed class VarPopRewriter : ColumnMapping2
    {

        public SqlExpression Rewrite(SqlColumn original)
        {
            SqlFormulaColumn orig = (SqlFormulaColumn)original;
            SqlCollection<SqlExpression> trans_parm = new SqlCollection<SqlExpression>();

            foreach (SqlExpression e in orig.GetParameters())
                trans_parm.Add(e);

            return new SqlFormulaColumn("VARP", orig.GetAlias(), trans_parm);
        }

        public bool Matches(SqlColumn col)
        {
            return (col is SqlFormulaColumn) && StringHelper.IsKeyMatch("VAR_POP", col.GetColumnName());
        }

    }

    /// <summary>
    /// Visits conditions and replaces a LIKE whose pattern has no wildcard with a plain comparison:
    /// EQUAL normally, and NOT_EQUAL when the LIKE sits directly inside NOT.
    /// </summary>
    internal sealed class LikeToEqualityModifier : SqlModifier
    {

        /// <summary> Override <see cref="SqlModifier.Visit(SqlConditionNode)"/> to handle <see cref="SqlConditionNot"/> </summary>
        protected override SqlConditionNode Visit(SqlConditionNode condition)
        {
            SqlConditionNode result;

            // The SqlConditionInSelect test comes before the SqlCriteria test, so such nodes go to
            // the base visitor even if they would also pass the SqlCriteria check.
            if (condition is SqlConditionNot)
                result = Visit((SqlConditionNot)condition);
            else if (condition is SqlConditionInSelect)
                result = base.Visit(condition);
            else if (condition is SqlCriteria)
                result = Visit((SqlCriteria)condition, ComparisonType.EQUAL);
            else
                result = base.Visit(condition);

            return result;
        }

        /// <summary> Attempt to correct NOT(foo) negations </summary>
        private SqlConditionNode Visit(SqlConditionNot condition)
        {
            // The inner condition is cast to SqlConditionNode, so a NOT must wrap a condition
            // node.
            SqlConditionNode expr = (SqlConditionNode)condition.GetCondition();
            SqlConditionNode retval, visited, result;

            if (expr is SqlCriteria)
            {
                // NOT(x LIKE 'abc') becomes x <> 'abc' and the NOT wrapper is dropped. If the
                // criteria is unchanged (same reference), the original NOT is kept.
                retval = Visit((SqlCriteria)expr, ComparisonType.NOT_EQUAL);
                if (retval != expr)
                    result = retval;
                else
                    result = condition;
            }
            else
            {
                // For any other inner condition, the NOT is rebuilt only when visiting changed the
                // inner node; otherwise the same instance is returned.
                visited = base.Visit(expr);
                if (visited == expr)
                    result = condition;
                else
                    result = new SqlConditionNot(visited);
            }

            return result;
        }

        /// <summary> Handles LIKE / EQUAL to EQUAL / NOT_EQUAL with LIKE wild-card edits </summary>
        private SqlCriteria Visit(SqlCriteria criteria, ComparisonType equality)
        {
            char[] escape;
            string right_value;
            LikeEscapeHelper.LikeWildcardKind wildcard_kind;
            string esc_str;
            SqlCriteria result;

            // Criteria using any operator other than LIKE are returned as they are, whatever the
            // equality requested.
            if (criteria.GetOperator() != ComparisonType.LIKE)
            {
                result = criteria;
            }
            else
            {
                escape = this.GetEscapeChars(criteria.GetEscape());
                // The pattern is read by evaluating the right operand as a string, with "" as the
                // fallback given to GetValueAsString.
                right_value = criteria.GetRight().Evaluate().GetValueAsString("");
                wildcard_kind = LikeEscapeHelper.GetWildcardKind(right_value, escape);
                // Any wildcard kind other than None means the LIKE is a real pattern match, and it
                // is kept.
                if (LikeEscapeHelper.LikeWildcardKind.None != wildcard_kind)
                {
                    result = criteria;
                }
                else
                {
                    // Escapes are removed because the result is an exact comparison. For example,
                    // x LIKE 'abc' whose kind comes back None becomes x = 'abc'. The new criteria
                    // is built without an escape expression.
                    esc_str = LikeEscapeHelper.Unescape(right_value, escape);

                    result = new SqlCriteria(criteria.GetLeft(), equality, this.ReplaceValue(criteria.GetRight(), esc_str));
                }
            }

            return result;
        }

        /// <summary> Update the value of the expression </summary>
        private SqlExpression ReplaceValue(SqlExpression expr, string new_value)
        {
            SqlValueExpression res;
            SqlValue sqlval;
            SqlExpression retval;

            if (!(expr is SqlValueExpression))
            {
                retval = expr;
            }
            else
            {
                res = (SqlValueExpression)expr;
                sqlval = res.Evaluate();
                retval = new SqlValueExpression(res.GetParameterName(), new SqlValue(sqlval.GetValueType(), new_value, sqlval.GetCulture()));
            }

            return retval;
        }

        /// <summary> Attempts to extract the escape char from an unknown expression - uses '\\' on error </summary>
        private char[] GetEscapeChars(SqlExpression expr)
        {
            string esc;
            char[] cescape;

            if (expr == null)
                cescape = new char[] { '\\' };
            else
            {
                try
                {
                    esc = expr.Evaluate().GetValueAsString("");
                    if (esc.Length == 1)
                        cescape = new char[] { esc[0] };
                    else
                        cescape = new char[] { '\\' };
                }
                catch (Exception ignore)
                {
                    cescape = new char[] { '\\' };
                }
            }

            return cescape;
        }

    }

    /// <summary>
    /// Visits expressions and columns and folds the parts that can be evaluated. The
    /// includeUnknowns flag given to the constructor is passed to every evaluatability check and
    /// evaluation.
    /// </summary>
    internal sealed class ConstantFoldingModifier : SqlModifier
    {

        private bool includeUnknowns;

        public ConstantFoldingModifier(bool isIncludingUnknowns)
        {
            includeUnknowns = isIncludingUnknowns;
        }

        protected override SqlExpression Visit(SqlExpression expr)
        {
            SqlExpression r;

            // Condition nodes reached through the general expression path go straight to Fold, so
            // they come back as TRUE, FALSE or NULL value instances when fully evaluatable.
            if (expr is SqlConditionNode)
                r = Fold(expr);
            else
                r = base.Visit(expr);

            return r;
        }

        protected override SqlColumn Visit(SqlColumn column)
        {
            SqlFormulaColumn fc;
            SqlCollection<SqlExpression> clist, visited_list;
            bool is_modified;
            SqlExpression ventry;
            SqlAnalyticFormulaColumn acol;
            SqlColumn result;

            // Only formula columns are handled here; their parameters may contain conditions that
            // can be folded.
            if (!(column is SqlFormulaColumn))
            {
                result = base.Visit(column);
            }
            else
            {
                fc = (SqlFormulaColumn)column;
                clist = fc.GetParameters();
                visited_list = new SqlCollection<SqlExpression>();

                is_modified = false;
                // Each parameter is visited, and any change by reference marks the column as
                // modified, so unchanged columns keep their identity.
                foreach (SqlExpression ex in clist)
                {
                    ventry = Visit(ex);
                    if (ventry != ex)
                        is_modified = true;

                    visited_list.Add(ventry);
                }

                if (!is_modified)
                    result = column;
                else if (column is SqlAnalyticFormulaColumn)
                {
                    acol = (SqlAnalyticFormulaColumn)column;
                    // Analytic columns are rebuilt with their OVER clause and null policy. Plain
                    // formula columns keep the name, alias, alias flag and OVER clause.
                    result = new SqlAnalyticFormulaColumn(acol.GetColumnName(), acol.GetAlias(), visited_list, acol.HasAlias(), acol.GetOverClause(), acol.GetNullPolicy());
                }
                else
                    result = new SqlFormulaColumn(fc.GetColumnName(), fc.GetAlias(), visited_list, fc.HasAlias(), fc.GetOverClause());
            }

            return result;
        }

        protected override SqlConditionNode Visit(SqlConditionNode condition)
        {
            SqlExpression normal_form;
            SqlConditionNode return_value;

            if (condition == null)
            {
                return_value = null;
            }
            else
            {
                // After folding, a result that is still a condition node is returned. The TRUE
                // singleton yields null, the same result as a null input, so a condition that
                // folds to true is treated like an absent one. Anything else, including FALSE or
                // NULL, becomes FALSE_CRITERIA.
                normal_form = Fold(condition);

                if (normal_form is SqlConditionNode)
                {
                    return_value = (SqlConditionNode)normal_form;
                }
                else if (normal_form == SqlValueExpression.GetTrueValueInstance())
                {
                    return_value = null;
                }
                else
                {
                    return_value = SqlCriteria.FALSE_CRITERIA;
                }
            }

            return return_value;
        }

        /// <summary>
        /// Reduces an expression bottom-up. A fully evaluatable expression becomes one of three
        /// singletons. Otherwise AND and OR branches drop a known neutral side, and criteria and
        /// NOT nodes are rebuilt when their operands changed.
        /// </summary>
        private SqlExpression Fold(SqlExpression expr)
        {
            SqlValue result;
            SqlExpression last_expr;
            SqlCondition cond;
            SqlExpression left, right, left_val, right_val;
            SqlCriteria criteria;
            SqlConditionNot not;
            SqlExpression content, cont_val;
            SqlExpression retval;

            if (SqlUtilities.IsExpressionEvaluatable(expr, includeUnknowns))
            {
                result = SqlUtilities.EvaluateExpression(expr, includeUnknowns);
                // The result is compared by reference with the null value instance. Any other
                // value is read as a boolean with false as the fallback, so a non-boolean constant
                // folds to FALSE.
                if (result == SqlValue.GetNullValueInstance())
                {
                    retval = SqlValueExpression.GetNullValueInstance();
                }
                else if (result.GetValueAsBool(false))
                {
                    retval = SqlValueExpression.GetTrueValueInstance();
                }
                else
                {
                    retval = SqlValueExpression.GetFalseInstance();
                }
            }
            else
            {
                last_expr = expr;
                if (expr is SqlCondition)
                {
                    cond = (SqlCondition)expr;
                    left = cond.GetLeft();
                    right = cond.GetRight();

                    left_val = Fold(left);
                    right_val = Fold(right);

                    // Under AND, when exactly one side is evaluatable and true, the other side is
                    // returned: (1=1 AND x>5) gives x>5. When the known side is not true,
                    // last_expr keeps the original expression.
                    if (SqlLogicalOperator.And == cond.GetLogicOp())
                    {
                        if (SqlUtilities.IsExpressionEvaluatable(left_val, includeUnknowns) && !SqlUtilities.IsExpressionEvaluatable(right_val, includeUnknowns))
                        {
                            if (IsTrue(left_val, includeUnknowns))
                                return right_val;
                        }
                        else if (!SqlUtilities.IsExpressionEvaluatable(left_val, includeUnknowns) && SqlUtilities.IsExpressionEvaluatable(right_val, includeUnknowns))
                        {
                            if (IsTrue(right_val, includeUnknowns))
                                return left_val;
                        }
                        else if (left != left_val || right != right_val)
                        {
                            last_expr = new SqlCondition(left_val, SqlLogicalOperator.And, right_val);
                        }
                    }
                    else if (SqlLogicalOperator.Or == cond.GetLogicOp())
                    {
                        // Under OR, a known false side is dropped: (1=0 OR x>5) gives x>5. A known
                        // true side leaves last_expr as the original expression.
                        if (SqlUtilities.IsExpressionEvaluatable(left_val, includeUnknowns) && !SqlUtilities.IsExpressionEvaluatable(right_val, includeUnknowns))
                        {
                            if (IsFalse(left_val, includeUnknowns))
                                return right_val;
                        }
                        else if (!SqlUtilities.IsExpressionEvaluatable(left_val, includeUnknowns) && SqlUtilities.IsExpressionEvaluatable(right_val, includeUnknowns))
                        {
                            if (IsFalse(right_val, includeUnknowns))
                                return left_val;
                        }
                        else if (left != left_val || right != right_val)
                        {
                            last_expr = new SqlCondition(left_val, SqlLogicalOperator.Or, right_val);
                        }
                    }
                }
                else if (expr is SqlCriteria)
                {
                    criteria = (SqlCriteria)expr;
                    left = criteria.GetLeft();
                    right = criteria.GetRight();
                    // Criteria operands go through Visit, not Fold, so formula columns and nested
                    // conditions inside them are handled too.
                    left_val = Visit(left);
                    right_val = Visit(right);

                    if (left != left_val || right != right_val)
                    {
                        // The rebuilt criteria keeps the operator, the custom operator and the
                        // escape expression; only the operands are replaced.
                        return new SqlCriteria(left_val, criteria.GetOperator(), criteria.GetCustomOp(), right_val, criteria.GetEscape());
                    }
                }
                else if (expr is SqlConditionNot)
                {
                    not = (SqlConditionNot)expr;
                    content = not.GetCondition();
                    // The NOT content is visited and rewrapped only when it changed, so an
                    // unchanged NOT keeps its identity.
                    cont_val = Visit(content);
                    if (content != cont_val)
                    {
                        return new SqlConditionNot(cont_val);
                    }
                }

                retval = last_expr;
            }

            return retval;
        }

        /// <summary>
        /// True only for a value of type BOOLEAN that reads as false. Passing true as the fallback
        /// means an unreadable boolean does not count as false. A null result, another value type
        /// or an exception during evaluation all give false.
        /// </summary>
        private static bool IsFalse(SqlExpression expr, bool isIncludingUnknowns)
        {
            bool result = false;

            try
            {
                SqlValue sqlv = SqlUtilities.EvaluateExpression(expr, isIncludingUnknowns);

                if (sqlv != null)
                {
                    if (SqlValueType.BOOLEAN == sqlv.GetValueType())
                    {
                        result = !sqlv.GetValueAsBool(true);
                    }
                }
            }
            catch (Exception ignore)
            {
            }

            return result;
        }

        /// <summary>
        /// True only for a value of type BOOLEAN that reads as true, with false as the fallback. A
        /// null result, another value type or an exception during evaluation all give false, so the
        /// AND branch keeps both sides when in doubt.
        /// </summary>
        private static bool IsTrue(SqlExpression expr, bool isIncludingUnknowns)
        {
            bool result = false;

            try
            {
                SqlValue sqlv = SqlUtilities.EvaluateExpression(expr, isIncludingUnknowns);

                if (sqlv != null)
                {
                    if (SqlValueType.BOOLEAN == sqlv.GetValueType())
                    {
                        result = sqlv.GetValueAsBool(false);
                    }
                }
            }
            catch (Exception ignore)
            {
            }

            return result;
        }

    }
}
