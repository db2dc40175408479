/*
 * Provides the supporting pieces for running a query whose FROM clause applies a table-valued
 * function, and for rewriting WITH clauses into nested subqueries. Sorted and hashed collection
 * wrappers hold column references and expressions. TableValueRowSource drives a lazily opened
 * result set row by row. CrossApplyRowSource rebuilds and reruns its SQL from the current argument
 * values through a data-access chain that ends in NullDataAccess. QueryStatementBuilder resolves a
 * statement, wraps it in the accessor's context and hands it to a MockQueryRunner; the CTE variant
 * first checks recursive CTEs for aggregates with CteDefinitionCollector and then inlines every
 * CTE reference with CteInliner.
 */
using System;
using System.Collections.Generic;
using System.Collections;
#pragma warning disable
namespace SqlNormalization
{
	/// <summary>A sorted map of "key-value" pairs.</summary>
	internal class OrderedStore<TKey, TValue> : System.Collections.Generic.SortedDictionary<TKey, TValue>
	{
		/// <summary>Construct a sorted map with natural comparator for key ordering. </summary>
		public OrderedStore()
		{
		}

		/// <summary>Construct a sorted map. </summary>
		/// <param name="comparer">the comparator instance; when it is null the natural ordering will be used.
		/// </param>
		public OrderedStore(System.Collections.Generic.IComparer<TKey> comparer) : base(comparer)
		{
		}

		/// <summary>Replace a value associated with the key. </summary>
		/// <param name="key">the key whose associated value to replace.</param>
		/// <param name="value">the new value to replace the existing value that is associated with the key.
		/// </param>
		public void Replace(TKey key, TValue value)
		{
			// Remove does nothing for an absent key, so this works as an insert as well; without
			// it Add would throw on an existing key.
			Remove(key);
			Add(key, value);
		}

		/// <summary>Get the value associated with the key. </summary>
		public TValue Get(TKey key)
		{
			// The SortedDictionary indexer throws KeyNotFoundException for a missing key instead
			// of returning a default value.
			return this[key];
		}

		/// <summary>Get the number of keys in the map. </summary>
		public int KeyCount()
		{
			return Keys.Count;
		}
	}

	internal class OrderedStoreBase<TKey, TValue> : OrderedStore<TKey, TValue>
	{
		/// <summary>Construct a sorted map with natural comparator for key ordering. </summary>
		public OrderedStoreBase()
		{
		}

		/// <summary>Construct a sorted map. </summary>
		/// <param name="comparer">the comparator instance; when it is null the natural ordering will be used.
		/// </param>
		public OrderedStoreBase(System.Collections.Generic.IComparer<TKey> comparer) : base(comparer)
		{
		}
	}

	/// <summary>
	/// Keys and values are the same join-condition objects, ordered by the static ColumnComparer
	/// shared by every instance.
	/// </summary>
	internal class ColumnSortedStore : OrderedStoreBase<IJoinCondition, IJoinCondition>
	{
		/// <summary>Construct a sorted map to hold the column references to be aliased. </summary>
		public ColumnSortedStore() : base(columnComparer)
		{
		}

		private static ColumnSortedStore.ColumnComparer columnComparer = new ColumnSortedStore.ColumnComparer();

		public sealed class ColumnComparer : System.Collections.Generic.IComparer<IJoinCondition>
		{
			/// <summary>
			/// For two non-constant conditions, orders by column name and then by table alias, both
			/// ignoring case; for example, (b, alias y) sorts after (a, alias z) because the names
			/// already differ.
			/// </summary>
			public int Compare(IJoinCondition left, IJoinCondition right)
			{
				int nameOrder, result;
				bool bothVariable = !left.IsConstant() && !right.IsConstant();
				if (!bothVariable)
				{
					result = -1;
				}
				else
				{
					nameOrder = StringComparisons.CompareIgnoreCase(left.GetColumnName(), right.GetColumnName());
					if (nameOrder != 0)
					{
						result = nameOrder;
					}
					else
					{
						result = StringComparisons.CompareIgnoreCase(left.GetTable().GetAlias(), right.GetTable().GetAlias());
					}
				}
				return result;
			}
		}
	}

	/// <summary>
	/// Uses the default equality of IExpressionBase, so duplicates are judged by that type's own
	/// Equals and GetHashCode.
	/// </summary>
	internal class RowHashSet : System.Collections.Generic.HashSet<IExpressionBase>
	{
		/// <summary>Construct a set to hold the streams. </summary>
		public RowHashSet()
		{
		}
	}

	/// <summary>
	/// Lifecycle: Evaluate builds the query and loads the column metadata; ReadRow then pulls one
	/// row per call, and ResolveChildren closes whatever result set is still open.
	/// </summary>
	internal abstract class TableValueRowSource : ClauseBuilder, IRowSource, IOperand, IExpressionBase, IComparableValue, IValueNode
	{
		/// <summary>
		/// One EmptyResult per column; it is returned whenever no result set row is available.
		/// </summary>
		private IRow emptyRow;

