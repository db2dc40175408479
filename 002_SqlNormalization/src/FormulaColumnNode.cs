/*
 * Represents a function-call column as a table column node whose SELECT text is produced by the
 * SQL builder. Copies go through the protected copy constructor.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
// 関数カラムのノード.
internal class FormulaColumnNode : TableColumnNode, IJoinCondition, IOperand, IExpressionBase, IComparableValue, IValueNode {

	public FormulaColumnNode(SqlFormulaColumn column, IExpressionBase parent, SqlTable table)
			: base(column, parent, table) {
		}


	protected FormulaColumnNode(FormulaColumnNode other)
			: base((IJoinCondition)other) {
		}


	protected override ColumnKey CreateCopy() {
		return new FormulaColumnNode(this);
		}


	public override TextBuilder BuildSelect(TextBuilder builder) {
		SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
		SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
		// Wraps the single formula column in a list, because BuildColumns takes a collection.
		columns.Add((SqlFormulaColumn)this.Eb());
		return builder.Append(sqlBuilder.BuildColumns(columns));
		}


	public override bool IsExpandable() {
		return true;
		}


	public override MetaInfo GetMetaInfo(int ordinal, int index) {
		ColumnInfo info = base.GetMetaInfo(ordinal, index);
		// Keeps the base column name and alias, but passes empty strings for the two values before
		// them.
		return MetaInfo.CreateFrom(ordinal, "", "", info.GetColumnName(), info.GetColumnAlias(), info);
		}
	}
}
