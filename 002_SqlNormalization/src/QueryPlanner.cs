/*
 * Plans how the expression nodes of a SELECT map onto its source tables, and writes the per-table
 * SELECT text that feeds each source. BuildNodeGraph builds the node graph once: it climbs every
 * node from the page states to its root, splits the roots into an optional left branch, an ordered
 * right branch, window-function paths and ordinary roots sorted by rank, and then gathers their
 * column references into joinConditions. InitializeJoinResolver passes that graph to a
 * JoinResolver; every later method that calls joinResolver needs that step done first.
 * BuildTableQuery and ExpandNodes both read the column references: the first groups them per
 * table, writes SELECT ... FROM text and parses one statement per resolver suffix, and the second
 * binds them to column ordinals. renamedColumns carries alias changes from MapNormalizedAliases to
 * BindColumns, and BuildPivotStatement rewrites a PIVOT source into nested grouped selects.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization
{
internal class QueryPlanner : IQueryPlanner
{
	/// <summary>
	/// Source of the expression nodes, set by SetSources; BuildNodeGraph reads its values in the
	/// store's key order.
	/// </summary>
	private OrderedStoreBase<string, IPageState> pageStates;
	/// <summary>
	/// Stays null until BuildNodeGraph runs, so it doubles as the "graph built" marker; once set it
	/// holds the root nodes sorted by ascending GetMaxRank.
	/// </summary>
	private ItemCollection<IExpressionBase> nodes;
	/// <summary>
	/// Created empty by BuildNodeGraph and passed to the resolver calls and to ExpandNodes as the
	/// ordering list.
	/// </summary>
	private ItemCollection<IExpressionBase> mergeTargets;
	private IQueryContext context;
	private JoinResolver joinResolver;
	/// <summary>
	/// All column references found under the graph roots and the branch roots;
	/// CollectJoinConditions replaces the whole list each time it runs.
	/// </summary>
	private ItemCollection<IJoinCondition> joinConditions;
	/// <summary>
	/// Select-list columns; IsSelectAlias checks them so that a '*' expansion skips columns whose
	/// alias the select list already uses.
	/// </summary>
	private SqlCollection<SqlColumn> selectColumns;
	/// <summary>
	/// Extra join nodes added after the graph nodes when the resolver is first set up.
	/// </summary>
	private ItemCollection<IConditionJoin> extraTables;
	/// <summary>
	/// Loaded by LoadNativeOrderFlag and ORed into the requiresRewrite flag of every ParsedQuery.
	/// </summary>
	private bool nativeOrder;

	private bool keepAliasCase = false;
	/// <summary>
	/// Set in BuildNodeGraph to the number of roots that are not partitioned, not ordered and not
	/// complete, and raised by ExpandNodes when a '*' reference expands into several columns;
	/// CollectJoinConditions treats the first this-many nodes as already seen.
	/// </summary>
	private int pendingJoinCount = 0;
	/// <summary>
	/// When the graph has an optional root, holds that root at index 0 followed by its flattened
	/// operands.
	/// </summary>
	private ItemCollection<IExpressionBase> leftBranch = new ItemCollection<IExpressionBase>();
	/// <summary>
	/// Same layout as leftBranch, for the root that has order specs when orderedSources is set.
	/// </summary>
	private ItemCollection<IExpressionBase> rightBranch = new ItemCollection<IExpressionBase>();
	/// <summary>
	/// One operand path per window-function node, added in rank order by BuildNodeGraph.
	/// </summary>
	private ItemCollection<ItemCollection<IExpressionBase>> groupedPaths = new ItemCollection<ItemCollection<IExpressionBase>>();
	/// <summary>
	/// Only when true can a root with order specs become the right branch.
	/// </summary>
	private bool orderedSources = false;
	/// <summary>
	/// Source tables keyed by level; level 0 is the one handed to the join resolver.
	/// </summary>
	private KeyedMap<int, ItemCollection<SqlTable>> tablesByLevel = new KeyedMap<int, ItemCollection<SqlTable>>();
	/// <summary>
	/// Filled by MapNormalizedAliases with the alias each column reference got after normalization;
	/// BindColumns reads it before falling back to the reference's own column name.
	/// </summary>
	private KeyedMap<IJoinCondition, string> renamedColumns = new KeyedMap<IJoinCondition, string>();
	/// <summary>
	/// ExpandNodes binds the operands of every registered context against each table.
	/// </summary>
	private KeyedMap<SqlQueryStatement, ExecutionContext> statementContexts = new KeyedMap<SqlQueryStatement, ExecutionContext>();
	private int depthLevel = 0;
	private int sequenceNumber = 0;

	public QueryPlanner(IQueryContext queryContext)
	{
		context = queryContext;
	}

	/// <summary>
	/// Rebuilds joinConditions from every graph node, then from the first element of each branch,
	/// and evaluates the constant ones. With markUnresolved set (only from BuildNodeGraph), it
	/// records the table-and-column keys of the first pendingJoinCount nodes. It then calls
	/// NE(true) on a later column whose expression the context maps to DefaultHolder.Instance and
	/// whose key no earlier node recorded.
	/// </summary>
	private void CollectJoinConditions(bool markUnresolved)
	{
		ItemCollection<IJoinCondition> conditions = new ItemCollection<IJoinCondition>();
		// The set exists only in marking mode; in the other mode the branch that uses it never
		// runs.
		HashSet<string> seenColumns = markUnresolved ? new HashSet<string>() : null;
		int index = 0;
		ItemEnumerator<IExpressionBase> enumerator = nodes.GetItemEnumerator();
		try
		{
			while (enumerator.MoveNext())
			{
				IExpressionBase node = enumerator.get_Current();
				ItemCollection<IJoinCondition> nodeConditions = CollectColumns(node);
				conditions.AddAll(nodeConditions);
				if (markUnresolved)
				{
					ItemEnumerator<IJoinCondition> enumerator2 = nodeConditions.GetItemEnumerator();
					try
					{
						while (enumerator2.MoveNext())
						{
							IJoinCondition condition = enumerator2.get_Current();
							SqlExpression sqlExpression = condition.Eb();
							if (sqlExpression is SqlColumn)
							{
								// The key is the table name plus the column, lowercased: table
								// "Orders" and column "Id" give "ordersid".
								string text = (condition.iF().GetName() + condition.iZ()).ToLower();
								// index counts graph nodes, not conditions, so every column under
								// one of the first pendingJoinCount nodes is recorded.
								if (index < pendingJoinCount)
								{
									seenColumns.Add(text);
								}
								else if (ReferenceEquals(context.GetContext().lS(sqlExpression), DefaultHolder.Instance))
								{
									if (!seenColumns.Contains(text))
									{
										condition.NE(true);
									}
								}
							}
						}
					}
					finally
					{
						IDisposable disposable = enumerator2 as IDisposable;
						if (disposable != null)
						{
							disposable.Dispose();
						}
					}
				}
				index++;
			}
		}
		finally
		{
			IDisposable disposable = enumerator as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		// Only the first element of each branch is read; it is the branch root, and CollectColumns
		// recurses into its children, so the whole branch is covered.
		ItemCollection<IJoinCondition> branchConditions = new ItemCollection<IJoinCondition>();
		ItemEnumerator<IExpressionBase> enumerator3 = leftBranch.GetItemEnumerator();
		try
		{
			if (enumerator3.MoveNext())
			{
				IExpressionBase leftNode = enumerator3.get_Current();
				branchConditions.AddAll(CollectColumns(leftNode));
			}
		}
		finally
		{
			IDisposable disposable = enumerator3 as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		ItemEnumerator<IExpressionBase> enumerator4 = rightBranch.GetItemEnumerator();
		try
		{
			if (enumerator4.MoveNext())
			{
				IExpressionBase rightNode = enumerator4.get_Current();
				branchConditions.AddAll(CollectColumns(rightNode));
			}
		}
		finally
		{
			IDisposable disposable = enumerator4 as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		// Branch columns are appended after the node columns, so the graph nodes keep their
		// positions at the front of the list.
		ItemEnumerator<IJoinCondition> enumerator5 = branchConditions.GetItemEnumerator();
		try
		{
			while (enumerator5.MoveNext())
			{
				IJoinCondition condition = enumerator5.get_Current();
				conditions.Add(condition);
			}
		}
		finally
		{
			IDisposable disposable = enumerator5 as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		// Constant references are evaluated once here against the context; subquery expressions
		// are left out even when they report constant.
		ItemEnumerator<IJoinCondition> enumerator6 = conditions.GetItemEnumerator();
		try
		{
			while (enumerator6.MoveNext())
			{
				IJoinCondition condition = enumerator6.get_Current();
				if (condition.IsConstant() && !(condition is SubQueryExpressionBase))
				{
					condition.Evaluate(context);
				}
			}
		}
		finally
		{
			IDisposable disposable = enumerator6 as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		// The field is replaced only after the list is complete, so readers never see a half-built
		// list.
		joinConditions = conditions;
	}

	/// <summary>
	/// Turns an operand tree into a flat list. Boolean operands and leaves are kept whole, and any
	/// other node is replaced by the flattened list of its children. For example, operands [A(B,
	/// C), D] where D is an IBoolOperand and B and C are leaves give [B, C, D].
	/// </summary>
	private ItemCollection<IExpressionBase> FlattenOperands(ItemCollection<IOperand> operands)
	{
		ItemCollection<IExpressionBase> result = new ItemCollection<IExpressionBase>();
		ItemEnumerator<IOperand> enumerator = operands.GetItemEnumerator();
		try
		{
			while (enumerator.MoveNext())
			{
				IExpressionBase node = (IExpressionBase)enumerator.get_Current();
				// A boolean operand is never opened up, even when it has children.
				if (node is IBoolOperand)
				{
					result.Add(node);
				}
				else
				{
					// A node with a null or empty child list counts as a leaf and is kept itself.
					ItemCollection<IOperand> children = node.GetChildRows();
					if (children == null || children.GetCount() == 0)
					{
						result.Add(node);
					}
					else
					{
						result.AddAll(FlattenOperands(children));
					}
				}
			}
		}
		finally
		{
			IDisposable disposable = enumerator as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		return result;
	}

	/// <summary>
	/// Follows Mk() until it returns null and tests whether the last node reached is a
	/// ScalarSubQuery2.
	/// </summary>
	private bool IsRootScalarSubQuery(IExpressionBase node)
	{
		while (node.Mk() != null)
		{
			node = node.Mk();
		}
		return node is ScalarSubQuery2;
	}

	/// <summary>
	/// Case-insensitive match against the select-list aliases; returns false when no select columns
	/// were set.
	/// </summary>
	private bool IsSelectAlias(string alias)
	{
		if (selectColumns != null)
		{
			using (SqlCollectionEnum<SqlColumn> enumerator = selectColumns.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlColumn sqlColumn = enumerator.Current;
					if (StringComparisons.EqualsIgnoreCase(alias, sqlColumn.GetAlias()))
					{
						return true;
					}
				}
			}
		}
		return false;
	}

	/// <summary>
	/// Binds column references under node to the columns of sqlTable, starting from the leaves. A
	/// child that was a '*' reference returns its expansions, and each one is handed to the parent
	/// through BindArguments. A reference of another table returns null. A '*' reference returns
	/// the list of copies it made, which may be empty. Any other node returns null after binding it
	/// in place. An unbound reference that is not Ma() raises a syntax error.
	/// </summary>
	private ItemCollection<IJoinCondition> BindColumns(bool nestedQuery, bool nestedJoin, KeyedMap<string, ItemCollection<ColumnInfo>> columnsByName, ColumnInfo[] array, IExpressionBase node, SqlTable sqlTable, int offset)
	{
		ItemCollection<IOperand> children = node.GetChildRows();
		ItemCollection<IJoinCondition> result = null;
		if (children != null)
		{
			ItemEnumerator<IOperand> enumerator = children.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					IOperand child = enumerator.get_Current();
					result = BindColumns(nestedQuery, nestedJoin, columnsByName, array, (IExpressionBase)child, sqlTable, offset);
					if (result != null)
					{
						ItemEnumerator<IJoinCondition> enumerator2 = result.GetItemEnumerator();
						try
						{
							while (enumerator2.MoveNext())
							{
								IJoinCondition bound = enumerator2.get_Current();
								// Each expansion is bound to the parent in the child's place.
								node.BindArguments(child, bound);
							}
						}
						finally
						{
							IDisposable disposable = enumerator2 as IDisposable;
							if (disposable != null)
							{
								disposable.Dispose();
							}
						}
						result = null;
					}
				}
			}
			finally
			{
				IDisposable disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
		}
		// Only column references are matched and bound; other nodes only pass their children's
		// expansions up.
		if (node is IJoinCondition)
		{
			IJoinCondition condition = (IJoinCondition)node;
			bool flag = IsRootScalarSubQuery(node);
			// Under a scalar subquery root the table is matched by name, elsewhere by alias; a
			// mismatch returns null, which tells the caller this table does not own the reference.
			string text = flag ? condition.iF().GetName() : condition.iF().GetAlias();
			string b = flag ? sqlTable.GetName() : sqlTable.GetAlias();
			if (!StringComparisons.EqualsIgnoreCase(text, b))
			{
				return null;
			}
			bool flag2 = false;
			// A '*' reference creates one Eq() copy for each column that passes the filters, each
			// bound to offset plus the column ordinal: offset 3 and ordinal 2 bind position 5.
			if (StringComparisons.EqualsIgnoreCase(condition.iZ(), "*"))
			{
				result = new ItemCollection<IJoinCondition>();
				flag2 = true;
				// When this option is on, a column seen twice under the same column and table
				// alias, ignoring case, is expanded once only.
				bool flag3 = GetContext().GetSelectOptions().O();
				HashSet<string> hashSet = flag3 ? new HashSet<string>() : null;
				ColumnInfo[] array2 = array;
				for (int i = 0; i < array2.Length; i++)
				{
					ColumnInfo columnInfo = array2[i];
					// In a nested join the column array covers several tables, so columns that
					// belong to other aliases are skipped.
					if (nestedJoin && !StringComparisons.EqualsIgnoreCase(columnInfo.GetTableAlias(), sqlTable.GetAlias()))
					{
						continue;
					}
					// Columns whose alias matches a select-list alias are left out of the
					// expansion.
					if (IsSelectAlias(columnInfo.GetColumnAlias()))
					{
						continue;
					}
					if (flag3)
					{
						string str = (columnInfo.GetColumnAlias() + columnInfo.GetTableAlias()).ToLower();
						if (hashSet.Contains(str))
						{
							continue;
						}
						hashSet.Add(str);
					}
					IJoinCondition expanded = condition.Eq();
					result.Add(expanded);
					int num2 = offset + columnInfo.GetOrdinal();
					expanded.oq(num2, WithTableAlias(nestedQuery, columnInfo, sqlTable.GetAlias()));
				}
			}
			else
			{
				ColumnInfo columnInfo2 = null;
				// An expandable reference first looks for a column whose alias equals its alias
				// prefix.
				if (condition.IsExpandable())
				{
					ColumnInfo[] array2 = array;
					for (int i = 0; i < array2.Length; i++)
					{
						ColumnInfo columnInfo = array2[i];
						if (StringComparisons.EqualsIgnoreCase(columnInfo.GetColumnAlias(), condition.GetAliasPrefix()))
						{
							columnInfo2 = columnInfo;
							break;
						}
					}
				}
				if (columnInfo2 == null)
				{
					// A renamed alias from MapNormalizedAliases takes the place of the reference's
					// own column name.
					string text2 = renamedColumns.ContainsKey(condition) ? renamedColumns.v(condition) : condition.iZ();
					// Nested-join keys carry the table alias after "::": column "Id" on alias "o"
					// looks up "id::o".
					string text3 = nestedJoin ? text2 + "::" + condition.iF().GetAlias() : text2;
					string key = text3.ToLower();
					if (columnsByName.ContainsKey(key))
					{
						ItemCollection<ColumnInfo> candidates = columnsByName.v(key);
						// More than one column under the same key cannot be resolved and is
						// reported as ambiguous using the first candidate's alias.
						if (candidates.GetCount() > 1)
						{
							SelectRewriter.ThrowAmbiguousColumn(candidates.ItemAt(0).GetColumnAlias(), null);
						}
						columnInfo2 = candidates.ItemAt(0);
					}
				}
				if (columnInfo2 != null)
				{
					flag2 = true;
					int num3 = offset + columnInfo2.GetOrdinal();
					condition.oq(num3, WithTableAlias(nestedQuery, columnInfo2, sqlTable.GetAlias()));
				}
			}
			// A bound reference, or a Ma() reference, passes; any other reference produces an
			// error naming "alias.column", or just the column when the alias is blank.
			if (!flag2 && !condition.Ma())
			{
				string text4 = node.GetTableAlias();
				text4 = StringComparisons.IsBlank(text4) ? node.XZ() : text4 + "." + node.XZ();
				throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Column or function '" + text4 + "' is not recognized"));
			}
		}
		return result;
	}

	/// <summary>
	/// Returns the column metadata to bind. Outside a nested query, or when the alias starts with
	/// the fixed prefix below, the column is returned unchanged. Otherwise it returns a MetaInfo
	/// copy that carries str as its table alias.
	/// </summary>
	private ColumnInfo WithTableAlias(bool nestedQuery, ColumnInfo cV, string str)
	{
		if (!nestedQuery)
		{
			return cV;
		}
		if (str != null && str.StartsWith("NESTED_QUERY_mq1234567890"))
		{
			return cV;
		}
		// Extra info is copied only when InternalTableName has a value; otherwise the copy gets
		// null extra info.
		string value = cV.GetExtraInfo("InternalTableName");
		ItemCollection<string> extraInfo = null;
		// extraInfo is a flat list of name, value pairs, so each name is followed directly by its
		// value.
		if (value != null && value.Length > 0)
		{
			extraInfo = new ItemCollection<string>();
			string[] array = cV.ListExtraInfoNames();
			for (int i = 0; i < array.Length; i++)
			{
				string text = array[i];
				extraInfo.Add(text);
				extraInfo.Add(cV.GetExtraInfo(text));
			}
			extraInfo.Add("InternalTableName");
			extraInfo.Add("");
		}
		// Every field comes from cV except the table alias, which becomes str.
		return new MetaInfo(cV.GetOrdinal(), cV.GetCatalogName(), cV.GetSchemaName(), cV.GetTableName(), str, cV.GetColumnName(), cV.GetColumnAlias(), cV.GetDataType(), cV.GetBinaryDataType(), cV.GetColumnSize(), cV.GetPrecision(), cV.GetScale(), cV.GetIsDbGenerated(), cV.GetIsOwnedByDB(), cV.GetIsHidden(), cV.GetIsNullable(), cV.GetIsReadonly(), cV.GetIsKey(), cV.GetIsAutoIncrement(), cV.GetDescription(), cV.GetReference(), extraInfo);
	}

	/// <summary>
	/// Maps each source table to the column references it must supply and appends those tables to
	/// tables in order. A plain table gets the columns for its alias. A nested join is flattened,
	/// and each source takes the columns for which StringSlicer.O(source alias, column alias)
	/// holds. A column goes to the first source that takes it, and a column no source takes is left
	/// out of the map.
	/// </summary>
	private KeyedMap<SqlTable, ItemCollection<IJoinCondition>> GroupColumnsByTable(SqlTable table, ItemCollection<SqlTable> tables)
	{
		KeyedMap<SqlTable, ItemCollection<IJoinCondition>> map = new KeyedMap<SqlTable, ItemCollection<IJoinCondition>>();
		if (!table.IsNestedJoinTable())
		{
			ItemCollection<IJoinCondition> columns = GetColumnsForAlias(table.GetAlias());
			map.v(table, columns);
			tables.Add(table);
		}
		else
		{
			// A null alias asks GetColumnsForAlias for the columns of all aliases.
			ItemCollection<IJoinCondition> columns = GetColumnsForAlias(null);
			ItemCollection<SqlTable> sources = SelectRewriter.FlattenTableSources(table);
			ItemEnumerator<SqlTable> enumerator = sources.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					SqlTable sqlTable = enumerator.get_Current();
					string alias = sqlTable.GetAlias();
					ItemCollection<IJoinCondition> tableColumns = new ItemCollection<IJoinCondition>();
					map.v(sqlTable, tableColumns);
					tables.Add(sqlTable);
					int i = 0;
					// Taken columns are removed in place, so i moves on only when the current
					// column stays; this also keeps later sources from taking the same column.
					while (i < columns.GetCount())
					{
						IJoinCondition condition = columns.ItemAt(i);
						if (StringSlicer.O(alias, condition.GetTableAlias()))
						{
							columns.RemoveAt(i);
							tableColumns.Add(condition);
						}
						else
						{
							i++;
						}
					}
				}
			}
			finally
			{
				IDisposable disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
		}
		return map;
	}

	public void SetKeepAliasCase(bool z)
	{
		keepAliasCase = z;
	}

	public bool GetKeepAliasCase()
	{
		return keepAliasCase;
	}

	/// <summary>
	/// Both values must be set before BuildNodeGraph first runs, because it reads pageStates and
	/// orderedSources.
	/// </summary>
	public void SetSources(OrderedStoreBase<string, IPageState> states, bool z)
	{
		pageStates = states;
		orderedSources = z;
	}

	/// <summary>
	/// Binds every target node against every table and splices each '*' expansion into targets in
	/// place of the reference. It then binds the branch roots, the operands of every statement
	/// context and the ordering keys. At the end it rebuilds joinConditions without the marking
	/// step, so the list reflects the spliced columns.
	/// </summary>
	private void ExpandNodes(ItemCollection<IExpressionBase> targets, ItemCollection<IExpressionBase> orderings, SqlTable V2, ItemCollection<SqlTable> tables, KeyedMap<string, ItemCollection<ColumnInfo>> columnsByName, ColumnInfo[] array, int num)
	{
		bool flag = V2.IsNestedQueryTable();
		bool flag2 = V2.IsNestedJoinTable();
		int i = 0;
		while (i < targets.GetCount())
		{
			IExpressionBase node = targets.ItemAt(i);
			ItemEnumerator<SqlTable> enumerator = tables.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					SqlTable sqlTable = enumerator.get_Current();
					ItemCollection<IJoinCondition> bound = BindColumns(flag, flag2, columnsByName, array, node, sqlTable, num);
					// The check only needs a non-null list, so an empty expansion also takes this
					// path.
					if (bound != null && bound.GetCount() >= 0)
					{
						// The reference is replaced by its expansions at the same index, keeping
						// the column order of the target list.
						targets.RemoveAt(i);
						int num2 = i;
						ItemEnumerator<IJoinCondition> enumerator2 = bound.GetItemEnumerator();
						try
						{
							while (enumerator2.MoveNext())
							{
								IJoinCondition condition = enumerator2.get_Current();
								targets.InsertAt(num2++, condition);
							}
						}
						finally
						{
							IDisposable disposable = enumerator2 as IDisposable;
							if (disposable != null)
							{
								disposable.Dispose();
							}
						}
						// The index skips the inserted items. Three columns at i = 2 fill 2 to 4,
						// i becomes 4 and then 5, and pendingJoinCount grows by 2. An empty list
						// gives -1, so i steps back one and the following ++ revisits the same
						// index, which now holds the next node.
						int num3 = bound.GetCount() - 1;
						i += num3;
						pendingJoinCount += num3;
					}
				}
			}
			finally
			{
				IDisposable disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
			i++;
		}
		// These bindings work in place; any lists they return are not spliced anywhere.
		ItemEnumerator<SqlTable> enumerator3 = tables.GetItemEnumerator();
		try
		{
			while (enumerator3.MoveNext())
			{
				SqlTable sqlTable2 = enumerator3.get_Current();
				ItemEnumerator<IExpressionBase> enumerator4 = leftBranch.GetItemEnumerator();
				try
				{
					if (enumerator4.MoveNext())
					{
						IExpressionBase leftNode = enumerator4.get_Current();
						BindColumns(flag, flag2, columnsByName, array, leftNode, sqlTable2, num);
					}
				}
				finally
				{
					IDisposable disposable = enumerator4 as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
				ItemEnumerator<IExpressionBase> enumerator5 = rightBranch.GetItemEnumerator();
				try
				{
					if (enumerator5.MoveNext())
					{
						IExpressionBase rightNode = enumerator5.get_Current();
						BindColumns(flag, flag2, columnsByName, array, rightNode, sqlTable2, num);
					}
				}
				finally
				{
					IDisposable disposable = enumerator5 as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
				// Every registered statement context is bound against each table, in the map's
				// value order.
				System.Collections.IEnumerator enumerator6 = statementContexts.Values.GetEnumerator();
				try
				{
					while (enumerator6.MoveNext())
					{
						ExecutionContext executionContext = (ExecutionContext)enumerator6.Current;
						ItemEnumerator<ContextItem> enumerator7 = executionContext.c().GetItemEnumerator();
						try
						{
							while (enumerator7.MoveNext())
							{
								IOperand operand = enumerator7.get_Current();
								BindColumns(flag, flag2, columnsByName, array, (IExpressionBase)operand, sqlTable2, num);
							}
						}
						finally
						{
							IDisposable disposable = enumerator7 as IDisposable;
							if (disposable != null)
							{
								disposable.Dispose();
							}
						}
					}
				}
				finally
				{
					IDisposable disposable = enumerator6 as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
				// When the list is not empty, both its first and second entries are read as
				// OrderingClause, so both must be present.
				OrderingClause ordering = (orderings.GetCount() > 0) ? ((OrderingClause)orderings.ItemAt(0)) : null;
				if (ordering != null)
				{
					ItemEnumerator<IOperand> enumerator8 = ordering.GetKeyList().GetItemEnumerator();
					try
					{
						while (enumerator8.MoveNext())
						{
							IExpressionBase key = enumerator8.get_Current();
							BindColumns(flag, flag2, columnsByName, array, key, sqlTable2, num);
						}
					}
					finally
					{
						IDisposable disposable = enumerator8 as IDisposable;
						if (disposable != null)
						{
							disposable.Dispose();
						}
					}
					OrderingClause ordering2 = (OrderingClause)orderings.ItemAt(1);
					ItemEnumerator<IOperand> enumerator9 = ordering2.GetKeyList().GetItemEnumerator();
					try
					{
						while (enumerator9.MoveNext())
						{
							IExpressionBase key = enumerator9.get_Current();
							BindColumns(flag, flag2, columnsByName, array, key, sqlTable2, num);
						}
					}
					finally
					{
						IDisposable disposable = enumerator9 as IDisposable;
						if (disposable != null)
						{
							disposable.Dispose();
						}
					}
				}
			}
		}
		finally
		{
			IDisposable disposable = enumerator3 as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		// Rebuilt without marking, so the NE flags set during graph construction are not applied
		// again.
		CollectJoinConditions(false);
	}

	/// <summary>
	/// Calls ResolveChildren on every graph node and on every element of both branches; nodes may
	/// still be null before the graph is built.
	/// </summary>
	public void ResetAllNodes()
	{
		if (nodes != null)
		{
			ItemEnumerator<IExpressionBase> enumerator = nodes.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					IExpressionBase node = enumerator.get_Current();
					node.ResolveChildren();
				}
			}
			finally
			{
				IDisposable disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
		}
		// The branches start out as empty lists, so these loops simply do nothing when no branch
		// root was found.
		if (leftBranch != null)
		{
			ItemEnumerator<IExpressionBase> enumerator = leftBranch.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					IExpressionBase node2 = enumerator.get_Current();
					node2.ResolveChildren();
				}
			}
			finally
			{
				IDisposable disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
		}
		if (rightBranch != null)
		{
			ItemEnumerator<IExpressionBase> enumerator = rightBranch.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					IExpressionBase node3 = enumerator.get_Current();
					node3.ResolveChildren();
				}
			}
			finally
			{
				IDisposable disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
		}
	}

	/// <summary>
	/// Passes the root list to the context mapping's n() only when the context has a mapping.
	/// </summary>
	private void RegisterNodes(ItemCollection<IExpressionBase> nodeList)
	{
		ExecutionContext mapping = context.GetMapping();
		if (mapping != null)
		{
			mapping.n(nodeList);
		}
	}

	/// <summary>
	/// Asks the resolver, through P, about the level-0 tables and the graph; a non-null table pair
	/// is raised as a QueryModificationException.
	/// </summary>
	private void CheckJoinConflicts()
	{
		TablePair conflict = joinResolver.P(GetTablesAtLevel(0), BuildNodeGraph());
		if (conflict != null)
		{
			throw new QueryModificationException(default(QueryModificationException.aH), conflict);
		}
	}

	/// <summary>
	/// Expands the graph nodes against tables, with mergeTargets as the ordering list.
	/// </summary>
	public void ApplyTableJoins(SqlTable sqlTable, ItemCollection<SqlTable> tables, KeyedMap<string, ItemCollection<ColumnInfo>> columnsByName, ColumnInfo[] array, int num)
	{
		ExpandNodes(BuildNodeGraph(), mergeTargets, sqlTable, tables, columnsByName, array, num);
	}

	public IQueryContext GetContext()
	{
		return context;
	}

	/// <summary>
	/// Reads option G() from the select options into nativeOrder; it must run before
	/// BuildTableQuery for the flag to take effect.
	/// </summary>
	public void LoadNativeOrderFlag()
	{
		nativeOrder = GetContext().GetSelectOptions().G();
	}

	/// <summary>
	/// Gathers column references in post-order, children before their parent. For A(B(C)) with all
	/// three as references the result is [C, B, A]. A node without children adds only itself, and
	/// only when it is a reference.
	/// </summary>
	public static ItemCollection<IJoinCondition> CollectColumns(IExpressionBase node)
	{
		ItemCollection<IJoinCondition> result = new ItemCollection<IJoinCondition>();
		ItemCollection<IOperand> children = node.GetChildRows();
		if (children != null)
		{
			ItemEnumerator<IOperand> enumerator = children.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					IOperand child = enumerator.get_Current();
					result.AddAll(CollectColumns((IExpressionBase)child));
				}
			}
			finally
			{
				IDisposable disposable = enumerator as IDisposable;
				if (disposable != null)
				{
					disposable.Dispose();
				}
			}
		}
		// The node itself is appended after its children's references.
		if (node is IJoinCondition)
		{
			result.Add((IJoinCondition)node);
		}
		return result;
	}

	/// <summary>
	/// Writes the parts that are present as catalog.schema.name, putting dots only between them,
	/// then " AS alias" when the alias is not blank, then any CROSS APPLY text. Schema "dbo", name
	/// "T" and alias "x" with no catalog give dbo.T AS x.
	/// </summary>
	private SqlTextBuilder AppendTableName(SqlTextBuilder stringBuilder, SqlTable sqlTable)
	{
		bool flag = false;
		// flag tracks whether a part was written, so that a dot is added only before a later part.
		if (sqlTable.GetCatalog() != null)
		{
			stringBuilder = StringAppender.e(stringBuilder, sqlTable.GetCatalog());
			flag = true;
		}
		if (sqlTable.GetSchema() != null)
		{
			if (flag)
			{
				stringBuilder.Append(".");
			}
			stringBuilder = StringAppender.e(stringBuilder, sqlTable.GetSchema());
			flag = true;
		}
		if (sqlTable.GetName() != null)
		{
			if (flag)
			{
				stringBuilder.Append(".");
			}
			stringBuilder = StringAppender.e(stringBuilder, sqlTable.GetName());
		}
		string text = sqlTable.GetAlias();
		if (!StringComparisons.IsBlank(text))
		{
			stringBuilder.Append(" AS ");
			stringBuilder = StringAppender.e(stringBuilder, text);
		}
		SqlCrossApply crossApply = sqlTable.GetCrossApply();
		if (crossApply != null)
		{
			SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
			stringBuilder.Append(sqlBuilder.BuildCrossApply(crossApply));
		}
		return stringBuilder;
	}

	/// <summary>
	/// Parses one statement per suffix returned by the resolver's plan. Each statement is the
	/// select text, a space, then the suffix. Parameters are bound when the context has any.
	/// Statements that name a table get their aliases normalized and their column metadata filled.
	/// The result flags a rewrite when plan.S() or nativeOrder is true, and takes its last value
	/// from plan.B().
	/// </summary>
	private ParsedQuery BuildParsedQuery(SqlTextBuilder V, ItemCollection<SqlTable> tables, SqlTable sqlTable, string alias, bool z, ConnectionBase connection)
	{
		JoinResolver.oe plan = joinResolver.x(BuildNodeGraph(), tables, sqlTable, mergeTargets, alias, z);
		string[] array = plan.m();
		SqlParser[] array2 = new SqlParser[array.Length];
		int num = 0;
		string[] array3 = array;
		for (int i = 0; i < array3.Length; i++)
		{
			string text = array3[i];
			// A fresh builder per suffix keeps the shared select text unchanged across iterations.
			SqlTextBuilder builder = new SqlTextBuilder(V.ToString());
			builder.Append(" ").Append(text);
			SqlParser sqlParser = SqlParser.Parse(builder.ToString());
			QueryParameterCollection parameters = context.GetQueryParameters();
			if (parameters != null && parameters.Size() > 0)
			{
				ConnectionHelpers.BindStatementParameters(sqlParser, context.GetQueryParameters(), connection.wM());
			}
			// MapNormalizedAliases clears renamedColumns on each call, so after the loop only the
			// renames of the last statement with a table remain.
			if (sqlParser.GetStatement().GetTable() != null)
			{
				MapNormalizedAliases(connection, sqlParser);
				ConnectionHelpers.FillColumnMetadata(context.GetConnection().wY(), sqlParser);
			}
			array2[num++] = sqlParser;
		}
		return new ParsedQuery(array2, plan.S() || nativeOrder, plan.B());
	}

	/// <summary>
	/// Snapshots the select columns before and after SqlParser.Normalize and compares them by
	/// position. When an alias changed, each join condition whose iZ() equals the old alias and
	/// whose iF() alias equals the column's table alias is mapped to the new alias. For example,
	/// old "a" and new "b" on table alias "t" map a condition with iZ() "a" on "t" to "b".
	/// </summary>
	private void MapNormalizedAliases(ConnectionBase connection, SqlParser sqlParser)
	{
		renamedColumns.Clear();
		// Cloned so the comparison keeps the pre-normalization aliases even when Normalize changes
		// the column list.
		SqlCollection<SqlColumn> sqlCollection = (SqlCollection<SqlColumn>)sqlParser.GetSelect().GetColumns().Clone();
		SqlParser.Normalize(sqlParser, connection, connection.wp());
		SqlCollection<SqlColumn> sqlCollection2 = (SqlCollection<SqlColumn>)sqlParser.GetSelect().GetColumns().Clone();
		int num = 0;
		while (num < sqlCollection.Size())
		{
			SqlColumn sqlColumn = sqlCollection.Get(num);
			SqlColumn sqlColumn2 = sqlCollection2.Get(num);
			if (!StringComparisons.EqualsIgnoreCase(sqlColumn.GetAlias(), sqlColumn2.GetAlias()))
			{
				ItemEnumerator<IJoinCondition> enumerator = joinConditions.GetItemEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						IJoinCondition condition = enumerator.get_Current();
						if (StringComparisons.EqualsIgnoreCase(condition.iZ(), sqlColumn.GetAlias()))
						{
							// A column with no table cannot be matched to a table alias, so its
							// rename is not recorded.
							if (sqlColumn.GetTable() == null)
							{
								continue;
							}
							string text = (condition.iF() == null) ? "" : condition.iF().GetAlias();
							if (StringComparisons.EqualsIgnoreCase(text, sqlColumn.GetTable().GetAlias()))
							{
								renamedColumns.v(condition, sqlColumn2.GetAlias());
							}
						}
					}
				}
				finally
				{
					IDisposable disposable = enumerator as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
			}
			num++;
		}
	}

	/// <summary>
	/// Writes "SELECT [DISTINCT] columns FROM source" for tables using the grouped column
	/// references. A table with no references, or with a '*' reference, gets a wildcard. Its other
	/// references are written when there is no wildcard; with one, only Ma() or expandable
	/// references are added. A PIVOT source adds a marker formula column, and the FROM clause is
	/// left out for a dummy table.
	/// </summary>
	private SqlTextBuilder BuildSelectText(SqlTable sqlTable, ItemCollection<SqlTable> collection, KeyedMap<SqlTable, ItemCollection<IJoinCondition>> columnsByTable, bool distinct, ConnectionBase connection)
	{
		SqlTextBuilder stringBuilder = new SqlTextBuilder();
		stringBuilder.Append("SELECT ");
		if (distinct)
		{
			stringBuilder.Append("DISTINCT ");
		}
		// flag is true only when no table has any reference; then just the first table emits a
		// projection, since flag is cleared after it.
		bool flag = true;
		ItemEnumerator<SqlTable> enumerator = collection.GetItemEnumerator();
		try
		{
			while (enumerator.MoveNext())
			{
				SqlTable sqlTable2 = enumerator.get_Current();
				if (columnsByTable.v(sqlTable2).GetCount() > 0)
				{
					flag = false;
					break;
				}
			}
		}
		finally
		{
			IDisposable disposable = enumerator as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		bool flag2 = false;
		ItemEnumerator<SqlTable> enumerator2 = collection.GetItemEnumerator();
		try
		{
			while (enumerator2.MoveNext())
			{
				SqlTable sqlTable3 = enumerator2.get_Current();
				ItemCollection<IJoinCondition> columns = columnsByTable.v(sqlTable3);
				// flag3 marks a table with no references, flag5 a '*' alias prefix, and flag4 a
				// reference that must be written even beside a wildcard.
				bool flag3 = columns.GetCount() == 0;
				bool flag4 = false;
				bool flag5 = false;
				ItemEnumerator<IJoinCondition> enumerator3 = columns.GetItemEnumerator();
				try
				{
					while (enumerator3.MoveNext())
					{
						IJoinCondition condition = enumerator3.get_Current();
						flag5 = (flag5 || StringComparisons.EqualsIgnoreCase(condition.GetAliasPrefix(), "*"));
						flag4 = (flag4 || condition.Ma() || condition.IsExpandable());
					}
				}
				finally
				{
					IDisposable disposable = enumerator3 as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
				// With option O() on, a table that has references never uses a wildcard, so its
				// references are written one by one.
				if (GetContext().GetSelectOptions().O() && columns.GetCount() > 0)
				{
					flag5 = false;
				}
				if (flag3 || flag5)
				{
					SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
					SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
					if (columns.GetCount() > 0 || flag)
					{
						// The wildcard is qualified with the table when columnsByTable.S() is
						// above zero, and left unqualified otherwise.
						sqlCollection.Add(new SqlWildcardColumn((columnsByTable.S() > 0) ? sqlTable3 : null));
					}
					// For the first table with no references, when the resolver cannot merge the
					// source, ExpandAsterisk may replace the wildcard with a narrower column list.
					if (flag && columns.GetCount() == 0 && !CanMergeTable(sqlTable))
					{
						SqlCollection<SqlColumn> sqlCollection2 = ExpandAsterisk(connection, sqlTable3);
						if (sqlCollection2 != null)
						{
							sqlCollection.Clear();
							sqlCollection.AddAll(sqlCollection2);
						}
					}
					if (sqlCollection.Size() > 0)
					{
						if (flag2)
						{
							stringBuilder.Append(", ");
						}
						stringBuilder.Append(sqlBuilder.BuildColumns(sqlCollection));
						flag2 = true;
					}
					flag = false;
				}
				// With a wildcard and no Ma() or expandable reference, the columns are already
				// covered and none are written.
				if (!flag5 || flag4)
				{
					ItemEnumerator<IJoinCondition> enumerator4 = columns.GetItemEnumerator();
					try
					{
						while (enumerator4.MoveNext())
						{
							IJoinCondition condition2 = enumerator4.get_Current();
							if (!flag5 || condition2.Ma() || condition2.IsExpandable())
							{
								stringBuilder = condition2.BuildSelect(flag2 ? stringBuilder.Append(", ") : stringBuilder);
								flag2 = true;
							}
						}
					}
					finally
					{
						IDisposable disposable = enumerator4 as IDisposable;
						if (disposable != null)
						{
							disposable.Dispose();
						}
					}
				}
				// A PIVOT source adds its value column, for UNPIVOT the pivot column too, and the
				// listed columns rebound to this table. All are wrapped in a formula column whose
				// name marks the pivot kind.
				if (sqlTable3.GetPivot() != null)
				{
					SqlPIVOT pivot = sqlTable3.GetPivot();
					SqlCollection<SqlExpression> sqlCollection3 = new SqlCollection<SqlExpression>();
					sqlCollection3.Add(pivot.GetValueColumn());
					if (pivot.GetType() == PIVOTType.UNPIVOT)
					{
						sqlCollection3.Add(pivot.GetPivotColumn());
					}
					SqlExpression[] columnList = pivot.GetColumnList();
					for (int i = 0; i < columnList.Length; i++)
					{
						SqlExpression sqlExpression = columnList[i];
						if (sqlExpression is SqlColumn)
						{
							sqlCollection3.Add(RebindColumn((SqlColumn)sqlExpression, sqlTable3));
						}
					}
					string name = pivot.GetType() == PIVOTType.PIVOT ? "_@@@PIVOT@@@_" : "_@@@UNPIVOT@@@_";
					string alias = sqlTable3.GetAlias();
					SqlFormulaColumn sqlFormulaColumn = StringComparisons.IsBlank(alias) ? new SqlFormulaColumn(name, sqlCollection3) : new SqlFormulaColumn(name, alias, sqlCollection3);
					SqlCollection<SqlColumn> sqlCollection4 = new SqlCollection<SqlColumn>();
					sqlCollection4.Add(sqlFormulaColumn);
					stringBuilder.Append(", ").Append(SqlBuilder.CreateBuilder().BuildColumns(sqlCollection4));
				}
			}
		}
		finally
		{
			IDisposable disposable = enumerator2 as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		// A dummy table gets no FROM clause at all.
		if (!SqlUtilities.IsDummyTable(sqlTable.GetName()))
		{
			stringBuilder.Append(" FROM ");
			if (sqlTable.IsNestedJoinTable())
			{
				stringBuilder.Append(SqlBuilder.CreateBuilder().BuildTable(sqlTable.GetNestedJoin()));
			}
			else if (sqlTable.IsFunctionValueTable())
			{
				stringBuilder.Append(SqlBuilder.CreateBuilder().BuildTableValueFunction(sqlTable.GetTableValueFunction()));
			}
			else
			{
				stringBuilder = AppendTableName(stringBuilder, sqlTable);
			}
		}
		return stringBuilder;
	}

	/// <summary>
	/// Chooses the columns that stand in for '*' on table e. With PreserveAsteriskProjection set
	/// and a real table, it returns either the expanded columns of a meta query or a plain
	/// qualified wildcard. Otherwise it reads the table metadata and returns every key column, or
	/// else the first column not flagged as a pseudo-column, or else the first column. It returns
	/// null when the table has no columns, and each chosen column is marked implicit.
	/// </summary>
	public static SqlCollection<SqlColumn> ExpandAsterisk(ConnectionBase a, SqlTable e)
	{
		bool flag = SqlUtilities.IsDummyTable(e.GetName());
		bool flag2 = a.Dh(DbOptions.PreserveAsteriskProjection, false);
		if (!flag && flag2)
		{
			if (a.Dh(DbOptions.ExpandAsteriskColumn, false))
			{
				SqlParser sqlParser = WildcardExpander.ApplyMetaQueryModifier(SqlParser.Parse("SELECT * FROM " + e.GetFullName()), a.wY());
				return sqlParser.GetSelect().GetColumns();
			}
			SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
			sqlCollection.Add(new SqlWildcardColumn(e));
			return sqlCollection;
		}
		// A dummy table takes its metadata from DummyResultSet instead of querying the connection.
		ColumnInfo[] array = flag ? DummyResultSet.CreateDummy().GetMetadata() : a.GetColumns(e.GetCatalog(), e.GetSchema(), e.GetName());
		// A table with no columns yields null, and BuildSelectText then keeps its wildcard.
		if (array.Length == 0)
		{
			return null;
		}
		SqlCollection<SqlColumn> sqlCollection2 = null;
		ColumnInfo[] array2 = array;
		int i;
		// All key columns are chosen together, in metadata order.
		for (i = 0; i < array2.Length; i++)
		{
			ColumnInfo columnInfo = array2[i];
			if (columnInfo.GetIsKey())
			{
				if (sqlCollection2 == null)
				{
					sqlCollection2 = new SqlCollection<SqlColumn>();
				}
				sqlCollection2.Add(MarkImplicit(new SqlGeneralColumn(e, columnInfo.GetColumnName()), columnInfo));
			}
		}
		if (sqlCollection2 != null)
		{
			return sqlCollection2;
		}
		// With no key column, only the first column not marked "IsPseudoColumn" = "true" is taken.
		array2 = array;
		for (i = 0; i < array2.Length; i++)
		{
			ColumnInfo columnInfo = array2[i];
			if (!StringComparisons.EqualsIgnoreCase(columnInfo.GetExtraInfo("IsPseudoColumn"), "true"))
			{
				sqlCollection2 = new SqlCollection<SqlColumn>();
				sqlCollection2.Add(MarkImplicit(new SqlGeneralColumn(e, columnInfo.GetColumnName()), columnInfo));
				break;
			}
		}
		if (sqlCollection2 != null)
		{
			return sqlCollection2;
		}
		// Reached only when every column is a pseudo-column; array is known not to be empty here.
		sqlCollection2 = new SqlCollection<SqlColumn>();
		sqlCollection2.Add(MarkImplicit(new SqlGeneralColumn(e, array[0].GetColumnName()), array[0]));
		return sqlCollection2;
	}

	/// <summary>
	/// Replaces the column's metadata with a copy of cV whose extra info has "implicit_item" set to
	/// "yes".
	/// </summary>
	private static SqlColumn MarkImplicit(SqlGeneralColumn sqlGeneralColumn, ColumnInfo cV)
	{
		KeyedMap<string, string> extraInfo = new KeyedMap<string, string>();
		extraInfo.v("implicit_item", "yes");
		sqlGeneralColumn.SetMetadata(new SqlColumnMeta(ColumnInfo.CreateFrom(cV, extraInfo)));
		return sqlGeneralColumn;
	}

	/// <summary>
	/// Passes the resolver's f() a one-table list containing sqlTable, the graph, mergeTargets and
	/// false.
	/// </summary>
	public void RegisterTable(SqlTable sqlTable)
	{
		ItemCollection<SqlTable> tables = new ItemCollection<SqlTable>();
		tables.Add(sqlTable);
		joinResolver.f(BuildNodeGraph(), tables, sqlTable, mergeTargets, false);
	}

	/// <summary>
	/// Builds the node graph on the first call and returns the cached list after that. Each node
	/// from the page states is climbed to its root through Mk(). An optional root becomes the left
	/// branch, and with orderedSources an ordered, unpartitioned root becomes the right branch; if
	/// several qualify, the last one read wins. All other roots are gathered once each, and
	/// window-function nodes are turned into grouped paths.
	/// </summary>
	public ItemCollection<IExpressionBase> BuildNodeGraph()
	{
		// nodes is assigned near the end, so a nested call during the build would start the build
		// again.
		if (nodes == null)
		{
			IExpressionBase leftRoot = null;
			IExpressionBase rightRoot = null;
			HashSet<IExpressionBase> windowNodes = null;
			HashSet<IExpressionBase> rootNodes = new HashSet<IExpressionBase>();
			using (SortedDictionary<string, IPageState>.ValueCollection.Enumerator enumerator = pageStates.Values.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					IPageState pageState = enumerator.Current;
					ItemEnumerator<IJoinCondition> enumerator2 = pageState.li().GetItemEnumerator();
					try
					{
						while (enumerator2.MoveNext())
						{
							IExpressionBase node = enumerator2.get_Current();
							// While climbing, a window function whose Mk() parent is not a window
							// function is recorded as the top of its window chain.
							while (node.Mk() != null)
							{
								if (node.IsWindowFunction() && !node.Mk().IsWindowFunction())
								{
									if (windowNodes == null)
									{
										windowNodes = new HashSet<IExpressionBase>();
									}
									windowNodes.Add(node);
								}
								node = node.Mk();
							}
							// The tests run in order, so an optional root never reaches the
							// ordered or ordinary checks.
							if (node.IsOptional())
							{
								leftRoot = node;
							}
							else if (orderedSources && node.HasOrderSpecs() && !node.IsPartitioned())
							{
								rightRoot = node;
							}
							else
							{
								// An ordinary root that is itself a window function also gets a
								// grouped path.
								if (node.IsWindowFunction())
								{
									if (windowNodes == null)
									{
										windowNodes = new HashSet<IExpressionBase>();
									}
									windowNodes.Add(node);
								}
								if (!rootNodes.Contains(node))
								{
									rootNodes.Add(node);
								}
							}
						}
					}
					finally
					{
						IDisposable disposable = enumerator2 as IDisposable;
						if (disposable != null)
						{
							disposable.Dispose();
						}
					}
				}
			}
			// Each branch list holds its root first and then the root's flattened operands.
			if (leftRoot != null)
			{
				leftBranch = FlattenOperands(leftRoot.GetChildRows());
				leftBranch.Insert(0, leftRoot);
			}
			if (rightRoot != null)
			{
				rightBranch = FlattenOperands(rightRoot.GetChildRows());
				rightBranch.Insert(0, rightRoot);
			}
			// Window nodes come from a HashSet, so they are sorted by rank to give groupedPaths a
			// rank-based order.
			if (windowNodes != null)
			{
				ItemCollection<IExpressionBase> windowList = new ItemCollection<IExpressionBase>();
				HashSet<IExpressionBase>.Enumerator enumerator5 = windowNodes.GetEnumerator();
				try
				{
					while (enumerator5.MoveNext())
					{
						IExpressionBase windowNode = enumerator5.Current;
						windowList.Add(windowNode);
					}
				}
				finally
				{
					enumerator5.Dispose();
				}
				IExpressionBase[] array = windowList.ToArrayOf(typeof(IExpressionBase));
				Array.Sort<IExpressionBase>(array, new QueryPlanner.DepthComparer());
				IExpressionBase[] array2 = array;
				for (int i = 0; i < array2.Length; i++)
				{
					IExpressionBase windowNode = array2[i];
					// Each path is the node's flattened operands extended by CollectSourceColumns.
					ItemCollection<IExpressionBase> path = FlattenOperands(windowNode.GetChildRows());
					path = ((IQueryNode)windowNode).CollectSourceColumns(path);
					groupedPaths.Add(path);
				}
			}
			ItemCollection<IExpressionBase> rootList = new ItemCollection<IExpressionBase>();
			HashSet<IExpressionBase>.Enumerator enumerator7 = rootNodes.GetEnumerator();
			try
			{
				while (enumerator7.MoveNext())
				{
					IExpressionBase rootNode = enumerator7.Current;
					rootList.Add(rootNode);
				}
			}
			finally
			{
				enumerator7.Dispose();
			}
			// Sorting by ascending rank fixes the order of nodes; roots of equal rank have no
			// defined order between them.
			IExpressionBase[] array3 = rootList.ToArrayOf(typeof(IExpressionBase));
			Array.Sort<IExpressionBase>(array3, new QueryPlanner.DepthComparer());
			// Counts the roots that are not partitioned, not ordered and not complete;
			// CollectJoinConditions uses the count as its "already seen" prefix.
			pendingJoinCount = 0;
			IExpressionBase[] array4 = array3;
			for (int i = 0; i < array4.Length; i++)
			{
				IExpressionBase rootNode = array4[i];
				if (!rootNode.IsPartitioned() && !rootNode.HasOrderSpecs() && !rootNode.IsComplete())
				{
					pendingJoinCount++;
				}
			}
			rootList.Clear();
			rootList.AddAll(array3);
			nodes = rootList;
			// mergeTargets is created new on every build, so any lists the resolver filled earlier
			// are dropped.
			mergeTargets = new ItemCollection<IExpressionBase>();
			// Column collection must follow the assignment of nodes, since CollectJoinConditions
			// enumerates nodes.
			CollectJoinConditions(true);
			RegisterNodes(rootList);
		}
		return nodes;
	}

	public ItemCollection<IExpressionBase> GetMergeTargets()
	{
		return mergeTargets;
	}

	public int GetPendingJoinCount()
	{
		return pendingJoinCount;
	}

	public int GetDepthLevel()
	{
		return depthLevel;
	}

	public void SetDepthLevel(int num)
	{
		depthLevel = num;
	}

	public int GetSequenceNumber()
	{
		return sequenceNumber;
	}

	public void SetSequenceNumber(int num)
	{
		sequenceNumber = num;
	}

	public ItemCollection<IExpressionBase> GetLeftBranch()
	{
		return leftBranch;
	}

	public ItemCollection<IExpressionBase> GetRightBranch()
	{
		return rightBranch;
	}

	public ItemCollection<ItemCollection<IExpressionBase>> GetGroupedPaths()
	{
		return groupedPaths;
	}

	public ItemCollection<SqlTable> GetTablesAtLevel(int num)
	{
		return tablesByLevel.v(num);
	}

	/// <summary>
	/// Stores the table list for a level, replacing any earlier list for that level.
	/// </summary>
	public void SetTablesAtLevel(int num, ItemCollection<SqlTable> tables)
	{
		if (tablesByLevel == null)
		{
			tablesByLevel = new KeyedMap<int, ItemCollection<SqlTable>>();
		}
		tablesByLevel.v(num, tables);
	}

	/// <summary>
	/// Creates the resolver only on the first call, so later calls with other limits change
	/// nothing. The graph nodes, plus any extra join nodes, go to the resolver's u(); then Q() and
	/// the conflict check run on the level-0 tables. SetTablesAtLevel(0, ...) and SetSources must
	/// therefore come first.
	/// </summary>
	public void InitializeJoinResolver(int joinLevel, int joinLimit)
	{
		if (joinResolver == null)
		{
			joinResolver = new JoinResolver(joinLevel, joinLimit, context);
			ItemCollection<IExpressionBase> allNodes;
			// Extra join nodes are appended after the graph nodes in a separate list, so nodes
			// itself stays unchanged.
			if (extraTables != null)
			{
				allNodes = new ItemCollection<IExpressionBase>();
				ItemEnumerator<IExpressionBase> enumerator = BuildNodeGraph().GetItemEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						IExpressionBase node = enumerator.get_Current();
						allNodes.Add(node);
					}
				}
				finally
				{
					IDisposable disposable = enumerator as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
				ItemEnumerator<IConditionJoin> enumerator2 = extraTables.GetItemEnumerator();
				try
				{
					while (enumerator2.MoveNext())
					{
						IConditionJoin conditionJoin = enumerator2.get_Current();
						allNodes.Add(conditionJoin);
					}
				}
				finally
				{
					IDisposable disposable = enumerator2 as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
			}
			else
			{
				allNodes = BuildNodeGraph();
			}
			joinResolver.u(allNodes, tablesByLevel.v(0), null);
			joinResolver.Q(GetTablesAtLevel(0), BuildNodeGraph());
			CheckJoinConflicts();
		}
	}

	/// <summary>
	/// Like the other delegating members below, this relies on InitializeJoinResolver having
	/// created joinResolver.
	/// </summary>
	public bool CanMergeTable(SqlTable sqlTable)
	{
		return joinResolver.x(sqlTable);
	}

	public void SetTableKey(SqlTable sqlTable, string str)
	{
		joinResolver.t(sqlTable, str);
	}

	public bool IsTableIndependent(SqlTable sqlTable)
	{
		return joinResolver.z(sqlTable);
	}

	public KeyedSet GetTableMapping(SqlTable sqlTable, int num)
	{
		return joinResolver.m(sqlTable, num, null);
	}

	/// <summary>
	/// Builds the parsed statements that read source V. A native-query table, with option Q() on,
	/// is passed through as one unparsed statement. Any other table goes through grouping, select
	/// text and BuildParsedQuery, which uses the resolver's Mc(V) as alias.
	/// </summary>
	public IParserSet BuildTableQuery(bool distinct, bool pushDown, SqlTable V)
	{
		// The native path needs exactly one table-function argument that evaluates to a string;
		// anything else raises a syntax error.
		if (SelectRewriter.IsNativeQueryTable(V) && GetContext().GetSelectOptions().Q())
		{
			SqlTableValues tableValueFunction = V.GetTableValueFunction();
			SqlCollection<SqlExpression> values = tableValueFunction.GetValues();
			if (values == null || values.Size() != 1)
			{
				throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "The native query cannot be spotted from the SELECT statement with table-valued function"));
			}

			SqlTextBuilder builder = new SqlTextBuilder();
			SqlValue sqlValue = values.Get(0).Evaluate();
			if (sqlValue != null && sqlValue.GetValueType() == SqlValueType.STRING)
			{
				builder.Append(sqlValue.GetValueAsString("Unknown native query"));
				string text = builder.ToString();
				SqlPassThroughStatement sqlPassThroughStatement = new SqlPassThroughStatement(new SqlTokenizer(text), null);
				SqlParser[] array = new SqlParser[1];
				array[0] = new SqlParser(text, sqlPassThroughStatement, StatementType.UNPARSED);
				SqlParser[] array2 = array;
				// Pass-through results never ask for a rewrite and carry -1 as their last value.
				return new ParsedQuery(array2, false, -1);
			}
			throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Cannot extract the native query"));
		}
		// tables is filled by GroupColumnsByTable, in the order the select text lists them.
		ItemCollection<SqlTable> tables = new ItemCollection<SqlTable>();
		KeyedMap<SqlTable, ItemCollection<IJoinCondition>> columnsByTable = GroupColumnsByTable(V, tables);
		ConnectionBase connection = GetContext().GetConnection();
		SqlTextBuilder selectText = BuildSelectText(V, tables, columnsByTable, distinct, connection);
		return BuildParsedQuery(selectText, tables, V, joinResolver.Mc(V), pushDown, connection);
	}

	/// <summary>
	/// Points a column at sqlTable: a general column is rebuilt with the same name, alias, value
	/// expression and alias flag, and a wildcard becomes a wildcard of sqlTable. Other column kinds
	/// come back unchanged.
	/// </summary>
	private SqlExpression RebindColumn(SqlColumn sqlColumn, SqlTable sqlTable)
	{
		if (sqlColumn is SqlGeneralColumn)
		{
			if (!(sqlColumn is SqlWildcardColumn))
			{
				sqlColumn = new SqlGeneralColumn(sqlTable, sqlColumn.GetColumnName(), sqlColumn.GetAlias(), sqlColumn.GetValueExpr(), sqlColumn.HasAlias());
			}
			else
			{
				sqlColumn = new SqlWildcardColumn(sqlTable);
			}
		}
		return sqlColumn;
	}

	/// <summary>
	/// Returns the column references for alias str, or for all aliases when str is null, keeping
	/// one reference per key. Building the graph first ensures joinConditions exists.
	/// </summary>
	public ItemCollection<IJoinCondition> GetColumnsForAlias(string str)
	{
		BuildNodeGraph();
		HashSet<string> hashSet = new HashSet<string>();
		ItemCollection<IJoinCondition> result = new ItemCollection<IJoinCondition>();
		ItemEnumerator<IJoinCondition> enumerator = joinConditions.GetItemEnumerator();
		try
		{
			while (enumerator.MoveNext())
			{
				IJoinCondition condition = enumerator.get_Current();
				Assertions.Assert(condition.iF() != null);
				// With a non-null str, only references whose iF() alias matches are kept; with
				// null str, DerivedTableBase references are still compared against str.
				if ((str != null || condition is DerivedTableBase) && !StringComparisons.EqualsIgnoreCase(condition.iF().GetAlias(), str))
				{
					continue;
				}
				// A Ma() reference that is complete and not optional is skipped; one that needs a
				// join, distinct, ordering, partitioning or is optional raises an error.
				if (condition.Ma())
				{
					if (condition.IsComplete() && !condition.IsOptional())
					{
						continue;
					}
					if (condition.HasJoin() || condition.AllowsDistinct() || condition.HasOrderSpecs() || condition.IsPartitioned() || condition.IsOptional())
					{
						throw DriverErrors.CreateFromRecord(new ErrorRecord("Query cannot be executed since there are no results for server function or pseudo-column value: " + condition.XZ()));
					}
				}
				// The key is the uppercased column, with "->alias" added when str is null: column
				// "id" on alias "o" gives "ID->O".
				string text = condition.iZ();
				if (text != null)
				{
					string text2 = condition.iF().GetAlias();
					if (str == null && text2 != null)
					{
						text = text + "->" + text2;
					}
					text = text.ToUpper();
				}
				// Expandable references add "->PREFIX", or use the prefix alone when there is no
				// column name, so each prefix keeps its own entry.
				if (condition.IsExpandable())
				{
					string text3 = condition.GetAliasPrefix();
					if (text3 != null)
					{
						text3 = text3.ToUpper();
						if (text != null)
						{
							text = text + "->" + text3;
						}
						else
						{
							text = text3;
						}
					}
				}
				// The first reference with a given key wins; later duplicates are dropped.
				if (!hashSet.Contains(text))
				{
					hashSet.Add(text);
					result.Add(condition);
				}
			}
		}
		finally
		{
			IDisposable disposable = enumerator as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
		}
		return result;
	}

	/// <summary>
	/// Rewrites a SELECT over a PIVOT or UNPIVOT source into a statement over a pivot-free copy of
	/// the table. It returns null when there is no pivot or the statement is not a SELECT. For
	/// PIVOT the source is wrapped twice: an inner grouped select and a middle select that
	/// aggregates per group. The result is wrapped as an AliasedSelectStatement in Pivot mode.
	/// </summary>
	public SqlQueryStatement BuildPivotStatement(SqlQueryStatement sqlQueryStatement, SqlTable sqlTable, string[] array)
	{
		if (sqlTable.GetPivot() == null || sqlQueryStatement == null || !(sqlQueryStatement is SqlSelectStatement))
		{
			return null;
		}
		SqlPIVOT pivot = sqlTable.GetPivot();
		string text = StringComparisons.IsBlank(sqlTable.GetAlias()) ? "" : sqlTable.GetAlias();
		// PIVOT needs an aggregate formula as its value column.
		if (pivot.GetType() == PIVOTType.PIVOT && (!(pivot.GetValueColumn() is SqlFormulaColumn) || !SelectRewriter.IsAggregateName(pivot.GetValueColumn().GetColumnName())))
		{
			throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Wrong pivot column specified."));
		}
		SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
		// array lists available column names; those not used by the pivot become pass-through
		// columns qualified by the table alias.
		if (array != null)
		{
			SqlCollection<SqlColumn> sqlCollection2;
			if (pivot.GetType() == PIVOTType.UNPIVOT)
			{
				sqlCollection2 = GetColumnExpressions(pivot.GetColumnList());
			}
			else
			{
				sqlCollection2 = CollectAggregateColumns(pivot.GetValueColumn(), null);
			}
			string[] array2 = array;
			for (int i = 0; i < array2.Length; i++)
			{
				string columnName = array2[i];
				// The PIVOT pivot column itself is never passed through.
				if (pivot.GetType() == PIVOTType.PIVOT && StringComparisons.EqualsIgnoreCase(columnName, pivot.GetPivotColumn().GetColumnName()))
				{
					continue;
				}
				bool flag = false;
				using (SqlCollectionEnum<SqlColumn> enumerator = sqlCollection2.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						SqlColumn sqlColumn = enumerator.Current;
						if (StringComparisons.EqualsIgnoreCase(columnName, sqlColumn.GetColumnName()))
						{
							flag = true;
							break;
						}
					}
				}
				if (!flag)
				{
					SqlTable sqlTable2 = SqlTable.CreateBuilder(text).Build();
					sqlCollection.Add(new SqlGeneralColumn(sqlTable2, columnName, columnName));
				}
			}
		}
		// For PIVOT, the listed columns are dropped from the select list; for UNPIVOT, the pivot
		// and value columns are dropped instead.
		SqlCollection<SqlColumn> sqlCollection3 = (pivot.GetType() == PIVOTType.PIVOT) ? GetColumnExpressions(pivot.GetColumnList()) : null;
		SqlCollection<SqlColumn> sqlCollection4 = new SqlCollection<SqlColumn>();
		using (SqlCollectionEnum<SqlColumn> enumerator2 = ((SqlSelectStatement)sqlQueryStatement).GetColumns().GetEnumerator())
		{
			while (enumerator2.MoveNext())
			{
				SqlColumn sqlColumn2 = enumerator2.Current;
				// Wildcards are dropped from the rewritten select list.
				if (sqlColumn2 is SqlWildcardColumn || StringComparisons.EqualsIgnoreCase(sqlColumn2.GetColumnName(), "*"))
				{
					continue;
				}
				// A column is dropped when it matches a listed column or a pass-through column by
				// name.
				if (sqlCollection3 != null)
				{
					bool flag2 = false;
					using (SqlCollectionEnum<SqlColumn> enumerator3 = sqlCollection3.GetEnumerator())
					{
						while (enumerator3.MoveNext())
						{
							SqlColumn sqlColumn3 = enumerator3.Current;
							if (SameColumnName(sqlColumn2, sqlColumn3))
							{
								flag2 = true;
								break;
							}
						}
					}
					using (SqlCollectionEnum<SqlColumn> enumerator4 = sqlCollection.GetEnumerator())
					{
						while (enumerator4.MoveNext())
						{
							SqlColumn sqlColumn4 = enumerator4.Current;
							if (SameColumnName(sqlColumn2, sqlColumn4))
							{
								flag2 = true;
								break;
							}
						}
					}
					if (!flag2)
					{
						sqlCollection4.Add(sqlColumn2);
					}
				}
				else if (!SameColumnName(sqlColumn2, pivot.GetPivotColumn()) && !SameColumnName(sqlColumn2, pivot.GetValueColumn()))
				{
					sqlCollection4.Add(sqlColumn2);
				}
			}
		}
		// Walking backwards while inserting at index 0 puts the pass-through columns at the front
		// in their original order.
		for (int i = sqlCollection.Size() - 1; i >= 0; i--)
		{
			sqlCollection4.Add(0, sqlCollection.Get(i));
		}
		((SqlSelectStatement)sqlQueryStatement).SetColumns(sqlCollection4);
		// Same source and settings as sqlTable, with the pivot removed.
		SqlTable sqlTable3 = SqlTable.CreateBuilder(sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName()).SetAlias(text).SetJoin(sqlTable.GetJoin()).SetNestedJoin(sqlTable.GetNestedJoin()).SetQuery(sqlTable.GetQuery()).SetTableValueFunction(sqlTable.GetTableValueFunction()).SetCrossApply(sqlTable.GetCrossApply()).SetPivot(null).Build();
		// The steps below read the last select column as a SqlFormulaColumn and group by all the
		// columns before it.
		if (pivot.GetType() == PIVOTType.PIVOT)
		{
			SqlCollection<SqlColumn> sqlCollection5 = new SqlCollection<SqlColumn>();
			SqlCollection<SqlExpression> sqlCollection6 = new SqlCollection<SqlExpression>();
			// For select list [c1, c2, F] the inner select is [c1, c2, pivot, value], grouped by
			// [c2, c1, pivot].
			for (int i = sqlCollection4.Size() - 2; i >= 0; i--)
			{
				SqlColumn sqlColumn5 = sqlCollection4.Get(i);
				sqlCollection5.Add(0, sqlColumn5);
				sqlCollection6.Add(sqlColumn5);
			}
			sqlCollection6.Add(pivot.GetPivotColumn());
			sqlCollection5.Add(pivot.GetPivotColumn());
			sqlCollection5.Add(pivot.GetValueColumn());
			SqlSelectStatement sqlSelectStatement = new SqlSelectStatement(sqlQueryStatement.GetDialectProcessor());
			sqlSelectStatement.SetColumns(sqlCollection5);
			sqlSelectStatement.SetTable(sqlTable3);
			sqlSelectStatement.SetGroupByClause(sqlCollection6, false);
			sqlTable3 = SqlTable.CreateNestedQueryBuilder(sqlSelectStatement).SetAlias(text).Build();
			SqlCollection<SqlColumn> sqlCollection7 = new SqlCollection<SqlColumn>();
			SqlCollection<SqlExpression> sqlCollection8 = new SqlCollection<SqlExpression>();
			// The middle select clones [c1, c2], adds the aggregation formula and groups by the
			// same clones.
			for (int i = 0; i < sqlCollection4.Size() - 1; i++)
			{
				SqlColumn sqlColumn5 = (SqlColumn)sqlCollection4.Get(i).Clone();
				sqlCollection7.Add(sqlColumn5);
				sqlCollection8.Add(sqlColumn5);
			}
			string name = "_@@@PIVOT_AGGREGATION@@@_";
			bool flag3 = StringComparisons.EqualsIgnoreCase(pivot.GetValueColumn().GetColumnName(), AggregateFunction.CountName);
			// A COUNT value column selects the count marker name; otherwise the general
			// aggregation marker is used.
			string name2 = flag3 ? "_@@@PIVOT_COUNT_AGGREGATION@@@_" : "_@@@PIVOT_AGGREGATION@@@_";
			SqlCollection<SqlExpression> sqlCollection9 = new SqlCollection<SqlExpression>();
			string alias = pivot.GetValueColumn().GetAlias();
			sqlCollection9.Add(pivot.GetPivotColumn());
			sqlCollection9.Add(new SqlGeneralColumn(alias));
			SqlFormulaColumn func = new SqlFormulaColumn(RowBuilder.Y, sqlCollection9);
			SqlCollection<SqlExpression> aggregationParameters = new SqlCollection<SqlExpression>();
			aggregationParameters.Add(func);
			SqlFormulaColumn sqlFormulaColumn = new SqlFormulaColumn(name, name2, aggregationParameters);
			sqlCollection7.Add(sqlFormulaColumn);
			SqlSelectStatement sqlSelectStatement2 = new SqlSelectStatement(sqlQueryStatement.GetDialectProcessor());
			sqlSelectStatement2.SetColumns(sqlCollection7);
			sqlSelectStatement2.SetTable(sqlTable3);
			sqlSelectStatement2.SetGroupByClause(sqlCollection8, false);
			sqlSelectStatement2 = new AliasedSelectStatement(sqlSelectStatement2, false, AliasedSelectStatement.SelectMode.Pivot);
			sqlTable3 = SqlTable.CreateNestedQueryBuilder(sqlSelectStatement2).SetAlias(text).Build();
			// The outer formula's first parameter is pointed at the middle select's aggregation
			// alias.
			SqlCollection<SqlExpression> parameters = ((SqlFormulaColumn)sqlCollection4.Get(sqlCollection4.Size() - 1)).GetParameters();
			parameters.Set(0, new SqlGeneralColumn(name2));
		}
		((SqlSelectStatement)sqlQueryStatement).SetTable(sqlTable3);
		// The statement is changed in place and also returned wrapped.
		return new AliasedSelectStatement((SqlSelectStatement)sqlQueryStatement, false, AliasedSelectStatement.SelectMode.Pivot);
	}

	/// <summary>
	/// Keeps only the entries that are columns, in their original order.
	/// </summary>
	private SqlCollection<SqlColumn> GetColumnExpressions(SqlExpression[] array)
	{
		SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
		SqlExpression[] array2 = array;
		for (int i = 0; i < array2.Length; i++)
		{
			SqlExpression sqlExpression = array2[i];
			if (sqlExpression is SqlColumn)
			{
				sqlCollection.Add((SqlColumn)sqlExpression);
			}
		}
		return sqlCollection;
	}

	/// <summary>
	/// Collects the general columns used in an aggregate formula, recursing into nested formulas. A
	/// formula that IsAggregateName rejects raises a syntax error, nested ones included. COUNT(x)
	/// gives [x].
	/// </summary>
	private SqlCollection<SqlColumn> CollectAggregateColumns(SqlColumn sqlColumn, SqlCollection<SqlColumn> sqlCollection)
	{
		if (!(sqlColumn is SqlFormulaColumn) || !SelectRewriter.IsAggregateName(sqlColumn.GetColumnName()))
		{
			throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Incorrect column " + sqlColumn.GetColumnName() + ". Aggregate function expected."));
		}
		if (sqlCollection == null)
		{
			sqlCollection = new SqlCollection<SqlColumn>();
		}
		using (SqlCollectionEnum<SqlExpression> enumerator = ((SqlFormulaColumn)sqlColumn).GetParameters().GetEnumerator())
		{
			while (enumerator.MoveNext())
			{
				SqlExpression sqlExpression = enumerator.Current;
				if (sqlExpression is SqlGeneralColumn)
				{
					sqlCollection.Add((SqlGeneralColumn)sqlExpression);
				}
				else if (sqlExpression is SqlFormulaColumn)
				{
					sqlCollection = CollectAggregateColumns((SqlFormulaColumn)sqlExpression, sqlCollection);
				}
			}
		}
		return sqlCollection;
	}

	/// <summary>
	/// Compares column names only, ignoring case; the table and alias play no part.
	/// </summary>
	private bool SameColumnName(SqlColumn sqlColumn, SqlColumn sqlColumn2)
	{
		return StringComparisons.EqualsIgnoreCase(sqlColumn.GetColumnName(), sqlColumn2.GetColumnName());
	}

	public void SetSelectColumns(SqlCollection<SqlColumn> collection)
	{
		selectColumns = collection;
	}

	public void SetExtraTables(ItemCollection<IConditionJoin> joins)
	{
		extraTables = joins;
	}

	/// <summary>
	/// A later call for the same statement replaces the context stored for it.
	/// </summary>
	public void RegisterStatementContext(SqlQueryStatement sqlQueryStatement, ExecutionContext executionContext)
	{
		statementContexts.v(sqlQueryStatement, executionContext);
	}

	public ExecutionContext GetStatementContext(SqlQueryStatement sqlQueryStatement)
	{
		return statementContexts.v(sqlQueryStatement);
	}

	/// <summary>
	/// Returns whatever the resolver's MS gives for the join type.
	/// </summary>
	public int GetJoinMethod(JoinType joinType)
	{
		return joinResolver.MS(joinType);
	}

	/// <summary>
	/// Picks the join step for sqlTable. A table aliased in the statement source's
	/// AliasedSelectStatement gets a queued step. A nested-query table may get a MergeJoinStep on
	/// key columns of a master table found earlier in the mergeable list. Both need
	/// "DisableMergeOptimization" off, and the second also needs FF() to be false. Otherwise the
	/// result is a JoinStep, or a queued step when "emTestMergeJoining" is set.
	/// </summary>
	public IJoinResolver CreateMergeStrategy(SqlTable sqlTable, IJoinOperator joinOperator)
	{
		IJoinResolver strategy = null;
		// The select statement is read only when the statement source has both levels of query.
		SqlQueryStatement select = (context.GetStatementSource().GetQuery() != null && context.GetStatementSource().GetQuery().GetQuery() != null) ? context.GetStatementSource().GetQuery().GetQuery().GetSelect() : null;
		if (select != null)
		{
			if (select is AliasedSelectStatement && ((AliasedSelectStatement)select).ContainsAlias(sqlTable))
			{
				if (!context.GetConnection().Dj("DisableMergeOptimization", false))
				{
					strategy = new QueuedJoinStep(joinOperator);
				}
			}
			else if (!context.GetSelectOptions().FF() && !context.GetConnection().Dj("DisableMergeOptimization", false))
			{
				IStatementContext statementContext = context.GetStatementSource();
				ItemCollection<SqlTable> mergeableTables = statementContext.GetMergeableTables();
				// Only tables whose name starts with "NESTED_QUERY" are considered for a merge
				// join.
				if (mergeableTables != null && sqlTable.GetName().StartsWith("NESTED_QUERY"))
				{
					SqlTable masterTable = null;
					int masterIndex = -1;
					ItemCollection<SqlTable> precedingTables = new ItemCollection<SqlTable>();
					for (int i = 0; i < mergeableTables.GetCount(); i++)
					{
						SqlTable sqlTable3 = mergeableTables.ItemAt(i);
						precedingTables.Add(sqlTable3);
						// The table is found by reference; precedingTables then holds every
						// mergeable table up to and including it.
						if (ReferenceEquals(sqlTable, sqlTable3))
						{
							// The master candidate sits two places after the table and must have
							// metadata flagged isMaster. In [X, N, Y, M] with N the table, M is
							// the candidate.
							if (i + 2 < mergeableTables.GetCount())
							{
								SqlTable sqlTable4 = mergeableTables.ItemAt(i + 2);
								if (sqlTable4.GetMetadata() != null && sqlTable4.GetMetadata().isMaster)
								{
									masterIndex = i;
									masterTable = sqlTable4;
								}
							}
							break;
						}
					}
					if (masterTable != null)
					{
						// An earlier table with the master's name, such as X in that example, must
						// exist; only the first such table is used.
						for (int i = 0; i < masterIndex; i++)
						{
							SqlTable sqlTable5 = mergeableTables.ItemAt(i);
							if (StringComparisons.EqualsIgnoreCase(masterTable.GetName(), sqlTable5.GetName()))
							{
								// Every key column of the master must match at least one candidate
								// by table name and alias. If even one finds no match, the key
								// list is cleared and no merge step is made.
								ItemCollection<IJoinCondition> candidates = joinResolver.L(precedingTables);
								ItemCollection<SqlColumn> keyColumns = statementContext.GetMergeableColumns(masterTable.GetName());
								if (candidates != null && keyColumns != null)
								{
									ItemCollection<IJoinCondition> mergeKeys = new ItemCollection<IJoinCondition>();
									ItemEnumerator<SqlColumn> enumerator2 = keyColumns.GetItemEnumerator();
									try
									{
										while (enumerator2.MoveNext())
										{
											SqlColumn sqlColumn = enumerator2.get_Current();
											bool found = false;
											ItemEnumerator<IJoinCondition> enumerator3 = candidates.GetItemEnumerator();
											try
											{
												while (enumerator3.MoveNext())
												{
													IJoinCondition condition = enumerator3.get_Current();
													if (StringComparisons.EqualsIgnoreCase(sqlColumn.GetTableName(), condition.iF().GetName()) && StringComparisons.EqualsIgnoreCase(sqlColumn.GetAlias(), condition.iZ()))
													{
														found = true;
														mergeKeys.Add(condition);
													}
												}
											}
											finally
											{
												IDisposable disposable = enumerator3 as IDisposable;
												if (disposable != null)
												{
													disposable.Dispose();
												}
											}
											if (!found)
											{
												mergeKeys.Clear();
												break;
											}
										}
									}
									finally
									{
										IDisposable disposable = enumerator2 as IDisposable;
										if (disposable != null)
										{
											disposable.Dispose();
										}
									}
									// When keys remain, the master's full name is stored under
									// "TableWithNativeOrderForSlicingKeys" in the statement
									// source.
									if (mergeKeys.GetCount() > 0)
									{
										strategy = new MergeJoinStep(mergeKeys, joinOperator);
										context.GetStatementSource().SetContextVariable("TableWithNativeOrderForSlicingKeys", masterTable.GetFullName());
									}
								}
								break;
							}
						}
					}
				}
			}
		}
		if (strategy == null)
		{
			string connectionProperty = context.GetConnection().GetConnectionProperty("emTestMergeJoining");
			// A non-empty "emTestMergeJoining" connection property chooses a queued step;
			// otherwise a plain JoinStep is used.
			strategy = ((connectionProperty == null || connectionProperty.Length <= 0) ? ((IJoinResolver)new JoinStep(joinOperator)) : ((IJoinResolver)new QueuedJoinStep(joinOperator)));
		}
		return strategy;
	}

	/// <summary>
	/// Orders nodes by ascending GetMaxRank: ranks 1 and 3 compare as -2, so rank 1 comes first.
	/// </summary>
	public sealed class DepthComparer : IComparer<IExpressionBase>
	{
		public int Compare(IExpressionBase v1, IExpressionBase v2)
		{
			return v1.GetMaxRank() - v2.GetMaxRank();
		}
	}

	/// <summary>
	/// Holds the parsed statements from BuildTableQuery together with the rewrite flag and the
	/// limit value passed by its caller.
	/// </summary>
	private sealed class ParsedQuery : IParserSet
	{
		private SqlParser[] parsers;
		private bool requiresRewrite;
		private int rowLimit;

		public ParsedQuery(SqlParser[] sqlParsers, bool v1, int v2)
		{
			parsers = sqlParsers;
			requiresRewrite = v1;
			rowLimit = v2;
		}

		public SqlParser[] GetParsers()
		{
			return parsers;
		}

		public bool GetRequiresRewrite()
		{
			return requiresRewrite;
		}

		public int GetRowLimit()
		{
			return rowLimit;
		}
	}
}
}
