/*
 * Rewrites parsed SQL statement trees into simpler forms, with one rewrite per NormalizationStep
 * subclass. Each step's ShouldApply decides whether the step runs on a statement. Apply then
 * either runs a tree-modifying rewriter through a SqlParser wrapper, or builds a StatementHandler
 * visitor and calls Process on it. The visitors share one pattern: recurse into both sides of a
 * UNION, run MetadataModifier.ModifySafely on the select, then change that SqlSelectStatement in
 * place. Steps that wrap their work in a try add any exception to the Errors collection passed in
 * by the caller, so Apply returns normally after a failed rewrite.
 */
using System;
using System.Linq;
using EvdeFen.Sql;

namespace SqlNormalization
{
/// <summary>
/// Clears a GROUP BY clause when each of its items is a constant column, or is an alias naming a
/// constant column. For example, GROUP BY k with 1 AS k in the select list ends with an empty GROUP
/// BY. A single item of any other kind leaves the whole clause untouched.
/// </summary>
internal class GroupByRedundancyVisitor : StatementHandler
{
   public GroupByRedundancyVisitor(StatementHandler next, ItemCollection<System.Exception> errors)
      : base(next, errors)
   {
    }
   public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope)
   {
      // Only query statements are handled; every other statement kind returns without changes.
      if (!(statement is EvdeFen.Sql.SqlQueryStatement))
      {
         return;
      }

      // UNION branches are visited separately, so each SELECT inside is judged on its own GROUP
      // BY.
      if (statement is EvdeFen.Sql.SqlSelectUnionStatement)
      {
         Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
         Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
         return;
      }

      EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
      // ModifySafely runs on the select before its GROUP BY is read, in the same order as the
      // other visitors here.
      MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
      modifier.ModifySafely(select);

      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> groupBy = select.GetGroupBy();

      // A null or empty GROUP BY leaves nothing to remove.
      if (groupBy == null || groupBy.Size() == 0)
      {
         return;
      }

      // Every item must pass. The first item that is neither a constant column nor an alias of one
      // returns without changes, so a mixed list such as GROUP BY 1, name is kept whole.
      for (int i = 0; i < groupBy.Size(); i++)
      {
         EvdeFen.Sql.SqlExpression expr = groupBy.Get(i);
         if (expr is EvdeFen.Sql.SqlConstantColumn)
         {
            continue;
         }

         if (expr is EvdeFen.Sql.SqlGeneralColumn)
         {
            if (IsConstantAlias((EvdeFen.Sql.SqlGeneralColumn)expr, select))
            {
               continue;
            }

            return;
         }

         return;
      }

      // Reached only when all items passed; the clause is replaced by an empty collection, with
      // false as the second argument.
      select.SetGroupByClause(new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression>(), false);
   }
   /// <summary>
   /// Reports whether the alias of column matches, by StringHelper.IsKeyMatch, the alias of a
   /// constant column in the query's select list, or else in the query of a nested-query table,
   /// searched recursively. A match on a non-constant column does not end the search, so later
   /// columns and the nested query are still checked.
   /// </summary>
   private bool IsConstantAlias(EvdeFen.Sql.SqlGeneralColumn column, EvdeFen.Sql.SqlQueryStatement query)
   {
      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = query.GetColumns();

      for (int i = 0; i < columns.Size(); i++)
      {
         EvdeFen.Sql.SqlColumn candidate = columns.Get(i);
         if (StringHelper.IsKeyMatch(column.GetAlias(), candidate.GetAlias())
            && candidate is EvdeFen.Sql.SqlConstantColumn)
         {
            return true;
         }
      }

      EvdeFen.Sql.SqlTable table = query.GetTable();
      // Descends one level per nested-query table, so an alias defined as a constant several
      // subqueries down still counts.
      if (table.IsNestedQueryTable())
      {
         return IsConstantAlias(column, table.GetQuery());
      }

      return false;
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs GroupByRedundancyVisitor. Unlike the other steps here, it takes its NormalizationOptions
/// from the caller instead of fixing one.
/// </summary>
internal sealed class GroupByRemovalNormalizer : NormalizationStep
{
   public GroupByRemovalNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors, EvdeFen.Sql.NormalizationOptions options)
      : base(options, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      // A fresh visitor with no next handler is built on each call.
      GroupByRedundancyVisitor visitor = new GroupByRedundancyVisitor(null, Errors);
      visitor.Process(statement, Metadata, scope);
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return NormalizationStep.IsSelectWithColumnsAndTable(statement);
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs ContradictionRemover over the statement through a SqlParser wrapper.
/// </summary>
internal sealed class ContradictoryCriteriaNormalizer : NormalizationStep
{
   public ContradictoryCriteriaNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.ContradictoryCriteria, metadata, errors)
   {
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return NormalizationStep.IsSelectWithColumnsAndTable(statement);
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      // The parser is built inside the try, so failures from both its construction and Modify are
      // added to Errors and Apply returns normally.
      try
      {
         ContradictionRemover remover = new ContradictionRemover();
         remover.Modify(new EvdeFen.Sql.SqlParser(statement));
      }
      catch (System.Exception ex)
      {
         Errors.Add(ex);
      }
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Rewrites a select item of the form COUNT(DISTINCT(x)), where DISTINCT is parsed as an inner
/// formula, into a single COUNT_DISTINCT(x) formula that keeps the outer alias. For example,
/// COUNT(DISTINCT(id)) AS n at index 2 becomes COUNT_DISTINCT(id) AS n at index 2, so column order
/// is kept.
/// </summary>
internal sealed class CountDistinctVisitor : StatementHandler
{
   public CountDistinctVisitor(StatementHandler next, ItemCollection<System.Exception> errors)
      : base(next, errors)
   {
   }
   public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope)
   {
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
      MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
      modifier.ModifySafely(select);

      // The rewrite is skipped entirely when SqlQueryAnalysis.HasNonAggregateColumn reports false
      // for the select list.
      if (!SqlQueryAnalysis.HasNonAggregateColumn(select.GetColumns()))
      {
         return;
      }

      // GetColumns() is read on each pass, and Set replaces the item at the current index, so the
      // loop edits the collection it walks without changing its size.
      for (int i = 0; i < select.GetColumns().Size(); i++)
      {
         EvdeFen.Sql.SqlColumn column = select.GetColumns().Get(i);
         if (!(column is EvdeFen.Sql.SqlFormulaColumn))
         {
            continue;
         }

         if (!StringHelper.IsKeyMatch("COUNT", column.GetColumnName()))
         {
            continue;
         }

         EvdeFen.Sql.SqlFormulaColumn count = (EvdeFen.Sql.SqlFormulaColumn)column;
         // Only the first parameter of COUNT is examined; any further parameters play no part in
         // the match.
         EvdeFen.Sql.SqlExpression parameter = count.GetParameters().Get(0);
         if (!(parameter is EvdeFen.Sql.SqlFormulaColumn))
         {
            continue;
         }

         EvdeFen.Sql.SqlFormulaColumn inner = (EvdeFen.Sql.SqlFormulaColumn)parameter;
         if (StringHelper.IsKeyMatch("DISTINCT", inner.GetColumnName()))
         {
            // The inner DISTINCT formula's parameters become the new formula's parameters, and the
            // outer COUNT's alias is carried over.
            EvdeFen.Sql.SqlFormulaColumn countDistinct = new EvdeFen.Sql.SqlFormulaColumn("COUNT_DISTINCT", count.GetAlias(),
               inner.GetParameters());
            select.GetColumns().Set(i, countDistinct);
         }
      }
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs CountDistinctVisitor over the statement, cast to a query statement.
/// </summary>
internal sealed class CountDistinctNormalizer : NormalizationStep
{
   public CountDistinctNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.Count_Distinct, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope) 
   {
      CountDistinctVisitor visitor = new CountDistinctVisitor(null, Errors);
      visitor.Process((EvdeFen.Sql.SqlQueryStatement)statement, Metadata, scope);
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return NormalizationStep.IsSelectWithColumnsAndTable(statement);
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Moves join conditions rejected by NormalizationHelper.HasOnlyColumnComparisons out of the ON
/// clauses of an all-INNER join chain and ANDs them onto WHERE. It then qualifies the select
/// columns with the base table's alias. If HasOnlyColumnComparisons accepts a.id = b.id but rejects
/// b.x = 5, then FROM a JOIN b ON a.id = b.id AND b.x = 5 WHERE a.y = 1 ends as ON a.id = b.id with
/// WHERE a.y = 1 AND b.x = 5.
/// </summary>
internal sealed class CriteriaInJoinVisitor : StatementHandler
{
   /// <summary>
   /// One qualifier serves the whole visitor; UseTable resets its table for each select handled,
   /// including each UNION branch.
   /// </summary>
   private AliasQualifier qualifier = new AliasQualifier();
   public CriteriaInJoinVisitor(StatementHandler next, ItemCollection<System.Exception> errors)
      : base(next, errors)
   {
   }
   public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope)
   {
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
      MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
      modifier.ModifySafely(select);

      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = select.GetColumns();
      EvdeFen.Sql.SqlConditionNode criteria = select.GetCriteria();
      EvdeFen.Sql.SqlTable table = select.GetTable();
      // A select without a FROM table has no join chain to work on.
      if (table == null)
      {
         return;
      }

      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlJoin> joins = select.GetJoins();
      // A null join collection leaves allInner true. Any join that is not INNER stops the scan and
      // leaves the statement unchanged.
      bool allInner = true;
      if (joins != null)
      {
         using (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlJoin> joinEnum = joins.GetEnumerator())
         {
            while (joinEnum.MoveNext())
            {
               EvdeFen.Sql.SqlJoin join = joinEnum.Current;
               if (EvdeFen.Sql.JoinType.INNER == join.GetJoinType())
               {
                  continue;
               }

               allInner = false;
               break;
            }
         }
      }

      if (!allInner)
      {
         return;
      }

      // When SqlQueryAnalysis.IsJoinChainValid accepts the chain starting at the base table's
      // join, the statement is left as is.
      if (SqlQueryAnalysis.IsJoinChainValid(table.GetJoin()))
      {
         return;
      }

      // One-element arrays act as in/out parameters: MoveJoinCriteria replaces element 0 of each
      // with the rebuilt table and the combined WHERE condition.
      EvdeFen.Sql.SqlTable[] tableHolder = { table };
      EvdeFen.Sql.SqlConditionNode[] criteriaHolder = { criteria };
      MoveJoinCriteria(tableHolder, criteriaHolder);

      string alias = table.GetAlias();
      // The qualifier is given a bare table carrying only the base table's alias, so column
      // rewriting sees that alias alone.
      EvdeFen.Sql.SqlTable aliasTable = EvdeFen.Sql.SqlTable.CreateBuilder(alias).Build();

      qualifier.UseTable(aliasTable);

      for (int i = 0; i < columns.Size(); i++)
      {
         EvdeFen.Sql.SqlColumn column = columns.Get(i);
         // RewriteExpression may return the same instance; only a different instance is written
         // back, at the same index.
         EvdeFen.Sql.SqlColumn rewritten = (EvdeFen.Sql.SqlColumn)NormalizationHelper.RewriteExpression(column, null, qualifier);
         if (rewritten != column)
         {
            columns.Set(i, rewritten);
         }
      }

      select.SetColumns(columns);

      // WHERE and the table come from the holders filled by MoveJoinCriteria; until these calls
      // the select still holds its original ones.
      select.SetCriteria(criteriaHolder[0]);
      select.SetTable(tableHolder[0]);
   }
   /// <summary>
   /// Walks the join chain from the base table, strips rejected conditions from each ON clause into
   /// criteriaHolder, and rebuilds the chain with the cleaned joins. Tables are rebuilt with
   /// builders that copy catalog, schema, name, alias, nested join, query, table-valued function,
   /// cross apply and pivot, so only the join differs from the source. When the base table has no
   /// join, the original table is returned and WHERE is unchanged.
   /// </summary>
   private static void MoveJoinCriteria(EvdeFen.Sql.SqlTable[] tableHolder, EvdeFen.Sql.SqlConditionNode[] criteriaHolder)
   {
      EvdeFen.Sql.SqlTable original = tableHolder[0];
      EvdeFen.Sql.SqlTable result = tableHolder[0];
      EvdeFen.Sql.SqlConditionNode outerCriteria = criteriaHolder[0];
      // Cleared so that ExtractCriteria gathers only conditions taken out of joins; the original
      // WHERE is ANDed back in front at the end.
      criteriaHolder[0] = null;

      EvdeFen.Sql.SqlTable current = original;
      ItemList2<EvdeFen.Sql.SqlTable> tables = new ItemList2<EvdeFen.Sql.SqlTable>();
      EvdeFen.Sql.SqlJoin join = current.GetJoin();
      while (join != null)
      {
         EvdeFen.Sql.SqlConditionNode condition = join.GetCondition();

         // An ON clause accepted as a whole is kept unchanged. Otherwise ExtractCriteria splits
         // it, and the join is recreated with what remains, which is null when every part was
         // moved.
         bool onlyColumns = NormalizationHelper.HasOnlyColumnComparisons(condition);
         if (!onlyColumns)
         {
            EvdeFen.Sql.SqlConditionNode[] conditionHolder = { condition };
            ExtractCriteria(conditionHolder, criteriaHolder);
            join = new EvdeFen.Sql.SqlJoin(join.GetJoinType(), join.GetTable(), conditionHolder[0], join.IsEach(), join.HasOuter());
         }

         // This copy of current gets the cleaned join, but that join still points at the next
         // table as it was before rebuilding; the second loop below relinks them.
         current = EvdeFen.Sql.SqlTable.CreateBuilder(current.GetCatalog(), current.GetSchema(), current.GetName())
            .SetAlias(current.GetAlias())
            .SetJoin(join)
            .SetNestedJoin(current.GetNestedJoin())
            .SetQuery(current.GetQuery())
            .SetTableValueFunction(current.GetTableValueFunction())
            .SetCrossApply(current.GetCrossApply())
            .SetPivot(current.GetPivot())
            .Build();
         tables.Add(current);

         // Advance along the chain: the joined table becomes current, and its own join is examined
         // next.
         current = join.GetTable();
         join = current.GetJoin();
      }

      // result starts from tables.d(tables.K() - 1). Each pass takes result as the inner table and
      // builds a copy of tables.d(i - 1) whose join keeps its type, condition and flags but points
      // at that inner table. The copy becomes the new result, so the rebuilt entries are nested
      // into one chain.
      if (tables.K() > 0)
      {
         result = tables.d(tables.K() - 1);
         for (int i = tables.K() - 1; i >= 1; i--)
         {
            EvdeFen.Sql.SqlTable inner = result;
            EvdeFen.Sql.SqlTable outer = tables.d(i - 1);
            EvdeFen.Sql.SqlJoin outerJoin = outer.GetJoin();
            outer = EvdeFen.Sql.SqlTable.CreateBuilder(outer.GetCatalog(), outer.GetSchema(), outer.GetName())
               .SetAlias(outer.GetAlias())
               .SetJoin(new EvdeFen.Sql.SqlJoin(outerJoin.GetJoinType(), inner, outerJoin.GetCondition(), outerJoin.IsEach(), outerJoin.HasOuter()))
               .SetNestedJoin(outer.GetNestedJoin())
               .SetQuery(outer.GetQuery())
               .SetTableValueFunction(outer.GetTableValueFunction())
               .SetCrossApply(outer.GetCrossApply())
               .SetPivot(outer.GetPivot())
               .Build();
            result = outer;
         }
      }

      tableHolder[0] = result;

      // The original WHERE goes on the left: a.y = 1 plus the extracted b.x = 5 becomes a.y = 1
      // AND b.x = 5. With nothing extracted, the original WHERE is returned as is; with no
      // original WHERE, the extracted conditions alone become it.
      if (outerCriteria != null)
      {
         if (criteriaHolder[0] != null)
         {
            criteriaHolder[0] = new EvdeFen.Sql.SqlCondition(outerCriteria, EvdeFen.Sql.SqlLogicalOperator.And, criteriaHolder[0]);
         }
         else
         {
            criteriaHolder[0] = outerCriteria;
         }
      }
   }
   /// <summary>
   /// Splits the condition tree in conditionHolder[0]. Leaves rejected by HasOnlyColumnComparisons
   /// are removed and ANDed onto criteriaHolder[0], and what is left is written back to
   /// conditionHolder[0], or null when nothing remains.
   /// </summary>
   private static void ExtractCriteria(EvdeFen.Sql.SqlConditionNode[] conditionHolder, EvdeFen.Sql.SqlConditionNode[] criteriaHolder)
   {
      EvdeFen.Sql.SqlConditionNode node = conditionHolder[0];
      EvdeFen.Sql.SqlConditionNode remaining = conditionHolder[0];
      EvdeFen.Sql.SqlConditionNode extracted = criteriaHolder[0];
      EvdeFen.Sql.SqlConditionNode newExtracted = criteriaHolder[0];

      // A compound node is handled side by side; a side accepted as a whole is kept untouched, and
      // only a rejected side is recursed into.
      if (node is EvdeFen.Sql.SqlCondition)
      {
         EvdeFen.Sql.SqlCondition condition = (EvdeFen.Sql.SqlCondition)conditionHolder[0];
         EvdeFen.Sql.SqlConditionNode left = (EvdeFen.Sql.SqlConditionNode)condition.GetLeft();
         EvdeFen.Sql.SqlConditionNode[] leftHolder = { left };
         bool leftChanged = false;
         bool rightChanged = false;
         if (!NormalizationHelper.HasOnlyColumnComparisons(left))
         {
            ExtractCriteria(leftHolder, criteriaHolder);
            leftChanged = true;
         }

         EvdeFen.Sql.SqlConditionNode right = (EvdeFen.Sql.SqlConditionNode)condition.GetRight();
         EvdeFen.Sql.SqlConditionNode[] rightHolder = { right };
         if (!NormalizationHelper.HasOnlyColumnComparisons(right))
         {
            ExtractCriteria(rightHolder, criteriaHolder);
            rightChanged = true;
         }

         // When one side was emptied, the other side replaces the whole node and the logical
         // operator is dropped. For A AND b.x = 5 with only the right leaf rejected, remaining
         // becomes A.
         if (leftChanged || rightChanged)
         {
            if (leftHolder[0] != null && rightHolder[0] != null)
            {
               remaining = new EvdeFen.Sql.SqlCondition(leftHolder[0], condition.GetLogicOp(), rightHolder[0]);
               newExtracted = criteriaHolder[0];
            }
            else if (leftHolder[0] != null)
            {
               remaining = leftHolder[0];
               newExtracted = criteriaHolder[0];
            }
            else if (rightHolder[0] != null)
            {
               remaining = rightHolder[0];
               newExtracted = criteriaHolder[0];
            }
            else
            {
               remaining = null;
               newExtracted = criteriaHolder[0];
            }
         }
      }
      else if (node is EvdeFen.Sql.SqlCriteria)
      {
         // A leaf criteria node is either kept entirely or moved entirely.
         EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)node;
         if (!NormalizationHelper.HasOnlyColumnComparisons(criteria))
         {
            remaining = null;
            // A new condition is appended to the right of what was already extracted, so the moved
            // conditions keep the order in which the walk met them.
            if (newExtracted != null)
            {
               newExtracted = new EvdeFen.Sql.SqlCondition(extracted, EvdeFen.Sql.SqlLogicalOperator.And, criteria);
            }
            else
            {
               newExtracted = criteria;
            }
         }
      }

      // Both holders are written for every node kind; a node of neither type leaves them as they
      // were.
      conditionHolder[0] = remaining;
      criteriaHolder[0] = newExtracted;
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs CriteriaInJoinVisitor over the statement, cast to a query statement.
/// </summary>
internal sealed class CriteriaInJoinNormalizer : NormalizationStep
{
   public CriteriaInJoinNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.CriteriaInJoin, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      CriteriaInJoinVisitor visitor = new CriteriaInJoinVisitor(null, Errors);
      visitor.Process((EvdeFen.Sql.SqlQueryStatement)statement, Metadata, scope);
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return NormalizationStep.IsSelectWithColumnsAndTable(statement);
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs ConditionNormalizer over the statement through a SqlParser wrapper.
/// </summary>
internal sealed class CriteriaNormalizer : NormalizationStep
{
   public CriteriaNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.Criteria, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      // The parser is built before the try, so only exceptions from Modify are added to Errors; an
      // exception from the parser constructor reaches the caller.
      EvdeFen.Sql.SqlParser parser = new EvdeFen.Sql.SqlParser(statement);
      try
      {
         new ConditionNormalizer().Modify(parser);
      }
      catch (System.Exception ex)
      {
         Errors.Add(ex);
      }
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return NormalizationStep.IsSelectWithColumnsAndTable(statement);
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Same shape as CriteriaNormalizer, but runs ConditionNormalizer2 under the CriteriaWithNot
/// option.
/// </summary>
internal sealed class CriteriaWithNotNormalizer : NormalizationStep
{
   public CriteriaWithNotNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.CriteriaWithNot, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      EvdeFen.Sql.SqlParser parser = new EvdeFen.Sql.SqlParser(statement);
      try
      {
         new ConditionNormalizer2().Modify(parser);
      }
      catch (System.Exception ex)
      {
         Errors.Add(ex);
      }
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return NormalizationStep.IsSelectWithColumnsAndTable(statement);
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs SemiJoinRewriter under the CriteriaWithSubQuery option with no next handler.
/// </summary>
internal sealed class CriteriaWithSubQueryNormalizer : NormalizationStep
{
   public CriteriaWithSubQueryNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      SemiJoinRewriter rewriter = new SemiJoinRewriter(EvdeFen.Sql.NormalizationOptions.CriteriaWithSubQuery, null, Errors);
      rewriter.Process((EvdeFen.Sql.SqlQueryStatement)statement, Metadata, scope);
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return NormalizationStep.IsSelectWithColumnsAndTable(statement);
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Replaces SELECT DISTINCT over a single constant column with a plain select limited to one row.
/// For example, SELECT DISTINCT 1 FROM t becomes SELECT 1 FROM t with limit 1, since every row
/// carries the same value.
/// </summary>
internal sealed class DistinctToLimitVisitor : StatementHandler
{
   public DistinctToLimitVisitor(StatementHandler next, ItemCollection<System.Exception> errors)
      : base(next, errors)
   {
   }
   public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope)
   {
      // Each UNION branch is rewritten on its own.
      if ((statement is EvdeFen.Sql.SqlSelectUnionStatement))
      {
         Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
         Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
         return;
      }

      MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
      modifier.ModifySafely(statement);

      EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
      // Selects without a FROM table are skipped.
      if (select.GetTable() == null)
      {
         return;
      }

      // All three tests must hold; two columns, or one non-constant column, keep DISTINCT.
      if (select.IsDistinct() && select.GetColumns().Size() == 1 && select.GetColumns().Get(0) is EvdeFen.Sql.SqlConstantColumn)
      {
         select.SetDistinct(false);
         select.SetLimitExpr(LimitOne);
      }
   }

   /// <summary>
   /// One shared expression instance is set as the limit of every select rewritten by any instance
   /// of this class.
   /// </summary>
   private static readonly EvdeFen.Sql.SqlValueExpression LimitOne = new EvdeFen.Sql.SqlValueExpression(new EvdeFen.Sql.SqlValue(EvdeFen.Sql.SqlValueType.NUMBER, "1"));
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs DistinctFromRewriter, catching its exceptions into Errors. It accepts data-changing
/// statements as well as queries.
/// </summary>
internal sealed class DistinctFromNormalizer : NormalizationStep
{
   public DistinctFromNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.DistinctFrom, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      try
      {
         new DistinctFromRewriter().Modify(new EvdeFen.Sql.SqlParser(statement));
      }
      catch (System.Exception ex)
      {
         Errors.Add(ex);
      }
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      // Accepted kinds are SqlXsertStatement, update, delete, any query statement and
      // SqlGetDeletedStatement; everything else is skipped.
      return statement is EvdeFen.Sql.SqlXsertStatement
         || statement is EvdeFen.Sql.SqlUpdateStatement
         || statement is EvdeFen.Sql.SqlDeleteStatement
         || statement is EvdeFen.Sql.SqlQueryStatement
         || statement is EvdeFen.Sql.SqlGetDeletedStatement;
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Turns SELECT DISTINCT into GROUP BY, in one of two ways chosen by the branches below; selects
/// without a table are skipped.
/// </summary>
internal sealed class DistinctToGroupByVisitor : StatementHandler
{
   public DistinctToGroupByVisitor(StatementHandler next, ItemCollection<System.Exception> errors)
      : base(next, errors)
   {
   }
   public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope)
   {
      if (statement is EvdeFen.Sql.SqlSelectUnionStatement)
      {
         Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
         Handle(((EvdeFen.Sql.SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
         return;
      }

      MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
      modifier.ModifySafely(statement);

      EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
      if (select.GetTable() == null)
      {
         return;
      }

      // First case: DISTINCT with a column for which HasNonAggregateColumn is true. The select is
      // pushed into a nested query, and the outer select groups by the inner column aliases. If
      // the builder renders both uses of a + b alike, SELECT DISTINCT a + b AS s FROM t WHERE c >
      // 0 ORDER BY a + b becomes SELECT s FROM (SELECT a + b AS s FROM t WHERE c > 0) t GROUP BY s
      // ORDER BY s.
      if (select.IsDistinct() && SqlQueryAnalysis.HasNonAggregateColumn(select.GetColumns()))
      {
         // ORDER BY items are mapped to select aliases on a clone. If any item matches no select
         // column, the method returns, and the select keeps its DISTINCT, columns and ORDER BY.
         EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> orderBy = select.GetOrderBy();
         if (orderBy != null
            && orderBy.Size() > 0)
         {
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> newOrderBy =
               (EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec>)orderBy.Clone();

            GroupByExpressionMapper mapper = new GroupByExpressionMapper();
            mapper.CaptureColumnTexts(select.GetColumns());

            for (int i = 0; i < newOrderBy.Size(); i++)
            {
               EvdeFen.Sql.SqlOrderSpec spec = newOrderBy.Get(i);
               EvdeFen.Sql.SqlExpression expr = spec.GetExpr();
               if (mapper.IsGroupByExpression(expr, null))
               {
                  EvdeFen.Sql.SqlExpression mapped = mapper.MapToGroupByColumn(expr, null);
                  // This is a reference comparison: items that come back unchanged keep their
                  // original spec object.
                  if (mapped != expr)
                  {
                     newOrderBy.Set(i, new EvdeFen.Sql.SqlOrderSpec(mapped, spec.GetOrder(), spec.IsNullsFirst(), spec.HasNulls()));
                  }
               }
               else
               {
                  return;
               }
            }

            select.SetOrderBy(newOrderBy);
         }

         // The inner select keeps the original column objects. The outer select refers to each by
         // its alias, and those same alias references form the GROUP BY list.
         EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> outerColumns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
         EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> innerColumns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
         foreach (EvdeFen.Sql.SqlColumn column in select.GetColumns())
         {
            innerColumns.Add(column);
            outerColumns.Add(new EvdeFen.Sql.SqlGeneralColumn(column.GetAlias()));
         }

         EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> groupBy = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression>();
         foreach (EvdeFen.Sql.SqlColumn column in outerColumns)
         {
            groupBy.Add(column);
         }

         // The inner select takes the original WHERE, HAVING, GROUP BY, table, parameters and
         // dialect processor with an empty ORDER BY; ordering stays on the outer select.
         EvdeFen.Sql.SqlSelectStatement innerSelect = new EvdeFen.Sql.SqlSelectStatement(
            innerColumns,
            select.GetHavingClause(),
            select.GetCriteria(),
            new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec>(),
            select.GetGroupBy(),
            select.GetEachGroupBy(),
            select.GetTable(),
            select.GetParameterList(),
            select.GetFromLast(),
            null,
            null,
            false,
            select.GetDialectProcessor());

         // The nested query is given the original table's alias, so the outer select names its
         // source the same way as before.
         EvdeFen.Sql.SqlTable nestedTable = EvdeFen.Sql.SqlTable.CreateNestedQueryBuilder(innerSelect)
            .SetAlias(select.GetTable().GetAlias())
            .Build();

         // WHERE and HAVING now live in the inner select and are cleared here, so the outer select
         // does not carry them as well.
         select.SetColumns(outerColumns);
         select.SetGroupByClause(groupBy, select.GetEachGroupBy());
         select.SetTable(nestedTable);
         select.SetDistinct(false);
         select.SetCriteria(null);
         select.SetHavingClause(null);
      }
      else if (select.IsDistinct() && select.GetGroupBy().Size() == 0 && !SqlQueryAnalysis.HasNonWindowColumn(select.GetColumns()))
      {
         // Second case: DISTINCT with an empty GROUP BY and a select list for which
         // HasNonWindowColumn is false. Each column is added to the existing GROUP BY collection,
         // by alias when it has one, and DISTINCT is dropped; no subquery is built.
         EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> groupBy = select.GetGroupBy();
         foreach (EvdeFen.Sql.SqlColumn column in select.GetColumns())
         {
            if (column.HasAlias())
            {
               groupBy.Add(new EvdeFen.Sql.SqlGeneralColumn(column.GetAlias()));
            }
            else
            {
               groupBy.Add(column);
            }
         }

         select.SetDistinct(false);
         select.SetGroupByClause(groupBy, select.GetEachGroupBy());
      }
   }

   /// <summary>
   /// Matches expressions against the select list, either by alias or by the SQL text that
   /// SqlBuilder renders, so ORDER BY items can be rewritten to column aliases. CaptureColumnTexts
   /// must run before the other two methods, which read the columns and texts it stores.
   /// </summary>
   internal sealed class GroupByExpressionMapper : ColumnAliasMapBase
   {
      public GroupByExpressionMapper() 
      {
         // If the builder can't be created, it stays null. IsGroupByExpression then answers false
         // and MapToGroupByColumn returns its input, so any ORDER BY makes
         // DistinctToGroupByVisitor leave the select unchanged.
         try
         {
            builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
         }
         catch (System.Exception) { }
      }
      public void CaptureColumnTexts(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns) 
      {
         this.columns = columns;
         // columnTexts stays aligned with columns by index. Each column adds exactly one entry:
         // the rendered text for a formula column, and null for any other column or when rendering
         // throws.
         this.columnTexts = new ItemCollection<string>();
         foreach (EvdeFen.Sql.SqlColumn column in columns)
         {
            bool added = false;
            try
            {
               if (builder != null && column is EvdeFen.Sql.SqlFormulaColumn)
               {
                  this.columnTexts.Add(builder.BuildExpr(column));
                  added = true;
               }
            }
            catch (System.Exception) { }
            if (!added)
            {
               this.columnTexts.Add(null);
            }
         }
      }
      public bool IsGroupByExpression(EvdeFen.Sql.SqlExpression expr, EvdeFen.Sql.SqlExpression parent) 
      {
         if (builder == null || !(expr is EvdeFen.Sql.SqlColumn))
         {
            return false;
         }

         // An alias reference matching any select column's alias is accepted without rendering.
         if (expr is EvdeFen.Sql.SqlGeneralColumn)
         {
            EvdeFen.Sql.SqlGeneralColumn general = (EvdeFen.Sql.SqlGeneralColumn)expr;
            for (int i = 0; i < columns.Size(); i++)
            {
               EvdeFen.Sql.SqlColumn column = columns.Get(i);
               if (StringHelper.IsKeyMatch(general.GetAlias(), column.GetAlias()))
               {
                  return true;
                }
             }
         }
         string text;
         try
         {
            text = builder.BuildExpr(expr);
         }
         catch (System.Exception)
         {
            return false;
         }
         // Otherwise the rendered text must equal, by case-sensitive string Equals, the stored
         // text of some formula column; null or empty entries are skipped.
         for (int i = 0; i < columns.Size(); i++)
         {
            string columnText = this.columnTexts.ItemAt(i);
            if (StringHelper.IsNullOrEmpty(columnText))
            {
               continue;
            }

            if (text.Equals(columnText))
            {
               return true;
            }
         }

         return false;
      }
      /// <summary>
      /// Returns an alias reference for the first formula column whose rendered text equals that of
      /// expr, or else expr itself. An alias reference that IsGroupByExpression accepted by alias
      /// alone gets no text match unless its rendering equals a formula's text, so it comes back as
      /// is.
      /// </summary>
      public EvdeFen.Sql.SqlExpression MapToGroupByColumn(EvdeFen.Sql.SqlExpression expr, EvdeFen.Sql.SqlExpression parent) 
      {
         if (builder == null || !(expr is EvdeFen.Sql.SqlColumn)) 
         {
            return expr;
         }

         string text;
         try
         {
            text = builder.BuildExpr(expr);
         }
         catch (System.Exception)
          {
            return expr;
         }

         for (int i = 0; i < columns.Size(); i++)
         {
            EvdeFen.Sql.SqlColumn column = columns.Get(i);
            string columnText = this.columnTexts.ItemAt(i);
            if (StringHelper.IsNullOrEmpty(columnText))
            {
               continue;
            }

            if (text.Equals(columnText))
            {
               return new EvdeFen.Sql.SqlGeneralColumn(column.GetAlias());
            }
         }

         return expr;
      }
      /// <summary>
      /// columns and columnTexts are set by CaptureColumnTexts and are null until it runs.
      /// </summary>
      private EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns;
      private ItemCollection<string> columnTexts;
      /// <summary>
      /// Null when SqlBuilder.CreateBuilder threw in the constructor.
      /// </summary>
      private EvdeFen.Sql.SqlBuilder builder;
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Links three handlers through their next arguments, with WildcardExpander2 outermost, then
/// DistinctToLimitVisitor, then DistinctToGroupByVisitor, and calls Process on the outermost.
/// </summary>
internal sealed class DistinctNormalizer : NormalizationStep
{
   public DistinctNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.Distinct, metadata, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      StatementHandler handler = new DistinctToGroupByVisitor(null, Errors);
      handler = new DistinctToLimitVisitor(handler, Errors);
      handler = new WildcardExpander2(handler, Errors, true);
      handler.Process((EvdeFen.Sql.SqlQueryStatement)statement, Metadata, scope);
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      // Analysis failures are added to Errors, and the detector is still asked for HasDistinct, so
      // an analysis that threw partway can still enable the step.
      StatementFeatureDetector detector = new StatementFeatureDetector();
      try
      {
         detector.Analyze(statement);
      }
      catch (System.Exception ex) 
      {
         Errors.Add(ex);
      }
      return detector.HasDistinct();
   }
}

}

namespace SqlNormalization
{

/// <summary>
/// Gives a SELECT with no FROM the table named #DUMMY, after clearing its ORDER BY and GROUP BY. A
/// select that already has a table is left alone.
/// </summary>
internal sealed class DummyTableVisitor : StatementHandler
{
   public DummyTableVisitor(StatementHandler next, ItemCollection<System.Exception> errors)
      : base(next, errors)
   {
   }
   public override void Handle(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.IDataMetadata metadata, CommonTableScope scope)
   {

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

      MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
      modifier.ModifySafely(statement);

      EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;

      if (select.GetTable() != null)
      {
         return;
      }

      // Both clauses are emptied before the table is set, so SELECT 1 ORDER BY 1 becomes SELECT 1
      // FROM #DUMMY with no ORDER BY.
      if (select.GetOrderBy() != null && select.GetOrderBy().Size() > 0)
      {
         select.SetOrderBy(new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec>());
      }

      if (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0)
      {
         select.SetGroupByClause(new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression>(), false);
      }

      select.SetTable(EvdeFen.Sql.SqlTable.CreateBuilder(DummyTableName).Build());
   }
   /// <summary>
   /// Name given to the table set on table-less selects.
   /// </summary>
   private static readonly string DummyTableName = "#DUMMY";
}

}

namespace SqlNormalization
{

/// <summary>
/// Runs DummyTableVisitor on any query statement. The step holds no metadata, and the visitor
/// receives null metadata, which it hands on to MetadataModifier.
/// </summary>
internal sealed class DummyTableNormalizer : NormalizationStep
{
   public DummyTableNormalizer(ItemCollection<System.Exception> errors)
      : base(EvdeFen.Sql.NormalizationOptions.DummyTable, null, errors)
   {
   }
   public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope)
   {
      DummyTableVisitor visitor = new DummyTableVisitor(null, Errors);
      visitor.Process(statement, null, scope);
   }
   protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement)
   {
      return (statement is EvdeFen.Sql.SqlQueryStatement);
   }

}

}
