/*
 * Rewrites a single-table SELECT whose columns and HAVING test are all COUNT or SUM of a constant
 * into a two-level query with no HAVING. ResolveStatement checks the shape with
 * isNestedAggregatedFunction and convertHaving, and returns null on the first failed check,
 * leaving the statement as is. On success the inner query is a clone selecting only COUNT(*), and
 * the outer query reads from it with the HAVING test moved into WHERE.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
#pragma warning disable 618

// 目的：ネストされた集計問合せ書き換え処理を行う。

internal sealed class AggregateSubqueryRewriter : TableAwareBuilder {

	/// <summary>
	/// Gets each qualifying aggregate for which IsRemoteFunction is true; ResolveStatement only
	/// requires it to be non-empty.
	/// </summary>
	private ItemCollection<SqlFormulaColumn> nestedAggrFColumns = new ItemCollection<SqlFormulaColumn>();


	// コンストラクタ
	public AggregateSubqueryRewriter(IStatementContext context, IFunctionResolver reso)
			: base(context, reso) {
		}


	// 処理：ネスト化された集計書き換え処理
	protected override SqlQueryStatement ResolveStatement(IStatementContext context) {

		SqlQueryStatement orgLeft = context.GetQuery().GetQuery().GetSelect();

		if (!(orgLeft is SqlSelectStatement))
			return null;

		if ((orgLeft.GetGroupBy() != null) && (orgLeft.GetGroupBy().Size() > 0))
			return null;

		if ((orgLeft.GetOrderBy() != null) && (orgLeft.GetOrderBy().Size() > 0))
			return null;

		SqlTable orgLeftTable = orgLeft.GetTable();
		// Only one plain table qualifies, because the rewrite wraps it whole as the inner query's
		// source.
		if (orgLeftTable.HasJoin() || orgLeftTable.IsNestedQueryTable() || orgLeftTable.IsNestedJoinTable() ||
								orgLeftTable.IsFunctionValueTable())
			return null;

		SqlCollection<SqlColumn> orgColumns = orgLeft.GetColumns();
		if (orgColumns.Size() == 0)
			return null;

		foreach (SqlColumn column in orgColumns) {
			bool isOk = isNestedAggregatedFunction(column);
			if (!isOk)
				return null;
			}

		// Null both when HAVING is absent and when it is anything but one comparison between a
		// qualifying aggregate and a constant.
		SqlCriteria orgLeftHavingCriteria = convertHaving(((SqlSelectStatement)orgLeft).GetHavingClause());
		if (orgLeftHavingCriteria == null)
			return null;

		if (this.nestedAggrFColumns.GetCount() == 0)
			return null;

		// leftNew becomes the inner query; its HAVING and columns are replaced below, after it is
		// attached to a table that keeps the original name and alias.
		SqlSelectStatement leftNew = (SqlSelectStatement)(orgLeft.Clone());

		SqlTable subqueryTable1_new =
			SqlTable.CreateBuilder(orgLeft.GetTableName()).SetQuery(leftNew).SetAlias(orgLeft.GetTable().GetAlias()).Build();

		// 新Subquery２のColumns作成
		SqlCollection<SqlColumn> subqueryColumns2_new = new SqlCollection<SqlColumn>();
		// One outer column per original column, built from the COUNT(*) alias and the original
		// column's alias, so each output shows the inner count under its old alias.
		foreach (SqlColumn subqueryColumn in orgLeft.GetColumns()) {
			SqlGeneralColumn newSubqueryColumn =
				new SqlGeneralColumn(subqueryTable1_new, this.getNestedCountSqlFormulaColumn().GetAlias(), subqueryColumn.GetAlias());
			subqueryColumns2_new.Add(newSubqueryColumn);
			}

		// 新Subquery２のHaving作成
		SqlSelectStatement subquery2_new = (SqlSelectStatement)orgLeft.Clone();
		subquery2_new.SetHavingClause(null);

		// 非Subquery１のLeftの変更
		SqlCollection<SqlColumn> colColumns = new SqlCollection<SqlColumn>();
		colColumns.Add(this.getNestedCountSqlFormulaColumn());
		leftNew.SetHavingClause(null);
		leftNew.SetColumns(colColumns);

		subquery2_new.SetTable(subqueryTable1_new);
		subquery2_new.SetCriteria(orgLeftHavingCriteria);
		subquery2_new.SetColumns(subqueryColumns2_new);
		return subquery2_new;
		}


	/// <summary>
	/// Keeps operator and side: "agg op c" becomes "countAlias op c", and "c op agg" becomes "c op
	/// countAlias".
	/// </summary>
	private SqlCriteria convertHaving(SqlConditionNode havingCreteria) {
		if (!(havingCreteria is SqlCriteria))
			return null;

		SqlCriteria leftHavingCrit = (SqlCriteria)havingCreteria;

		if (this.isNestedAggregatedFunction(leftHavingCrit.GetLeft())) {
			if (isConstValueExpressionType(leftHavingCrit.GetRight(), false)) {
				return new SqlCriteria((SqlExpression)(new SqlGeneralColumn(this.getNestedCountSqlFormulaColumn().GetAlias())),
						leftHavingCrit.GetOperator(), leftHavingCrit.GetRight());
				}
			}

		if (this.isNestedAggregatedFunction(leftHavingCrit.GetRight())) {
			if (isConstValueExpressionType(leftHavingCrit.GetLeft(), false)) {
				return new SqlCriteria(leftHavingCrit.GetLeft(),
									leftHavingCrit.GetOperator(), (SqlExpression)(new SqlGeneralColumn(this.getNestedCountSqlFormulaColumn().GetAlias())));
				}
			}
		return null;
		}


	/// <summary>
	/// True when expr evaluates to a non-null value of data type 11; with isTest set,
	/// GetValueAsInt(-1000) must also return 1.
	/// </summary>
	private bool isConstValueExpressionType(SqlExpression expr, bool isTest) {

		SqlValue exprValue = expr.Evaluate();
		if (!(exprValue == null || exprValue.GetDataType() != 11 || isTest && !(exprValue.GetValueAsInt(-1000) == 1)))
			return true;

		return false;
		}


	/// <summary>
	/// Only COUNT or SUM (name matched case-insensitively) with exactly one parameter passing the
	/// isTest check gives true; this also records remote functions in nestedAggrFColumns.
	/// </summary>
	private bool isNestedAggregatedFunction(SqlExpression expr) {

		IFunction resolvedFunc = this.FindAggregate(expr);
		if (resolvedFunc == null)
			return false;

		if (StringComparisons.EqualsIgnoreCase(resolvedFunc.GetName(), FUNC_COUNT) ||
						StringComparisons.EqualsIgnoreCase(resolvedFunc.GetName(), FUNC_SUM)) {
			SqlCollection<SqlExpression> aggrFuncParam = ((SqlFormulaColumn)expr).GetParameters();
			if (!(aggrFuncParam == null || aggrFuncParam.Size() != 1 || !this.isConstValueExpressionType(aggrFuncParam.Get(0), true))) {
							if (this.IsRemoteFunction(resolvedFunc))
								nestedAggrFColumns.Add((SqlFormulaColumn)expr);
							return true;
							}
					}
			return false;
		}


	private SqlFormulaColumn createNestedCountSqlFormulaColumn() {
		SqlCollection<SqlExpression> funcParam = new SqlCollection<SqlExpression>();
		funcParam.Add(new SqlWildcardColumn());
		return new SqlFormulaColumn(FUNC_COUNT, funcParam);
		}


    private SqlFormulaColumn getNestedCountSqlFormulaColumn() {
		// Returns a new COUNT(*) column on every call, not a shared instance.
		return this.createNestedCountSqlFormulaColumn();
		}


	private static string FUNC_SUM = "SUM";
	private static string FUNC_COUNT = "COUNT";
	}
}
