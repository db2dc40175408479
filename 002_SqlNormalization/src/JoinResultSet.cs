using System;
using EvdeFen.Sql;
namespace SqlNormalization {
	/// <summary>
	/// Holds the maximum number of details of a detail table filter and the
	/// optional function that is applied to each key value of the filter.
	/// </summary>
	internal sealed class FunctionFilter {private int maxDetails;private IFunction function;private FunctionEvaluationContext context;private object[] args = new object[1];


		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="maxDetails">amount of max data details</param>
		/// <param name="function">function name</param>
		/// <param name="conn">the connection instance</param>
		public FunctionFilter(int maxDetails, string function, IDataConnection conn) {

				// A blank name means no function, and HasFunction then returns false.
				this.function = StringComparisons.IsBlank(function) ? null : this.CreateFunction(conn, function );

				this.maxDetails = maxDetails;
				if (this.function != null) {

						// The context and argument array are only needed when the function is
						// evaluated locally in ToFilterExpression.
						context = new FormulaColumn.ForwardingContext(((ConnectionBase) conn).wN());

						args = new object[1];
				}
		}

		/// <summary>
		/// Creates a new instance of the function with the given name.
		/// </summary>
		/// <param name="conn">current connection</param>
		/// <param name="function">the name of the function</param>
		/// <returns>the function instance</returns>
		private IFunction CreateFunction(IDataConnection conn, string function) {

				SqlCollection<SqlExpression> parms = new SqlCollection<SqlExpression>();

				// The placeholder argument only lets the name be resolved to a function instance;
				// it is never evaluated.
				parms.Add(new SqlValueExpression(SqlValueType.STRING, "any"));

				SqlFormulaColumn formula = new SqlFormulaColumn(function, parms);

				ColumnMapping mapping = ExpressionBuilder.Default.Translate(formula);
				
				FormulaEvaluationContext ctx = ((ConnectionBase) conn).wN();

				IFunction fnc = mapping.XY(ctx);

				return fnc;
		}
		/// <summary>
		/// Gets the maximum number of detail entries in the filter.
		/// </summary>
		/// <returns>the maximum number of detail entries in the
		///         filter</returns>
		public int GetMaxDetails() {

				return this.maxDetails;
		}

		/// <summary>
		/// Applies the function to a single value.
		/// </summary>
		/// <param name="expr">expression holding the value</param>
		/// <returns>the new expression</returns>
		public SqlExpression ToFilterExpression(SqlExpression expr) {

				string Fc = expr.Evaluate().GetValueAsString("");

				object detailRead;

				// UPPER and LOWER are applied locally to the literal. Any other server-side
				// function wraps the expression in a call, so the server computes it.
				if (function.IsServerSideFunction()) {

						if (StringComparisons.EqualsIgnoreCase(function.GetName(), "UPPER")) 
								detailRead = null == Fc ? null : Fc.ToUpper();
						 else 
								if (StringComparisons.EqualsIgnoreCase(function.GetName(), "LOWER")) 
										detailRead = null == Fc ? null : Fc.ToLower();
						  else  {
									SqlCollection<SqlExpression> parms = new SqlCollection<SqlExpression>();

									parms.Add(expr);

									return new SqlFormulaColumn(function.GetName(), parms);
								}
				}
				else  {
						args[0] = Fc;
						// The single argument array is reused on every call, so an instance must
						// not be used from several threads at once.
						detailRead = function.Evaluate(context, args);
				}

				// A function result that is not a string leaves the original literal unchanged.
				return detailRead is string ? new SqlValueExpression(new SqlValue(SqlValueType.STRING, (string) detailRead)) : expr;
		}

		/// <summary>
		/// Checks if a function is applied.
		/// </summary>
		/// <returns>true if the function is present</returns>
		public bool HasFunction() {

				return function != null;
		}

		/// <summary>
		/// Gets the function name.
		/// </summary>
		/// <returns>the name of the function, empty if there is none</returns>
		public string GetFunctionName() {

				return function != null ? function.GetName() : "";
		}
}

	/// <summary>
	/// Result set over the rows of a joined or union query that is read page
	/// by page.
	/// </summary>
	internal class JoinResultSet : IResultSet, IRowCounter {
		private IPagedQuery query;
		
