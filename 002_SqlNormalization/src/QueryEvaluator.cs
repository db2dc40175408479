using EvdeFen.Sql;
using System;
using System.Data;

namespace SqlNormalization
{
	/// <summary>
	/// Determines which operations of a SQL query the connected data source can execute natively.
	/// The query engine processes the rest.
	/// </summary>
	internal class QueryEvaluator : EvdeFen.Sql.IQueryEvaluation
	{
		public static string FullCapability = "Full";
		public static string PartialCapability = "Partial";
		public static string NoFormulaCapability = "NoFormula";
		public static object WhereKey = new object();
		public static object ReservedKey = new object();

		/// <summary>
		/// Inspects the SQL query which is to be executed to find the operations
		/// that are not supported by the underlying source.
		/// </summary>
		/// <param name="query">The structured SQL query which is to be executed.</param>
		/// 
		/// <returns>The result object telling what portions of the query cannot be executed
		/// by the source.</returns>
		public IQueryEvaluationResult CanExecute(SQLQuery query)
		{
			return this.CanExecute(new DataStatementBase(this.Connection, query));
		}

		/// <summary>
		/// Same as its simpler counterpart, except that the query is taken from the given data statement.
		/// </summary>
		/// <param name="dataStatement">The data statement holding the SQL query.</param>
		/// 
		/// <returns>The result object telling what portions of the query cannot be executed
		/// by the source.</returns>
		public virtual IQueryEvaluationResult CanExecute(IDataStatement dataStatement)
		{
			// The evaluator keeps per-call state in fields (current query, result, unsupported
			// lists), so evaluations on the same instance are serialized.
			lock (this)
			{
				this.CurrentStatement = dataStatement;
				this.CurrentQuery = dataStatement.GetQuery();
				IQueryEvaluationResult result;
				if (this.Connection is DataConnection) {
					DataConnection dataConnection = (DataConnection) this.Connection;
					// Columns listed by GetApiCallColumns are stripped from the query before
					// evaluation, so they never count against the source's capabilities.
					result = this.EvaluateStatement(ConnectionHelpers.StripMatchedColumns(this.CurrentQuery, dataConnection.GetApiCallColumns()));
				} else {
					result = this.EvaluateStatement(this.CurrentQuery);
				}
				return result;
			}
		}

		/// <summary>
		/// Checks an UPDATE or DELETE query. Any other query returns result code None.
		/// </summary>
		/// <param name="query">The query to be checked.</param>
		/// 
		/// <returns>The result object telling how the query can be processed.</returns>
		public virtual IQueryEvaluationResult CanExecuteCUD(SQLQuery query)
		{
			// UPDATE and DELETE are the only statements this method checks; any other statement
			// gets None without taking the lock or touching shared state.
			if (query.GetQuery().GetUpdate() == null && query.GetQuery().GetDelete() == null)
				return new QueryEvaluationResult(ResultInfo.None);

			lock (this)
			{
				this.CurrentQuery = query;
				return this.EvaluateStatement(this.CurrentQuery);
			}
		}

		/// <summary>
		/// Sets the connection which provides the query execution service.
		/// </summary>
		/// <param name="connection">The connection which provides connection and metadata services.</param>
		public void SetConnection(IDataConnection connection)
		{
			this.Connection = connection;
			this.LoadCapabilities();
		}

		/// <summary>
		/// Returns the connection which provides the query execution service.
		/// </summary>
		/// 
		/// <returns>The active connection object.</returns>
		public IDataConnection GetConnection()
		{
			return this.Connection;
		}

		/// <summary>
		/// Evaluates an UPDATE statement. It is only partially supported when it has a FROM clause
		/// or sets a column from a subquery.
		/// </summary>
		///
		/// <param name="statement">The update statement to be checked.</param>
		/// <returns>The evaluation result.</returns>
		protected internal virtual IQueryEvaluationResult EvaluateUpdate(SqlUpdateStatement statement)
		{
			// An UPDATE that reads from other tables, or sets a column from a SELECT subquery, is
			// reported as Partial. SELECT INTO subqueries do not count.
			if (!this.HasNoTables(statement.GetFromClause()))
			{
				this.evaluationResult.SetResultInfo(ResultInfo.Partial);
				return this.evaluationResult;
			}

			if (!this.ColumnsSupported(statement.GetColumns()))
			{
				this.evaluationResult.SetResultInfo(ResultInfo.Partial);
				return this.evaluationResult;
			}

			this.evaluationResult.SetResultInfo(ResultInfo.None);
			return this.evaluationResult;
		}

		/// <summary>
		/// Returns whether the table collection is null or empty.
		/// </summary>
		///
		/// <param name="tables">The tables to be checked.</param>
		/// <returns>Whether there are no tables.</returns>
		protected internal virtual bool HasNoTables(SqlCollection<SqlTable> tables)
		{
			return tables == null || tables.Size() == 0;
		}

		/// <summary>
		/// Returns whether none of the columns takes its value from a SELECT subquery.
		/// </summary>
		///
		/// <param name="columns">The columns to be checked.</param>
		/// <returns>Whether the columns are supported.</returns>
		protected internal virtual bool ColumnsSupported(SqlCollection<SqlColumn> columns)
		{
			foreach (SqlColumn sqlColumn in columns)
			{
				if (sqlColumn.GetValueExpr() is SqlSubQueryExpression && ((SqlSubQueryExpression) sqlColumn.GetValueExpr()).GetQuery() is SqlSelectStatement && !(((SqlSubQueryExpression) sqlColumn.GetValueExpr()).GetQuery() is SqlSelectIntoStatement))
					return false;
			}

			return true;
		}

		protected internal virtual IQueryEvaluationResult EvaluateDelete(SqlDeleteStatement statement)
		{
			this.evaluationResult.SetResultInfo(ResultInfo.None);
			return this.evaluationResult;
		}

