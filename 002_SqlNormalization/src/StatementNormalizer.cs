/*
 * Runs a configurable series of SQL rewrite steps over a single statement. The constructor stores
 * the option flags, along with the metadata, connection and shared error collection that the steps
 * need. Each call to Normalize does two things. First, AddSteps reads the flags in a fixed order,
 * and AddStep turns each chosen flag into a step object. Then every step runs on the same
 * statement instance, in that order. When QueryNormalizer.Enabled is set, Normalize prints the
 * statement to the console before the first step and after each step, tagged with a per-thread run
 * number, so each rewrite can be followed.
 */
using System;
using System.IO;



namespace SqlNormalization
{



	/// <summary>
	/// Turns a NormalizationOption into an ordered list of NormalizationStep objects and applies
	/// them to a statement; the order in which AddSteps checks the flags is the order in which the
	/// rewrites happen.
	/// </summary>
	internal sealed class StatementNormalizer
	{
		/// <summary>
		/// Rebuilds the step list, then runs each step once on the given statement. The statement
		/// is passed by reference to every step and is not returned, so callers read the result
		/// from the same object afterwards.
		/// </summary>
		public void Normalize(EvdeFen.Sql.SqlStatement statement)
		{
			// A fresh list on every call keeps steps from an earlier call from running again,
			// since AddSteps only appends.
			this.steps = new ItemCollection<NormalizationStep>();
			this.AddSteps(this.option);
			// Stays 0 when logging is off; it is only read by the log lines.
			int num = 0;
			// Read only to fill the "Thread Id" part of the log banners; the normalization itself
			// does not use it.
			long num2 = StringHelper.P();
			if (QueryNormalizer.Enabled)
			{
				// The counter is per thread, so on a thread's third logged call it goes 2 to 3 and
				// the banners show 3; calls made while logging is off do not advance it.
				num = StatementNormalizer.normalizationCount;
				num++;
				StatementNormalizer.normalizationCount = num;
				TextWriter @out = Console.Out;
				object[] array = new object[5];
				array[0] = "***** Entering normalization ";
				array[1] = num;
				array[2] = " (Thread Id: ";
				array[3] = num2;
				array[4] = ") *****";
				@out.WriteLine(string.Concat(array));
				// Dumps the statement as it was before any step ran, giving the baseline for the
				// per-step dumps below.
				Console.Out.WriteLine(statement.ToString());
			}
			// The using block disposes the enumerator even when a step throws; the exception then
			// leaves Normalize and the exiting banner is not printed.
			using (ItemEnumerator<NormalizationStep> enumerator = this.steps.GetItemEnumerator())
			{
				while (enumerator.MoveNext())
				{
					NormalizationStep step = enumerator.Current;
					// Each step receives the statement as left by the steps before it, so a later
					// step works on already rewritten SQL.
					step.Run(statement);
					// Enabled is re-read for every step, so changing it during a run only affects
					// the banners printed after the change.
					if (QueryNormalizer.Enabled)
					{
						TextWriter out2 = Console.Out;
						object[] array = new object[7];
						array[0] = "***** After <";
						// The step's own option description is placed between the angle brackets
						// to show which rewrite produced the dump that follows.
						array[1] = step.GetOptions();
						array[2] = ">  (Normalization: ";
						array[3] = num;
						array[4] = "; Thread Id: ";
						array[5] = num2;
						array[6] = ") *****";
						out2.WriteLine(string.Concat(array));
						Console.Out.WriteLine(statement.ToString());
					}				}
			}
			if (QueryNormalizer.Enabled)
			{
				TextWriter out3 = Console.Out;
				object[] array = new object[5];
				array[0] = "***** Exiting normalization ";
				array[1] = num;
				array[2] = " (Thread Id: ";
				array[3] = num2;
				// The extra line break leaves a blank line after each run so consecutive
				// normalizations are easy to tell apart in the console output.
				array[4] = ") *****\r\n";
				out3.WriteLine(string.Concat(array));
			}
		}

		/// <summary>
		/// Flags read by AddSteps to decide which steps to build; fixed for the lifetime of the
		/// object.
		/// </summary>
		private readonly EvdeFen.Sql.NormalizationOption option;

		/// <summary>
		/// Handed only to the steps that need a live connection: CriteriaMinimizer,
		/// FunctionResolutionNormalizer, MinMaxRewriter2 and ConnectionNormalizer.
		/// </summary>
		private readonly EvdeFen.Sql.IDataConnection connection;

		/// <summary>
		/// Replaced at the start of every Normalize call, so the initial empty list is never run.
		/// </summary>
		private ItemCollection<NormalizationStep> steps = new ItemCollection<NormalizationStep>();

