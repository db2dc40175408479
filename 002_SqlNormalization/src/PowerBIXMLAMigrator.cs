using System;
using System.Drawing.Design;
using System.Data.Common;
using System.Reflection.Emit;
using EvdeFen.Sql;

namespace SqlNormalization {
	/**
	* ノーマライズパターンの設定
	*/
    internal sealed class NestedJoinNormalizer : NormalizationStep {

		/**
		* コンストラクタ
		*
		* @param metadata データメタデータ
		*/
		public NestedJoinNormalizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.NestedJoin, metadata, errors) { }

		/**
		* 指定したSELECT文をノーマライズ項目毎にDerive移行する
		* 
		* @param statement SELECT文
		* @param cteDefine 共通表表現リスト
		*/
		public override void Apply(SqlStatement statement, CommonTableScope cteDefine)
		{
			// インスタンスを生成して実行
			NestedJoinFlattener trans = new NestedJoinFlattener(null, this.Errors);
			// A fresh flattener is built per call with no next handler. The cast requires a query
			// statement: a non-query SqlStatement would throw InvalidCastException here rather
			// than being skipped by Handle.
			trans.Process((SqlQueryStatement)statement, this.Metadata, cteDefine);
		}

		/// <summary>
		/// Only statements that IsSelectWithColumnsAndTable accepts are candidates for this step.
		/// </summary>
		protected internal override bool ShouldApply(SqlStatement statement) {
			return NormalizationStep.IsSelectWithColumnsAndTable(statement);
		}
	}


	/**
	* ネストしたJOIN型補正
	* 
	*/
    internal sealed class NestedJoinFlattener : StatementHandler {


		/// <summary>
		/// Both the next handler and the shared error collection go to StatementHandler unchanged.
		/// </summary>
		public NestedJoinFlattener(StatementHandler next, ItemCollection<Exception> errors)
			: base(next, errors)
		{
		}
		/**
		* ネストしたJOIN型補正
		* <p>
		* <dl>補正対象例
		* <dd> t1 LEFT OUTER JOIN t2 on c1=c2 INNER JOIN t3 on c3=c4
		* </dl>
		* 
		* @param statement ネストしたJOIN型を補正するSQL文
		*/
		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope cteDefine)
		{
			// Non-query statements (for example DML) are left untouched.
			if (!(statement is SqlQueryStatement))
			{
				return;
			}
			// A UNION is handled by recursing into each side, so every SELECT branch of a nested
			// UNION tree is flattened independently with the same metadata and CTE scope.
			if (statement is SqlSelectUnionStatement)
			{
				SqlSelectUnionStatement union = (SqlSelectUnionStatement)statement;
				Handle(union.GetLeft(), metadata, cteDefine);
				Handle(union.GetRight(), metadata, cteDefine);
			}
			else
			{
				SqlSelectStatement select = (SqlSelectStatement)statement;

				// Metadata adjustment runs before the FROM list is inspected, so the checks below
				// see the modified tables.
				MetadataModifier visitor = new MetadataModifier(this, this.Errors, metadata, cteDefine);
				visitor.ModifySafely(select);

				// The FROM list is edited in place by index; SetTables at the end writes it back
				// only when an entry was replaced.
				SqlCollection<SqlTable> tables = select.GetTables();
				bool isFixed = false;
				for (int i = 0; i < tables.Size(); i++)
				{
					SqlTable target = tables.Get(i);
					if (target.IsNestedJoinTable())
					{
						SqlTable fixedTable = FixNestedJoin(target);
						tables.Set(i, fixedTable);
						isFixed = true;

						// The second check below runs on the already flattened entry, not on the
						// original nested one.
						target = fixedTable;
					}

					// An entry that EndsInPlainTable must either be flattenable (CanEliminateJoin)
					// or the whole statement is rejected with an exception carrying the statement
					// text.
					if (SqlQueryAnalysis.EndsInPlainTable(target))
					{
						if (SqlQueryAnalysis.CanEliminateJoin(target))
						{
							SqlTable fixedTable = FixNestedJoin(target);
							tables.Set(i, fixedTable);
							isFixed = true;
						}
						else
						{
							// Throwing aborts the whole statement; entries already replaced
							// earlier in this loop stay replaced in the local list but SetTables
							// is not reached.
							throw DriverErrors.CreateFromRecord(new ErrorRecord.Builder()
									.WithCode(0)
									.WithSource(ErrorSource.SQL)
									.WithMessage("Normalization is not supported for the SQL statement '{0}'.", new object[] { select.ToString() })
									.WithProperty("exception.code", "Normalization No Support Exception")
									.Build());
						}
					}
				}

				// Skipping SetTables when nothing changed leaves the statement's table list object
				// as it was.
				if (isFixed)
				{
					select.SetTables(tables);
				}
			}
		}

		/// <summary>
		/// Returns a new table whose nested joins are unwrapped into a single join chain. The base
		/// table comes from the innermost nested table (recursively) or from a copy of a plain
		/// table with its join cleared; then either every join collected from the original is
		/// re-attached in order as a bare table (when CanEliminateJoin holds), or only the direct
		/// join is re-attached after its own table is flattened. For example, (t1 LEFT JOIN t2)
		/// INNER JOIN t3 becomes t1 with t2 and then t3 appended to its chain.
		/// </summary>
		private static SqlTable FixNestedJoin(SqlTable table)
		{
			SqlTable fixedTable = table;

			if (table.IsNestedJoinTable())
			{
				SqlTable joinBase = table.GetNestedJoin();
				fixedTable = FixNestedJoin(joinBase);

				// table.setNestedJoin(base)相当と。
				if (table.HasAlias())
				{
					// An alias on the parenthesized group is moved onto the flattened base table;
					// every other part of the flattened table is kept.
					fixedTable = SqlTable.CreateBuilder(fixedTable.GetCatalog(), fixedTable.GetSchema(), fixedTable.GetName())
						.SetAlias(table.GetAlias())
						.SetJoin(fixedTable.GetJoin())
						.SetNestedJoin(fixedTable.GetNestedJoin())
						.SetQuery(fixedTable.GetQuery())
						.SetTableValueFunction(fixedTable.GetTableValueFunction())
						.SetCrossApply(fixedTable.GetCrossApply())
						.SetPivot(fixedTable.GetPivot())
						.Build();
				}
			}
			else
			{
				// Clearing join and nested join here is what lets the loop below re-attach joins
				// without duplicating the original ones.
				fixedTable = SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName())
					.SetAlias(table.GetAlias())
					.SetJoin(null)
					.SetNestedJoin(null)
					.SetQuery(table.GetQuery())
					.SetTableValueFunction(table.GetTableValueFunction())
					.SetCrossApply(table.GetCrossApply())
					.SetPivot(table.GetPivot())
					.Build();
			}

			// The decision uses the original table, not the rebuilt fixedTable.
			bool isNLJ = SqlQueryAnalysis.CanEliminateJoin(table);
			if (isNLJ)
			{
				// 全てのJOIN項目を分配法則展開を行う

				SqlCollection<SqlJoin> list = new SqlCollection<SqlJoin>();
				if (table.HasJoin())
				{
					// The direct join comes first so it is appended before any joins gathered from
					// its table by SqlTableParser.un, preserving the left-to-right order of the
					// SQL.
					list.Add(table.GetJoin());

					// NestedJoinの子ノードにJoin情報があった場合
					SqlTableParser.un(list, table.GetJoin().GetTable());
				}

				for (int i = 0; i < list.Size(); i++)
				{
					SqlJoin join = list.Get(i);
					SqlTable orgTable = join.GetTable();

					// 自分の子ノードがJOINだった場合は展開対象
					while (orgTable.IsNestedJoinTable())
					{
						// Descends through any number of parenthesized layers to the innermost
						// table, e.g. ((t2)) yields t2; joins inside those layers are not carried
						// by this copy.
						orgTable = orgTable.GetNestedJoin();
					}

					SqlTable newTable = SqlTable.CreateBuilder(orgTable.GetCatalog(), orgTable.GetSchema(), orgTable.GetName())
								.SetAlias(orgTable.GetAlias())
								.SetJoin(null)
								.SetNestedJoin(null)
								.SetQuery(orgTable.GetQuery())
								.SetTableValueFunction(orgTable.GetTableValueFunction())
								.SetCrossApply(orgTable.GetCrossApply())
								.SetPivot(orgTable.GetPivot())
								.Build();

					// Each append walks to the end of the current chain, so the i-th collected
					// join lands after the ones appended before it, keeping each join's type,
					// OUTER, EACH flag and ON condition.
					fixedTable = NormalizationHelper.AppendJoin(fixedTable, newTable, join.GetJoinType(), join.HasOuter(), join.IsEach(), join.GetCondition());
				}
			}
			else
			{
				SqlJoin join = table.GetJoin();
				SqlTable joinTable = join.GetTable();

				// Only a nested join table is flattened recursively; a plain joined table is
				// appended as it is, with any join chain it already carries.
				if ((joinTable != null) && (joinTable.IsNestedJoinTable()))
				{
					joinTable = FixNestedJoin(joinTable);
				}
				fixedTable = NormalizationHelper.AppendJoin(fixedTable, joinTable, join.GetJoinType(), join.HasOuter(), join.IsEach(), join.GetCondition());
			}

			return fixedTable;
		}
	}

	/**
	* NestedJoin 用Util
	*
	*/
	internal sealed class NormalizationHelper {

		/**
		* 条件を結合
		*
		* @param left 条件
		* @param right 条件
		* @return 結合後
		*/
		public static SqlExpression CombineConditions(SqlExpression left, SqlExpression right) {
			// Combines two conditions with AND when both are present; otherwise returns whichever
			// is non-null, and null when both are null. For example, a=1 and null gives a=1
			// unchanged.
			SqlExpression combined;
			if (left != null && right != null) {
				combined = new SqlCondition(left, SqlLogicalOperator.And, right);
			} else if (left != null) {
				combined = left;
			} else {
				combined = right;
			}

			return combined;
		}

		/**
		* JOIN高位
		*
		* @param table テーブル
		* @param joinTable
		* @param joinType
		* @param hasOuter
		* @param isEach
		* @param condition
		* @return
		*/
		public static SqlTable AppendJoin(SqlTable table, SqlTable joinTable, JoinType joinType, bool hasOuter, bool isEach, SqlConditionNode condition) {
			// Attaches a new join at the end of the table's join chain. When the table already has
			// a join, the method recurses into that join's table and rebuilds this level around
			// the returned child, so each table on the path is copied and the input is not
			// modified. For example, appending t3 to t1→t2 rebuilds t1 with a join to (t2→t3).
			SqlTable result = table;

			if (table.GetJoin() != null) {
				SqlJoin currentJoin = table.GetJoin();
				SqlTable newChild = AppendJoin(currentJoin.GetTable(), joinTable, joinType, hasOuter, isEach, condition);

				// The existing join keeps its own type, condition, EACH and OUTER flags; only its
				// table is replaced by the extended child.
				SqlJoin newJoin = new SqlJoin(currentJoin.GetJoinType(), newChild, currentJoin.GetCondition(), currentJoin.IsEach(), currentJoin.HasOuter());
				// setJoin
				result = SqlTable.CreateBuilder(result.GetCatalog(), result.GetSchema(), result.GetName())
						.SetAlias(result.GetAlias())
						.SetJoin(newJoin)
						.SetNestedJoin(result.GetNestedJoin())
						.SetQuery(result.GetQuery())
						.SetTableValueFunction(result.GetTableValueFunction())
						.SetCrossApply(result.GetCrossApply())
						.SetPivot(result.GetPivot())
						.Build();
			} else {
				// End of chain: the new join is created from the caller's parameters and set as
				// this table's only join.
				SqlJoin join = new SqlJoin(joinType, joinTable, condition, isEach, hasOuter);
				// setJoin
				result = SqlTable.CreateBuilder(result.GetCatalog(), result.GetSchema(), result.GetName())
						.SetAlias(result.GetAlias())
						.SetJoin(join)
						.SetNestedJoin(result.GetNestedJoin())
						.SetQuery(result.GetQuery())
						.SetTableValueFunction(result.GetTableValueFunction())
						.SetCrossApply(result.GetCrossApply())
						.SetPivot(result.GetPivot())
						.Build();
			}

			return result;
		}

		/**
		* JOIN位置変更
		*
		* @param table テーブル
		* @param oldJoin
		* @param newJoin
		* @return
		*/
		public static SqlTable ReplaceJoin(SqlTable table, SqlJoin oldJoin, SqlJoin newJoin) {
			// Finds oldJoin in the table's join chain (matched with Equals) and replaces it with
			// newJoin, copying every table between the root and the match. A null table or a null
			// oldJoin returns the input unchanged, and so does a chain with no match.
			SqlTable result;
			if (null == table) {
				result = table;
			} else if (null == oldJoin) {
				result = table;
			} else if (oldJoin.Equals(table.GetJoin())) {
				// setJoin
				result = SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).SetJoin(newJoin)
						.SetNestedJoin(table.GetNestedJoin())
						.SetQuery(table.GetQuery())
						.SetTableValueFunction(table.GetTableValueFunction())
						.SetCrossApply(table.GetCrossApply())
						.SetPivot(table.GetPivot())
						.Build();
			} else {
				if (table.GetJoin() != null) {
					SqlJoin join = table.GetJoin();
					SqlTable left = join.GetTable();

					SqlTable ret = ReplaceJoin(left, oldJoin, newJoin);
					// Reference inequality signals that the replacement happened deeper in the
					// chain; only then is this level rebuilt, so an unmatched search returns the
					// very same table instance.
					if (ret != left) {
						// setJoin
						result = SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName())
							.SetAlias(table.GetAlias())
							.SetJoin(new SqlJoin(join.GetJoinType(), ret, join.GetCondition(), join.IsEach(), join.HasOuter()))
							.SetNestedJoin(table.GetNestedJoin())
							.SetQuery(table.GetQuery())
							.SetTableValueFunction(table.GetTableValueFunction())
							.SetCrossApply(table.GetCrossApply())
							.SetPivot(table.GetPivot())
							.Build();
					} else {
						result = table;
					}
				} else {
					result = table;
				}
			}
			return result;
		}

		/**
		* JOIN条件の付け替え
		* 
		* @param node 対象条件
		* @param parent 親の式
		* @return 付け替え後
		*/
		public static SqlExpression RewriteExpression(SqlExpression node, SqlExpression parent, ColumnAliasMapBase aliasMap) {
			SqlExpression result;
			// The alias map is consulted first for every node; when StringHelper-independent check
			// gb accepts the node in its parent's context, gD supplies the replacement and the
			// node's children are not walked.
			if (aliasMap.gb(node, parent)) {
				result = aliasMap.gD(node, parent);
			} else if (node is SqlCondition) {
				SqlCondition SqlCondition  = (SqlCondition)node;
				SqlExpression left = SqlCondition.GetLeft();
				SqlExpression right = SqlCondition.GetRight();
				left = RewriteExpression(left, node, aliasMap);
				right = RewriteExpression(right, node, aliasMap);
				// A new condition is built only when a side changed by reference; otherwise the
				// original node is returned so callers can detect no-change by identity.
				if (left != SqlCondition .GetLeft() || right != SqlCondition .GetRight()) {
					result = new SqlCondition(left, SqlCondition.GetLogicOp(), right);
				} else {
					result = node;
				}
			} else if (node is SqlConditionInSelect) {
				// Only the left operand of an IN/ANY/ALL subquery condition is rewritten; the
				// subquery itself, the ALL flag and the operator are carried over unchanged.
				SqlExpression left = ((SqlConditionInSelect)node).GetLeft();
				SqlExpression newLeft = RewriteExpression(left, node, aliasMap);
				if (left != newLeft) {
					result = new SqlConditionInSelect(newLeft, ((SqlConditionInSelect)node).GetRightQuery(),
							((SqlConditionInSelect)node).IsAll(), ((SqlConditionInSelect)node).GetOperator());
				} else {
					result = node;
				}
			} else if (node is SqlConditionExists) {
				// EXISTS is not descended into; its subquery is never rewritten by this walk.
				if (aliasMap.gb(node, parent)) {
					result = aliasMap.gD(node, parent);
				} else {
					result = (SqlExpression)node;
				}
			} else if (node is SqlConditionNot) {
				SqlConditionNot CondNot = (SqlConditionNot)node;
				SqlExpression inner = CondNot.GetCondition();

				// NOT is rewritten through its single inner condition, with the NOT node as the
				// new parent.
				SqlExpression newInner = RewriteExpression(inner, node, aliasMap);
				if (newInner != inner) {
					result = new SqlConditionNot(newInner);
				} else {
					result = node;
				}
			} else if (node is SqlCriteria) {
				SqlCriteria SqlCriteria = (SqlCriteria)node;
				SqlExpression left = RewriteExpression(SqlCriteria.GetLeft(), node, aliasMap);
				SqlExpression right = RewriteExpression(SqlCriteria.GetRight(), node, aliasMap);

				if (left != SqlCriteria.GetLeft() || right != SqlCriteria.GetRight()) {
					// The comparison operator, custom operator and ESCAPE clause are preserved
					// when either side changes.
					result = new SqlCriteria(left, SqlCriteria.GetOperator(), SqlCriteria.GetCustomOp(), right, SqlCriteria.GetEscape());
				} else {
					result = node;
				}
			} else if (node is SqlFormulaColumn) {
				result = RewriteFormulaColumn((SqlFormulaColumn)node, aliasMap);
			} else if (node is SqlOperationColumn) {
				SqlOperationColumn check = (SqlOperationColumn)node;

				// The column's expression is rewritten with the column as parent; its alias and
				// alias flag are kept on rebuild.
				SqlExpression expr = RewriteOperation((SqlOperationExpression)check.GetExpr(), node, aliasMap);
				if (expr != check.GetExpr()) {
					result = new SqlOperationColumn(check.GetAlias(), (SqlOperationExpression) expr, check.HasAlias());
				} else {
					result = node;
				}
			} else if (node is SqlOperationExpression) {
				result = RewriteOperation((SqlOperationExpression)node, parent, aliasMap);
			} else if (node is SqlWildcardColumn || node is SqlConstantColumn || node is SqlSubQueryColumn) {
				result = node;
			} else {
				result = node;
			}
			return result;
		}

		/// <summary>
		/// Rewrites a function call's arguments and, when present, its OVER clause's ORDER BY and
		/// PARTITION BY expressions, each with the formula as parent. A new column is built only if
		/// some expression changed, and the analytic subtype and its null policy are preserved.
		/// </summary>
		private static SqlFormulaColumn RewriteFormulaColumn(SqlFormulaColumn formula, ColumnAliasMapBase aliasMap) {
			SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
			bool changed = false;
			foreach (SqlExpression param in formula.GetParameters()) {
				SqlExpression newParam = RewriteExpression(param, formula, aliasMap);
				parameters.Add(newParam);
				if (newParam != param) {
					changed = true;
				}
			}
			// The frame clause is not rewritten and is reused as it stands when the OVER clause is
			// rebuilt.
			SqlOverClause over = formula.GetOverClause();
			if (over != null) {
				bool flg = false;
				// オーダー句
				SqlCollection<SqlOrderSpec> oder = over.GetOrderClause();
				SqlCollection<SqlOrderSpec> tmpOder = new SqlCollection<SqlOrderSpec>();
				if (oder != null) {
					foreach (SqlOrderSpec od in oder) {
						SqlExpression param = od.GetExpr();
						SqlExpression newParam = RewriteExpression(param, formula, aliasMap);
						tmpOder.Add(new SqlOrderSpec(newParam, od.GetOrder(), od.IsNullsFirst(), od.HasNulls()));

						if (newParam != param) {
							flg = true;
						}
					}
				}

				// パーティション句
				SqlCollection<SqlExpression> partition = over.GetPartitionClause();
				SqlCollection<SqlExpression> tmpPartition = new SqlCollection<SqlExpression>();
				if (partition != null) {
					foreach (SqlExpression param in partition) {
						SqlExpression newParam = RewriteExpression(param, formula, aliasMap);
						tmpPartition.Add(newParam);

						if (newParam != param) {
							flg = true;
						}
					}
				}

				// A change inside OVER alone also forces the formula to be rebuilt, since the
				// column must reference the new OVER clause.
				if (flg) {
					changed = true;
					over = new SqlOverClause(tmpPartition.ToArray(typeof(SqlExpression)),
							tmpOder.ToArray(typeof(SqlOrderSpec)), over.GetFrameClause());
				}
			}

			SqlFormulaColumn result;
			if (changed) {
				if (formula is SqlAnalyticFormulaColumn) {
					SqlAnalyticFormulaColumn af = (SqlAnalyticFormulaColumn)formula;
					result = new SqlAnalyticFormulaColumn(af.GetColumnName(), af.GetAlias(), parameters, af.HasAlias(), over, af.GetNullPolicy());
				} else {
					result = new SqlFormulaColumn(formula.GetColumnName(), formula.GetAlias(), parameters, formula.HasAlias(), over);
				}
			} else {
				result = (SqlFormulaColumn)formula;
			}

			return result;
		}

		/// <summary>
		/// Rewrites both operands of a binary operation with the operation as their parent; the
		/// operation is rebuilt only when an operand changed by reference, keeping the operator.
		/// </summary>
		private static SqlExpression RewriteOperation(SqlOperationExpression operation, SqlExpression parent, ColumnAliasMapBase aliasMap) {
			SqlExpression left = operation.GetLeft();
			SqlExpression right = operation.GetRight();
			SqlExpression newLeft = RewriteExpression(left, operation, aliasMap);
			SqlExpression newRight = RewriteExpression(right, operation, aliasMap);
			SqlExpression result;
			if (newLeft != left || newRight != right) {
				result = new SqlOperationExpression(operation.GetOperator(), newLeft, newRight);
			} else {
				result = (SqlOperationExpression)operation;
			}
			return result;
		}

		public static bool AreAdjacentTablesLinked(SqlConditionNode condition, SqlCollection<SqlTable> tables) {
			// Checks each adjacent pair in order, (0,1), (1,2) and so on, against the same
			// condition and stops at the first pair that is not joinable. With zero or one table
			// there is no pair, so the result stays true.
			int index = 0;
			bool linked = true;
			while (index + 1 < tables.Size()) {
				SqlTable leftTable = tables.Get(index);
				SqlTable rightTable = tables.Get(++index);
				linked = IsJoinablePair(condition, leftTable, rightTable);
				if (!linked) {
					break;
				}
			}
			return linked;
		}

		// @param condition joinの第一条件
		// @param leftTable joinの前のテーブル(左)
		// @param rightTable joinの後のテーブル(右)
		//
		// 条件判定メソッド
		//
		public static bool IsJoinablePair(SqlConditionNode condition, SqlTable leftTable, SqlTable rightTable) {
			// Decides whether one condition links the two neighbouring tables. Only AND trees and
			// single column comparisons are considered; an OR at the top, or any other condition
			// type, yields false.
			bool joinable = false;
			if (condition is SqlCondition) {
				SqlCondition logical = (SqlCondition)condition;
				if (logical.GetLogicOp() == SqlLogicalOperator.And) {
					SqlExpression left = logical.GetLeft();
					SqlExpression right = logical.GetRight();

					// Under AND, one side that links the pair is enough: the right side is tried
					// only when the left did not qualify, and a side is only examined if it
					// consists solely of column-to-column comparisons.
					if (left is SqlConditionNode && HasOnlyColumnComparisons((SqlConditionNode)left)) {
						joinable = IsJoinablePair((SqlConditionNode)left, leftTable, rightTable);
					}

					if (joinable == false && right is SqlConditionNode && HasOnlyColumnComparisons((SqlConditionNode)right)) {
						joinable = IsJoinablePair((SqlConditionNode)right, leftTable, rightTable);
					}
				}
			} else if (condition is SqlCriteria && HasOnlyColumnComparisons(condition)) {
				// Two simple tables need the comparison to reference both aliases. If either side
				// is a derived query (nested query table), the comparison is accepted without
				// checking aliases, e.g. t1.id = q.id where q is a subquery counts as linking t1
				// and q.
				if (EvdeFen.Sql.SqlUtilities.IsSimpleTable(leftTable) && EvdeFen.Sql.SqlUtilities.IsSimpleTable(rightTable)) {
					joinable = MatchesTableAliases((SqlCriteria)condition, leftTable.GetAlias(), rightTable.GetAlias());
				} else if (EvdeFen.Sql.SqlUtilities.IsSimpleTable(leftTable)) {
					if (rightTable.IsNestedQueryTable()) {
						joinable = true;
					}
				} else if (EvdeFen.Sql.SqlUtilities.IsSimpleTable(rightTable)) {
					if (leftTable.IsNestedQueryTable()) {
						joinable = true;
					}
				} else if (leftTable.IsNestedQueryTable() && rightTable.IsNestedQueryTable()) {
					joinable = true;
				}
			}
			return joinable;
		}

		public static bool MatchesTableAliases(SqlCriteria criteria, string leftAlias, string rightAlias) {
			// True when the two column references point at the given aliases in either order, so
			// both a.x=b.y and b.y=a.x match aliases a and b. A column without a table reference
			// never matches.
			bool matched = false;
			SqlColumn left = (SqlColumn)criteria.GetLeft();
			SqlColumn right = (SqlColumn)criteria.GetRight();
			bool result;
			if (left.GetTable() != null && StringHelper.Qg(leftAlias, left.GetTable().GetAlias()) && right.GetTable() != null
					&& StringHelper.Qg(rightAlias, right.GetTable().GetAlias())) {
				matched = true;
			} else if (left.GetTable() != null && right.GetTable() != null && StringHelper.Qg(leftAlias, right.GetTable().GetAlias())
					&& StringHelper.Qg(rightAlias, left.GetTable().GetAlias())) {
				matched = true;
			}
			result = matched; 
			return result;
		}

		public static bool HasOnlyColumnComparisons(SqlConditionNode condition) {
			// A single comparison qualifies only if both sides are general columns, so a.x=5
			// fails. An OR condition is accepted without looking inside it, and an AND needs both
			// sides to qualify; any other node type counts as qualifying.
			bool onlyColumns = true;
			if (condition is SqlCriteria) {
				SqlCriteria CondCri = ((SqlCriteria)condition);
				SqlExpression left = CondCri.GetLeft();
				SqlExpression right = CondCri.GetRight();
				if ((left is SqlGeneralColumn) == false || (right is SqlGeneralColumn) == false) {
					onlyColumns = false;
				}
			} else if (condition is SqlCondition) {
				SqlCondition SqlCondition  = (SqlCondition)condition;
				// The right side is checked only when the left qualified.
				if (SqlLogicalOperator.Or == ((SqlCondition)SqlCondition).GetLogicOp()) {
					onlyColumns = true;
				} else {
					onlyColumns = HasOnlyColumnComparisons((SqlConditionNode)(((SqlCondition)SqlCondition).GetLeft()));
					if (onlyColumns) {
						onlyColumns = HasOnlyColumnComparisons((SqlConditionNode)(((SqlCondition)SqlCondition).GetRight()));
					}
				}
			}
			return onlyColumns;
		}

		public static bool SplitJoinConditions(SqlExpression expression, SqlCollection<SqlCriteria> joinCriteria, SqlCollection<SqlConditionNode> otherConditions) {
			// Splits an AND tree into equality comparisons between two table-qualified columns
			// (join criteria) and everything else. For example, a.x=b.y AND a.z>5 puts a.x=b.y
			// into joinCriteria and a.z>5 into otherConditions, and returns true.
			if (expression is SqlCondition) {
				SqlCondition SqlCondition  = (SqlCondition)expression;
				if (SqlCondition.GetLogicOp() == SqlLogicalOperator.And) {
					if (SplitJoinConditions(SqlCondition.GetLeft(), joinCriteria, otherConditions) == false) {
						return false;
					}
					if (SplitJoinConditions(SqlCondition.GetRight(), joinCriteria, otherConditions) == false) {
						return false;

					}
				} else {
					// Any non-AND logical operator such as OR empties joinCriteria and returns
					// false; entries already added to otherConditions are not removed.
					joinCriteria.Clear();
					return false;
				}
			} else if (expression is SqlCriteria) {
				SqlCriteria Criteria = (SqlCriteria)expression;
				// Only EQUAL between two columns that both carry a table reference counts as a
				// join criterion; a.x=b.y qualifies, a.x<b.y or a.x=1 does not.
				if (Criteria.GetOperator() == ComparisonType.EQUAL
						&& Criteria.GetLeft() is SqlGeneralColumn && ((SqlGeneralColumn) Criteria.GetLeft()).GetTable() != null
						&& Criteria.GetRight() is SqlGeneralColumn && ((SqlGeneralColumn) Criteria.GetRight()).GetTable() != null) {
					joinCriteria.Add((SqlCriteria) expression);
				} else {
					otherConditions.Add((SqlConditionNode)Criteria);
				}
			} else if (expression is SqlConditionNode) {
				// Other condition nodes (NOT, EXISTS, IN and so on) go to otherConditions;
				// expressions that are not condition nodes are ignored.
				otherConditions.Add((SqlConditionNode)((SqlConditionNode)expression));
			}
			return true;
		}

		public static bool UsesCommonTableExpression(SqlStatement statement, CommonTableScope scope) {
			// Collects every table the statement references, using ParseOptionsDefault, and
			// reports whether any of them is named after a CTE visible from the given scope.
			SqlCollection<SqlTable> tables = EvdeFen.Sql.SqlUtilities.GetTables(statement, ParseOptionsDefault);
			for (int i = 0; i < tables.Size(); ++i) {
				if (IsCommonTableExpressionName(tables.Get(i).GetName(), scope)) {
					return true;
				}
			}
			return false;
		}

		public static bool IsCommonTableExpressionName(string name, CommonTableScope scope) {
			// Null or empty names never match, so derived tables without a name are not counted as
			// CTE references.
			if (StringHelper.IsNullOrEmpty(name)) {
				return false;
			}
			CommonTableScope current = scope;
			// The scope chain is searched from the innermost WITH clause outward to the root, and
			// the first name match returns true; a null scope gives false.
			while (current != null) {
				SqlCollection<SqlCommonTableExpression> expressions = current.GetCommonTableExpressions();
				if (expressions != null && expressions.Size() > 0) {
					for (int i = 0; i < expressions.Size(); ++i) {
						if (StringHelper.IsKeyMatch(name, expressions.Get(i).GetName())) {
							return true;
						}
					}
				}
				current = current.GetParentScope();
			}
			return false;
		}

		/// <summary>
		/// Shared, read-only options object used by UsesCommonTableExpression.
		/// </summary>
		public static readonly UnaliasedTableMatch ParseOptionsDefault = new UnaliasedTableMatch(true);
	}

	/// <summary>
	/// Immutable record of one statement's WITH clause and a link to the enclosing statement's
	/// scope, forming a chain that IsCommonTableExpressionName walks outward. Instances are created
	/// only through Builder2, Create or CreateChild.
	/// </summary>
	internal sealed class CommonTableScope
    {
        private readonly EvdeFen.Sql.SqlStatement statement;
        private readonly EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> commonTableExpressions;

        // ParentCTE
        private readonly CommonTableScope parentScope;
		
		
		/** コンストラクタ
         */
		private CommonTableScope(Builder2 builder) {
            // The builder's three references are copied at construction, so later changes to the
            // builder's fields do not affect this instance, though the CTE collection object
            // itself is shared.
            statement = builder.Statement;
            commonTableExpressions = builder.CommonTableExpressions;
            parentScope = builder.ParentScope;
		}

        // getWithCTE
		public EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> GetCommonTableExpressions() {
			return commonTableExpressions;
		}
		
		// getPreviousCTE
		public CommonTableScope GetParentScope() {
			return parentScope;
		}

		/**
		 * WITH句探索を除いたCTE構築
		 *
		 * @param self 現在の文の情報を参照するSQL文
		 *
		 * @return CTE構築情報のインスタンス
		 */
		public static CommonTableScope Create(SqlStatement self) {
			// Creates a root scope: no parent, so lookups stop at this statement's own WITH
			// clause, which may be null.
			return new CommonTableScope.Builder2().WithStatement(self).WithCommonTableExpressions(self.GetWithClause()).Build();
		}
		
		/**
		 * WITH句探索が終了したCTE構築
		 *
		 * @param cteDefine 親のCTE情報
		 * @param self 現在の文の情報を参照するSQL文
		 *
		 * @return CTE構築情報のインスタンス
		 */
		public static CommonTableScope CreateChild(CommonTableScope cteDefine, SqlStatement self) {
			// Creates a scope nested inside cteDefine, so names defined by enclosing statements
			// remain resolvable from this one.
			return new CommonTableScope.Builder2().WithStatement(self).WithCommonTableExpressions(self.GetWithClause()).WithParent(cteDefine).Build();
		}

		/// <summary>
		/// Fluent builder with public fields; each With method sets one field and returns the same
		/// builder so calls can be chained before Build.
		/// </summary>
		public sealed class Builder2
        {
            public SqlStatement Statement;
            public EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> CommonTableExpressions;
            // 親のCTE
            public CommonTableScope ParentScope;

            public CommonTableScope.Builder2 WithStatement(SqlStatement statement) 
			{
				Statement = statement;
				return this;
			}

			public CommonTableScope.Builder2 WithCommonTableExpressions(SqlCollection<SqlCommonTableExpression> expressions) {
				CommonTableExpressions = expressions;
				return this;
			}
			
			public CommonTableScope.Builder2 WithParent(CommonTableScope parent) {
				ParentScope = parent;
				return this;
			}
			
			/// <summary>
			/// Build can be called repeatedly; each call produces a separate scope from the
			/// builder's current fields.
			/// </summary>
			public CommonTableScope Build() {
				return new CommonTableScope(this);
			}
        }
    }


	/**
	* ネストしたJOIN型補正向け定数補正
	* 
	*/
    internal sealed class AggregateSimplifier : StatementHandler {

		/// <summary>
		/// Both the next handler and the shared error collection go to StatementHandler unchanged.
		/// </summary>
		public AggregateSimplifier(StatementHandler next, ItemCollection<Exception> errors)
			: base(next, errors)
		{
		}
		/**
		* 定数補正
		* <p>
		* <dl>補正対象例
		* <dd> MAX(1) -&gt; 1(数値)
		* </dl>
		* 
		* @param statement 定数変換を補正するSQL文
		*/
		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope cteDefine)
		{
			// Non-query statements are left alone, and UNION branches are simplified independently
			// by recursion, as in NestedJoinFlattener.
			if (!(statement is SqlQueryStatement))
			{
				// nop
			}
			else if (statement is SqlSelectUnionStatement)
			{
				// 再起実行
				SqlSelectUnionStatement union = (SqlSelectUnionStatement)statement;
				Handle(union.GetLeft(), metadata, cteDefine);
				Handle(union.GetRight(), metadata, cteDefine);
			}
			else
			{
				SqlSelectStatement select = (SqlSelectStatement)statement;

				// Metadata adjustment runs first, so the scalar-aggregate test below sees the
				// modified statement.
				MetadataModifier visitor = new MetadataModifier(this, this.Errors, metadata, cteDefine);
				visitor.ModifySafely(select);

				// FROM句がDual of 定数選択の場合
				if (SqlQueryAnalysis.IsScalarAggregateQuery(select) || StringHelper.IsKeyMatch("NO_TABLE_QUERY_TABLE", select.GetTableName()))
				{
					// 定数のみの場合は、FROM句を除去
					select.SetTable(null);
					// A query that selects only constants or aggregates needs no FROM source, so
					// the table, table list, HAVING, GROUP BY and ORDER BY are all cleared and
					// only the select list remains.
					select.SetTables(new SqlCollection<SqlTable>());

					// 集約の場合はHAVING句を除去
					select.SetHavingClause(null);

					// 集約の場合はGROUP BY句を除去
					select.SetGroupByClause(new SqlCollection<SqlExpression>(), false);

					// ORDER BY句を除去
					select.SetOrderBy(new SqlCollection<SqlOrderSpec>());
				}
				else
				{
					// 選択リスト
					SqlCollection<SqlColumn> cols = select.GetColumns();
					// Otherwise each select-list function call is examined in place, and
					// qualifying aggregates are replaced at the same index with a constant column
					// keeping the original alias.
					for (int colms = 0; colms < cols.Size(); colms++)
					{

						SqlColumn col = cols.Get(colms);
						// Plain columns, constants and other non-function columns are left as they
						// are.
						if (!(col is SqlFormulaColumn))
						{
							// 数式でない場合はそのままスルー
							continue;
						}
						SqlFormulaColumn SqlFormulaColumn  = (SqlFormulaColumn)col;
						string name = SqlFormulaColumn.GetColumnName();
						bool directSubst = false;
						// SUM is never folded, because SUM of a literal grows with the row count
						// (SUM(3) over four rows is 12).
						if (StringHelper.IsKeyMatch("SUM", StringHelper.fc(name)))
						{
							directSubst = true;
						}
						SqlCollection<SqlExpression> parameters = SqlFormulaColumn.GetParameters();
						// COUNT and COUNT_BIG are likewise left as they are, because COUNT(5)
						// equals the row count. The exception is COUNT(DISTINCT literal): a single
						// distinct value counts as 1.
						if ((StringHelper.IsKeyMatch("COUNT", StringHelper.fc(name))) || (StringHelper.IsKeyMatch("COUNT_BIG", StringHelper.fc(name))))
						{
							// 数式引数
							SqlExpression param = parameters.Get(0);
							if (param is SqlFormulaColumn)
							{
								SqlFormulaColumn compParam  = (SqlFormulaColumn)param;
								if (StringHelper.IsKeyMatch("DISTINCT", compParam.GetColumnName()))
								{
									if ((compParam.GetParameters().Get(0) is SqlValueExpression))
									{
										// The replacement is the numeric constant 1 under the
										// original alias, so COUNT(DISTINCT 5) AS c becomes 1 AS
										// c.
										SqlValue number = new SqlValue(SqlValueType.NUMBER, "1");
										cols.Set(colms, new SqlConstantColumn(SqlFormulaColumn.GetAlias(), new SqlValueExpression(number)));
										continue;
									}
								}
							}
							directSubst = true;
						}

						// SUM and non-DISTINCT COUNT columns end processing here.
						if (directSubst)
						{
							continue;
						}
						// Functions that SqlUtilities does not recognise as aggregations are never
						// replaced, since a scalar function of a literal need not equal that
						// literal.
						if (!(EvdeFen.Sql.SqlUtilities.IsKnownAggragation(name)))
						{
							continue;
						}
						// An aggregate whose first argument is a literal is replaced by that
						// literal, e.g. MAX(1) AS m becomes 1 AS m; aggregates without arguments
						// or with a non-literal first argument are kept.
						if ((parameters.Size() > 0) && (parameters.Get(0) is SqlValueExpression))
						{
							// 集約の数式の場合、数式の引数を特定の定数に代入
							cols.Set(colms, new SqlConstantColumn(SqlFormulaColumn.GetAlias(), (SqlValueExpression)parameters.Get(0)));
						}
					}
				}
			}
		}
	}

}
