/*
 * Runs a chain of SQL statement rewrites chosen by a set of options, and separately scans a query
 * for EXISTS conditions, IN-subquery conditions and DISTINCT. NormalizationVisitor keeps the
 * options, metadata and exception list it was constructed with. Each Normalize call rebuilds its
 * normalizer list: BuildNormalizers checks the options in a fixed order, and AddNormalizer maps
 * each enabled option to a concrete normalizer. Every normalizer in the list is then applied, in
 * that order, to the same statement object. SubQueryConditionVisitor stands apart from this chain:
 * its Visit overloads only raise flags, which callers read back through the three Has methods once
 * the walk is over.
 */
namespace SqlNormalization.PowerBIXMLA
{
    using System;

    internal sealed class NormalizationVisitor
    {
        /// <summary>
        /// Thread-static, so each thread numbers its own normalization runs from 1. Trace headers
        /// from concurrent threads are told apart by the thread id printed alongside this number.
        /// </summary>
        [System.ThreadStatic]
        private static System.Int32 normalizationCounter = 0;

        /// <summary>
        /// Received from the caller and handed unchanged to every normalizer AddNormalizer creates;
        /// this class never adds to it or reads it itself.
        /// </summary>
        private readonly lDT<System.Exception> exceptions;
        /// <summary>
        /// Read on each Normalize call, when it is passed to BuildNormalizers as that method's
        /// same-named parameter.
        /// </summary>
        private readonly EvdeFen.Sql.NormalizationOption normalizationOption;
        /// <summary>
        /// Passed to every normalizer except the DummyTable one, which takes only the exception
        /// list.
        /// </summary>
        private readonly EvdeFen.Sql.IDataMetadata metadata;

        /// <summary>
        /// This starting list is replaced at the top of every Normalize call, so between calls it
        /// holds only the normalizers built by the most recent call.
        /// </summary>
        private lDT<lcr> normalizers = new lDT<lcr>();

        /// <summary>
        /// The constructor only stores its three arguments and does no checks. No normalizer exists
        /// until Normalize runs.
        /// </summary>
        public NormalizationVisitor(EvdeFen.Sql.NormalizationOption normalizationOption, EvdeFen.Sql.IDataMetadata sqlMetadata, lDT<System.Exception> exceptions)
        {
            this.normalizationOption = normalizationOption;
            this.exceptions = exceptions;
            metadata = sqlMetadata;
        }

        public void Normalize(
            EvdeFen.Sql.SqlStatement statement
        )
        {
            // Normalizers are built from the options on every call into a fresh list,
            // so each Normalize call runs only what the options select.
            normalizers = new lDT<lcr>();
            // The field is passed as the argument, so every call builds from the options given at
            // construction, and the same statement type gets the same chain each time.
            BuildNormalizers(normalizationOption);

            System.Int32 normalizeId = 0;

            // This value is read on every call even when tracing is off. It is only ever printed,
            // in the trace lines of this run, so all lines of one run show the same value.
            System.Int64 id = mc.D();

            if (lNN.P)
            {
                // The counter advances only while tracing is on. With tracing off, normalizeId
                // stays 0 and the counter does not move.
                normalizeId = ++normalizationCounter;

                // For example, the second traced run on a thread prints "***** Entering
                // normalization 2 (Thread Id: ...) *****", then the statement text on the next
                // line.
                System.Console.Out.WriteLine("***** Entering normalization " + normalizeId + " (Thread Id: " + id + ") *****");
                // The statement is printed before any normalizer runs. This gives the baseline
                // that the first "After" block can be compared with.
                System.Console.Out.WriteLine(statement.ToString());
            }

            // Each normalizer rewrites the statement in place. A normalizer that throws stops the
            // remaining ones, and the statement is left partly rewritten. The finally block still
            // disposes the enumerator.
            Ulr<lcr> enumerator = normalizers.H();
            try
            {
                // The normalizers run in the order BuildNormalizers added them. If no option is
                // enabled the list is empty, the loop body never runs, and the statement is
                // returned unchanged; with tracing on, only the Entering and Exiting lines appear.
                while (enumerator.MoveNext())
                {
                    // Each entry is a distinct instance built for this call, so no normalizer
                    // object is carried over from an earlier Normalize call.
                    lcr item = enumerator.Current;

                    // The statement is passed by reference, so changes made here are visible to
                    // every later normalizer and to the caller.
                    item.D(statement);

                    if (lNN.P)
                    {
                        // Prints the statement after each step, so the trace shows which
                        // normalizer made which change.
                        System.Console.Out.WriteLine("***** After <" + item.C() + ">  (Normalization: " + normalizeId + "; Thread Id: " + id + ") *****");
                        // The text is printed after every step, even one that changed nothing. Two
                        // identical consecutive blocks therefore show a step that had no effect on
                        // this statement.
                        System.Console.Out.WriteLine(statement.ToString());
                    }
                }
            }
            finally
            {
                if (enumerator != null)
                {
                    ((System.IDisposable)enumerator).Dispose();
                }
            }

            // There is no catch, so an exception from a normalizer skips this line. A trace with
            // an Entering line but no matching Exiting line for the same number marks a run that
            // threw.
            if (lNN.P)
            {
                // The extra CRLF separates consecutive runs in the trace output.
                System.Console.Out.WriteLine("***** Exiting normalization " + normalizeId + " (Thread Id: " + id + ") *****\r\n");
            }
        }