		/// <summary>
		/// Evaluates each part of a query statement and records the unsupported ones.
		/// </summary>
		///
		/// <param name="statement">The query statement to be checked.</param>
		/// <returns>The evaluation result.</returns>
		protected internal virtual IQueryEvaluationResult EvaluateQuery(SqlQueryStatement statement)
		{
			if (statement is SqlSelectUnionStatement)
			{
				SqlSelectUnionStatement selectUnionStatement = (SqlSelectUnionStatement) statement;
				this.EvaluateQuery(selectUnionStatement.GetLeft());
				this.EvaluateQuery(selectUnionStatement.GetRight());
				// Both branches of the union are evaluated first so their own unsupported parts
				// are recorded before the union itself is marked None.
				if (!this.IsUnionSupported(selectUnionStatement)) {
					this.evaluationResult.SetResultInfo(ResultInfo.None);
					this.RecordUnsupported(null, OperationRank.Union);
				}
			}
			else if (statement is SqlSelectIntoStatement) {
				// SELECT INTO is never run on the source, and it records an empty None entry with
				// no item.
				this.evaluationResult.SetResultInfo(ResultInfo.None);
				this.RecordUnsupported(null, OperationRank.None);
			}

			IFunctionResolver functionResolver = null;
			if (this.Connection != null) {
				functionResolver = this.Connection.GetFunctionResolver(statement);
			}

			foreach (SqlColumn sqlColumn in statement.GetColumns()) {
				if (!this.IsColumnSupported(sqlColumn, functionResolver)) {
					this.evaluationResult.SetResultInfo(ResultInfo.Partial);
					this.RecordUnsupported(sqlColumn, OperationRank.SelectListItem);
				}
			}

			if (statement is SqlSelectStatement) {
				foreach (SqlTable table in ((SqlSelectStatement) statement).GetTables()) {
					if (!this.IsTableSupported(table)) {
						// A rejected table makes the whole result None rather than Partial,
						// because the engine cannot finish the query without the table.
						this.evaluationResult.SetResultInfo(ResultInfo.None);
						this.RecordUnsupported(table, OperationRank.SubSelect);
					}
				}
			}
			else if (!this.IsTableSupported(statement.GetTable())) {
				this.evaluationResult.SetResultInfo(ResultInfo.None);
				this.RecordUnsupported(statement.GetTable(), OperationRank.SubSelect);
			}

			SqlCollection<SqlJoin> joins = statement.GetJoins();
			if (joins != null) {
				foreach (SqlJoin sqlJoin in joins) {
					if (!this.IsJoinSupported(sqlJoin, functionResolver)) {
						this.evaluationResult.SetResultInfo(ResultInfo.None);
						this.RecordUnsupported(sqlJoin, OperationRank.Join);
					}
				}
			}

			if (statement is SqlSelectStatement) {
				SqlCollection<SqlTable> tables = ((SqlSelectStatement) statement).GetTables();
				// Several tables in the FROM list are treated as a comma join, so they need
				// comma-join support.
				if (tables != null && tables.Size() > 1 && !this.IsMultiTableSupported((SqlSelectStatement) statement, functionResolver)) {
					this.evaluationResult.SetResultInfo(ResultInfo.None);
					this.RecordUnsupported(tables, OperationRank.Join);
				}
			}

			if (statement.GetCriteria() != null) {
				// With the Partial criteria capability the WHERE clause is always reported as
				// Partial, even if every condition passes. IsConditionSupported still runs here so
				// that it can record unsupported subqueries as items; its return value is ignored.
				if (StringHelper.IsKeyMatch(PartialCapability, this.CriteriaCapability)) {
					this.evaluationResult.SetResultInfo(ResultInfo.Partial);
					this.IsConditionSupported(statement.GetCriteria(), functionResolver);
					// WhereKey is added only when no Where entry exists yet, so a Where entry made
					// during the condition walk is not duplicated.
					if (!this.UnsupportedByRank.ContainsKey(OperationRank.Where))
						this.RecordUnsupported(WhereKey, OperationRank.Where);
				}
				else if (!this.IsConditionSupported(statement.GetCriteria(), functionResolver)) {
					this.evaluationResult.SetResultInfo(ResultInfo.Partial);
					this.RecordUnsupported(null, OperationRank.Where);
				}

				if (this.Connection != null) {
					// IN criteria are collected only when a connection is present, because the
					// rewrite reads table metadata through it. PushdownCriteria is refilled for
					// each statement, so only this statement's criteria are counted by the
					// GetCount check in TryRewriteCriteria.
					this.PushdownCriteria = new ItemCollection<EvdeFen.Sql.SqlCriteria>();
					this.CollectPushdownCriteria(statement.GetCriteria());
					for (int index = 0; index < this.PushdownCriteria.GetCount(); ++index) {
						SqlCriteria sqlCriteria = this.PushdownCriteria.ItemAt(index);
						// The cast assumes every collected criteria has a SqlGeneralColumn on the
						// left, which CollectPushdownCriteria requires. A criteria with no table
						// qualifier falls back to the statement's main table.
						SqlTable sqlTable = ((SqlGeneralColumn) sqlCriteria.GetLeft()).GetTable();
						if (sqlTable == null) {
							sqlTable = statement.GetTable();
						}
						try {
							object valueExpression = this.TryRewriteCriteria(sqlCriteria, sqlTable, sqlCriteria.GetResolvedLeftName());
							if (valueExpression != null) {
								this.AddValueMapping((object) sqlCriteria, valueExpression);
							}
						}
						catch (CodedException) {
						}
					}
				}
			}

			if (statement.IsDistinct() && !this.IsDistinctSupported(statement)) {
				this.evaluationResult.SetResultInfo(ResultInfo.Partial);
			}

			SqlCollection<SqlExpression> groupBy = statement.GetGroupBy();
			if (groupBy != null) {
				foreach (SqlExpression sqlExpression in groupBy) {
					if (!this.IsGroupingSupported(sqlExpression, functionResolver)) {
						this.evaluationResult.SetResultInfo(ResultInfo.Partial);
						this.RecordUnsupported(sqlExpression, OperationRank.Grouping);
					}
				}
			}

			if (statement is SqlSelectStatement && ((SqlSelectStatement) statement).GetHavingClause() != null) {
				if (!this.IsHavingSupported(((SqlSelectStatement) statement).GetHavingClause(), functionResolver)) {
					this.evaluationResult.SetResultInfo(ResultInfo.Partial);
					this.RecordUnsupported(null, OperationRank.Having);
				}
			}

			SqlCollection<SqlOrderSpec> orderBy = statement.GetOrderBy();
			if (orderBy != null) {
				foreach (SqlOrderSpec sqlOrderSpec in orderBy) {
					if (!this.IsOrderSpecSupported(sqlOrderSpec, functionResolver)) {
						this.evaluationResult.SetResultInfo(ResultInfo.Partial);
						this.RecordUnsupported(sqlOrderSpec, OperationRank.OrderBy);
					}
				}
			}

			if (statement.GetLimitExpr() != null && !this.IsLimitSupported(statement.GetLimitExpr())) {
				this.evaluationResult.SetResultInfo(ResultInfo.Partial);
				this.RecordUnsupported(statement.GetLimitExpr(), OperationRank.Limit);
			}

			if (statement.GetOffsetExpr() != null) {
				SqlExpression offsetExpr = statement.GetOffsetExpr();
				// The offset stays 0 when it cannot be evaluated or cannot be converted, so an
				// unknown or zero offset is never reported as unsupported. A value that falls back
				// to -1 is also ignored because only num > 0 counts.
				int num = 0;
				if (offsetExpr.IsEvaluatable()) {
					SqlValue val = offsetExpr.Evaluate();
					try {
						num = val.GetValueAsInt(-1);
					}
					catch (Exception) {
					}
				}

				if (num > 0 && !this.IsOffsetSupported(offsetExpr)) {
					this.evaluationResult.SetResultInfo(ResultInfo.Partial);
					this.RecordUnsupported(statement.GetOffsetExpr(), OperationRank.Offset);
				}
			}

			this.OnQueryEvaluated(statement);
			// The unsupported lists are attached only for Partial or None results; a Complete
			// result still carries the execution tips from ValueMap.
			if (this.evaluationResult.GetResultInfo() == ResultInfo.Partial || this.evaluationResult.GetResultInfo() == ResultInfo.None) {
				this.evaluationResult.SetUnsupportedElements(this.UnsupportedItems);
				this.evaluationResult.SetUnsupportedOperations(this.UnsupportedByRank);
			}

			this.evaluationResult.SetExecutionTips(this.ValueMap);
			return this.evaluationResult;
		}

