using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
  /**
   * This rule modifies select-statements so that references to aliases of the
   * select list in the group-by, order-by or having clause are replaced by the
   * aliased columns.
   */
  internal sealed class ClauseAliasReplacer : StatementHandler
  {
      /**
       * Indicates which clause to replace aliases for
       */
      private readonly CLAUSE_TYPE clause;

      /**
       * The visitor to apply while this rewrite rule
       * is executing.
       */
      private readonly AliasReplacementVisitor visitor;

      /**
       * Constructs a new copy of this rewrite rule.
       *
       * <param name="next">The handler to apply after this rule.</param>
       * <param name="errors">The collection to append error to.</param>
       * <param name="clause">The clause to target</param>
       */
      public ClauseAliasReplacer(
          StatementHandler next, 
          ItemCollection<Exception> errors, 
          CLAUSE_TYPE clause
      ) : base(next, errors)
      {
          this.clause = clause;
          // One visitor is created per handler and reused across statements; SetSelectColumns
          // resets its aliases for each select.
          visitor = new AliasReplacementVisitor(this.clause);
      }

      /**
       * Applies the rules required for normalization for the
       * specified Sql statement.
       *
       * <param name="statement">The Sql statement for which to apply this normalization rule.</param>
       * <param name="metadata">The underlying data transaction handling access to columns.</param>
       * <param name="scope">Scope used to resolve common table expressions in the query</param>
       */
      public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
      {
          if(!(statement is SqlQueryStatement))
          {
              return;
          }

          if(statement is SqlSelectUnionStatement)
          {
              Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
              Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
              return;
          }

          SqlSelectStatement select = (SqlSelectStatement)statement;

          // A select without a table has no columns to take aliases from, so nothing is replaced.
          if(select.GetTable() == null)
          {
              //Dual queries don't have an owner
              return;
          }

          MetadataModifier modifier = new MetadataModifier(this, this.Errors, metadata, scope);
          modifier.ModifySafely(statement);

          // Nothing is done when the target clause is empty. GetGroupBy and GetOrderBy are
          // expected not to return null here.
          if(clause == CLAUSE_TYPE.GROUPBY && select.GetGroupBy().Size() == 0)
          {
              return;
          }

          if(clause == CLAUSE_TYPE.ORDERBY && select.GetOrderBy().Size() == 0)
          {
              return;
          }

          if(clause == CLAUSE_TYPE.HAVING && select.GetHavingClause() == null)
          {
              return;
          }

          SqlCollection<SqlColumn> aliasedColumns = new SqlCollection<SqlColumn>();
          foreach(SqlColumn column in select.GetColumns())
          {
              if(column.HasAlias())
              {
                  aliasedColumns.Add(column);
              }
          }

          visitor.SetSelectColumns(aliasedColumns);

          if(clause == CLAUSE_TYPE.GROUPBY)
          {
              SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
              for(int index = 0, count = groupBy.Size();index < count;index++)
              {
                  SqlExpression rewritten = NormalizationHelper.RewriteExpression(groupBy.Get(index), null, visitor);
                  if(rewritten != groupBy.Get(index))
                  {
                      groupBy.Set(index, rewritten);
                  }
              }
              select.SetGroupByClause(groupBy, select.GetEachGroupBy());
          }

          if(clause == CLAUSE_TYPE.ORDERBY)
          {
              SqlCollection<SqlOrderSpec> orderBy = select.GetOrderBy();
              for(int index = 0,count = orderBy.Size();index < count;index++)
              {
                  SqlOrderSpec spec = orderBy.Get(index);
                  SqlExpression expression = spec.GetExpr();
                  SqlExpression rewritten = NormalizationHelper.RewriteExpression(expression, null, visitor);
                  if(rewritten != expression)
                  {
                      orderBy.Set(index, new SqlOrderSpec(rewritten, spec.GetOrder(), spec.IsNullsFirst(), spec.HasNulls()));
                  }
              }
              select.SetOrderBy(orderBy);
          }

          if(clause == CLAUSE_TYPE.HAVING)
          {
              SqlConditionNode having = select.GetHavingClause();
              having = (SqlConditionNode)NormalizationHelper.RewriteExpression(having, null, visitor);
              select.SetHavingClause(having);
          }
      }

      /**
       * Support class for implementing this rewrite rule
       */
      internal sealed class AliasReplacementVisitor : ColumnAliasMapBase
      {
          /**
           * Local storage of aliased columns
           */
          private SqlCollection<SqlColumn> aliasedColumns;

          /**
           * Indicates which clause the visitor happens to be traversing
           * at the moment.
           */
          private readonly CLAUSE_TYPE clause;

          /**
           * Set the aliased columns
           */
          public void SetSelectColumns(SqlCollection<SqlColumn> columns)
          {
              aliasedColumns = columns;
          }

          /**
           * <code>AliasReplacementVisitor</code> Constructs a new visitor instance with
           * the specified initial parameters.
           *
           * <param name="clause">The clause being traversed at injection.</param>
           */
          public AliasReplacementVisitor(CLAUSE_TYPE clause)
          {
              this.clause = clause;
          }

          public bool IsAliasReference(SqlExpression expression, SqlExpression parent)
          {
              if(!(expression is SqlGeneralColumn))
              {
                  return false;
              }

              // In GROUP BY only top-level references (parent null) are replaced; in ORDER BY and
              // HAVING references are replaced at any depth.
              if((parent != null || this.clause != CLAUSE_TYPE.GROUPBY) && this.clause != CLAUSE_TYPE.ORDERBY && this.clause != CLAUSE_TYPE.HAVING)
              {
                  return false;
              }

              // The reference name is read through GetAlias of the referring column and compared
              // with each select-list alias.
              string reference = ((SqlGeneralColumn)(expression)).GetAlias();
              foreach(SqlColumn column in aliasedColumns)
              {
                  string alias = column.GetAlias();
                  if(StringHelper.IsKeyMatch(alias, reference))
                  {
                      return true;
                  }
              }
              return false;
          }

          public SqlExpression ReplaceWithAliasedExpression(SqlExpression expression, SqlExpression parent)
          {
              string reference = ((SqlGeneralColumn)(expression)).GetAlias();
              foreach(SqlColumn column in aliasedColumns)
              {
                  string alias = column.GetAlias();
                  if(StringHelper.IsKeyMatch(alias, reference))
                  {
                      ColumnRebuilder builder = new ColumnRebuilder();
                      // The first matching select-list column replaces the reference, with its
                      // alias cleared so the clause holds the bare expression.
                      return builder.SetColumn(column).SetAlias(null).BuildColumn();
                  }
              }
              return expression;
          }
      }
  }
}