		private IQueryContext context;
		
		private IDataAccessor accessor;
		
		private int cursor = 0;
		
		private bool firstPage = true;

		private const int UnknownType = -99;


		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="accessor">the data accessor</param>
		internal JoinResultSet(IDataAccessor accessor) {
				this.accessor = accessor;
		}

		/// <summary>
		/// Creates the dispatcher for the statement.
		/// </summary>
		/// <returns>the dispatcher</returns>
		private StatementResultDispatcher CreateStatementDispatcher() {

				return new StatementResultDispatcher(context);
		}

		/// <summary>
		/// Creates the dispatcher that builds the join.
		/// </summary>
		/// <param name="planner">the query planner</param>
		/// <param name="isUnion">if using UNION at the upper-most level</param>
		/// <returns>the dispatcher</returns>
		private JoinResultDispatcher CreateJoinDispatcher(IQueryPlanner planner, bool isUnion) {

				// A top-level UNION needs the union paging builder; every other select uses the
				// plain join dispatcher.
				return isUnion ? new UnionPagingBuilder(context, accessor, planner) : new JoinResultDispatcher(context, accessor, planner);
		}

		/// <summary>
		/// Creates the rewriter for a select statement.
		/// </summary>
		/// <param name="context">the query context</param>
		/// <param name="statement">the statement</param>
		/// <returns>the rewriter</returns>
		private SelectRewriter CreateSelectRewriter(IQueryContext context, SqlStatement statement) {

				return new SelectRewriter(context, accessor, statement, null);
		}

		/// <summary>
		/// Creates the builder for a union statement.
		/// </summary>
		/// <param name="context">the query context</param>
		/// <param name="statement">the statement</param>
		/// <returns>the builder</returns>
		private UnionSelectBuilder CreateUnionBuilder(IQueryContext context, SqlStatement statement) {

				return new UnionSelectBuilder(context, accessor, statement, null);
		}

		/// <summary>
		/// Gets the raw value of a column in the current row.
		/// </summary>
		/// <param name="column">the column index</param>
		/// <returns>the value</returns>
		private object GetRawValue(int column) {

				return query == null ? null : query.Ei().Na(cursor).@is(column).GetValue();
		}

		/// <summary>
		/// Releases the query.
		/// </summary>
		private void ReleaseQuery() {

				if (query != null)
						query.Nj(true);
				// The query is set to null even when it was already null, so Close can be called
				// more than once.
				query = null;
		}

		/// <summary>
		/// Executes the statement and positions the cursor before the first row.
		/// </summary>
		internal void Open(IStatementContext statementContext, int d, SqlQueryAnalyzer analyzer) {

				// The context must be set by Execute before Next is used, because Next reads its
				// connection without a null check.
				IQueryContext ctx = new QueryContext(statementContext, d, analyzer);
				query = this.Execute(ctx);
				ResetCursor();
		}

		/// <summary>
		/// Builds the paged query for the statement of the context.
		/// </summary>
		/// <param name="context">the query context</param>
		/// <returns>the paged query</returns>
		protected IPagedQuery Execute(IQueryContext context) {

				this.context = context;

				StatementResultDispatcher dispatcher = CreateStatementDispatcher();

				StatementNode<IQueryContext> node = CreateStatementNode(context);

				node.pM<IQueryPlanner>(dispatcher);

				// Select columns are set on the planner after the first dispatch and before the
				// join dispatcher is created from it.
				SqlQueryStatement select = context.GetStatementSource().GetQuery().GetQuery().GetSelect();

				if (select is AliasedSelectStatement)
						dispatcher.GetResult().SetSelectColumns(((AliasedSelectStatement) select).GetColumns());

				JoinResultDispatcher joinDispatcher = CreateJoinDispatcher(dispatcher.GetResult(), select is SqlSelectUnionStatement);

				node.pM<IPagedQuery>(joinDispatcher);

				return joinDispatcher.GetResult();
		}

		/// <summary>
		/// Creates the node for the statement of the context.
		/// </summary>
		/// <param name="context">the query context</param>
		/// <returns>the statement node</returns>
		private StatementNode<IQueryContext> CreateStatementNode(IQueryContext context) {

				SqlQueryStatement select = context.GetStatementSource().GetQuery().GetQuery().GetSelect();

				return select is SqlSelectUnionStatement ? (StatementNode<IQueryContext>) CreateUnionBuilder(context, select) : CreateSelectRewriter(context, select);
		}