		/// <summary>
		/// Returns whether the source supports the type of the given join.
		/// </summary>
		/// <param name="join">The join specification.</param>
		/// <param name="functionResolver">The function resolver of the connection.</param>
		/// 
		/// <returns>Whether the join can be processed by the source.</returns>
		protected internal virtual bool IsJoinSupported(EvdeFen.Sql.SqlJoin join, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			bool supported;
			switch (join.GetJoinType()) {
			case EvdeFen.Sql.JoinType.LEFT:
				supported = this.LeftJoinAllowed;
				break;
			case EvdeFen.Sql.JoinType.RIGHT:
				supported = this.RightJoinAllowed;
				break;
			case EvdeFen.Sql.JoinType.FULL:
				supported = this.FullJoinAllowed;
				break;
			case EvdeFen.Sql.JoinType.INNER:
				supported = this.InnerJoinAllowed;
				break;
			case EvdeFen.Sql.JoinType.CROSS:
				supported = this.CrossJoinAllowed;
				break;
			case EvdeFen.Sql.JoinType.NATURAL:
				supported = this.NaturalJoinAllowed;
				break;
			case EvdeFen.Sql.JoinType.COMMA:
				supported = this.CommaJoinAllowed;
				break;
			default:
				supported = false;
				break;
			}
			return supported;
		}

		/// <summary>
		/// Returns whether the query evaluation can support multiple tables in a FROM clause.
		/// </summary>
		/// <param name="statement">The SQL SELECT statement being examined.</param>
		/// <param name="functionResolver">The function resolver of the connection.</param>
		/// 
		/// <returns>Whether the multiple table query is supported natively.</returns>
		protected internal virtual bool IsMultiTableSupported(EvdeFen.Sql.SqlSelectStatement statement, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			return this.CommaJoinAllowed;
		}

		/// <summary>
		/// Finds out whether the source can process the given select list item as whole.
		/// A formula must not be an unsupported aggregation or a function the source cannot
		/// evaluate, and its formula parameters must be supported too. A subquery column
		/// requires subquery support.
		/// </summary>
		/// <param name="column">The select list column to be examined.</param>
		/// <param name="functionResolver">The function resolver of the connection.</param>
		/// <returns>Whether this column can be processed with the source.</returns>
		protected internal virtual bool IsColumnSupported(EvdeFen.Sql.SqlColumn column, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			if (column is SqlFormulaColumn) {
				string columnName = column.GetColumnName();
				// Each check rejects the aggregate only when its No flag is false, so a source
				// that declares "aggs" or the single aggregate option keeps the formula. Example:
				// with only "sum" declared, SUM passes this block while AVG returns false.
				if (!this.NoCount && (StringHelper.IsKeyMatch("COUNT", columnName) || StringHelper.IsKeyMatch("COUNT_BIG", columnName)))
					return false;
				if (!this.NoAvg && StringHelper.IsKeyMatch("AVG", columnName))
					return false;
				if (!this.NoMax && StringHelper.IsKeyMatch("MAX", columnName))
					return false;
				if (!this.NoMin && StringHelper.IsKeyMatch("MIN", columnName))
					return false;
				if (!this.NoSum && StringHelper.IsKeyMatch("SUM", columnName))
					return false;
				if (!this.NoCountDistinct && StringHelper.IsKeyMatch("COUNT_DISTINCT", columnName))
					return false;
				if (!this.NoStdev && StringHelper.IsKeyMatch("STDEV", columnName))
					return false;
				if (!this.NoStdevp && StringHelper.IsKeyMatch("STDEVP", columnName))
					return false;
				if (!this.NoVar && StringHelper.IsKeyMatch("VAR", columnName))
					return false;
				if (!this.NoVarp && StringHelper.IsKeyMatch("VARP", columnName))
					return false;
				if (this.Connection != null && this.IsClientSideFunction(column, functionResolver))
					return false;

				foreach (SqlExpression parameter in ((SqlFormulaColumn) column).GetParameters()) {
					if (parameter is SqlFormulaColumn && !this.IsColumnSupported((SqlColumn) parameter, functionResolver))
						return false;
				}
				return true;
			}

			bool supported;
			if (column is SqlSubQueryColumn) {
				supported = this.SubqueriesAllowed;
			}
			else if (column is SqlGeneralColumn) {
				supported = true;
			}
			else if (column is SqlConstantColumn) {
				if (this.Connection is DataConnection) {
					supported = ((DataConnection) this.Connection).GetDbOptionBool(DbOptions.SourceResolvesConstantColumns, false);
				}
				else {
					supported = false;
				}
			}
			else {
				supported = false;
			}

			return supported;
		}

