/*
 * Operand contract carrying a table getter and setter, a column name, left and right SqlExpression
 * values, an equality test, an index, column info and a source. It also supports linking to
 * another condition, a resolved flag, cloning at a level and SELECT text building.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IJoinCondition : IOperand, IExpressionBase, IComparableValue, IValueNode
    {
        SqlTable GetTable();

        void SetTable(SqlTable table);

        string GetColumnName();

        SqlExpression GetLeftExpression();

        SqlExpression GetRightExpression();

        bool IsEquality();

        void SetIndex(int index);

        int GetIndex();

        void SetColumnInfo(int index, ColumnInfo column);

        void SetSource(IExpressionBase source);

        void Link(IJoinCondition other);

        void SetResolved(bool resolved);

        IJoinCondition GetLinked();

        /// <summary>
        /// Clone takes a level and an ExpressionList, which GetLevel and GetNodes return
        /// afterwards.
        /// </summary>
        IJoinCondition Clone(int level, ExpressionList nodes);

        int GetLevel();

        ExpressionList GetNodes();

        SqlTextBuilder BuildSelect(SqlTextBuilder builder);
    }
}