		/// <summary>
		/// Null when nothing is open; ReadRow reopens it on demand, so an exhausted set is
		/// re-executed on the next call.
		/// </summary>
		private EvdeFen.Sql.IResultSet resultSet;

		/// <summary>
		/// Loaded once and cached for the life of the object; a later Evaluate does not reload it.
		/// </summary>
		private EvdeFen.Sql.MetaInfo[] columnMetas;

		private IQueryContext queryContext;

		protected TableValueRowSource(string name, IExpressionBase parent) : base(name, parent)
		{
		}

		/// <summary>
		/// Called from Restart before the metadata is loaded, so subclasses can prepare the query
		/// text that LoadColumnMetas and OpenResultSet rely on.
		/// </summary>
		protected abstract void InitializeQuery(IQueryContext context);

		protected abstract EvdeFen.Sql.IResultSet OpenResultSet(IExpressionCollection row);

		protected abstract EvdeFen.Sql.MetaInfo[] LoadColumnMetas();

		protected abstract IValueNode CreateRow(EvdeFen.Sql.IResultSet results, int column);

		private void Restart(IQueryContext context)
		{
			// Drops any result set left from an earlier evaluation so that the next ReadRow opens
			// a new one with the new query.
			CloseResultSet();
			InitializeQuery(context);
		}

		private void EnsureOpen(IExpressionCollection row)
		{
			if (resultSet == null)
			{
				resultSet = OpenResultSet(row);
			}
		}

		protected void CloseResultSet()
		{
			if (resultSet != null)
			{
				resultSet.Close();
			}
			resultSet = null;
		}

		/// <summary>
		/// Requires InitializeQuery to have run, because LoadColumnMetas builds its statement from
		/// the prepared query.
		/// </summary>
		private void EnsureColumns()
		{
			if (this.columnMetas == null)
			{
				this.columnMetas = this.LoadColumnMetas();
			}
			if (emptyRow == null)
			{
				emptyRow = new NullRow(GetName(), queryContext);
				for (int i = 0; i < this.columnMetas.Length; i++)
				{
					emptyRow.AddValue(EmptyResult.Instance);
				}
			}
		}

		/// <summary>
		/// Asks the subclass for one value per column of the current result set row, in column
		/// order.
		/// </summary>
		private RowBuilder BuildRow()
		{
			RowBuilder row = new RowBuilder(GetName(), null, queryContext);
			for (int column = 0; column < resultSet.GetColumnCount(); column++)
			{
				IValueNode value = CreateRow(resultSet, column);
				row.AddValue(value);
			}
			return row;
		}

		/// <summary>
		/// Calls the base ReadRow directly, bypassing this class's override, so the values come
		/// from the clause's own child expressions rather than from the result set.
		/// </summary>
		protected ClauseBuilder FetchRow(IExpressionCollection row)
		{
			return (ClauseBuilder)base.ReadRow(row);
		}

		/// <summary>
		/// Calls the base GetInnerKeys, not the override below, so callers receive the real child
		/// keys.
		/// </summary>
		protected IExpressionBase[] GetRowChildren()
		{
			return base.GetInnerKeys();
		}

		protected EvdeFen.Sql.ColumnInfo[] GetColumnInfos()
		{
			return this.columnMetas;
		}

		public override void Evaluate(IQueryContext context)
		{
			// Stored before the base evaluation because EnsureColumns and BuildRow build their
			// rows with this context.
			queryContext = context;
			base.Evaluate(context);
			Restart(context);
			EnsureColumns();
		}

		/// <summary>
		/// A result set that ends is closed and the empty row is returned; the next call opens the
		/// query again, so each outer row sees the full set followed by one empty row.
		/// </summary>
		public override IValueNode ReadRow(IExpressionCollection row)
		{
			EnsureOpen(row);
			IValueNode result;
			if (resultSet == null)
			{
				result = emptyRow;
			}
			else if (!resultSet.Next())
			{
				CloseResultSet(); // close on left joined loop
				result = emptyRow;
			}
			else
			{
				result = BuildRow();
			}
			return result;
		}

		public override void ResolveChildren()
		{
			CloseResultSet(); // close after processing all the outer rows
			base.ResolveChildren();
		}

		/// <summary>
		/// Returns one key per loaded column, each referring to this source; columnMetas must
		/// already be loaded by Evaluate.
		/// </summary>
		public override IExpressionBase[] GetInnerKeys()
		{
			int count = this.columnMetas.Length;
			IExpressionBase[] keys = new IExpressionBase[count];
			while (count-- > 0)
			{
				keys[count] = this;
			}
			return keys;
		}