		/// <summary>
		/// Returns whether a table of the query is supported. Nested query tables need nested
		/// table support; function value tables, cross applies and missing tables are not supported.
		/// </summary>
		/// <param name="table">The table to examine.</param>
		/// <returns>Whether the table is to be accepted.</returns>
		protected internal virtual bool IsTableSupported(EvdeFen.Sql.SqlTable table)
		{
			bool supported;
			if (table == null) {
				supported = false;
			}
			else if (!this.NestedTablesAllowed && table.IsNestedQueryTable()) {
				supported = false;
			}
			else if (table.IsFunctionValueTable()) {
				supported = false;
			}
			else if (table.HasCrossApply()) {
				supported = false;
			}
			else if (SqlUtilities.IsNoTable(table.GetName())) {
				supported = false;
			}
			else {
				supported = true;
			}

			return supported;
		}

		/// <summary>
		/// Finds out whether the source can handle the where conditions.
		/// </summary>
		/// <param name="condition">The conditional expression tree to be examined.</param>
		/// <param name="functionResolver">The function resolver of the connection.</param>
		/// <returns>Whether this where clause can be processed with the external source.</returns>
		protected internal virtual bool IsConditionSupported(EvdeFen.Sql.SqlExpression condition, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			bool supported;
			SqlCondition sqlCondition;
			if (condition is SqlCondition) {
				sqlCondition = (SqlCondition) condition;
				bool leftSupported = this.IsConditionSupported(sqlCondition.GetLeft(), functionResolver);
				bool rightSupported = this.IsConditionSupported(sqlCondition.GetRight(), functionResolver);
				if (leftSupported && rightSupported) {
					supported = true;
				}
				else {
					supported = false;
				}
			}
			else if (condition is SqlConditionNot) {
				supported = this.IsConditionSupported(((SqlConditionNot) condition).GetCondition(), functionResolver);
			}
			else if (condition is SqlConditionExists) {
				supported = this.SubqueriesAllowed;
			}
			else if (condition is SqlConditionInSelect) {
				// An IN-subquery is supported only with subquery support, and, when its inner
				// table is itself a nested query, only if nested tables are allowed too.
				if (this.SubqueriesAllowed && (this.NestedTablesAllowed || !((SqlConditionInSelect) condition).GetRightQuery().GetTable().IsNestedQueryTable())) {
					supported = true;
				} else {
					this.AddUnsupportedItem(((SqlConditionInSelect) condition).GetRightQuery());
					supported = false;
				}
			}
			else if (condition is SqlCriteria) {
				// Operands are checked only with the NoFormula capability or without subquery
				// support; otherwise every simple criteria is accepted here. IS DISTINCT FROM and
				// IS NOT DISTINCT FROM are always rejected in this branch.
				if (StringHelper.IsKeyMatch(NoFormulaCapability, this.CriteriaCapability) || !this.SubqueriesAllowed) {
					SqlCriteria sqlCriteria = (SqlCriteria) condition;
					ComparisonType comparisonType = sqlCriteria.GetOperator();
					if (comparisonType == ComparisonType.DISTINCT_FROM || comparisonType == ComparisonType.NOT_DISTINCT_FROM) {
						return false;
					}

					bool leftSupported = this.IsExpressionSupported(sqlCriteria.GetLeft(), functionResolver);
					bool rightSupported = this.IsExpressionSupported(sqlCriteria.GetRight(), functionResolver);
					if (leftSupported && rightSupported) {
						return true;
					} else {
						return false;
					}
				} else {
					supported = true;
				}
			}
			else {
				supported = true;
			}

			return supported;
		}

		/// <summary>
		/// Checks whether an operand of a criteria can be processed with the external source.
		/// Formulas are checked when formulas are not allowed in criteria; subqueries require subquery support.
		/// </summary>
		/// <param name="expression">The expression to be examined.</param>
		/// <param name="functionResolver">The function resolver of the connection.</param>
		/// <returns>Whether this expression can be processed with the external source.</returns>
		protected internal virtual bool IsExpressionSupported(EvdeFen.Sql.SqlExpression expression, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			bool supported;
			if (expression is SqlFormulaColumn && StringHelper.IsKeyMatch(NoFormulaCapability, this.CriteriaCapability)) {
				SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn) expression;
				if (this.Connection != null && this.IsClientSideFunction(sqlFormulaColumn, functionResolver)) {
					return false;
				}

				foreach (SqlExpression sqlExpression in sqlFormulaColumn.GetParameters()) {
					// A formula parameter is checked as an expression, and every other
					// parameter is checked as a condition.
					if (!(sqlExpression is SqlFormulaColumn ? this.IsExpressionSupported(sqlExpression, functionResolver) : this.IsConditionSupported(sqlExpression, functionResolver))) {
						return false;
					}
				}

				supported = true;
			}
			else if (expression is SqlSubQueryExpression) {
				if (!this.SubqueriesAllowed) {
					this.AddUnsupportedItem(expression);
				}

				supported = this.SubqueriesAllowed;
			}
			else {
				supported = true;
			}