		/// <summary>
		/// Owned by the caller and passed into every step except none, so all steps report into one
		/// shared collection that the caller inspects afterwards.
		/// </summary>
		private readonly ItemCollection<Exception> errors;

		/// <summary>
		/// Metadata passed to every step constructor except DummyTableNormalizer.
		/// </summary>
		private readonly EvdeFen.Sql.IDataMetadata metadata;

		/// <summary>
		/// ThreadStatic gives each thread its own counter starting at 0, so runs on different
		/// threads neither share numbers nor need locking.
		/// </summary>
		[ThreadStatic]
		private static int normalizationCount;

		public StatementNormalizer(EvdeFen.Sql.NormalizationOption option, EvdeFen.Sql.IDataConnection connection, EvdeFen.Sql.IDataMetadata metadata, ItemCollection<Exception> errors)
		{
			this.option = option;
			this.connection = connection;
			this.errors = errors;
			this.metadata = metadata;
		}
		/// <summary>
		/// The order of these checks fixes the order in which the steps run, so moving a block
		/// changes which rewrites later steps see.
		/// </summary>
		private void AddSteps(EvdeFen.Sql.NormalizationOption a)
		{
			// The implicit join options form an else-if chain, so at most one of them is added;
			// for example, with both comma and cross join enabled, only the comma join step is
			// built.
			if (a.NormalizeImplicitCommaJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ImplicitCommaJoin);
			}
			else if (a.NormalizeImplicitNaturalJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ImplicitNaturalJoin);
			}
			else if (a.NormalizeImplicitCrossJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ImplicitCrossJoin);
			}
			else if (a.NormalizeImplicitInnerJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ImplicitInnerJoin);
			}
			// From here on each flag is tested on its own, so any combination of the following
			// steps can be enabled together.
			if (a.NormalizeConcatFlatten())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ConcatFlatten);
			}
			if (a.NormalizeOperationExpression())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.OperationExpression);
			}
			if (a.NormalizeAnonymousAlias())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.AnonymousAlias);
			}
			if (a.NormalizeExpandAsterisk())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ExpandAsterisk);
			}
			if (a.NormalizeNestedQueryTableName())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.AppendNestedQueryTableName);
			}
			if (a.NormalizeRightJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.RightJoin);
			}
			if (a.NormalizeNestedJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.NestedJoin);
			}
			if (a.NormalizeEquiInnerJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.EquiInnerJoin);
			}
			if (a.NormalizeRemoveDistinctIfColumnUnique())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.RemoveDistinctIfColumnUnique);
			}
			if (a.NormalizeStrExprOrderBy())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.StrExprOrderBy);
			}
			if (a.NormalizeCriteriaWithSubQuery())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery);
			}
			if (a.NormalizedSemiAntiJoinEXISTS())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.SemiAntiJoinEXISTS);
			}
			if (a.NormalizedSemiAntiJoinIN())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.SemiAntiJoinIN);
			}
			if (a.NormalizeFormulaAlias())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.FormulaAlias);
			}
			if (a.NormalizeTableExprWithQuery())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.TableExprWithQuery);
			}
			if (a.NormalizeRemoveDistinctIfColumnUnique())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.RemoveDistinctIfColumnUnique);
			}
			if (a.NormalizeConstantColumn())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ConstantColumn);
			}
			if (a.NormalizeDistinct())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.Distinct);
			}
			if (a.NormalizeReplaceAliasInGroupBy())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInGroupBy);
			}
			if (a.NormalizeReplaceAliasInOrderBy())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInOrderBy);
			}
			if (a.NormalizeReplaceAliasInHaving())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInHaving);
			}
			if (a.NormalizeReplaceByAliasInGroupBy())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInGroupBy);
			}
			if (a.NormalizeReplaceByAliasInOrderBy())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInOrderBy);
			}
			if (a.NormalizeReplaceByAliasInHaving())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInHaving);
			}
			if (a.NormalizeConstantInGroupBy())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ConstantInGroupBy);
			}
			if (a.NormalizeCountDistinct())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.Count_Distinct);
			}
			if (a.NormalizeCriteriaInJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.CriteriaInJoin);
			}
			if (a.NormalizePredictTrue())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.PredictTrue);
			}
			if (a.NormalizeDistinctFrom())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.DistinctFrom);
			}
			if (a.NormalizeCriteriaWithNot())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.CriteriaWithNot);
			}
			if (a.NormalizeReplaceCaseWithNotIn())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceCaseWithNotIn);
			}
			if (a.NormalizeCriteria())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.Criteria);
			}
			if (a.NormalizeCombineCriteria())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.CombineCriteria);
			}
			if (a.NormalizeContradictoryCriteria())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ContradictoryCriteria);
			}
			if (a.NormalizeMinimizeCriteria())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.MinimizeCriteria);
			}
			if (a.NormalizeWrapSubExpr())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.WrapSubExpr);
			}
			if (a.NormalizeFixUniqueAlias())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.FixUniqueAlias);
			}
			if (a.NormalizedFunctionSubstitute())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.FunctionSubstitute);
			}
			if (a.NormalizedCoreFunctionSubstitute())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.CoreFunctionSubstitute);
			}
			if (a.NormalizeDummyTable())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.DummyTable);
			}
			if (a.NormalizeResolveObjectNames())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ResolveObjectNames);
			}
			// The ResolveSingleTableNames flag is mapped to the AnnotateTableName step, which
			// AddStep builds as a TableNameAnnotator.
			if (a.NormalizeResolveSingleTableNames())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.AnnotateTableName);
			}
			if (a.NormalizeEmptyGroupBy())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.EmptyGroupBy);
			}
			if (a.NormalizeFullOuterJoin())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.FullOuterJoin);
			}
			if (a.NormalizeResolveTableAlias())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ResolveTableAlias);
			}
			// This flag method has no Normalize prefix but is used the same way as the others.
			if (a.RemoveCatalogColumnQualifier())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.RemoveCatalogColumnQualifier);
			}
			if (a.NormalizeReplaceAliasInProjection())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceAliasInProjection);
			}
			if (a.NormalizeReplaceOrLogicalOperatorWithInClause())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ReplaceOrLogicalOperatorWithInClause);
			}
			if (a.NormalizeMaxFunction())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.TransformMaxFunction);
			}
			if (a.NormalizeMinFunction())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.TransformMinFunction);
			}
			if (a.NormalizeComparisonQuantifier())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.ComparisonQuantifier);
			}
			if (a.NormalizeMinimizeIsnullKeyColumn())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.MinimizeIsnullKeyColumn);
			}
			if (a.TransformLikeToEquals())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.TransformLikeToEquals);
			}
			if (a.NormalizeTableauOperator())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.TableauOperator);
			}
			// Last check in the chain, so the ConnectionNormalizer step runs after every other
			// enabled rewrite.
			if (a.OffsetNormalizer())
			{
				this.AddStep(EvdeFen.Sql.NormalizationOptions.OffsetNormalizer);
			}
		}
		/// <summary>
		/// Maps one option to its step object and appends it. Some step classes serve several
		/// options and receive the option so they know which variant to perform.
		/// </summary>
		private void AddStep(EvdeFen.Sql.NormalizationOptions a)
		{
			switch (a)
			{
			// The four implicit join variants share ImplicitJoinNormalizer, which is told through
			// a which one was selected.
			case EvdeFen.Sql.NormalizationOptions.ImplicitCommaJoin:
			case EvdeFen.Sql.NormalizationOptions.ImplicitNaturalJoin:
			case EvdeFen.Sql.NormalizationOptions.ImplicitCrossJoin:
			case EvdeFen.Sql.NormalizationOptions.ImplicitInnerJoin:
				this.steps.Add(new ImplicitJoinNormalizer(a, this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.TableExprWithQuery:
				this.steps.Add(new FullNormalizer(a, this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery:
				this.steps.Add(new CriteriaWithSubQueryNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.CriteriaWithNot:
				this.steps.Add(new CriteriaWithNotNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ReplaceCaseWithNotIn:
				this.steps.Add(new CaseToNotInNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.Criteria:
				this.steps.Add(new CriteriaNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ResolveTableAlias:
				this.steps.Add(new TableAliasResolver(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.FixUniqueAlias:
				this.steps.Add(new UniqueAliasFixer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.CriteriaInJoin:
				this.steps.Add(new CriteriaInJoinNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.OperationExpression:
				this.steps.Add(new OperationExpressionNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.AppendNestedQueryTableName:
				this.steps.Add(new NestedTableNameAppender(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.RightJoin:
				this.steps.Add(new RightJoinNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.CombineCriteria:
				this.steps.Add(new CombineCriteriaNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ContradictoryCriteria:
				this.steps.Add(new ContradictoryCriteriaNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.MinimizeCriteria:
				// Unlike most steps, the criteria minimizer also receives the connection.
				this.steps.Add(new CriteriaMinimizer(this.metadata, this.connection, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ConstantColumn:
				this.steps.Add(new ConstantColumnNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.EmptyGroupBy:
				this.steps.Add(new SingleGroupByNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.FormulaAlias:
				this.steps.Add(new FormulaAliasNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.NestedJoin:
				this.steps.Add(new NestedJoinNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.Distinct:
				this.steps.Add(new DistinctNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.DistinctFrom:
				this.steps.Add(new DistinctFromNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.Count_Distinct:
				this.steps.Add(new CountDistinctNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.PredictTrue:
				this.steps.Add(new PredictTrueNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.EquiInnerJoin:
				this.steps.Add(new EquiJoinNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.FullOuterJoin:
				this.steps.Add(new FullOuterJoinNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.SemiAntiJoinIN:
				this.steps.Add(new SemiAntiJoinInNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.SemiAntiJoinEXISTS:
				this.steps.Add(new SemiAntiJoinExistsNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.FunctionSubstitute:
				// The same class serves both function substitution options; they differ only in
				// the option passed and in the rewriter set, KeyedRewriters here and
				// DefaultRewriters below.
				this.steps.Add(new FunctionResolutionNormalizer(EvdeFen.Sql.NormalizationOptions.FunctionSubstitute, this.connection, this.metadata, this.errors, FormulaRewriters.KeyedRewriters));
				return;
			case EvdeFen.Sql.NormalizationOptions.CoreFunctionSubstitute:
				this.steps.Add(new FunctionResolutionNormalizer(EvdeFen.Sql.NormalizationOptions.CoreFunctionSubstitute, this.connection, this.metadata, this.errors, FormulaRewriters.DefaultRewriters));
				return;
			case EvdeFen.Sql.NormalizationOptions.RemoveDistinctIfColumnUnique:
				this.steps.Add(new DistinctRemover(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.StrExprOrderBy:
				this.steps.Add(new StrExprOrderByNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.WrapSubExpr:
				this.steps.Add(new SubExpressionRewriter(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ConcatFlatten:
				this.steps.Add(new ConcatFlattenNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ExpandAsterisk:
				this.steps.Add(new AsteriskExpander(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.AnonymousAlias:
				this.steps.Add(new AnonymousAliasNormalizer(this.metadata, this.errors));
				return;
			// The three clauses for this alias replacement share one normalizer and are told apart
			// by the option value.
			case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInGroupBy:
			case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInOrderBy:
			case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInHaving:
				this.steps.Add(new ClauseAliasNormalizer(this.metadata, this.errors, a));
				return;
			// Same pattern as the group above: one AliasClauseNormalizer per selected clause,
			// chosen by a.
			case EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInGroupBy:
			case EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInOrderBy:
			case EvdeFen.Sql.NormalizationOptions.ReplaceByAliasInHaving:
				this.steps.Add(new AliasClauseNormalizer(this.metadata, this.errors, a));
				return;
			case EvdeFen.Sql.NormalizationOptions.ConstantInGroupBy:
				// Receives the option value like the shared normalizers, even though only
				// ConstantInGroupBy reaches it.
				this.steps.Add(new GroupByRemovalNormalizer(this.metadata, this.errors, a));
				return;
			// The only step built without metadata; it gets just the error collection.
			case EvdeFen.Sql.NormalizationOptions.DummyTable:
				this.steps.Add(new DummyTableNormalizer(this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ResolveObjectNames:
				this.steps.Add(new ObjectNameResolver(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.AnnotateTableName:
				this.steps.Add(new TableNameAnnotator(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ReplaceAliasInProjection:
				this.steps.Add(new ProjectionAliasNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ReplaceOrLogicalOperatorWithInClause:
				this.steps.Add(new OrToInClauseNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.ComparisonQuantifier:
				// ComparisonQuantifier is handled by ParserNormalizer.
				this.steps.Add(new ParserNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.MinimizeIsnullKeyColumn:
				this.steps.Add(new IsNullKeyColumnMinimizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.TableauOperator:
				this.steps.Add(new TableauOperatorNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.TransformMaxFunction:
				// Max and min rewriting share MinMaxRewriter2, which gets the connection and is
				// told which function to handle through the option value.
				this.steps.Add(new MinMaxRewriter2(EvdeFen.Sql.NormalizationOptions.TransformMaxFunction, this.connection, this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.TransformMinFunction:
				this.steps.Add(new MinMaxRewriter2(EvdeFen.Sql.NormalizationOptions.TransformMinFunction, this.connection, this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.TransformLikeToEquals:
				this.steps.Add(new LikeToEqualsNormalizer(this.metadata, this.errors));
				return;
			case EvdeFen.Sql.NormalizationOptions.RemoveCatalogColumnQualifier:
				this.steps.Add(new CatalogQualifierRemover(this.metadata, this.errors));
				return;
			// The OffsetNormalizer option is served by ConnectionNormalizer, whose argument order
			// puts the connection after the metadata.
			case EvdeFen.Sql.NormalizationOptions.OffsetNormalizer:
				this.steps.Add(new ConnectionNormalizer(this.metadata, this.connection, this.errors));
				return;
			// An option with no case here adds no step and raises no error, so it is silently
			// ignored.
			default:
				return;
			}
		}
	}
}