		public override EvdeFen.Sql.MetaInfo GetMetaInfo(int ordinal, int column)
		{
			string alias;
			EvdeFen.Sql.MetaInfo meta, result;
			// Any column outside the loaded metadata, including a negative one, gets a synthesized
			// entry built from this source's alias (blank when it has none) and name.
			bool inRange = column >= 0 && column < this.columnMetas.Length;
			if (!inRange)
			{
				alias = this.GetTableAlias();
				if (alias == null)
				{
					alias = "";
				}
				result = new EvdeFen.Sql.MetaInfo(ordinal, "", "", alias, alias, GetName(), this.GetAliasPrefix(), 13, 0, GetChildCount(), 0, 0, false, false, false, true, true, false, false, null, null, null);
			}
			else
			{
				meta = this.columnMetas[column];
				// In-range columns reuse the loaded metadata and only renumber it with the
				// requested ordinal.
				result = EvdeFen.Sql.MetaInfo.CreateFrom(ordinal, meta.GetTableName(), meta.GetTableAlias(), meta.GetColumnName(), meta.GetColumnAlias(), meta);
			}
			return result;
		}
	}

	/// <summary>
	/// Child layout for N result columns and M arguments: child 0 holds N, children 1..N the column
	/// names, child N+1 holds M, children N+2..N+M+1 the arguments, and child N+M+2 the apply
	/// clause text.
	/// </summary>
	internal class CrossApplyRowSource : TableValueRowSource
	{
		public static string TableValueTag = "CA_TABLEVALUE";

		public static string CrossApplyErrorMessage = "Cross apply function error";

		/// <summary>
		/// Built by InitializeQuery and reparsed by every BuildStatement call.
		/// </summary>
		private string sqlText;

		private EvdeFen.Sql.IDataAccess dataAccess;

		private EvdeFen.Sql.QueryParameterCollection queryParameters;

		private int argumentCount;

		private int columnCount;

		private ConnectionBase connection;

		private IQueryContext context;

		public CrossApplyRowSource(string name, IExpressionBase parent, IQueryContext context) : base(name, parent)
		{
			connection = context.GetConnection();
			this.context = context;
			// Queries go through TopOfChainDataAccess, then TableFunctionChecker, and end at
			// NullDataAccess.
			this.dataAccess = new TopOfChainDataAccess(connection, new TableFunctionChecker(connection, new NullDataAccess()));
		}

		/// <summary>
		/// Each structural child must be a constant; a missing or non-constant child throws a plain
		/// Exception carrying CrossApplyErrorMessage.
		/// </summary>
		private IValueNode GetConstantArgument(int index)
		{
			if (GetChildCount() <= index)
			{
				throw new System.Exception(CrossApplyErrorMessage);
			}
			IExpressionBase child = (IExpressionBase)GetChild(index);
			if (!child.IsConstant())
			{
				throw new System.Exception(CrossApplyErrorMessage);
			}
			return (IValueNode)child;
		}

		private EvdeFen.Sql.IDataStatement BuildStatement()
		{
			// Argument values come from the evaluated row, so they may differ on every reopen,
			// unlike the constant layout children.
			IExpressionSeq row = FetchRow(null);
			IValueNode[] arguments = new IValueNode[this.argumentCount];
			int i;
			for (i = 0; i < this.argumentCount; i++)
			{
				// With N = 2 columns, argument 0 sits at child 4: child 0 is the count, 1 and 2
				// are the names, and 3 is the argument count.
				int position = i + columnCount + 2;
				arguments[i] = row.GetChild(position);
			}
			EvdeFen.Sql.SqlParser parser = EvdeFen.Sql.SqlParser.Parse(sqlText);
			if (arguments != null)
			{
				EvdeFen.Sql.SqlCrossApply crossApply = parser.GetStatement().GetTable().GetCrossApply();
				EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> parameters = crossApply.GetTableValuedFunction().GetParameters();
				// The parsed function parameters are replaced by constants holding the current
				// argument values, in argument order.
				parameters.Clear();
				for (i = 0; i < arguments.Length; i++)
				{
					IValueNode argument = arguments[i];
					object value = argument.GetValue();
					EvdeFen.Sql.SqlConstantColumn constant = new EvdeFen.Sql.SqlConstantColumn(new EvdeFen.Sql.SqlValueExpression(new EvdeFen.Sql.SqlValue(argument.GetSentinel(), value, null)));
					parameters.Add(constant);
				}
			}
			string[] normalizations = EvdeFen.Sql.NormalizationOption.DEFAULT_NORMALIZATIONS;
			EvdeFen.Sql.NormalizationOption option = EvdeFen.Sql.NormalizationOption.BuildNormalizationOption(normalizations);
			// The rewritten statement is normalized with the default normalization options before
			// the data-access chain creates a statement from it.
			EvdeFen.Sql.SqlParser.Normalize(parser, connection, option);
			return this.dataAccess.CreateStatement(new EvdeFen.Sql.SQLQuery(parser, 1));
		}