			return supported;
		}

		/// <summary>
		/// Collects the IN criteria with a value list or subquery on a plain column
		/// from the given criteria tree.
		/// </summary>
		/// <param name="expression">The criteria tree.</param>
		protected internal virtual void CollectPushdownCriteria(EvdeFen.Sql.SqlExpression expression)
		{
			if (expression is SqlCondition) {
				SqlCondition sqlCondition = (SqlCondition) expression;
				CollectPushdownCriteria(sqlCondition.GetLeft());
				CollectPushdownCriteria(sqlCondition.GetRight());
			} else if (expression is SqlConditionNot) {
				CollectPushdownCriteria(((SqlConditionNot) expression).GetCondition());
			} else if (expression is SqlCriteria) {
				SqlCriteria sqlCriteria = (SqlCriteria) expression;
				// A criteria qualifies only when its left side is a plain column and it is either
				// IN with a literal value list or an IN-subquery condition. The parentheses make
				// the column test apply to both forms.
				bool flag = (sqlCriteria.GetOperator() == ComparisonType.IN && sqlCriteria.GetRight() is SqlExpressionList || expression is SqlConditionInSelect) && sqlCriteria.GetLeft() is SqlGeneralColumn;
				if (flag) {
					PushdownCriteria.Add(sqlCriteria);
				}
			}
		}

		/// <summary>
		/// Checks whether the criteria can be split into single-value queries against a key
		/// or reference column that the source supports.
		/// </summary>
		/// <param name="criteria">The criteria of the query.</param>
		/// <param name="table">The table of the query.</param>
		/// <param name="leftName">The resolved name on the left of the criteria.</param>
		/// <returns>The slicing mode to use, or null if the criteria cannot be split.</returns>
		protected internal virtual object TryRewriteCriteria(EvdeFen.Sql.SqlCriteria criteria, EvdeFen.Sql.SqlTable table, string leftName)
		{
			bool isValueList;
			try {
				isValueList = criteria.GetRight() is SqlExpressionList;
				// Splitting is refused when more than one IN criteria was collected, when a
				// QuerySlicer option is already set, when a value list has more than 10 entries,
				// or when HasNoUnsupportedReferences returns true. Example: IN (1,2,...,11) is
				// never split; IN (1,2,3) may be.
				if (PushdownCriteria.GetCount() > 1 || Connection.GetDbOption(DbOptions.QuerySlicer) != null || isValueList && ((SqlExpressionList) criteria.GetRight()).GetExprList().Length > 10 || HasNoUnsupportedReferences(criteria)) {
					return null;
				}

				ColumnCollection tableMetaData = ConnectionHelpers.CreateColumnSet(this.Connection, table.GetCatalog(), table.GetSchema(), table.GetName());
				ColumnInfo columnInfo = tableMetaData.ColumnByName(leftName);
				if (this.IsColumnQueryable(tableMetaData, columnInfo, leftName)) {
					SqlSelectStatement sqlSelectStatement = BuildProbeQuery(table, columnInfo);
					if (sqlSelectStatement == null) {
						return null;
					}

					ConnectionBase connectionBase = (ConnectionBase) this.Connection;
					IQueryEvaluation queryEvaluation = connectionBase.GetQueryEvaluation();
					// The probe query is run through the connection's own evaluator, which may be
					// this instance. The lock taken in CanExecute is reentrant on the same thread,
					// but this nested call resets evaluationResult, UnsupportedItems, UnsupportedByRank,
					// ValueMap and PushdownCriteria.
					IQueryEvaluationResult queryEvaluationResult = queryEvaluation.CanExecute(new DataStatementBase(this.Connection, new SQLQuery(new SqlParser(sqlSelectStatement), 1)));
					// A slicing mode is returned only when the single-column equality probe would
					// run entirely on the source; a Partial or None probe result leaves the
					// criteria unsplit.
					if (queryEvaluationResult.GetResultInfo() == ResultInfo.Complete) {
						if (criteria is SqlConditionInSelect) {
							return new SlicingMode(SlicingMode.RestrictionKind.SubQuery);
						}

						if (isValueList) {
							return new SlicingMode(SlicingMode.RestrictionKind.ValueList);
						}
					}
				}
			}
			catch (Exception exception) {
				// Any failure while reading metadata or probing, including a CodedException, is
				// wrapped in a ConnectionTestException, so the CodedException catch in
				// EvaluateQuery does not see it unless ConnectionTestException derives from
				// CodedException.
				throw new ConnectionTestException(exception);
			}

			return null;
		}

		/// <summary>
		/// Returns whether the column exists and is a key or a reference column.
		/// </summary>
		/// <param name="columns">The columns of the table.</param>
		/// <param name="columnInfo">The column info for the left side of the criteria.</param>
		/// <param name="leftName">The resolved name on the left of the criteria.</param>
		/// <returns>Whether the column can be queried directly.</returns>
		protected internal virtual bool IsColumnQueryable(ColumnCollection columns, EvdeFen.Sql.ColumnInfo columnInfo, string leftName)
		{
			// Only a key column or one with a reference can be probed; a name that is not in the
			// table fails before columnInfo is read.
			return columns.ContainsName(leftName) && (columnInfo.GetIsKey() || !StringHelper.IsNullOrEmpty(columnInfo.GetReference()));
		}

