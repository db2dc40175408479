/*
 * Turns binary operation expressions into formula columns named EXPR, whose parameters are the
 * operator text followed by the rewritten left and right operands. Operation columns, and EXPR
 * formula columns that wrap a single operation, go through the same conversion and keep their
 * alias and over clause. Everything else is handed to the base ExpressionRewriter.
 */
using System.Data.OleDb;
using System.Data.SqlClient;

using EvdeFen.Sql;

namespace SqlNormalization {
  internal sealed class OperationExpressionRewriter : ExpressionRewriter {

    protected internal override SqlExpression RewriteExpression(SqlExpression colExpr) {
      if (colExpr is SqlOperationExpression) {

        SqlOperationExpression opExpr = (SqlOperationExpression)colExpr;

        SqlExpression leftExpr = opExpr.GetLeft();
        SqlExpression rightExpr = opExpr.GetRight();

        // For an operation left op right, the result is EXPR(opText, left', right'), where each
        // operand has itself been rewritten, so an operation nested on either side becomes a
        // nested EXPR.
        SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
        parameters.Add(new SqlValueExpression(SqlValueType.STRING, opExpr.GetOperatorAsString()));
        parameters.Add(RewriteExpression(leftExpr));
        parameters.Add(RewriteExpression(rightExpr));

        return new SqlFormulaColumn("EXPR", parameters);
      } else {
        return base.RewriteExpression(colExpr);
      }
    }

    protected internal override SqlColumn RewriteExpression(SqlOperationColumn opCol) {
      // The casts rely on the column's expression being an SqlOperationExpression; given that, the
      // first overload returns a SqlFormulaColumn.
      SqlOperationExpression opExpr = (SqlOperationExpression)opCol.GetExpr();

      SqlFormulaColumn newFormulaCol = (SqlFormulaColumn)RewriteExpression((SqlExpression)opExpr);

      SqlColumn newCol;

      // The name, parameters and over clause come from the rewritten formula; only the alias is
      // taken from the original column, and only when it has one.
      if (opCol.HasAlias()) {
        newCol = new SqlFormulaColumn(newFormulaCol.GetColumnName(), opCol.GetAlias(), newFormulaCol.GetParameters(), newFormulaCol.GetOverClause());
      } else {
        newCol = new SqlFormulaColumn(newFormulaCol.GetColumnName(), newFormulaCol.GetParameters(), newFormulaCol.GetOverClause());
      }

      return newCol;
    }

    protected internal override SqlColumn RewriteExpression(SqlFormulaColumn formulaCol) {
      SqlFormulaColumn newFormulaCol;

      if (StringHelper.IsKeyMatch("EXPR", formulaCol.GetColumnName())) {
        // Only an EXPR formula whose single parameter is an operation is unwrapped; its name,
        // alias and over clause are kept, while its parameters become the operator text plus the
        // rewritten operands.
        if (formulaCol.GetParameters().Size() == 1 && formulaCol.GetParameters().Get(0) is SqlOperationExpression) {
          SqlExpression operationExpression = formulaCol.GetParameters().Get(0);

          newFormulaCol = (SqlFormulaColumn)RewriteExpression(operationExpression);

          return new SqlFormulaColumn(formulaCol.GetColumnName(), formulaCol.GetAlias(), newFormulaCol.GetParameters(), formulaCol.GetOverClause());
        }
      }

      return base.RewriteExpression(formulaCol);
    }

  }

}