		/// <summary>
		/// Walks the layout: with N = 2 and M = 1, the column count is read at index 0, the
		/// argument count at index 0 + 2 + 1 = 3, and the apply clause at 3 + 1 + 1 = 5.
		/// </summary>
		protected override void InitializeQuery(IQueryContext queryContext)
		{
			queryParameters = queryContext.GetQueryParameters();
			int index = 0;
			IValueNode columnCountNode = GetConstantArgument(index);
			columnCount = (int)columnCountNode.GetValue();
			index += columnCount + 1;
			IValueNode argumentCountNode = GetConstantArgument(index);
			this.argumentCount = (int)argumentCountNode.GetValue();
			index += this.argumentCount + 1;
			IValueNode applyNode = GetConstantArgument(index);
			string applyClause = (string)applyNode.GetValue();
			// For columns a and b the text becomes "SELECT a,b FROM #dummy" followed directly by
			// the apply clause, with no space added, so the clause must bring its own leading
			// whitespace.
			SqlTextBuilder sql = new SqlTextBuilder("SELECT ");
			for (int column = 0; column < columnCount; column++)
			{
				if (column > 0)
				{
					sql.Append(",");
				}
				IValueNode columnNode = GetConstantArgument(column + 1);
				string columnName = (string)columnNode.GetValue();
				sql.Append(columnName);
			}
			sql.Append(" FROM ").Append("#dummy");
			sql.Append(applyClause);
			sqlText = sql.ToString();
		}

		/// <summary>
		/// Runs the statement once only to read its column metadata; each column is labelled with
		/// the cross-apply alias as both table name and table alias.
		/// </summary>
		protected override EvdeFen.Sql.MetaInfo[] LoadColumnMetas()
		{
			EvdeFen.Sql.IDataStatement statement = BuildStatement();
			EvdeFen.Sql.SqlCrossApply crossApply = statement.GetQuery().GetQuery().GetStatement().GetTable().GetCrossApply();
			string alias = crossApply.GetAlias();
			EvdeFen.Sql.IResultSet results = this.dataAccess.ExecuteQuery(statement, queryParameters, 2);
			// A null result set or null metadata yields zero columns, which leaves the empty row
			// with no values.
			if (results == null)
			{
				return new EvdeFen.Sql.MetaInfo[0];
			}
			try
			{
				EvdeFen.Sql.ColumnInfo[] columns = results.GetMetadata();
				if (columns == null)
				{
					return new EvdeFen.Sql.MetaInfo[0];
				}
				EvdeFen.Sql.MetaInfo[] metas = new EvdeFen.Sql.MetaInfo[columns.Length];
				for (int i = 0; i < columns.Length; i++)
				{
					EvdeFen.Sql.ColumnInfo column = columns[i];
					metas[i] = EvdeFen.Sql.MetaInfo.CreateFrom(column.GetOrdinal(), alias, alias, column.GetColumnName(), column.GetColumnAlias(), column);
				}
				return metas;
			}
			finally
			{
				// Closed in the finally block so the metadata query never stays open, even if
				// building an entry throws.
				results.Close();
			}
		}

		/// <summary>
		/// Rebuilds the statement on every open so that it carries the arguments of the current
		/// row.
		/// </summary>
		protected override EvdeFen.Sql.IResultSet OpenResultSet(IExpressionCollection row)
		{
			EvdeFen.Sql.IDataStatement statement = BuildStatement();
			return this.dataAccess.ExecuteQuery(statement, queryParameters, 0);
		}

		protected override IValueNode CreateRow(EvdeFen.Sql.IResultSet results, int column)
		{
			// The column's data type is read from the metadata on each call and decides how the
			// raw value is fetched and wrapped.
			int dataType = results.GetMetadata()[column].GetDataType();
			object value = results.GetValue(column, dataType);
			return new DataValueWrapper(value, dataType, context.UsesRsbTime());
		}
	}

	/// <summary>
	/// Terminal link of a data-access chain: GetNext returns null, lookups return empty arrays,
	/// statement and query methods return null, and every other call does nothing.
	/// </summary>
	internal sealed class NullDataAccess : EvdeFen.Sql.IDataAccess
	{
		public EvdeFen.Sql.IDataAccess GetNext()
		{
			return null;
		}

		public int GetIsolationLevel()
		{
			return 0;
		}

		public bool GetAutoCommit()
		{
			return false;
		}

		public EvdeFen.Sql.CatalogInfo[] GetCatalogs()
		{
			return new EvdeFen.Sql.CatalogInfo[0];
		}

		public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog)
		{
			return new EvdeFen.Sql.SchemaInfo[0];
		}