		/// <summary>
		/// Finds out whether the source can handle the having-clause conditions.
		/// </summary>
		/// <param name="having">The conditional expression tree to be examined.</param>
		/// <param name="functionResolver">The function resolver of the connection.</param>
		/// <returns>Whether this having clause can be processed with the external source.</returns>
		protected internal virtual bool IsHavingSupported(EvdeFen.Sql.SqlConditionNode having, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			bool supported;
			if (having != null) {
				if (!this.HavingAllowed) {
					supported = false;
				}
				else {
					supported = this.IsConditionSupported(having, functionResolver);
				}
			}
			else {
				supported = true;
			}

			return supported;
		}

		protected internal virtual bool IsOrderSpecSupported(EvdeFen.Sql.SqlOrderSpec orderSpec, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			SqlExpression expr = orderSpec.GetExpr();
			SqlCriteria sqlCriteria;
			ComparisonType comparisonType;
			if (expr is SqlCriteria) {
				sqlCriteria = (SqlCriteria) expr;
				comparisonType = sqlCriteria.GetOperator();
				if (comparisonType == ComparisonType.DISTINCT_FROM || comparisonType == ComparisonType.NOT_DISTINCT_FROM) {
					return false;
				}
			}
			return this.OrderByAllowed;
		}

		/// <summary>
		/// Finds out whether the source can handle the group by terms.
		/// </summary>
		/// <param name="expression">The grouping expression element to be examined.</param>
		/// <param name="functionResolver">The function resolver of the connection.</param>
		/// <returns>Whether this grouping clause can be processed with the external source.</returns>
		protected internal virtual bool IsGroupingSupported(EvdeFen.Sql.SqlExpression expression, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			bool supported;
			if (expression is SqlDistinctFromColumn) {
				supported = false;
			}
			else {
				supported = this.GroupByAllowed;
			}

			return supported;
		}

		/// <summary>
		/// Finds out whether the source can handle being asked for distinct result set entries.
		/// </summary>
		/// <param name="statement">The whole statement, containing distinct flag possibly.</param>
		/// <returns>Whether this distinct clause can be processed with the external source.</returns>
		protected internal virtual bool IsDistinctSupported(EvdeFen.Sql.SqlQueryStatement statement)
		{
			return this.DistinctAllowed;
		}

		/// <summary>
		/// Asks whether the source can handle the LIMIT clause.
		/// </summary>
		/// <param name="expression">The expr object to be examined.</param>
		/// <returns>Whether the source supports limiting the number of rows returned.</returns>
		protected internal virtual bool IsLimitSupported(EvdeFen.Sql.SqlExpression expression)
		{
			return this.LimitAllowed;
		}

		/// <summary>
		/// Asks whether the source can handle the OFFSET clause (skipping a given number of first rows).
		/// </summary>
		/// <param name="expression">The expr object to be examined.</param>
		/// <returns>Whether the source supports skipping the first rows.</returns>
		protected internal virtual bool IsOffsetSupported(EvdeFen.Sql.SqlExpression expression)
		{
			return this.OffsetAllowed;
		}

		/// <summary>
		/// Asks whether the source can handle UNIONs.
		/// </summary>
		/// <param name="unionStatement">The union statement to be examined.</param>
		/// 
		/// <returns>Whether the source supports processing such a statement.</returns>
		protected internal virtual bool IsUnionSupported(EvdeFen.Sql.SqlSelectUnionStatement unionStatement)
		{
			return this.UnionAllowed;
		}

		/// <summary>
		/// Asks whether the source can handle CTEs.
		/// </summary>
		/// <param name="ctes">The CTEs to be examined.</param>
		/// 
		/// <returns>Whether the source supports processing such a statement.</returns>
		protected internal virtual bool IsCteSupported(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> ctes)
		{
			return this.CteAllowed;
		}

		/// <summary>
		/// Checks whether the native data source has a certain capability.
		/// </summary>
		/// <param name="capability">The capability name, such as count, avg.</param>
		/// 
		/// <returns>Whether the connection knows the capability.</returns>
		protected internal virtual bool HasCapability(string capability)
		{
			bool supported;
			if (this.Connection is DataConnection) {
				supported = ((DataConnection) this.Connection).IsKnownOption(capability);
			}
			else {
				supported = false;
			}

			return supported;
		}

		/// <summary>
		/// Returns the names of the comparison operators from the connection settings.
		/// </summary>
		/// <returns>The operator names.</returns>
		protected internal virtual string[] GetOptionNames()
		{
			return ConnectionSettings2.ComparisonOperators();
		}

		protected internal void RecordUnsupported(object item, EvdeFen.Sql.OperationRank rank)
		{
			ItemCollection<object> items;
			// A rank entry is created even for a null item, so the rank is reported as unsupported
			// without any item; non-null items also go to UnsupportedItems.
			bool found = this.UnsupportedByRank.ContainsKey((object) rank);
			if (!found) {
				items = new ItemCollection<object>();
				this.UnsupportedByRank.v(rank, items);
			}
			else {
				items = this.UnsupportedByRank.v(rank);
			}

			if (item != null) {
				items.Add(item);
				this.AddUnsupportedItem(item);
			}
		}

		protected internal void AddUnsupportedItem(object item)
		{
			bool exists = !(this.UnsupportedItems == null);
			if (!exists) {
				this.UnsupportedItems = new ItemCollection<object>();
			}

			this.UnsupportedItems.Add(item);
		}

		protected internal void AddValueMapping(object key, object value)
		{
			bool exists = !(this.ValueMap == null);
			if (!exists) {
				this.ValueMap = new KeyedMap<object, object>();
			}

			this.ValueMap.v(key, value);
		}

		protected internal EvdeFen.Sql.IQueryEvaluationResult SetResultInfo(EvdeFen.Sql.ResultInfo resultInfo)
		{
			EvdeFen.Sql.IQueryEvaluationResult result;
			bool exists = this.evaluationResult != null;
			if (!exists) {
				this.evaluationResult = new QueryEvaluationResult(ResultInfo.Complete);
			}

			this.evaluationResult.SetResultInfo(resultInfo);
			result = this.evaluationResult;
			return result;
		}

