using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Flattens a tree made only of CONCAT operations into one CONCAT formula. For example, a || b
    /// || c becomes CONCAT(a, b, c).
    /// </summary>
    internal sealed class ConcatTreeFlattener : lkU
    {
        public bool VB(SqlExpression expression, SqlExpression parent)
        {
            return CollectConcatOperands(expression, null);
        }
        
        /// <summary>
        /// Returns true only if every operation node in the tree is a CONCAT. When operands is
        /// non-null, the leaves are appended left to right. A null operands argument means "just
        /// test".
        /// </summary>
        private bool CollectConcatOperands(SqlExpression expression, SqlCollection<SqlExpression> operands)
        {
            SqlOperationExpression operation;
            if (expression is SqlOperationColumn)
            {
                operation = (SqlOperationExpression) ((SqlOperationColumn) expression).GetExpr();
            }
            else if (expression is SqlOperationExpression)
            {
                operation = (SqlOperationExpression) expression;
            }
            else
            {
                // Leaves that are neither operation nodes nor operation columns are not CONCAT
                // trees, so the method returns false.
                return false;
            }
            if (operation.GetOperator() != SqlOperationType.CONCAT)
            {
                return false;
            }
            bool leftIsConcat;
            if (operation.GetLeft() is SqlOperationExpression)
            {
                leftIsConcat = CollectConcatOperands(operation.GetLeft(), operands);
            }
            else
            {
                leftIsConcat = true;
                if (operands != null)
                {
                    operands.Add(operation.GetLeft());
                }
            }
            bool rightIsConcat;
            if (operation.GetRight() is SqlOperationExpression)
            {
                rightIsConcat = CollectConcatOperands(operation.GetRight(), operands);
            }
            else
            {
                rightIsConcat = true;
                if (operands != null)
                {
                    operands.Add(operation.GetRight());
                }
            }
            return leftIsConcat && rightIsConcat;
        }
        
        /// <summary>
        /// Operand leaves are rewritten recursively before being wrapped, so nested CONCAT chains
        /// inside function arguments are flattened too.
        /// </summary>
        public SqlExpression VF(SqlExpression expression, SqlExpression parent)
        {
            if (expression is SqlOperationColumn)
            {
                SqlColumn column = (SqlColumn) expression;
                SqlOperationExpression operation = (SqlOperationExpression) column.GetExpr();
                SqlExpression rewritten = VF(operation, column);
                if (rewritten == operation)
                {
                    return column;
                }
                // The wrapper column's alias is carried over to the new formula, so the output
                // column keeps its name.
                return (column.HasAlias() && rewritten is SqlFormulaColumn) ? new SqlFormulaColumn(((SqlFormulaColumn) rewritten).GetColumnName(), column.GetAlias(), ((SqlFormulaColumn) rewritten).GetParameters()) : rewritten;
            }
            SqlCollection<SqlExpression> operands = new SqlCollection<SqlExpression>();
            if (!CollectConcatOperands(expression, operands))
            {
                return expression;
            }
            for (int index = 0; index < operands.Size(); index++)
            {
                SqlExpression operand = operands.Get(index);
                SqlExpression replacement = lJm.T(operand, expression, this);
                if (replacement != operand)
                {
                    operands.Set(index, replacement);
                }
            }
            return new SqlFormulaColumn("CONCAT", operands);
        }
    }
}