		public EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, string[] types)
		{
			return new EvdeFen.Sql.TableInfo[0];
		}

		public EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column)
		{
			return new EvdeFen.Sql.ColumnInfo[0];
		}

		public EvdeFen.Sql.PrimaryKeyInfo[] GetPrimaryKeys(string catalog, string schema, string table)
		{
			return new EvdeFen.Sql.PrimaryKeyInfo[0];
		}

		public EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int type)
		{
			return new EvdeFen.Sql.ForeignKeyInfo[0];
		}

		public EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog, string schema, string table)
		{
			return new EvdeFen.Sql.IndexInfo[0];
		}

		public EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure)
		{
			return new EvdeFen.Sql.SpInfo[0];
		}

		public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
		{
			return new EvdeFen.Sql.SpParameterInfo[0];
		}

		public EvdeFen.Sql.SpInfo[] GetFunctions(string catalog, string schema, string function)
		{
			return new EvdeFen.Sql.SpInfo[0];
		}

		public EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function)
		{
			return new EvdeFen.Sql.SpParameterInfo[0];
		}

		public EvdeFen.Sql.IDataStatement CreateStatement(EvdeFen.Sql.SQLQuery query)
		{
			return null;
		}

		public EvdeFen.Sql.PreparedResult PrepareQuery(EvdeFen.Sql.IDataStatement statement)
		{
			return null;
		}

		public EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, int mode)
		{
			return null;
		}

		public void TestConnection()
		{
		}

		public void Connect()
		{
		}

		public void Disconnect()
		{
		}

		public void Reset()
		{
		}

		public void SetAutoCommit(bool autoCommit)
		{
		}

		public void BeginTransaction()
		{
		}

		public void CommitTransaction()
		{
		}

		public void RollbackTransaction()
		{
		}

		public void SetIsolationLevel(int level)
		{
		}

		public void CancelQuery(EvdeFen.Sql.IDataStatement statement)
		{
		}
	}

	/// <summary>
	/// Subclasses decide which statement to rewrite and how to build the runner; Build2 fixes the
	/// order of these steps.
	/// </summary>
	internal abstract class QueryStatementBuilder
	{
		private EvdeFen.Sql.IFunctionResolver functionResolver;

		private IStatementContext statementContext;

		protected abstract EvdeFen.Sql.SqlQueryStatement ResolveStatement(IStatementContext context);

		protected abstract MockQueryRunner CreateResult(IDataAccessor accessor, IStatementContext context, bool hasRecursion);

		protected QueryStatementBuilder(IStatementContext context, EvdeFen.Sql.IFunctionResolver resolver)
		{
			functionResolver = resolver;
			statementContext = context;
		}

		protected virtual void PrepareStatement(IStatementContext context, ExecutionOptions options)
		{
		}

		/// <summary>
		/// Returns a function only for formula columns that resolve to an aggregate; every other
		/// expression, and a formula that does not resolve, yields null.
		/// </summary>
		protected EvdeFen.Sql.IFunction FindAggregate(EvdeFen.Sql.SqlExpression expression)
		{
			EvdeFen.Sql.IFunction function, result;
			if (!(expression is EvdeFen.Sql.SqlFormulaColumn))
			{
				result = null;
			}
			else
			{
				function = functionResolver.ResolveFunction((EvdeFen.Sql.SqlFormulaColumn)expression, false);
				if (function != null && function.IsAggregateFunction())
				{
					result = function;
				}
				else
				{
					result = null;
				}
			}
			return result;
		}

		protected bool IsRemoteFunction(EvdeFen.Sql.IFunction function)
		{
			// Server-side functions count as remote unless they are AggregateFunction instances.
			return function != null && function.IsServerSideFunction() && !(function is AggregateFunction);
		}

		/// <summary>
		/// A null statement from ResolveStatement means nothing to rewrite, and no runner is built;
		/// otherwise the statement is wrapped, passed to PrepareStatement (a no-op by default) and
		/// then to CreateResult.
		/// </summary>
		public MockQueryRunner Build2(IDataAccessor accessor)
		{
			EvdeFen.Sql.SqlQueryStatement statement = ResolveStatement(statementContext);
			IStatementContext context;
			MockQueryRunner result;
			if (statement == null)
			{
				result = null;
			}
			else
			{
				context = accessor.CreateWrappedStatement(statementContext, new EvdeFen.Sql.SqlParser(statement), null, null);
				PrepareStatement(context, accessor.GetSettings());
				result = CreateResult(accessor, context, true);
			}
			return result;
		}
	}

	internal abstract class TableAwareBuilder : QueryStatementBuilder
	{
		private EvdeFen.Sql.SqlTable table = null;

		protected TableAwareBuilder(IStatementContext context, EvdeFen.Sql.IFunctionResolver resolver) : base(context, resolver)
		{
		}

		/// <summary>
		/// Sets the table on the wrapped context before the runner is built from it.
		/// </summary>
		protected override MockQueryRunner CreateResult(IDataAccessor accessor, IStatementContext context, bool hasRecursion)
		{
			context.SetTable(table);
			return new MockQueryRunner(accessor, context, hasRecursion);
		}
	}

	internal sealed class CteStatementBuilder : TableAwareBuilder
	{
		/// <summary>
		/// Set by ResolveStatement, which Build2 always calls before CreateResult.
		/// </summary>
		private bool hasRecursion;

		public CteStatementBuilder(IStatementContext context, EvdeFen.Sql.IFunctionResolver resolver) : base(context, resolver)
		{
		}

		/// <summary>
		/// Ignores the recursion argument and passes the flag recorded while resolving the
		/// statement.
		/// </summary>
		protected override MockQueryRunner CreateResult(IDataAccessor accessor, IStatementContext context, bool recursion)
		{
			return base.CreateResult(accessor, context, hasRecursion);
		}

		/// <summary>
		/// Returns null unless the statement is a SELECT or SELECT UNION with a non-empty WITH
		/// clause; otherwise it checks each CTE, inlines the CTEs and returns the same statement
		/// object the inliner ran on.
		/// </summary>
		protected override EvdeFen.Sql.SqlQueryStatement ResolveStatement(IStatementContext context)
		{
			EvdeFen.Sql.SqlQueryStatement statement = context.GetQuery().GetQuery().GetSelect();
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> withClause = statement.GetWithClause();
			CteDefinitionCollector collector;
			CteInliner inliner;
			EvdeFen.Sql.SqlQueryStatement result;
			if (withClause == null || withClause.Size() == 0)
			{
				result = null;
			}
			else if (statement is EvdeFen.Sql.SqlSelectStatement || statement is EvdeFen.Sql.SqlSelectUnionStatement)
			{
				collector = new CteDefinitionCollector();
				collector.Register(statement.GetWithClause());
				inliner = new CteInliner();
				inliner.Modify(new EvdeFen.Sql.SqlParser(statement));
				hasRecursion = inliner.HasCrossApply();
				result = statement;
			}
			else
			{
				result = null;
			}
			return result;
		}
	}

	internal sealed class CteDefinitionCollector
	{
		/// <summary>
		/// Checks every CTE in the WITH clause against its own name and throws from the checker
		/// when a rule is broken.
		/// </summary>
		public void Register(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> ctes)
		{
			for (int i = 0; i < ctes.Size(); i++)
			{
				EvdeFen.Sql.SqlCommonTableExpression cte = ctes.Get(i);
				CteDefinitionCollector.RecursiveCteChecker checker = new CteDefinitionCollector.RecursiveCteChecker(cte.GetName());
				checker.Modify(new EvdeFen.Sql.SqlParser(cte.GetQuery()));
			}
		}

		/// <summary>
		/// Keeps one set of flags per nested SELECT on a stack, so a self-reference in a subquery
		/// only marks that subquery's level.
		/// </summary>
		private sealed class RecursiveCteChecker : EvdeFen.Sql.SqlModifier
		{
			private readonly string cteName;

			private readonly NodeStack<CteDefinitionCollector.RecursiveCteChecker.RecursionFlags> flagStack = new NodeStack<CteDefinitionCollector.RecursiveCteChecker.RecursionFlags>();

			public RecursiveCteChecker(string name)
			{
				cteName = name;
			}

			protected override bool Modify(EvdeFen.Sql.SqlStatement statement)
			{
				CteDefinitionCollector.RecursiveCteChecker.RecursionFlags flags;
				bool modified;
				if (!(statement is EvdeFen.Sql.SqlSelectStatement) && !(statement is EvdeFen.Sql.SqlSelectUnionStatement))
				{
					return false;
				}
				flags = new CteDefinitionCollector.RecursiveCteChecker.RecursionFlags();
				if (statement is EvdeFen.Sql.SqlSelectStatement)
				{
					EvdeFen.Sql.SqlSelectStatement select = (EvdeFen.Sql.SqlSelectStatement)statement;
					// GROUP BY counts only when it has at least one item; HAVING counts whenever
					// present.
					if (select.GetHavingClause() != null || (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0))
					{
						flags.HasAggregate = true;
					}
				}
				flagStack.Push(flags);
				modified = base.Modify(statement);
				// The table and column visits made during base.Modify update the flags on top of
				// the stack, so they are read only after it returns.
				flags = flagStack.Pop();
				// Throws only when the same SELECT level both refers to the CTE by name and
				// aggregates.
				if (flags.IsRecursiveReference && flags.HasAggregate)
				{
					throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Aggregate functions, GROUP BY or HAVING are not allowed in the recursive part of a recursive CTE '" + cteName + "'."));
				}
				return modified;
			}

			protected override EvdeFen.Sql.SqlTable Visit(EvdeFen.Sql.SqlTable table)
			{
				CteDefinitionCollector.RecursiveCteChecker.RecursionFlags flags = flagStack.Peek();
				// The CTE name is matched ignoring case, and the flag only grows within a level.
				flags.IsRecursiveReference |= StringComparisons.EqualsIgnoreCase(table.GetName(), cteName);
				return base.Visit(table);
			}

			protected override EvdeFen.Sql.SqlColumn Visit(EvdeFen.Sql.SqlColumn column)
			{
				if (column is EvdeFen.Sql.SqlFormulaColumn)
				{
					EvdeFen.Sql.SqlFormulaColumn formula = (EvdeFen.Sql.SqlFormulaColumn)column;
					CteDefinitionCollector.RecursiveCteChecker.RecursionFlags flags = flagStack.Peek();
					// Aggregates are recognized by function name alone, without resolving the
					// function.
					flags.HasAggregate |= SelectRewriter.IsAggregateName(formula.GetColumnName());
				}
				return base.Visit(column);
			}

			private sealed class RecursionFlags
			{
				public bool HasAggregate = false;

				public bool IsRecursiveReference = false;
			}
		}
	}

	/// <summary>
	/// Rewrites each table that names a CTE into a subquery holding that CTE's query, caching one
	/// inlined query per name and recording whether any table uses cross apply.
	/// </summary>
	internal sealed class CteInliner : EvdeFen.Sql.SqlModifier
	{
		private bool hasCrossApply;

		protected override bool Modify(EvdeFen.Sql.SqlStatement statement)
		{
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> withClause;
			bool removed;
			if (!(statement is EvdeFen.Sql.SqlSelectStatement) && !(statement is EvdeFen.Sql.SqlSelectUnionStatement))
			{
				return false;
			}
			withClause = statement.GetWithClause();
			removed = false;
			if (withClause != null)
			{
				// Definitions from every WITH clause met, including nested ones, go into one map
				// keyed by lowercase name; a later definition with the same name replaces the
				// earlier one.
				CollectCtes(withClause);
				statement.SetWithClause(null);
				removed = true;
			}
			// Reports a change when either the traversal changed something or a WITH clause was
			// removed.
			return base.Modify(statement) ? true : removed;
		}

		protected override EvdeFen.Sql.SqlTable Visit(EvdeFen.Sql.SqlTable table)
		{
			// Children are visited first, so nested tables are rewritten before this table is
			// looked up.
			table = base.Visit(table);
			EvdeFen.Sql.SqlCommonTableExpression cte = FindCte(table.GetName());
			string key;
			EvdeFen.Sql.SqlQueryStatement query;
			bool recursive;
			if (cte != null)
			{
				key = table.GetName().ToLower();
				// A key present in referenceCounts means this CTE is being inlined right now, so
				// this table is a self-reference.
				if (!this.referenceCounts.ContainsKey(key))
				{
					query = inlinedQueries.Get(key);
					if (query == null)
					{
						// Marks the CTE as in progress with count 0; any self-reference met while
						// inlining sets it to 1, which is how recursion is detected.
						this.referenceCounts.Put(key, 0);
						query = InlineQuery(cte.GetQuery());
						// For WITH t AS (SELECT 1 UNION ALL SELECT n FROM t), inlining t meets
						// FROM t, sets the count to 1, and t becomes a recursive named union.
						recursive = this.referenceCounts.Get(key) > 0;
						this.referenceCounts.Delete(key);
						if (query is EvdeFen.Sql.SqlSelectUnionStatement)
						{
							// Only UNION queries carry the CTE name and recursion flag; a plain
							// SELECT is used as it is.
							query = new NamedUnionStatement((EvdeFen.Sql.SqlSelectUnionStatement)query, cte.GetName(), recursive);
						}
						inlinedQueries.Put(key, query);
					}
					table = ReplaceTable(table, cte.GetName(), query);
				}
				else
				{
					// The self-reference keeps its table name unchanged and is not inlined, which
					// stops endless expansion.
					this.referenceCounts.Put(key, 1);
				}
			}
			if (table.GetCrossApply() != null)
			{
				hasCrossApply = true;
			}
			return table;
		}

		/// <summary>
		/// Only wildcard and plain columns qualified by a CTE alias get a rebuilt table, and that
		/// table carries the CTE's original query rather than the cached inlined one.
		/// </summary>
		protected override EvdeFen.Sql.SqlColumn Visit(EvdeFen.Sql.SqlColumn column)
		{
			string alias;
			EvdeFen.Sql.SqlCommonTableExpression cte;
			EvdeFen.Sql.SqlTable table;
			if (column.GetTable() == null)
			{
				return column;
			}
			alias = column.GetTable().GetAlias();
			if (StringComparisons.IsBlank(alias))
			{
				return column;
			}
			cte = FindCte(alias);
			if (cte == null)
			{
				return column;
			}
			if (column is EvdeFen.Sql.SqlWildcardColumn)
			{
				table = Visit(column.GetTable());
				column = new EvdeFen.Sql.SqlWildcardColumn(ReplaceTable(table, cte));
			}
			else if (column is EvdeFen.Sql.SqlGeneralColumn)
			{
				table = Visit(column.GetTable());
				column = new EvdeFen.Sql.SqlGeneralColumn(ReplaceTable(table, cte), column.GetColumnName(), column.GetAlias(), column.GetValueExpr(), column.HasAlias());
			}
			else
			{
				column = base.Visit(column);
			}
			return column;
		}

		private EvdeFen.Sql.SqlQueryStatement InlineQuery(EvdeFen.Sql.SqlQueryStatement query)
		{
			// Works on a clone so the CTE definition in the map stays unchanged for later
			// references.
			EvdeFen.Sql.SqlParser parser = new EvdeFen.Sql.SqlParser((EvdeFen.Sql.SqlStatement)query.Clone());
			Modify(parser);
			return parser.GetSelect();
		}

		private void CollectCtes(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlCommonTableExpression> ctes)
		{
			EvdeFen.Sql.SqlCommonTableExpression cte;
			string key;
			if (this.cteDefinitions == null)
			{
				this.cteDefinitions = new KeyedMap<string, EvdeFen.Sql.SqlCommonTableExpression>();
			}
			EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlCommonTableExpression> enumerator = ctes.GetEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					cte = enumerator.Current;
					key = cte.GetName().ToLower();
					this.cteDefinitions.Put(key, cte);
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((System.IDisposable)enumerator).Dispose();
				}
			}
		}

		/// <summary>
		/// Lookup ignores case by lowercasing the name, matching the keys written by CollectCtes.
		/// </summary>
		private EvdeFen.Sql.SqlCommonTableExpression FindCte(string name)
		{
			return this.cteDefinitions.Get(name.ToLower());
		}

		private EvdeFen.Sql.SqlTable ReplaceTable(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlCommonTableExpression cte)
		{
			return ReplaceTable(table, cte.GetName(), cte.GetQuery());
		}

		/// <summary>
		/// Builds a new table with the given name and query, copying catalog, schema, alias, joins,
		/// table-valued function, cross apply and pivot from the old one.
		/// </summary>
		private EvdeFen.Sql.SqlTable ReplaceTable(EvdeFen.Sql.SqlTable table, string name, EvdeFen.Sql.SqlQueryStatement query)
		{
			return EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), name).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(query).SetTableValueFunction(table.GetTableValueFunction()).SetCrossApply(table.GetCrossApply()).SetPivot(table.GetPivot()).Build();
		}

		internal bool HasCrossApply()
		{
			return hasCrossApply;
		}

		private KeyedMap<string, EvdeFen.Sql.SqlCommonTableExpression> cteDefinitions = null;

		private KeyedMap<string, EvdeFen.Sql.SqlQueryStatement> inlinedQueries = new KeyedMap<string, EvdeFen.Sql.SqlQueryStatement>();

		private KeyedMap<string, int> referenceCounts = new KeyedMap<string, int>();
	}

	internal class Assertions
	{
		/// <summary>
		/// Forwards with the default message "Assertion".
		/// </summary>
		public static void Assert(bool condition)
		{
			Assert(condition, "Assertion");
		}

		public static void Assert(bool condition, string message)
		{
		}
	}

	internal class ChainedDataAccess : EvdeFen.Sql.ProxyIDataAccess
	{
		public ChainedDataAccess(ConnectionBase connection, EvdeFen.Sql.IDataAccess next) : base(connection, next)
		{
		}

		/// <summary>
		/// Marks the statement's state store with ExecutedFromTopOfChain set to false before
		/// passing the query on; statements without a state store are passed on unmarked.
		/// </summary>
		public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement statement, EvdeFen.Sql.QueryParameterCollection parameters, int mode)
		{
			EvdeFen.Sql.IResultSet results;
			if (statement != null && statement.GetStateStore() != null)
			{
				statement.GetStateStore().Put("ExecutedFromTopOfChain", false);
			}
			results = base.ExecuteQuery(statement, parameters, mode);
			return results;
		}

		public EvdeFen.Sql.IDataAccess GetNextAccess()
		{
			return _next;
		}

		/// <summary>
		/// HasNext and IsLast are opposites, both based only on whether the next link is null.
		/// </summary>
		public bool HasNext()
		{
			return _next != null;
		}

		public bool IsLast()
		{
			return _next == null;
		}
	}

}