		protected KeyedMap<EvdeFen.Sql.OperationRank, ItemCollection<object>> UnsupportedByRank = new KeyedMap<EvdeFen.Sql.OperationRank, ItemCollection<object>>();
		protected ItemCollection<EvdeFen.Sql.SqlCriteria> PushdownCriteria = new ItemCollection<EvdeFen.Sql.SqlCriteria>();
		protected bool NoCount;
		protected bool NoAvg;
		protected bool NoMax;
		protected bool NoMin;
		protected bool NoSum;
		protected bool NoCountDistinct;
		protected bool NoStdev;
		protected bool NoStdevp;
		protected bool NoVar;
		protected bool NoVarp;
		protected bool LeftJoinAllowed;
		protected bool RightJoinAllowed;
		protected bool FullJoinAllowed;
		protected bool InnerJoinAllowed;
		protected bool CrossJoinAllowed;
		protected bool NaturalJoinAllowed;
		protected bool CommaJoinAllowed;
		protected bool SubqueriesAllowed;
		protected bool HavingAllowed;
		protected bool OrderByAllowed;
		protected bool GroupByAllowed;
		protected bool DistinctAllowed;
		protected bool LimitAllowed;
		protected bool OffsetAllowed;
		protected bool NestedTablesAllowed;
		protected bool UnionAllowed;
		protected bool CteAllowed;
		protected string CriteriaCapability;
		protected EvdeFen.Sql.IDataConnection Connection;
		protected EvdeFen.Sql.SQLQuery CurrentQuery;
		protected EvdeFen.Sql.IDataStatement CurrentStatement;
		private QueryEvaluationResult evaluationResult;
		protected ItemCollection<object> UnsupportedItems;
		protected internal KeyedMap<object, object> ValueMap;

		private EvdeFen.Sql.IQueryEvaluationResult EvaluateStatement(EvdeFen.Sql.SQLQuery query)
		{
			CurrentQuery = query;
			// Each evaluation starts from Complete, and the checks only lower it.
			// UnsupportedByRank and ValueMap are reset here, so no entries carry over from
			// earlier calls on this instance.
			this.evaluationResult = new QueryEvaluationResult(ResultInfo.Complete);
			this.UnsupportedItems = null;
			this.UnsupportedByRank = new KeyedMap<EvdeFen.Sql.OperationRank, ItemCollection<object>>();
			this.ValueMap = null;
			if (query.GetCommandType() == 1) {
				var parser = query.GetQuery();
				if (parser.GetStatement() == null) {
					// A parsed command with no statement cannot be checked and is reported as
					// None.
					return new QueryEvaluationResult(ResultInfo.None);
				}

				if (parser.GetSelect() != null) {
					var withClause = parser.GetSelect().GetWithClause();
					// An unsupported WITH clause rejects the whole query before any other part is
					// examined. An empty WITH clause is ignored.
					if (withClause != null && withClause.Size() > 0 && !IsCteSupported(withClause)) {
						return new QueryEvaluationResult(ResultInfo.None);
					}

					return EvaluateQuery(parser.GetSelect());
				}

				if (parser.GetUpdate() != null) {
					return this.EvaluateUpdate(parser.GetUpdate());
				}

				if (parser.GetDelete() != null) {
					return this.EvaluateDelete(parser.GetDelete());
				}
			}

			// Statements other than SELECT, UPDATE and DELETE, and commands with a type other than
			// 1, are reported as Complete.
			return new QueryEvaluationResult(ResultInfo.Complete);
		}

		private void LoadCapabilities()
		{
			// The capability flags are inverted for aggregates: a known option such as "count"
			// sets NoCount, and IsColumnSupported rejects COUNT only while NoCount is false.
			// "aggs" sets every aggregate flag except NoCountDistinct, which only "countdistinct"
			// sets.
			bool aggregations = this.HasCapability("aggs");
			this.NoCount = aggregations || this.HasCapability("count");
			this.NoAvg = aggregations || this.HasCapability("avg");
			this.NoMax = aggregations || this.HasCapability("max");
			this.NoMin = aggregations || this.HasCapability("min");
			this.NoSum = aggregations || this.HasCapability("sum");
			this.NoCountDistinct = this.HasCapability("countdistinct");
			this.NoStdev = aggregations || this.HasCapability("stdev");
			this.NoStdevp = aggregations || this.HasCapability("stdevp");
			this.NoVar = aggregations || this.HasCapability("var");
			this.NoVarp = aggregations || this.HasCapability("varp");
			bool joins = this.HasCapability("joins");
			bool outerJoins = this.HasCapability("outerjoins");
			this.LeftJoinAllowed = joins || outerJoins || this.HasCapability("leftjoins");
			this.RightJoinAllowed = joins || outerJoins || this.HasCapability("rightjoins");
			// Full joins are not enabled by the "outerjoins" option, unlike left and right joins.
			this.FullJoinAllowed = joins || this.HasCapability("joinsfull");
			this.InnerJoinAllowed = joins || this.HasCapability("innerjoins");
			this.CrossJoinAllowed = joins || this.HasCapability("crossjoins");
			this.NaturalJoinAllowed = joins || this.HasCapability("naturaljoins");
			this.CommaJoinAllowed = joins || this.HasCapability("commajoins");
			this.SubqueriesAllowed = this.HasCapability("subqueries");
			this.UnionAllowed = this.HasCapability("union");
			this.HavingAllowed = this.HasCapability("having");
			this.OrderByAllowed = this.HasCapability("orderby");
			this.GroupByAllowed = this.HasCapability("groupby");
			this.DistinctAllowed = this.HasCapability("distinct");
			this.LimitAllowed = this.HasCapability("limit");
			this.OffsetAllowed = this.HasCapability("offset");
			this.NestedTablesAllowed = this.HasCapability("nestedtables");
			this.CteAllowed = this.HasCapability("cte");
			bool isDataConnection = this.Connection is DataConnection;
			if (isDataConnection)
			{
				// A DataConnection reads the criteria capability from its own options; other
				// connections fall back to the provider configuration. Both default to Partial.
				this.CriteriaCapability = ((DataConnection) this.Connection).GetDbOptionString(DbOptions.SQLCapabilityCriteria, PartialCapability);
			}
			else
			{
				this.CriteriaCapability = DataProvider.OptionBuilder.GetConfigAsString(DbOptions.SQLCapabilityCriteria, PartialCapability);
			}
		}

