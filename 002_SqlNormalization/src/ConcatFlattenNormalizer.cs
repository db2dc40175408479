/*
 * Rewrites chains of the CONCAT operator in select columns into one CONCAT formula column, so a
 * chain over a, b and c becomes CONCAT(a, b, c). ConcatFlattenNormalizer runs
 * ConcatFlatteningVisitor, which recurses into union arms. The visitor passes each column,
 * together with a ConcatExpressionRewriter, to NormalizationHelper.RewriteExpression. The rewriter
 * flattens a chain and rewrites each operand again, so chains nested inside operands are flattened
 * as well.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class ConcatFlattenNormalizer : NormalizationStep
	{
		public ConcatFlattenNormalizer(IDataMetadata lightDataMetadata, ItemCollection<Exception> errors) : base(NormalizationOptions.ConcatFlatten, lightDataMetadata, errors) { }

		public override void Apply(SqlStatement statement, CommonTableScope nameHints)
		{
			StatementHandler concat = new ConcatFlatteningVisitor(null, Errors);
			concat.Process((SqlQueryStatement)statement, Metadata, nameHints);
		}

		protected internal override bool ShouldApply(SqlStatement statement)
		{
			return NormalizationStep.IsSelectWithColumnsAndTable(statement);
		}
	}

	internal sealed class ConcatFlatteningVisitor : StatementHandler
	{
		private readonly ConcatExpressionRewriter rewriter = new ConcatExpressionRewriter();

		public ConcatFlatteningVisitor(StatementHandler next, ItemCollection<Exception> errors) : base(next, errors) { }

		public override void Handle(SqlStatement statement, IDataMetadata lightDataMetadata, CommonTableScope nameHints)
		{
			if (!(statement is SqlQueryStatement)) return;

			if (statement is SqlSelectUnionStatement)
			{
				Handle(((SqlSelectUnionStatement)statement).GetLeft(), lightDataMetadata, nameHints);
				Handle(((SqlSelectUnionStatement)statement).GetRight(), lightDataMetadata, nameHints);
				return;
			}

			SqlCollection<SqlColumn> columns = statement.GetColumns();
			for (int i = 0; i < columns.Size(); ++i)
			{
				SqlColumn scc = statement.GetColumns().Get(i);
				SqlColumn column = (SqlColumn)NormalizationHelper.RewriteExpression(scc, null, rewriter);
				// A column is replaced only when the rewrite returned a different object.
				if (scc != column)
				{
					columns.Set(i, column);
				}
			}

			statement.SetColumns(columns);
		}
	}

	internal sealed class ConcatExpressionRewriter : ColumnAliasMapBase
	{
		public bool IsConcatChain(SqlExpression expression, SqlExpression parent)
		{
			// Tests without collecting: with a null list, CollectConcatOperands only checks that
			// every operation node in the chain is CONCAT. The parent argument is not used.
			return CollectConcatOperands(expression, null);
		}

		/// <summary>
		/// Returns true when the expression and every nested operation expression use CONCAT. When
		/// params_ is not null, it appends the non-operation operands left to right. Example: (a
		/// CONCAT b) CONCAT c collects a, b, c. A nested operation of another type makes the result
		/// false, but operands already appended stay in the list.
		/// </summary>
		private bool CollectConcatOperands(SqlExpression expression, SqlCollection<SqlExpression> params_)
		{
			SqlOperationExpression expr = null;
			if (expression is SqlOperationColumn)
			{
				expr = (SqlOperationExpression)((SqlOperationColumn)expression).GetExpr();
			}
			else if (expression is SqlOperationExpression)
			{
				expr = (SqlOperationExpression)expression;
			}
			else
			{
				return false;
			}

			if (expr.GetOperator() != SqlOperationType.CONCAT)
			{
				return false;
			}

			bool left = true;
			if (expr.GetLeft() is SqlOperationExpression)
			{
				left = CollectConcatOperands(expr.GetLeft(), params_);
			}
			else
			{
				if (params_ != null)
				{
					params_.Add(expr.GetLeft());
				}
			}

			bool right = true;
			if (expr.GetRight() is SqlOperationExpression)
			{
				right = CollectConcatOperands(expr.GetRight(), params_);
			}
			else
			{
				if (params_ != null)
				{
					params_.Add(expr.GetRight());
				}
			}

			return left && right;
		}

		/// <summary>
		/// Operation columns are unwrapped and their expression is rewritten. If nothing changed,
		/// the original column comes back; otherwise an alias on the column is carried onto the new
		/// CONCAT formula column.
		/// </summary>
		public SqlExpression RewriteConcat(SqlExpression expression, SqlExpression parent)
		{
			if (expression is SqlOperationColumn)
			{
				SqlColumn oc = (SqlColumn)expression;
				SqlOperationExpression expr = (SqlOperationExpression)oc.GetExpr();
				SqlExpression replacement = RewriteConcat(expr, oc);
				if (replacement == expr)
				{
					return oc;
				}
				else if (oc.HasAlias() && replacement is SqlFormulaColumn)
				{
					return new SqlFormulaColumn(((SqlFormulaColumn)replacement).GetColumnName(), oc.GetAlias(), ((SqlFormulaColumn)replacement).GetParameters());
				}
				else
				{
					return replacement;
				}
			}
			else
			{
				SqlCollection<SqlExpression> params_ = new SqlCollection<SqlExpression>();
				if (CollectConcatOperands(expression, params_))
				{
					for (int i = 0; i < params_.Size(); ++i)
					{
						SqlExpression param = params_.Get(i);
						// Each operand is rewritten again with this rewriter before the new
						// formula is built.
						SqlExpression replace = NormalizationHelper.RewriteExpression(param, expression, this);
						if (replace != param)
						{
							params_.Set(i, replace);
						}
					}

					return new SqlFormulaColumn("CONCAT", params_);
				}
				else
				{
					return expression;
				}
			}
		}
	}
}