        /// <summary>
        /// The order of the checks below is the order in which the normalizers run over the
        /// statement. Each step sees the tree as the earlier steps left it, so moving a check
        /// changes the output and not only the timing.
        /// </summary>
        private void BuildNormalizers(EvdeFen.Sql.NormalizationOption normalizationOption)
        {
            // Only one implicit-join style is ever added. The first enabled option in this chain
            // wins: comma, then natural, then cross, then inner.
            if (normalizationOption.NormalizeImplicitCommaJoin())
            {
                // For example, if the comma and inner options are both enabled, only
                // ImplicitCommaJoin is added and the inner-join option has no effect.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ImplicitCommaJoin);
            }
            else if (normalizationOption.NormalizeImplicitNaturalJoin())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ImplicitNaturalJoin);
            }
            else if (normalizationOption.NormalizeImplicitCrossJoin())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ImplicitCrossJoin);
            }
            else if (normalizationOption.NormalizeImplicitInnerJoin())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ImplicitInnerJoin);
            }

            // From here on, each check stands alone. Any combination of the following options may
            // be enabled, and each enabled option adds its normalizer at this point in the
            // sequence.
            if (normalizationOption.NormalizeConcatFlatten())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ConcatFlatten);
            }

            if (normalizationOption.NormalizeOperationExpression())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.OperationExpression);
            }

            if (normalizationOption.NormalizeAnonymousAlias())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.AnonymousAlias);
            }

            // Asterisk expansion runs after the anonymous-alias step, so any alias that step
            // assigns already exists when the star is expanded.
            if (normalizationOption.NormalizeExpandAsterisk())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ExpandAsterisk);
            }

            if (normalizationOption.NormalizeNestedQueryTableName())
            {
                // The option is tested as NestedQueryTableName, but the option passed on is
                // AppendNestedQueryTableName. Both names refer to this one step.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.AppendNestedQueryTableName);
            }

            if (normalizationOption.NormalizeRightJoin())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.RightJoin);
            }

            if (normalizationOption.NormalizeNestedJoin())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.NestedJoin);
            }

            if (normalizationOption.NormalizeEquiInnerJoin())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.EquiInnerJoin);
            }

            if (normalizationOption.NormalizeRemoveDistinctIfColumnUnique())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.RemoveDistinctIfColumnUnique);
            }

            if (normalizationOption.NormalizeStrExprOrderBy())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.StrExprOrderBy);
            }

            if (normalizationOption.NormalizeCriteriaWithSubQuery())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery);
            }

            if (normalizationOption.NormalizedSemiAntiJoinEXISTS())
            {
                // When both semi/anti-join options are enabled, the EXISTS form is added before
                // the IN form. Note that the test methods for these two use the "Normalized"
                // prefix, not "Normalize".
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.SemiAntiJoinEXISTS);
            }

            if (normalizationOption.NormalizedSemiAntiJoinIN())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.SemiAntiJoinIN);
            }

            if (normalizationOption.NormalizeFormulaAlias())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.FormulaAlias);
            }

            if (normalizationOption.NormalizeTableExprWithQuery())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.TableExprWithQuery);
            }

            if (normalizationOption.NormalizeRemoveDistinctIfColumnUnique())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.RemoveDistinctIfColumnUnique);
            }

            if (normalizationOption.NormalizeConstantColumn())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ConstantColumn);
            }

            if (normalizationOption.NormalizeDistinct())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.Distinct);
            }

            if (normalizationOption.NormalizeReplaceAliasInGroupBy())
            {
                // The three ReplaceAlias checks come before the three ReplaceByAlias checks. When
                // both kinds are enabled for the same clause, both run, with ReplaceAlias first.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInGroupBy);
            }

            if (normalizationOption.NormalizeReplaceAliasInOrderBy())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInOrderBy);
            }

            if (normalizationOption.NormalizeReplaceAliasInHaving())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInHaving);
            }

            if (normalizationOption.NormalizeReplaceByAliasInGroupBy())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInGroupBy);
            }

            if (normalizationOption.NormalizeReplaceByAliasInOrderBy())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInOrderBy);
            }

            if (normalizationOption.NormalizeReplaceByAliasInHaving())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInHaving);
            }

            if (normalizationOption.NormalizeConstantInGroupBy())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ConstantInGroupBy);
            }

            if (normalizationOption.NormalizeCountDistinct())
            {
                // The enum member here is spelled Count_Distinct, while the test method is
                // NormalizeCountDistinct.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.Count_Distinct);
            }

            if (normalizationOption.NormalizeCriteriaInJoin())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.CriteriaInJoin);
            }

            if (normalizationOption.NormalizePredictTrue())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.PredictTrue);
            }

            if (normalizationOption.NormalizeCriteriaWithNot())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.CriteriaWithNot);
            }

            if (normalizationOption.NormalizeReplaceCaseWithNotIn())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceCaseWithNotIn);
            }

            if (normalizationOption.NormalizeCriteria())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.Criteria);
            }

            if (normalizationOption.NormalizeCombineCriteria())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.CombineCriteria);
            }

            if (normalizationOption.NormalizeMinimizeCriteria())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.MinimizeCriteria);
            }

            if (normalizationOption.NormalizeWrapSubExpr())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.WrapSubExpr);
            }

            if (normalizationOption.NormalizeFixUniqueAlias())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.FixUniqueAlias);
            }

            if (normalizationOption.NormalizeUniqueAlias())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.UniqueAlias);
            }

            if (normalizationOption.NormalizedFunctionSubstitute())
            {
                // FunctionSubstitute and CoreFunctionSubstitute can both be enabled. Each adds its
                // own lJU instance, and FunctionSubstitute runs first.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.FunctionSubstitute);
            }

            if (normalizationOption.NormalizedCoreFunctionSubstitute())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.CoreFunctionSubstitute);
            }

            if (normalizationOption.NormalizeDummyTable())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.DummyTable);
            }

            if (normalizationOption.NormalizeResolveObjectNames())
            {
                // Object names are resolved before the single-table annotation step, which comes
                // next when its option is on.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ResolveObjectNames);
            }

            if (normalizationOption.NormalizeResolveSingleTableNames())
            {
                // The option is tested as ResolveSingleTableNames, but the enum passed on is
                // AnnotateTableName. AddNormalizer maps that enum to lcp.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.AnnotateTableName);
            }

            if (normalizationOption.NormalizeEmptyGroupBy())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.EmptyGroupBy);
            }

            if (normalizationOption.NormalizeFullOuterJoin())
            {
                // Full outer join handling is placed well after RightJoin and NestedJoin. It sees
                // the join tree only after those earlier join rewrites have run.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.FullOuterJoin);
            }

            if (normalizationOption.NormalizeResolveTableAlias())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ResolveTableAlias);
            }

            if (normalizationOption.NormalizeReplaceAliasInProjection())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInProjection);
            }

            if (normalizationOption.NormalizeReplaceOrLogicalOperatorWithInClause())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ReplaceOrLogicalOperatorWithInClause);
            }

            if (normalizationOption.NormalizeComparisonQuantifier())
            {
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.ComparisonQuantifier);
            }

            if (normalizationOption.NormalizeMinimizeIsnullKeyColumn())
            {
                // This is the last step, so it sees the statement after every other enabled
                // normalizer has run.
                AddNormalizer(EvdeFen.Sql.NormalizationOptions.MinimizeIsnullKeyColumn);
            }
        }

        /// <summary>
        /// Maps one option to the normalizer instance that performs it. Options with no case here
        /// fall through to default and add nothing.
        /// </summary>
        private void AddNormalizer(EvdeFen.Sql.NormalizationOptions normalizationOptions)
        {
            // Each call creates a new instance and adds at most one entry. Calling it twice with
            // the same option therefore adds two separate normalizers, and both run.
            switch (normalizationOptions)
            {
                // The four implicit-join options share one normalizer type, which receives the
                // option so it knows which form to rewrite.
                case EvdeFen.Sql.NormalizationOptions.ImplicitCommaJoin:
                case EvdeFen.Sql.NormalizationOptions.ImplicitNaturalJoin:
                case EvdeFen.Sql.NormalizationOptions.ImplicitCrossJoin:
                case EvdeFen.Sql.NormalizationOptions.ImplicitInnerJoin:
                    // The option is the first constructor argument here. For lND, lNT and lkw it
                    // is the last argument, so keep the order in mind when adding a case.
                    normalizers.Add(new lJY(normalizationOptions, metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.TableExprWithQuery:
                    // lHD also receives the option, even though TableExprWithQuery is the only
                    // option mapped to it.
                    normalizers.Add(new lHD(normalizationOptions, metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery:
                    normalizers.Add(new CriteriaWithSubQueryNormalizer(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.CriteriaWithNot:
                    normalizers.Add(new lkk(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ReplaceCaseWithNotIn:
                    normalizers.Add(new lNw(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.Criteria:
                    normalizers.Add(new lkc(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ResolveTableAlias:
                    normalizers.Add(new lNm(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.FixUniqueAlias:
                    normalizers.Add(new lJF(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.UniqueAlias:
                    normalizers.Add(new lHw(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.CriteriaInJoin:
                    normalizers.Add(new CriteriaInJoinNormalizer(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.OperationExpression:
                    normalizers.Add(new lJp(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.AppendNestedQueryTableName:
                    normalizers.Add(new lcB(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.RightJoin:
                    normalizers.Add(new lNc(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.CombineCriteria:
                    normalizers.Add(new lcI(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.MinimizeCriteria:
                    normalizers.Add(new lJT(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ConstantColumn:
                    normalizers.Add(new ConstantColumnNormalizer(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.EmptyGroupBy:
                    normalizers.Add(new lkG(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.FormulaAlias:
                    normalizers.Add(new lJl(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.NestedJoin:
                    normalizers.Add(new lJv(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.Distinct:
                    normalizers.Add(new lkE(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.Count_Distinct:
                    normalizers.Add(new lkv(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.PredictTrue:
                    normalizers.Add(new lJo(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.EquiInnerJoin:
                    normalizers.Add(new lkS(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.FullOuterJoin:
                    normalizers.Add(new lJX(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.SemiAntiJoinIN:
                    normalizers.Add(new lNJ(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.SemiAntiJoinEXISTS:
                    normalizers.Add(new lNk(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.FunctionSubstitute:
                    // FunctionSubstitute and CoreFunctionSubstitute use the same normalizer type.
                    // They differ only in the option and in the last argument passed.
                    normalizers.Add(new lJU(EvdeFen.Sql.NormalizationOptions.FunctionSubstitute, metadata, exceptions, SqlNormalization.PowerBIXMLA.lSo.D));
                    break;

                case EvdeFen.Sql.NormalizationOptions.CoreFunctionSubstitute:
                    // As in the FunctionSubstitute case, the option is written out as a literal,
                    // which equals the switch value here. The last argument is lSo.x, where the
                    // other case passes lSo.D.
                    normalizers.Add(new lJU(EvdeFen.Sql.NormalizationOptions.CoreFunctionSubstitute, metadata, exceptions, SqlNormalization.PowerBIXMLA.lSo.x));
                    break;

                case EvdeFen.Sql.NormalizationOptions.RemoveDistinctIfColumnUnique:
                    normalizers.Add(new lNF(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.StrExprOrderBy:
                    normalizers.Add(new lHX(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.WrapSubExpr:
                    normalizers.Add(new lHv(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ConcatFlatten:
                    normalizers.Add(new lkl(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ExpandAsterisk:
                    normalizers.Add(new lkI(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.AnonymousAlias:
                    normalizers.Add(new lcS(metadata, exceptions));
                    break;

                // One normalizer type handles GROUP BY, ORDER BY and HAVING. The option passed in
                // selects the clause.
                case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInGroupBy:
                case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInOrderBy:
                case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInHaving:
                    // The switch value is passed as the last argument. This is the only thing that
                    // tells the three clause variants apart.
                    normalizers.Add(new lND(metadata, exceptions, normalizationOptions));
                    break;

                // This is the same per-clause split as above, for replacing expressions by their
                // alias.
                case EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInGroupBy:
                case EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInOrderBy:
                case EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInHaving:
                    // These three options also share one type, lNT, separate from the lND type
                    // used for the ReplaceAlias options above.
                    normalizers.Add(new lNT(metadata, exceptions, normalizationOptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ConstantInGroupBy:
                    // lkw receives the option even though only ConstantInGroupBy is mapped to it.
                    normalizers.Add(new lkw(metadata, exceptions, normalizationOptions));
                    break;

                // This normalizer takes only the exception list, with no metadata.
                case EvdeFen.Sql.NormalizationOptions.DummyTable:
                    normalizers.Add(new lkp(exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ResolveObjectNames:
                    normalizers.Add(new lNv(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.AnnotateTableName:
                    normalizers.Add(new lcp(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInProjection:
                    // This is separate from the GROUP BY, ORDER BY and HAVING cases. It has its
                    // own type and does not receive the option.
                    normalizers.Add(new lNX(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ReplaceOrLogicalOperatorWithInClause:
                    normalizers.Add(new lNA(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.ComparisonQuantifier:
                    // Like CriteriaWithSubQuery, CriteriaInJoin and ConstantColumn, this case
                    // builds a type with a full name; the other cases build types with short
                    // names.
                    normalizers.Add(new ComparisonQuantifierNormalizer(metadata, exceptions));
                    break;

                case EvdeFen.Sql.NormalizationOptions.MinimizeIsnullKeyColumn:
                    normalizers.Add(new lJw(metadata, exceptions));
                    break;

                default:
                    break;
            }
        }
    }

    /// <summary>
    /// Walks a query and records whether it contains an EXISTS condition, an IN-subquery condition
    /// or a DISTINCT query statement. The flags only ever change from false to true, so one
    /// instance reports whether any of these occurred anywhere it has visited.
    /// </summary>
    internal sealed class SubQueryConditionVisitor : EvdeFen.Sql.ISqlQueryVisitor
    {
        /// <summary>
        /// These flags are written only by the Visit overloads and read only through the Has
        /// methods. Nothing resets them, so checking an unrelated query independently needs a new
        /// instance.
        /// </summary>
        private bool hasExists = false;
        private bool hasInSelect = false;
        private bool hasDistinct = false;

        /// <summary>
        /// Handles one table: first its nested query, then its nested join, then each table reached
        /// through its join chain.
        /// </summary>
        public void Visit(EvdeFen.Sql.SqlTable table)
        {
            // A null table ends the visit without error.
            if (table == null)
            {
                return;
            }

            // Descends into derived tables, so conditions inside nested queries also set the
            // flags.
            if (table.IsNestedQueryTable())
            {
                try
                {
                    // Because this same instance is passed, any Visit calls made while walking the
                    // nested query set the same three flags that the outer query uses.
                    table.GetQuery().Accept(this);
                }
                catch (System.Exception exc)
                {
                    // Any failure while visiting the nested query is wrapped before it is
                    // rethrown.
                    throw DD.O(exc);
                }
            }

            if (table.IsNestedJoinTable())
            {
                // This calls the same method recursively on the nested join's table. Unlike the
                // nested-query branch above, an exception here is not passed through DD.O and
                // propagates as thrown.
                Visit(table.GetNestedJoin());
            }

            // Follows the join chain table by table. Each joined table is visited in full,
            // including its own nested query and nested join, before moving on to the next one.
            while (table.HasJoin())
            {
                // GetJoin is called only after HasJoin has returned true for the current table.
                EvdeFen.Sql.SqlJoin sqlJoin = table.GetJoin();

                Visit(sqlJoin.GetTable());

                table = sqlJoin.GetTable();
            }
        }

        public void Visit(EvdeFen.Sql.SqlStatement statement)
        {
            // Only a query statement marked DISTINCT sets the flag. Other statement kinds are
            // ignored.
            if (statement is EvdeFen.Sql.SqlQueryStatement && ((EvdeFen.Sql.SqlQueryStatement)statement).IsDistinct())
            {
                // Once set, the flag stays true, even if later statements visited by this instance
                // are not DISTINCT.
                hasDistinct = true;
            }
        }

        /// <summary>
        /// Columns have no bearing on the three flags.
        /// </summary>
        public void Visit(EvdeFen.Sql.SqlColumn column)
        {
        }

        /// <summary>
        /// Only the runtime type of the given node is checked; this method does not look into the
        /// node's children. The two tests are independent ifs, so each flag is decided separately.
        /// </summary>
        public void Visit(EvdeFen.Sql.SqlConditionNode condition)
        {
            if (condition is EvdeFen.Sql.SqlConditionExists)
            {
                hasExists = true;
            }

            if (condition is EvdeFen.Sql.SqlConditionInSelect)
            {
                hasInSelect = true;
            }
        }

        /// <summary>
        /// A common table expression is visited as if it were a nested-query table aliased by the
        /// CTE's name. Its query is then walked by the table path above.
        /// </summary>
        public void Visit(EvdeFen.Sql.SqlCommonTableExpression commonTableExpr)
        {
            // Building a temporary table lets the CTE reuse the nested-query path in
            // Visit(SqlTable), including the DD.O wrapping of failures from its query.
            Visit(EvdeFen.Sql.SqlTable
                .CreateNestedQueryBuilder(commonTableExpr.GetQuery())
                .SetAlias(commonTableExpr.GetName())
                .Build());
        }

        public System.Boolean HasExists()
        {
            // Returns false until some visited condition was an EXISTS node, so it should be read
            // only after the walk is complete.
            return hasExists;
        }

        public System.Boolean HasInSelect()
        {
            // Returns false until some visited condition was an IN-subquery node. A later visit
            // cannot turn it back to false.
            return hasInSelect;
        }

        public System.Boolean HasDistinct()
        {
            // Returns true once any visited query statement reported IsDistinct, including a
            // statement reached through a nested query or CTE.
            return hasDistinct;
        }
    }
}