		/// <summary>
		/// Should be overridden when evaluator knows specific capabilities.
		/// </summary>
		/// <param name="statement">The query statement which is to be executed.</param>
		protected internal virtual void OnQueryEvaluated(EvdeFen.Sql.SqlQueryStatement statement)
		{
		}

		/// <summary>
		/// Returns whether every unsupported item recorded so far refers to the given criteria.
		/// </summary>
		/// 
		/// <param name="criteria">The criteria of the query.</param>
		/// 
		/// <returns>Whether all unsupported items refer to the criteria.</returns>
		protected internal virtual bool HasNoUnsupportedReferences(EvdeFen.Sql.SqlCriteria criteria)
		{
			// The Where list can hold WhereKey or null entries, which never match a criteria and
			// so make this return false.
			if (this.UnsupportedByRank != null && this.UnsupportedByRank.ContainsKey(OperationRank.Where))
			{
				using (ItemEnumerator<object> enumerator = this.UnsupportedByRank.v(OperationRank.Where).GetItemEnumerator())
				{
					while (enumerator.MoveNext())
					{
						if (!this.ReferencesCriteria(enumerator.Current, criteria))
						{
							return false;
						}
					}
				}
			}

			if (this.UnsupportedItems != null)
			{
				using (ItemEnumerator<object> enumerator = this.UnsupportedItems.GetItemEnumerator())
				{
					while (enumerator.MoveNext())
					{
						if (!this.ReferencesCriteria(enumerator.Current, criteria))
						{
							return false;
						}
					}
				}
			}

			return true;
		}

		/// <summary>
		/// Checks whether the unsupported item is the criteria or its right side,
		/// looking into AND/OR and NOT conditions.
		/// </summary>
		///
		/// <param name="item">An unsupported item of any type.</param>
		/// <param name="criteria">The criteria checked.</param>
		/// <returns>Whether the item refers to the criteria.</returns>
		protected internal virtual bool ReferencesCriteria(object item, EvdeFen.Sql.SqlCriteria criteria)
		{
			bool references;
			if (item is SqlCondition)
			{
				references = this.ReferencesCriteria(((SqlCondition) item).GetLeft(), criteria) || this.ReferencesCriteria(((SqlCondition) item).GetRight(), criteria);
			}
			else if (item is SqlConditionNot)
			{
				references = this.ReferencesCriteria(((SqlConditionNot) item).GetCondition(), criteria);
			}
			else
			{
				// Identity comparison: only the criteria object itself or its right operand
				// counts, not a structurally equal copy.
				references = (object) criteria == item || (object) criteria.GetRight() == item;
			}

			return references;
		}

		/// <summary>
		/// Builds a query selecting only the given column of the table, with an equality
		/// criteria on a sample value of the column's type.
		/// </summary>
		/// 
		/// <param name="table">The table to search against.</param>
		/// <param name="columnInfo">The column info for the column to search with.</param>
		/// <returns>The select statement, or null if the column type is not supported.</returns>
		private static EvdeFen.Sql.SqlSelectStatement BuildProbeQuery(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.ColumnInfo columnInfo)
		{
			SqlCollection<SqlColumn> sqlColumns = new SqlCollection<SqlColumn>();
			SqlGeneralColumn sqlGeneralColumn = new SqlGeneralColumn(table, columnInfo.GetColumnName());
			sqlColumns.Add(sqlGeneralColumn);
			SqlValueExpression sqlValueExpression;
			int dataType = columnInfo.GetDataType();
			// Only three data type codes can be probed; any other type returns null, and then no
			// slicing mode is chosen.
			if (dataType == 16)
				sqlValueExpression = new SqlValueExpression(SqlValueType.STRING, "X");
			else if (ColumnFactory.t(dataType))
				sqlValueExpression = new SqlValueExpression(SqlValueType.NUMBER, "1");
			else if (dataType == 9)
				sqlValueExpression = new SqlValueExpression(SqlValueType.STRING, StringHelper.u());
			else
				return null;
			SqlCriteria sqlCriteria = new SqlCriteria(sqlGeneralColumn, ComparisonType.EQUAL, sqlValueExpression);
			return new SqlSelectStatement(sqlColumns, null, sqlCriteria, null, null, false, table, null,
				false, null, null, false, null);
		}

		private bool IsClientSideFunction(EvdeFen.Sql.SqlColumn column, EvdeFen.Sql.IFunctionResolver functionResolver)
		{
			// The statement's main table is used when the formula has no table of its own. This
			// reads CurrentQuery, so it is only valid during an evaluation.
			EvdeFen.Sql.SqlStatement statement = CurrentQuery.GetQuery().GetStatement();
			EvdeFen.Sql.SqlTable table;
			EvdeFen.Sql.IFunction function;
			if (functionResolver != null) {
				if (column.GetTable() == null) {
					table = statement.GetTable();
				}
				else {
					table = column.GetTable();
				}
				// Functions the resolver does not accept as server-side are treated as
				// client-side, and so are names it cannot look up and aggregate functions.
				if (!functionResolver.IsServerSideFunction(table, (EvdeFen.Sql.SqlFormulaColumn) column, true)) {
					return true;
				}

				try {
					function = functionResolver.Lookup(column.GetColumnName(), 2, null);
				}
				catch (Exception) {
					function = null;
				}

				return function == null || function is AggregateFunction;
			}

			return false;
		}
	}
}