		/// <summary>
		/// Moves the cursor before the first row.
		/// </summary>
		/// <returns>true if there is a query</returns>
		private bool ResetCursor() {

				bool reset;

				if (query == null)
						reset = false;
				else  {
						// Rewinding also sets firstPage, so the next page fetch passes true to NY.
						cursor = BeforeFirst;
						firstPage = true;
						reset = true;
				}

				return reset;
		}

		/// <summary>
		/// Gets correct value in accordance with type specified and process
		/// Null value correctly.
		/// </summary>
		/// <param name="value">value</param>
		/// <param name="oz">column for value</param>
		/// <param name="type">the type</param>
		/// <param name="meta">contains column types</param>
		/// <param name="cs">value converter</param>
		/// <returns>correctly read and converted value</returns>
		internal static object ConvertValue(object value, int oz, int type, ColumnInfo[] meta , IValueConverter cs) {

				int expectedType;

				object detailRead;

				if (value == null) // value NULL
						detailRead = null;
				else  {
						// UnknownType (-99) returns the raw value without looking at the metadata.
						if (type == UnknownType) {
								detailRead = value;
						}
						else  {
								expectedType = meta[oz].GetDataType();
								// A value is converted only when the requested type differs from
								// the column's declared type; the column scale is passed to the
								// converter.
								detailRead = type == expectedType ? value : cs.GetValueAsObject(value, type, meta[oz].GetScale(), null);
						}

				}

				return detailRead;
		}

		/// <summary>
		/// Gets the number of rows in the current page.
		/// </summary>
		/// <returns>the number of rows</returns>
		public int GetRowCount() {

				IRowSelector rows = query == null ? null : query.Ei();

				return rows == null ? 0 : rows.EM();
		}

		/// <summary>
		/// Reads the next page.
		/// </summary>
		/// <returns>true if a page was read</returns>
		private bool FetchNextPage() {

				// The page fetch leaves the cursor at 0, the first row of the new page.
				cursor = BeforeFirst + 1;

				bool next = firstPage;

				firstPage = false;

				return query.NY(next);
		}

		public bool Next() {

				ILogger debugLog = context.GetConnection().GetLogger();

				if (debugLog != null) {

						int count = GetRowCount();

						// The logged position is one-based.
						QueryContext.LogMessage("ExecRS.Cursor: " + (cursor + 1) + " of " + count, debugLog);
				}

				bool hasNext;

				if (query == null)
						hasNext = false;
				else  {

						int subsetsize = query.Ei().EM();

						cursor++;

						// The next page is read only after the cursor runs past the current page's
						// row count.
						hasNext = cursor < subsetsize || FetchNextPage();
				}

				return hasNext;
		}

		public bool Previous() {

				// The cursor only moves forward, so this always returns false.
				return false;
		}

		public ColumnInfo[] GetMetadata() {

				MetaInfo[] meta = query.EN();

				return meta;
		}

		public void Close() {

				ReleaseQuery();
		}

		public int GetRowsAffected() {

				// A select changes no rows, so -1 is always returned.
				return -1;
		}

		public bool Absolute(int row) {

				// Only BeforeFirst (-1) is accepted; any other row returns false and leaves the
				// cursor where it is.
				return row == BeforeFirst && ResetCursor();
		}

		public int GetColumnCount() {

				return query.El();
		}

		public object GetValue(int column) {

				// With no requested type the column's own declared type is used, so the value is
				// not converted.
				return GetValue(column, GetMetadata()[column].GetDataType());
		}

		/// <summary>
		/// Gets the value in a given column converted to the given type.
		/// </summary>
		/// <param name="column">the column index</param>
		/// <param name="type">the requested type</param>
		/// <returns>the converted value</returns>
		public object GetValue(int column, int type) {

				return ConvertValue(GetRawValue(column), column, type, GetMetadata(), context.GetValueConverter(true));
		}

		public void AddNextPageWatcher(INextPageWatcher watcher) {

				query.Nh(watcher);
		}

		public static int BeforeFirst = -1;

	}
}
