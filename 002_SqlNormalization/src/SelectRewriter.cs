/*
 * Turns a parsed SELECT statement into a tree of operand nodes, binds every column reference to a
 * source table, and checks grouping rules before handing the columns to a query planner. GetTables
 * runs the main pipeline in a fixed order: join chain, select list, WHERE plus time-slice bounds,
 * GROUP BY/ORDER BY, HAVING, limit and offset, cross-apply subqueries, then nested join
 * conditions. Each resolved column is registered in the shared columnMap, and
 * needsSeparateOrdering is updated along the way. ApplyAt then merges this map with an inner
 * rewriter's map, validates GROUP BY/ORDER BY/HAVING use, and passes the flattened columns and the
 * ordering flag to the planner. Subqueries are handled by running a fresh SelectRewriter with its
 * own QueryPlanner, which finds the outer columns they reference.
 */
using System;
using System.Collections.Generic;

using System.Data.SqlTypes;

using System.Data.CData.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Rewriter for one SQL statement node. Its per-statement state is the column map, the
	/// separate-ordering flag and the data accessor that is handed to every subquery node it
	/// creates.
	/// </summary>
	internal class SelectRewriter : StatementNode<IQueryContext>
	{
		/// <summary>
		/// Children set up by the base constructor are cleared at once. The accessor is kept only
		/// so that the subquery and cursor nodes built later can receive it.
		/// </summary>
		internal SelectRewriter(IQueryContext provider, IDataAccessor iunaryData, SqlStatement statement, StatementNode<IQueryContext> parent) : base(provider, statement, parent)
		{
			this.ClearChildren();
			
			this.dataAccessor = iunaryData;
		}
		
		/// <summary>
		/// Upper-cases the input before the lookup, and the set is filled with upper-cased names,
		/// so "sum" and "SUM" both match. Null gives false.
		/// </summary>
		public static bool IsAggregateName(String f)
		{
			return (f != null) && AggregateNames.Contains(f.ToUpper());
		}
		
		/// <summary>
		/// Names such as SUM are in both sets. Names in this set but not in AggregateNames are the
		/// ones that BuildColumnNode rejects without an OVER clause.
		/// </summary>
		public static bool IsWindowFunctionName(String f)
		{
			return (f != null) && WindowFunctionNames.Contains(f.ToUpper());
		}
		
		/// <summary>
		/// Matches the formula name case-insensitively against the two time-window function names
		/// only.
		/// </summary>
		public static bool IsTimeWindowColumn(SqlFormulaColumn c)
		{
			string f = c.GetColumnName();
			return StringComparisons.EqualsIgnoreCase(f, "TumblingWindow") || StringComparisons.EqualsIgnoreCase(f, "HoppingWindow");
		}
		
		/// <summary>
		/// True only for a table-valued function table whose name is NativeQuery, compared
		/// case-insensitively.
		/// </summary>
		public static bool IsNativeQueryTable(SqlTable c)
		{
			return c.IsFunctionValueTable() && StringComparisons.EqualsIgnoreCase(c.GetName(), "NativeQuery");
		}
		
		/// <summary>
		/// Store of registered column nodes, grouped under case-insensitive "table alias.alias
		/// prefix" keys. Each key holds an ExpressionList whose nodes carry a rank from
		/// ComputeRank. A regrouped view by table full name is cached in flattened.
		/// </summary>
		public sealed class ColumnMap : OrderedStoreBase<string, ExpressionList>
		{
			public ColumnMap() : base(new CaseInsensitiveComparer()) { }
			
			/// <summary>
			/// Nodes that are complete, partitioned or carry order specs always get int.MaxValue.
			/// Otherwise a non-negative hint is used as given. For a negative hint, nextRank grows
			/// by 10000 from its start of -1, so the first automatic rank is 9999, the next 19999,
			/// and so on.
			/// </summary>
			private int ComputeRank(int a, IOperand n)
			{
				int r;
				
				if ((n != null) && (n.IsComplete() || n.IsPartitioned() || n.HasOrderSpecs()))
				{
					r = int.MaxValue;
				}
				else
				if (a >= 0)
				{
					r = a;
				}
				else
				{
					nextRank += 10000;
					r = nextRank;
				}
				
				return r;
			}
			
			/// <summary>
			/// The arguments are swapped: AddColumn passes (prefix, alias), so alias "t" and prefix
			/// "id" give the key "t.id".
			/// </summary>
			private String MakeKey(string a, string b)
			{
				return (b + "." + a);
			}
			
			/// <summary>
			/// Looks up or creates the list for the node's key, then adds the node with the
			/// caller's first value and a rank computed from the hint f (-1 means automatic).
			/// </summary>
			public void AddColumn(int a, int f, IJoinCondition n)
			{
				string h = MakeKey(n.GetAliasPrefix(), n.GetTableAlias());
				
				ExpressionList r;
				
				if (ContainsKey(h))
				{
					r = NN(h);
				}
				else
				{
					r = new ExpressionList();
					
					oX(h, r);
				}
				
				r.AddNode(a, ComputeRank(f, n), n);
			}
			
			/// <summary>
			/// Works on the list returned by n.Eo() and asserts that it is set. A key whose list
			/// becomes empty is removed entirely. The flattened cache is dropped so that the next
			/// GetFlattenedColumns call rebuilds it.
			/// </summary>
			public void RemoveColumn(IJoinCondition n)
			{
				ExpressionList a = n.Eo();
				
				string h = MakeKey(n.GetAliasPrefix(), n.GetTableAlias());
				
				Assertions.Assert((a != null), "Associated node is not assigned");
				
				a.GetNodes().Remove(n);
				
				if (a.GetNodes().GetCount() == 0)
				{
					Remove(h);
				}
				
				flattened = null;
			}
			
			/// <summary>
			/// Regroups every node of every list by the full name of its SqlTable, creating one
			/// ColumnGroup per distinct name in first-seen order. The result is cached until
			/// RemoveColumn clears it.
			/// </summary>
			public OrderedStoreBase<string, IPageState> GetFlattenedColumns()
			{
				OrderedStoreBase<string, IPageState> r;
				
				if (flattened != null)
				{
					r = flattened;
				}
				else
				{
					r = new OrderedStoreBase<string, IPageState>(new CaseInsensitiveComparer());
					
					foreach (ExpressionList o in Values)
					{
						foreach (IJoinCondition n in o.GetNodes())
						{
							string h = n.iF().GetFullName();
							
							IPageState f;
							
							if (r.ContainsKey(h))
							{
								f = r.NN(h);
							}
							else
							{
								f = new ColumnGroup();
								
								r.oX(h, f);
							}
							
							f.Cp(n);
						}
					}
					
					flattened = r;
				}
				
				return r;
			}
			
			/// <summary>
			/// Cache for GetFlattenedColumns. Null means it must be rebuilt.
			/// </summary>
			private OrderedStoreBase<string, IPageState> flattened = null;
			
			/// <summary>
			/// Last automatic rank handed out. It starts at -1 so that the first automatic rank is
			/// 9999.
			/// </summary>
			private int nextRank = -1;
		}
		
		/// <summary>
		/// Always throws a syntax error. The " for 'name'" suffix is added only when a table is
		/// given and its full name is not null.
		/// </summary>
		public static void ThrowAmbiguousColumn(string E, SqlTable A)
		{
			throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Ambiguous column name '" + E + "' " + ((A == null) || (A.GetFullName() == null) ? ("") : (" for '" + A.GetFullName() + "'"))));
		}
		
		/// <summary>
		/// Follows Mk() from the node until it returns null and names that last expression's XZ()
		/// text in the error.
		/// </summary>
		private static void ThrowWildcardNotAllowed(IJoinCondition x)
		{
			IExpressionBase p = (x == null) ? (null) : (x.Mk());
			
			if (p != null)
			{
				while (p.Mk() != null)
				{
					p = p.Mk();
				}
			}
			
			throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "* cannot be put into clause " + p.XZ()));
		}
		
		/// <summary>
		/// Uses ".." as the name when no node is given. When the node has an Mk() chain, the
		/// outermost expression's XZ() text is appended. F, which may be null, is passed to Refine
		/// as the cause.
		/// </summary>
		private static void ThrowUnknownColumn(IJoinCondition B, Exception F)
		{
			string E = (B == null) ? ("..") : (B.iZ());
			
			IExpressionBase n = (B == null) ? (null) : (B.Mk());
			
			if (n != null)
			{
				while (n.Mk() != null)
				{
					n = n.Mk();
				}
				
				throw DriverErrors.Refine(F, new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Unknown column name '" + E + "'in " + n.XZ()));
			}
			else
			{
				throw DriverErrors.Refine(F, new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Unknown column name '" + E + "'"));
			}
		}
		
		/// <summary>
		/// Two message shapes are produced. With an empty F, z is reported as the offending column
		/// or expression. Otherwise F is reported as the invalid expression and z as the part of it
		/// that is neither aggregated nor grouped. j names the clause, for example "HAVING".
		/// </summary>
		private static void ThrowNotInGroupBy(string z, string F, string j)
		{
			SqlTextBuilder B = new SqlTextBuilder();
			
			if (F.Length == 0)
			{
				B.Append("Column or expression '").Append(z);
				
				B.Append("' is invalid in the ").Append(j).Append(" clause because it");
			}
			else
			{
				B.Append("Expression '").Append(F);
				
				B.Append("' is invalid in the ").Append(j).Append(" clause because ");
				
				B.Append("column or expression '").Append(z);
				
				B.Append("'");
			}
			
			B.Append(" is not contained in either an aggregate function or the GROUP BY clause.");
			
			throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, B.ToString()));
		}
		
		/// <summary>
		/// Merges this rewriter's map j into an inner rewriter's map H, and does nothing when there
		/// is no inner map. H's nodes are first copied into a separate collection because the loop
		/// below removes from H and adds to it.
		/// </summary>
		private void MergeColumnMaps(SelectRewriter.ColumnMap H, SelectRewriter.ColumnMap j, int R)
		{
			if (H == null)
			{
				return;
			}
			
			ItemCollection<IJoinCondition> t = new ItemCollection<IJoinCondition>();
			
			foreach (ExpressionList l in H.Values)
			{
				foreach (IJoinCondition U in l.GetNodes())
				{
					t.Add(U);
				}
			}
			
			foreach (IJoinCondition F in t)
			{
				string z = F.iZ();
				
				String N = F.iF().GetName();
				
				// A "*" node is replaced by one node per list of j: the first node in each list
				// that is not complete, given consecutive ranks starting at the wildcard's
				// GetMaxRank. For example, max rank 5 and three lists give ranks 5, 6 and 7. A
				// list where HasMultipleOpen holds is reported as ambiguous.
				if (z.Equals("*"))
				{
					int e = F.GetMaxRank();
					
					foreach (ExpressionList d in j.Values)
					{
						if (d.HasMultipleOpen())
						{
							SelectRewriter.ThrowAmbiguousColumn(F.iZ(), F.iF());
						}
						
						H.RemoveColumn(F);
						
						foreach (IJoinCondition n in d.GetNodes())
						{
							if (n.IsComplete())
							{
								continue;
							}
							
							H.AddColumn(n.Eg(), e++, n);
							
							break;
						}
					}
					
					continue;
				}
				
				// Named columns are looked up as "table name.column" in j, and every incomplete
				// node found there is passed to F.Ni. A key with several open nodes is ambiguous.
				string u = N + "." + z;
				
				if (j.ContainsKey(u))
				{
					ExpressionList p = j.NN(u);
					
					if (p.HasMultipleOpen())
					{
						SelectRewriter.ThrowAmbiguousColumn(F.iZ(), F.iF());
					}
					
					foreach (IJoinCondition g in p.GetNodes())
					{
						if (g.IsComplete())
						{
							continue;
						}
						
						F.Ni(g);
					}
				}
			}
			
			// Complete nodes of j are always carried into H with automatic ranking.
			foreach (ExpressionList m in j.Values)
			{
				foreach (IJoinCondition c in m.GetNodes())
				{
					if (!c.IsComplete())
					{
						continue;
					}
					
					H.AddColumn(c.Eg(), -1, c);
				}
			}
		}
		
		/// <summary>
		/// The table must already be resolved. The rank is automatic, and the current depth is
		/// passed as the node's first value.
		/// </summary>
		private void RegisterColumn(IJoinCondition n)
		{
			Assertions.Assert(n.iF() != null);
			
			columnMap.AddColumn(CountDepth(), -1, n);
		}
		
		/// <summary>
		/// Binds a column node to a source table and registers it. With no candidate tables the
		/// column is unknown. With one table, or when n.Ma() holds, the first table is used. With
		/// several tables, a name that StringSlicer.O matches against "*" is copied once per
		/// flattened source table and each copy is registered, but the original node is not
		/// registered. Any other name falls back to the primary table and is reported as ambiguous
		/// if there is none.
		/// </summary>
		protected void ResolveColumnTable(IJoinCondition n, ItemCollection<SqlTable> m)
		{
			Assertions.Assert(n != null);
			
			Assertions.Assert(n.IsConstant() || !StringComparisons.IsBlank(n.iZ()));
			
			SqlTable t = n.iF();
			
			if (t == null)
			{
				string y = n.iZ();
				
				if (m.GetCount() == 0)
				{
					ThrowUnknownColumn(n, (Exception)(null));
				}
				
				if ((m.GetCount() > 1) && !n.Ma())
				{
					if (StringSlicer.O(y, "*"))
					{
						foreach (SqlTable N in m)
						{
							ItemCollection<SqlTable> x = FlattenTableSources(N);
							
							foreach (SqlTable F in x)
							{
								IJoinCondition E = n.Eq();
								
								E.NT(F);
								
								RegisterColumn(E);
							}
						}
						
						return;
					}
					else
					{
						t = GetNode().GetPrimaryTable();
						
						if (t == null)
						{
							ThrowAmbiguousColumn(y, (SqlTable)(null));
						}
						else
						{
							n.NT(t);
						}
					}
				}
				else
				{
					t = m.ItemAt(0);
					
					n.NT(t);
				}
			}
			
			RegisterColumn(n);
		}
		
		/// <summary>
		/// Recurses down the join chain first and then inserts at index 0, which keeps join order.
		/// For A JOIN B JOIN C, C is inserted, then B in front of it, then A, giving [A, B, C]. A
		/// table with its own nested join is replaced by that nested join's tables.
		/// </summary>
		private static void CollectNestedTables(ItemCollection<SqlTable> Z, SqlTable a)
		{
			if (a.HasJoin())
			{
				CollectNestedTables(Z, a.GetJoin().GetTable());
			}
			
			SqlTable p = a.GetNestedJoin();
			
			if (p == null)
			{
				Z.InsertAt(0, a);
			}
			else
			{
				CollectNestedTables(Z, p);
			}
		}
		
		/// <summary>
		/// Lists the nested join's tables, or the table itself, followed by the pseudo tables of
		/// its cross-apply chain in chain order.
		/// </summary>
		public static ItemCollection<SqlTable> FlattenTableSources(SqlTable z)
		{
			ItemCollection<SqlTable> X = new ItemCollection<SqlTable>();
			
			if (z.GetNestedJoin() != null)
			{
				CollectNestedTables(X, z.GetNestedJoin());
			}
			else
			{
				X.Add(z);
			}
			
			SqlCrossApply r = z.GetCrossApply();
			
			while (r != null)
			{
				X.Add(r.GetPseudoTable());
				
				r = r.GetCrossApply();
			}
			
			return X;
		}
		
		/// <summary>
		/// Builds the operand node for one column-like expression. The node's kind is chosen by
		/// column type, then by formula name, and its arguments are built recursively with the new
		/// node as their parent.
		/// </summary>
		private IOperand BuildColumnNode(SqlColumn izr, IExpressionBase Mj, bool amW, ItemCollection<SqlTable> ITh)
		{
			if (izr is SqlConstantColumn)
			{
				return new ConstantColumnNode((SqlConstantColumn)(izr), Mj, izr.GetAlias());
			}
			
			if (izr is SqlDistinctFromColumn)
			{
				return BuildDistinctFromNode(izr, Mj, ITh);
			}
			
			if (izr is SqlFormulaColumn)
			{
				SqlFormulaColumn s = (SqlFormulaColumn)(izr);
				
				IOperand n = null;
				
				string Er = s.GetColumnName();
				
				if (Er != null)
				{
					Er = Er.ToUpper();
				}
				
				bool Ty = false;
				
				// An aggregate or window call whose parent allows distinct is rejected as a nested
				// aggregate.
				if (IsAggregateName(Er) || IsWindowFunctionName(Er))
				{
					if ((Mj != null) && Mj.AllowsDistinct())
					{
						throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Cannot perform an aggregate function on an expression containing an aggregate"));
					}
					
					SqlOverClause j = s.GetOverClause();
					
					// With OVER, the name must be a window function. Its parent must be absent, or
					// have order specs and be neither partitioned, distinct-allowing nor optional.
					if (j != null)
					{
						if (!IsWindowFunctionName(Er))
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Window function '" + Er + "' is not supported."));
						}
						else
						if ((Mj != null) && !(Mj.HasOrderSpecs() && !Mj.IsPartitioned() && !Mj.AllowsDistinct() && !Mj.IsOptional()))
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Function with the OVER window is valid only in the SELECT list or in the ORDER BY clause."));
						}
						
						n = new WindowFormulaColumn(s, j.GetFrameClause(), Mj);
					}
					else
					if (IsWindowFunctionName(Er) && !IsAggregateName(Er))
					{
						throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Window function '" + Er + "' requires OVER clause."));
					}
					else
					if (Er.StartsWith("_@@@PIVOT_AGGREGATION@@@_"))
					{
						n = new KeyValueColumn(s, Mj);
					}
					else
					{
						n = new FunctionContext(s, Mj);
					}
				}
				else
				if (StringComparisons.EqualsIgnoreCase(Er, "_@@@UNPIVOT@@@_"))
				{
					n = new UnpivotFormulaColumn(s, Mj);
				}
				else
				if (StringComparisons.EqualsIgnoreCase(Er, "_@@@PIVOT@@@_"))
				{
					n = new PivotColumn(s, Mj);
				}
				else
				if (StringComparisons.EqualsIgnoreCase(Er, "DISTINCT"))
				{
					n = new DistinctFilter(s, Mj);
				}
				else
				if (StringComparisons.EqualsIgnoreCase(Er, RowBuilder.Y))
				{
					n = new RowBuilder(Er, Mj, GetNode());
				}
				else
				if (StringComparisons.EqualsIgnoreCase(Er, CrossApplyRowSource.TableValueTag))
				{
					n = new CrossApplyRowSource(Er, Mj, GetNode());
				}
				else
				{
					// Any other function is resolved through the connection's resolver. The
					// assertion expects a result for every name.
					ConnectionBase aoN = GetNode().GetConnection();
					
					IFunctionResolver apu = aoN.GetFunctionResolver(GetStatement());
					
					IFunction agw = apu.ResolveFunction(s, false);
					
					Assertions.Assert(!(agw == null));
					
					// For a server-side function, the parameters are built only to collect the
					// table aliases they use. If they use exactly one alias, or none while there
					// is exactly one source table, and the resolver accepts that table, a
					// FormulaColumnNode bound to it is returned.
					if ((agw != null) && agw.IsServerSideFunction())
					{
						KeyedMap<string, SqlTable> aoC = new KeyedMap<string, SqlTable>();
						
						foreach (SqlExpression apA in s.GetParameters())
						{
							IOperand apW = BuildExpressionNode(apA, s.GetAlias(), null, null, amW, ITh);
							
							CollectTableAliases(apW, aoC);
						}
						
						SqlTable aqa = null;
						
						if (aoC.S() == 1)
						{
							foreach (SqlTable aqh in aoC.H())
							{
								aqa = aqh;
								
								break;
							}
							
							if (apu.IsServerSideFunction(aqa, s, false))
							{
								return new FormulaColumnNode(s, Mj, aqa);
							}
						}
						
						int aqx = ITh.GetCount();
						
						if ((aoC.S() == 0) && (aqx == 1))
						{
							aqa = ITh.ItemAt(0);
							
							if (apu.IsServerSideFunction(aqa, s, false))
							{
								return new FormulaColumnNode(s, Mj, aqa);
							}
						}
						
						// Otherwise a one-argument lookup by name must succeed and accept the
						// actual argument count. Lookup exceptions count as not found. When it
						// passes, n is still null and a plain formula column is built below.
						IFunction apT = null;
						
						try
						{
							apT = apu.Lookup(Er, 1, null);
						}
						catch (Exception)
						{
						}
						
						int aqb = s.GetParameters().Size();
						
						if ((apT == null) || (apT.GetMinArgs() > aqb) || (apT.GetMaxArgs() < aqb))
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Statement clause with server-side function is not supported: " + SqlBuilder.CreateBuilder().BuildExpr(s)));
						}
					}
					else
					if (IsTimeWindowColumn(s))
					{
						n = WindowFunctionBase.CreateWindow(s, Mj);
						
						s = ((WindowFunctionBase)(n)).GetFormulaColumn();
					}
					
					if ((n == null) && IsTimeWindowColumn(s))
					{
						n = WindowFunctionBase.CreateWindow(s, Mj);
						
						s = ((WindowFunctionBase)(n)).GetFormulaColumn();
					}
					else
					if (n == null)
					{
						n = FormulaColumn.CreateColumn(s, aoN, Mj);
					}
				}
				
				// Ty is never set to true here, so every argument is built with n as its parent
				// and then bound into n.
				foreach (SqlExpression apQ in s.GetParameters())
				{
					IOperand apI = BuildExpressionNode(apQ, null, Ty ? (null) : (n), null, amW, ITh);
					
					n.BindArguments(null, apI);
				}
				
				// OVER handling applies only when the node is an IQueryNode. It can overwrite
				// needsSeparateOrdering.
				if ((s.GetOverClause() != null) && (n is IQueryNode))
				{
					ApplyOverClause(s.GetOverClause(), (IQueryNode)(n), ITh);
				}
				
				return n;
			}
			
			SqlExpression aro = izr.GetExpr();
			
			if (aro != null)
			{
				return BuildExpressionNode(aro, izr.GetAlias(), Mj, null, amW, ITh);
			}
			
			// A wildcard over a table whose alias starts with the NESTED_QUERY_mq1234567890 prefix
			// becomes an ExpandedColumn with rank 0. Every other general column becomes a
			// StringAppender bound to its table.
			if (izr is SqlGeneralColumn)
			{
				IOperand node;
				
				if ((izr is SqlWildcardColumn) && (izr.GetTable() != null) && (izr.GetTable().GetAlias() != null) && izr.GetTable().GetAlias().StartsWith("NESTED_QUERY_mq1234567890"))
				{
					node = new ExpandedColumn(0, izr.GetColumnName(), izr.GetTable());
				}
				else
				{
					node = new StringAppender(izr, Mj, izr.GetTable());
				}
				
				return node;
			}
			
			throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Not supported clause: " + izr.GetColumnName()));
		}
		
		/// <summary>
		/// Builds a formula column, then a criteria comparing the left and right operands, using
		/// ARRAY_SLICE for IS NOT DISTINCT and ARRAY_ELEMENT otherwise. That criteria is built as a
		/// condition node and bound as the column's argument.
		/// </summary>
		private IOperand BuildDistinctFromNode(SqlColumn z, IExpressionBase Y, ItemCollection<SqlTable> O)
		{
			SqlDistinctFromColumn P = (SqlDistinctFromColumn)(z);
			
			ConnectionBase s = GetNode().GetConnection();
			
			IOperand U = FormulaColumn.CreateColumn(z, s, Y);
			
			SqlCriteria t = new SqlCriteria(P.GetLeft(), (P.IsNotDistinct()) ? (ComparisonType.ARRAY_SLICE) : (ComparisonType.ARRAY_ELEMENT), P.GetRight());
			
			CriteriaCondition N = (CriteriaCondition)(BuildConditionNode(t, null, U, null, false, O));
			
			U.BindArguments(null, N);
			
			return U;
		}
		
		/// <summary>
		/// When the node does not require a full partition and the ORDER BY mirrors the PARTITION
		/// BY item for item, the order is dropped. Mirroring means the same count, every item
		/// ascending, and plain columns with equal column and table names. For example, PARTITION
		/// BY t.a ORDER BY t.a ASC keeps no order.
		/// </summary>
		private void ApplyOverClause(SqlOverClause V, IQueryNode m, ItemCollection<SqlTable> P)
		{
			SqlCollection<SqlExpression> h = V.GetPartitionClause();
			
			SqlCollection<SqlOrderSpec> O = V.GetOrderClause();
			
			if ((!m.RequiresFullPartition()) && (O != null) && (O.Size() > 0) && (h != null) && (h.Size() == O.Size()))
			{
				bool d = true;
				
				for (int t = 0; t < O.Size(); t++)
				{
					SqlOrderSpec E = O.Get(t);
					
					if (E.GetOrder() != SortOrder.Asc)
					{
						d = false;
						break;
					}
					
					SqlExpression A = h.Get(t);
					
					SqlExpression r = E.GetExpr();
					
					if (!(A is SqlColumn) || !(r is SqlColumn))
					{
						d = false;
						break;
					}
					
					SqlColumn n = (SqlColumn)(A);
					
					SqlColumn I = (SqlColumn)(r);
					
					if (!StringComparisons.EqualsIgnoreCase(n.GetColumnName(), I.GetColumnName()))
					{
						d = false;
						break;
					}
					
					if (!StringComparisons.EqualsIgnoreCase(n.GetTableName(), I.GetTableName()))
					{
						d = false;
						break;
					}
				}
				
				if (d)
				{
					O = null;
				}
			}
			
			// Otherwise the partition expressions are inserted ascending in front of the existing
			// order, keeping their sequence: PARTITION BY a, b ORDER BY c becomes a, b, c. This
			// changes the collection returned by GetOrderClause.
			if ((O != null) && (O.Size() > 0) && (h != null))
			{
				for (int x = h.Size() - 1; x >= 0; x--)
				{
					SqlExpression e = h.Get(x);
					
					O.Add(0, new SqlOrderSpec(e, SortOrder.Asc, 1 == 1, 1 == 1));
				}
			}
			
			// The flag starts as true here, so needsSeparateOrdering ends false only when both
			// lists are empty.
			needsSeparateOrdering = BuildOrdering(h, O, P, null, m, 1 == 1);
		}
		
		/// <summary>
		/// Walks the whole node tree and records each join-condition node's table in A under its
		/// upper-cased alias, skipping aliases that StringSlicer.O matches against ColumnKey.L.
		/// </summary>
		private void CollectTableAliases(IExpressionBase e, KeyedMap<string, SqlTable> A)
		{
			if (e.GetChildRows() != null)
			{
				foreach (IOperand M in e.GetChildRows())
				{
					CollectTableAliases(M, A);
				}
			}
			
			if (e is IJoinCondition)
			{
				SqlTable x = ((IJoinCondition)(e)).iF();
				
				if (x != null)
				{
					String L = x.GetAlias();
					
					if ((L != null) && !StringSlicer.O(L, ColumnKey.L))
					{
						A.v(L.ToUpper(), x);
					}
				}
			}
		}
		
		/// <summary>
		/// Builds a condition node of the matching kind and its operands, each operand parented to
		/// the new condition.
		/// </summary>
		private IOperand BuildConditionNode(SqlConditionNode z, string W, IExpressionBase X, SqlJoin Y, bool r, ItemCollection<SqlTable> e)
		{
			if (z is SqlCondition)
			{
				ConditionBuilder Z = new ConditionBuilder((SqlCondition)(z), X, Y, r);
				
				Z.H(BuildExpressionNode(((SqlCondition)(z)).GetLeft(), null, Z, null, r, e));
				
				Z.n(BuildExpressionNode(((SqlCondition)(z)).GetRight(), null, Z, null, r, e));
				
				return Z;
			}
			
			if (z is SqlCriteria)
			{
				CriteriaCondition N = new CriteriaCondition((SqlCriteria)(z), X, Y, r);
				
				SqlExpression J = ((SqlCriteria)(z)).GetLeft();
				
				SqlExpression n = ((SqlCriteria)(z)).GetRight();
				
				// A criteria with only one side gets a boolean true literal for the missing side.
				// If both sides are null, BuildExpressionNode later turns each into a NULL value.
				if ((J == null) && (n != null))
				{
					J = new SqlValueExpression(SqlValueType.BOOLEAN, "true");
				}
				
				if ((n == null) && (J != null))
				{
					n = new SqlValueExpression(SqlValueType.BOOLEAN, "true");
				}
				
				IOperand Z = BuildExpressionNode(J, null, N, null, r, e);
				
				IOperand I = BuildExpressionNode(n, null, N, null, r, e);
				
				N.H(Z);
				
				N.n(I);
				
				return N;
			}
			
			if (z is SqlConditionNot)
			{
				NegatedCondition c = new NegatedCondition((SqlConditionNot)(z), X, Y, r);
				
				c.BindArguments(null, BuildExpressionNode(((SqlConditionNot)(z)).GetCondition(), null, c, Y, r, e));
				
				return c;
			}
			
			// EXISTS becomes a CorrelatedSubQuery that carries the outer columns the subquery
			// references.
			if (z is SqlConditionExists)
			{
				SqlQueryStatement K = ((SqlConditionExists)(z)).GetSubQuery();
				
				ItemCollection<ContextItem> g = CollectCorrelatedColumns(K, e);
				
				SqlSubQueryExpression m = new SqlSubQueryExpression(K);
				
				return new CorrelatedSubQuery(g, m, W, X, r, dataAccessor, GetNode());
			}
			
			throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Expression is not supported by condition clause: " + z.ToString()));
		}
		
		/// <summary>
		/// Runs a separate SelectRewriter over the subquery with its own QueryPlanner. It then
		/// gathers, for each outer table, the planner's columns under that table's alias. An outer
		/// table is skipped when the subquery's join chain has a table with the same alias
		/// (compared in lower case) and the same table name.
		/// </summary>
		private ItemCollection<ContextItem> CollectCorrelatedColumns(SqlQueryStatement N, ItemCollection<SqlTable> aq)
		{
			SelectRewriter _ = new SelectRewriter(GetNode(), dataAccessor, N, null);
			
			IQueryPlanner AD = new QueryPlanner(GetNode());
			
			_.Apply(AD);
			
			KeyedMap<string, SqlTable> Af = new KeyedMap<string, SqlTable>();
			
			for (SqlTable Be = N.GetTable(); Be != null; Be = (Be.GetJoin() == null) ? (null) : (Be.GetJoin().GetTable()))
			{
				if (!StringComparisons.IsBlank(Be.GetAlias()))
				{
					Af.v(Be.GetAlias().ToLower(), Be);
				}
			}
			
			ItemCollection<ContextItem> Ba = new ItemCollection<ContextItem>();
			
			foreach (SqlTable I in aq)
			{
				string O = I.GetAlias();
				
				if (!StringComparisons.IsBlank(O))
				{
					O = O.ToLower();
				}
				
				if (Af.ContainsKey(O))
				{
					SqlTable l = Af.v(O);
					
					if (StringComparisons.EqualsIgnoreCase(I.GetName(), l.GetName()))
					{
						continue;
					}
				}
				
				ItemCollection<IJoinCondition> p = AD.GetColumnsForAlias(I.GetAlias());
				
				foreach (IJoinCondition S in p)
				{
					Ba.Add(new ContextItem(S));
				}
			}
			
			return Ba;
		}
		
		/// <summary>
		/// A SELECT with no FROM gets a "#dummy" table. Both sides of a UNION are handled
		/// recursively.
		/// </summary>
		private void EnsureTable(SqlQueryStatement p)
		{
			if (p is SqlSelectStatement)
			{
				if (p.GetTable() == null)
				{
					p.SetTable(SqlTable.CreateBuilder("#dummy").Build());
				}
			}
			else
			if (p is SqlSelectUnionStatement)
			{
				EnsureTable(((SqlSelectUnionStatement)(p)).GetLeft());
				
				EnsureTable(((SqlSelectUnionStatement)(p)).GetRight());
			}
		}
		
		/// <summary>
		/// Dispatches on expression type, and a null expression becomes a NULL value. Literals are
		/// rewritten as string values.
		/// </summary>
		private IOperand BuildExpressionNode(SqlExpression s, string m, IExpressionBase l, SqlJoin u, bool b, ItemCollection<SqlTable> r)
		{
			if (s == null)
			{
				s = new SqlValueExpression(SqlValue.GetNullValueInstance());
			}
			
			if (s is SqlColumn)
			{
				return BuildColumnNode((SqlColumn)(s), l, b, r);
			}
			
			if (s is SqlConditionNode)
			{
				return BuildConditionNode((SqlConditionNode)(s), m, l, u, b, r);
			}
			
			if (s is SqlLiteralExpression)
			{
				SqlValueExpression n = new SqlValueExpression(SqlValueType.STRING, ((SqlLiteralExpression)(s)).GetLiteralValue());
				
				return new DerivedTableBase(n, l, m);
			}
			
			if (s is SqlValueExpression)
			{
				return new DerivedTableBase((SqlValueExpression)(s), l, m);
			}
			
			if (s is SqlOperationExpression)
			{
				return BuildOperationNode((SqlOperationExpression)(s), m, l, b, r);
			}
			
			if (s is SqlSubQueryExpression)
			{
				SqlQueryStatement J = ((SqlSubQueryExpression)(s)).GetQuery();
				
				// In a subquery comparison, the subquery becomes a cursor: a SubQueryCursor for
				// one select column, or a MultiColumnSubQueryCursor given the column count.
				if ((J is SqlSelectStatement) || (J is SqlSelectUnionStatement))
				{
					EnsureTable(J);
					
					bool a = (l != null) && (l is CriteriaCondition) && ((CriteriaCondition)(l)).IsSubqueryComparison();
					
					if (a)
					{
						IDataStatement Z = GetNode().GetStatementSource();
						
						SubQueryCursor.SliceContext o = new SubQueryCursor.SliceContext(Z, r);
						
						int h = J.GetColumns().Size();
						
						return (h == 1) ? ((IOperand)(new SubQueryCursor((SqlSubQueryExpression)(s), m, (CriteriaCondition)(l), b, dataAccessor, GetNode(), o))) : (new MultiColumnSubQueryCursor((SqlSubQueryExpression)(s), m, (CriteriaCondition)(l), b, dataAccessor, GetNode(), o, h));
					}
					
					// A subquery that references outer columns becomes a ScalarSubQuery2, whose
					// first argument is true only when it has a parent. One with no outer
					// references becomes a plain ScalarSubQuery. Other statement types fall
					// through to the list check and then the error.
					ItemCollection<ContextItem> i = CollectCorrelatedColumns(J, r);
					
					if ((i != null) && (i.GetCount() != 0))
					{
						if (l != null)
						{
							return new ScalarSubQuery2(1 == 1, i, (SqlSubQueryExpression)(s), m, l, b, dataAccessor, GetNode());
						}
						else
						{
							return new ScalarSubQuery2(1 == 0, i, (SqlSubQueryExpression)(s), m, l, b, dataAccessor, GetNode());
						}
					}
					
					return new ScalarSubQuery((SqlSubQueryExpression)(s), m, l, b, dataAccessor, GetNode());
				}
			}
			
			if (s is SqlExpressionList)
			{
				return BuildListNode((SqlExpressionList)(s), m, l, u, b, r);
			}
			
			throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Expression is not supported: " + s.ToString()));
		}
		
		/// <summary>
		/// Each list item is built with the InTargetList as its parent and then bound into it.
		/// </summary>
		private IOperand BuildListNode(SqlExpressionList i, string z, IExpressionBase j, SqlJoin b, bool O, ItemCollection<SqlTable> p)
		{
			SqlExpression[] P = i.GetExprList();
			
			InTargetList E = new InTargetList(j);
			
			foreach (SqlExpression I in P)
			{
				E.BindArguments(null, BuildExpressionNode(I, z, E, b, O, p));
			}
			
			return E;
		}
		
		/// <summary>
		/// A binary operation is rewritten as the formula EXPR(operator text, left, right), so a +
		/// 1 becomes EXPR('+', a, 1) and goes through function resolution.
		/// </summary>
		private IOperand BuildOperationNode(SqlOperationExpression h, string l, IExpressionBase q, bool O, ItemCollection<SqlTable> B)
		{
			SqlCollection<SqlExpression> T = new SqlCollection<SqlExpression>();
			
			T.Add(new SqlValueExpression(SqlValueType.STRING, h.GetOperatorAsString()));
			
			T.Add(h.GetLeft());
			
			T.Add(h.GetRight());
			
			return BuildColumnNode(new SqlFormulaColumn("EXPR", l, T), q, O, B);
		}
		
		/// <summary>
		/// Collects the join-condition leaves of a node tree, children first, skipping
		/// CorrelatedSubQuery nodes. When select list R is given, ordinal and alias references are
		/// first replaced by the matching select column.
		/// </summary>
		protected ItemCollection<IJoinCondition> ExpandSelectColumns(IExpressionBase X, SqlCollection<SqlColumn> R, SqlJoin e, bool J, ItemCollection<SqlTable> k)
		{
			ItemCollection<IJoinCondition> d = new ItemCollection<IJoinCondition>();
			
			if (X == null)
			{
				return d;
			}
			
			ItemCollection<IOperand> b = X.GetChildRows();
			
			if (b != null)
			{
				// The children are copied to an array first because the substitution below can
				// rebind children of the nodes being visited.
				IOperand[] Z = (IOperand[])(b.ToArrayOf(typeof(IOperand)));
				
				for (int w = 0; w < Z.Length; w++)
				{
					IOperand L = Z[w];
					
					d.AddAll(ExpandSelectColumns(L, R, e, J, k));
				}
			}
			
			if ((X is IJoinCondition) && !(X is CorrelatedSubQuery))
			{
				IJoinCondition n = (IJoinCondition)(X);
				
				int A = -1;
				
				// A numeric constant that is a top-level order key (its Mk() has no Mk()) is a
				// 1-based position in the select list. ORDER BY 2 with three columns gives index
				// 1, while 0 or 4 throws.
				if ((R != null) && n.HasOrderSpecs())
				{
					if (n.IsConstant())
					{
						IExpressionBase U = n.Mk();
						
						if ((U != null) && (U.Mk() == null))
						{
							SqlExpression P = n.Ek();
							
							if ((P != null) && P.IsEvaluatable())
							{
								SqlValue D = P.Evaluate();
								
								if ((D != null) && (D.GetValueType() == SqlValueType.NUMBER))
								{
									A = D.GetValueAsInt(-1);
								}
							}
						}
					}
					
					if (A >= 0)
					{
						if ((A == 0) || (A > R.Size()))
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "The ORDER BY position number " + A + " is out of range of the number of items in the select list."));
						}
						else
						{
							A--;
						}
					}
				}
				
				// Order, partition and optional nodes without a position are matched to a select
				// column by alias.
				if ((A < 0) && (n.HasOrderSpecs() || n.IsPartitioned() || n.IsOptional()))
				{
					A = FindSelectColumnIndex(n, R);
				}
				
				// The matched select column is rebuilt under the node's Mk() and bound there
				// together with n. The new subtree is expanded with R null so that it is not
				// substituted again.
				if (A >= 0)
				{
					SqlColumn g = R.Get(A);
					
					IExpressionBase t = X.Mk();
					
					IOperand CD = BuildExpressionNode(g, g.GetAlias(), t, e, J, k);
					
					if (t != null)
					{
						t.BindArguments(n, CD);
					}
					
					return ExpandSelectColumns(CD, null, e, J, k);
				}
				
				d.Add(n);
			}
			
			return d;
		}
		
		private SqlTable ResolveTable(SqlStatement O, SqlTable P)
		{
			return ResolveSourceTable(O, P);
		}
		
		/// <summary>
		/// The current flag is passed in because select-list OVER clauses, resolved earlier, may
		/// already have set it.
		/// </summary>
		private void ApplyGroupingAndOrdering(SqlStatement F, ItemCollection<SqlTable> D)
		{
			needsSeparateOrdering = BuildOrdering(GroupByOf(F), OrderByOf(F), D, ColumnsOf(F), null, needsSeparateOrdering);
		}
		
		private SqlCollection<SqlExpression> GroupByOf(SqlStatement H)
		{
			return GetGroupByExpressions(H);
		}
		
		private SqlCollection<SqlOrderSpec> OrderByOf(SqlStatement F)
		{
			return GetOrderByItems(F);
		}
		
		private SqlCollection<SqlColumn> ColumnsOf(SqlStatement a)
		{
			return GetStatementColumns(a);
		}
		
		private void ApplyHaving(SqlStatement a, ItemCollection<SqlTable> g)
		{
			ApplyHavingFilter(a, g);
		}
		
		private void ApplyLimits(SqlStatement j, IQueryPlanner n)
		{
			ApplyLimitAndOffset(j, n);
		}
		
		/// <summary>
		/// Skips empty lists because ResolveJoinChain asserts exactly one starting table.
		/// </summary>
		private void ResolveJoins(ItemCollection<SqlTable> u)
		{
			if (u.GetCount() > 0)
			{
				ResolveJoinChain(u);
			}
		}
		
		private void ResolveNested(IQueryPlanner K, ItemCollection<SqlTable> p)
		{
			ResolveNestedQueries(K, p);
		}
		
		/// <summary>
		/// The result may be null when there are no nested joins, and it is passed to the planner
		/// as is.
		/// </summary>
		private void ApplyNestedJoinConditions(IQueryPlanner z, ItemCollection<SqlTable> j)
		{
			ItemCollection<IConditionJoin> r = BuildNestedJoinConditions(j, null);
			
			z.SetExtraTables(r);
		}
		
		private void ResolveColumns(SqlStatement X, ItemCollection<SqlTable> e)
		{
			ResolveSelectColumns(X.GetColumns(), e);
		}
		
		/// <summary>
		/// Returns the index of the select column whose alias equals the node's alias prefix, or
		/// -1. When the node's table has an alias and the candidate's table alias is not blank, an
		/// alias match returns at once and a mismatch is skipped. Otherwise a second match is
		/// ambiguous. For example, SELECT a.x AS v, b.y AS v ... ORDER BY v throws.
		/// </summary>
		private int FindSelectColumnIndex(IJoinCondition n, SqlCollection<SqlColumn> r)
		{
			if (r == null)
			{
				return -1;
			}
			
			string s = n.GetAliasPrefix();
			
			SqlTable U = n.iF();
			
			string J = (U == null) ? (null) : (U.GetAlias());
			
			int T = -1;
			
			int w = -1;
			
			foreach (SqlColumn t in r)
			{
				T++;
				
				if (StringComparisons.EqualsIgnoreCase(s, t.GetAlias()))
				{
					if (J != null)
					{
						SqlTable m = t.GetTable();
						
						if (m != null)
						{
							string _ = m.GetAlias();
							
							if (!StringComparisons.IsBlank(_))
							{
								if (StringComparisons.EqualsIgnoreCase(_, J))
								{
									return T;
								}
								
								continue;
							}
						}
					}
					
					if (w >= 0)
					{
						ThrowAmbiguousColumn(s, U);
					}
					
					w = T;
				}
			}
			
			return w;
		}
		
		/// <summary>
		/// Builds the GROUP BY and ORDER BY clauses and returns whether ordering must be done
		/// separately from grouping. It returns false at once when both lists are empty.
		/// </summary>
		private bool BuildOrdering(SqlCollection<SqlExpression> x, SqlCollection<SqlOrderSpec> e, ItemCollection<SqlTable> a, SqlCollection<SqlColumn> Y, IQueryNode F, bool d)
		{
			if (((x == null) || (x.Size() == 0)) && ((e == null) || (e.Size() == 0)))
			{
				return false;
			}
			
			ItemCollection<IJoinCondition> g = null;
			
			OrderingClause C = null;
			
			KeyedMap<IExpressionBase, SqlOrderSpec> n = null;
			
			// Each ORDER BY node is mapped to its spec. Leaves are resolved with select-list
			// substitution, then expanded again without it. Any aggregate or window function there
			// forces separate ordering.
			if ((e != null) && (e.Size() > 0))
			{
				n = new KeyedMap<IExpressionBase, SqlOrderSpec>();
				
				C = new OrderingClause(null, e, F);
				
				C.SetSpecMap(n);
				
				foreach (SqlOrderSpec o in e)
				{
					IOperand t = BuildExpressionNode(o.GetExpr(), null, C, null, false, a);
					
					C.BindArguments(null, t);
					
					n.v(t, o);
				}
				
				g = ExpandSelectColumns(C, Y, null, false, a);
				
				foreach (IJoinCondition Z in g)
				{
					ResolveColumnTable(Z, a);
				}
				
				g = ExpandSelectColumns(C, null, null, false, a);
				
				foreach (IJoinCondition Q in g)
				{
					if (Q.AllowsDistinct() || Q.IsWindowFunction())
					{
						d = true;
						
						break;
					}
				}
			}
			
			OrderingClause i = null;
			
			ItemCollection<IJoinCondition> c = null;
			
			if ((x != null) && (x.Size() > 0))
			{
				// GROUP BY receives the order specs only while ordering is not yet separate.
				i = new OrderingClause(x, d ? (null) : (e), F);
				
				foreach (SqlExpression B in x)
				{
					IOperand h = BuildExpressionNode(B, null, i, null, false, a);
					
					i.BindArguments(null, h);
				}
				
				c = ExpandSelectColumns(i, Y, null, false, a);
				
				foreach (IJoinCondition z in c)
				{
					ResolveColumnTable(z, a);
				}
				
				c = ExpandSelectColumns(i, null, null, false, a);
			}
			
			// With no window node and both clauses present, order keys are visited from last to
			// first. For each key U, the first group key D for which U.gN holds is passed to
			// MoveKeyToFront, U's columns are removed from columnMap, and U is dropped from the
			// ordering clause. One unmatched key makes ordering separate and stops the loop.
			if ((F == null) && (!d) && (g != null) && (c != null))
			{
				ItemCollection<IOperand> T = C.GetChildRows();
				
				ItemCollection<IOperand> l = i.GetChildRows();
				
				for (int K = T.GetCount() - 1; K >= 0; K--)
				{
					IOperand U = T.ItemAt(K);
					
					bool s = false;
					
					for (int b = 0; b < l.GetCount(); b++)
					{
						IOperand D = l.ItemAt(b);
						
						if (U.gN(D, GetNode()))
						{
							i.MoveKeyToFront(D);
							
							foreach (IJoinCondition m in ExpandSelectColumns(U, null, null, false, a))
							{
								columnMap.RemoveColumn(m);
							}
							
							C.RemoveOrderKey(U);
							
							s = true;
							
							break;
						}
					}
					
					if (!s)
					{
						d = true;
						
						break;
					}
				}
			}
			
			// For an OVER clause, both clauses are bound into the window node rather than applied
			// to the statement.
			if (F != null)
			{
				if (i != null)
				{
					F.BindArguments(null, i);
				}
				
				if (C != null)
				{
					F.BindArguments(null, C);
				}
			}
			
			return d;
		}
		
		/// <summary>
		/// A null condition is skipped. HAVING passes the select list as Q so that its aliases and
		/// ordinals are substituted before tables are resolved.
		/// </summary>
		private void ResolveCondition(SqlConditionNode u, ItemCollection<SqlTable> s, SqlJoin j, bool O, SqlCollection<SqlColumn> Q)
		{
			if (u == null)
			{
				return;
			}
			
			IExpressionBase F = BuildExpressionNode(u, null, null, j, O, s);
			
			ItemCollection<IJoinCondition> B = ExpandSelectColumns(F, Q, j, O, s);
			
			foreach (IJoinCondition p in B)
			{
				ResolveColumnTable(p, s);
			}
		}
		
		/// <summary>
		/// Sorts the flattened column nodes into GROUP BY roots (S), ORDER BY roots (p) and HAVING
		/// roots (q), rejecting "*" and aggregates where they are not allowed. ORDER BY is checked
		/// only when there is an aggregate or a GROUP BY. HAVING is always checked against S.
		/// </summary>
		private static void ValidateGrouping(OrderedStoreBase<string, IPageState> G, IQueryContext R)
		{
			bool v = false;
			
			HashSet<IOperand> S = new HashSet<IOperand>();
			
			HashSet<IOperand> p = new HashSet<IOperand>();
			
			HashSet<IOperand> q = new HashSet<IOperand>();
			
			foreach (IPageState h in G.Values)
			{
				foreach (IJoinCondition W in h.li())
				{
					if (W.AllowsDistinct())
					{
						v = true;
					}
					
					// "*" is rejected inside complete or partitioned nodes. Under an aggregate, it
					// is rejected when the outermost expression allows distinct and its MY() is
					// false.
					if (StringComparisons.EqualsIgnoreCase(W.iZ(), "*"))
					{
						if (W.IsComplete() || W.IsPartitioned())
						{
							ThrowWildcardNotAllowed(W);
						}
						
						if (W.AllowsDistinct())
						{
							IExpressionBase z = W;
							
							while (z.Mk() != null)
							{
								z = z.Mk();
							}
							
							if (z.AllowsDistinct() && !((IBoolOperand)(z)).MY())
							{
								ThrowWildcardNotAllowed(W);
							}
						}
					}
					
					if (W.IsPartitioned())
					{
						if (W.AllowsDistinct())
						{
							throw DriverErrors.CreateFromRecord(new ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Cannot use an aggregate in GROUP BY clause"));
						}
						else
						if (!W.IsWindowFunction())
						{
							AddRootOperand(W, S);
						}
					}
					else
					if (W.HasOrderSpecs())
					{
						if (!W.IsWindowFunction())
						{
							AddRootOperand(W, p);
						}
					}
					else
					if (!W.AllowsDistinct() && !W.IsConstant() && W.IsOptional())
					{
						AddRootOperand(W, q);
					}
				}
			}
			
			if (v || (S.Count > 0))
			{
				ValidateGroupedOperands(p, S, "ORDER BY", R);
			}
			
			ValidateGroupedOperands(q, S, "HAVING", R);
		}
		
		/// <summary>
		/// Follows Mk() links and stops at the first expression that is not an IOperand or has no
		/// Mk(). The operand before that stop is added. If W.Mk() is X, X.Mk() is Y and Y.Mk() is
		/// null, X is added. If W.Mk() is null, W itself is added.
		/// </summary>
		private static void AddRootOperand(IJoinCondition P, HashSet<IOperand> v)
		{
			IOperand a = P;
			
			for (IExpressionBase F = a; (F is IOperand) && (F.Mk() != null); a = (IOperand)(F), F = F.Mk()) {}
			
			v.Add(a);
		}
		
		/// <summary>
		/// Aggregates and window functions are skipped. Any other root with a part that is neither
		/// grouped nor aggregated is reported, and the message names only one expression when the
		/// root itself is that part.
		/// </summary>
		private static void ValidateGroupedOperands(HashSet<IOperand> K, HashSet<IOperand> y, string X, IQueryContext s)
		{
			foreach (IOperand M in K)
			{
				if (M.AllowsDistinct())
				{
					continue;
				}
				
				if (M.IsWindowFunction())
				{
					continue;
				}
				
				IExpressionBase J = FindGroupedAncestor(M, y, s);
				
				if (J != null)
				{
					ThrowNotInGroupBy(J.XZ(), (M == J) ? ("") : (M.XZ()), X);
				}
			}
		}
		
		/// <summary>
		/// Returns null when O matches a GROUP BY entry through gN or sits directly under a
		/// subquery. Otherwise it searches the children that are neither constant nor aggregate and
		/// returns the first offending one. A node with a children list, even an empty one, yields
		/// null. A leaf with no children list that matched nothing is returned as the offender.
		/// </summary>
		internal static IExpressionBase FindGroupedAncestor(IExpressionBase O, HashSet<IOperand> K, IQueryContext F)
		{
			foreach (IOperand j in K)
			{
				if (O.gN(j, F))
				{
					return null;
				}
			}
			
			if ((O.Mk() != null) && (O.Mk() is SubQueryExpressionBase))
			{
				return null;
			}
			
			ItemCollection<IOperand> d = O.GetChildRows();
			
			if (d != null)
			{
				foreach (IOperand V in d)
				{
					if (V.IsConstant())
					{
						continue;
					}
					
					if (V.AllowsDistinct())
					{
						continue;
					}
					
					IExpressionBase N = FindGroupedAncestor(V, K, F);
					
					if (N != null)
					{
						return N;
					}
				}
				
				return null;
			}
			
			return O;
		}
		
		private OrderedStoreBase<string, IPageState> GetGroupedColumns()
		{
			return columnMap.GetFlattenedColumns();
		}
		
		/// <summary>
		/// Adds one time-slice bound to the criteria. The lower form (C true) compares the
		/// GetLowerBound column &gt;= GetLeftOperator's value. The upper form compares the
		/// IsRowBased column &lt;= HasMode's value. A null value leaves the criteria unchanged.
		/// m.uF() is mapped to the first SqlValue argument: 0 gives 6, 1 gives 5, and anything else
		/// gives 17.
		/// </summary>
		private SqlConditionNode AddSliceBound(SqlConditionNode s, TimeSpanSlicing S, bool C)
		{
			DateValue m = (C) ? (S.GetLeftOperator()) : (S.HasMode());
			
			if (m == null)
			{
				return s;
			}
			
			string e;
			
			if (C)
			{
				e = S.GetLowerBound();
			}
			else
			{
				e = S.IsRowBased();
			}
			
			ComparisonType Z;
			
			if (C)
			{
				Z = ComparisonType.BIGGER_EQUAL;
			}
			else
			{
				Z = ComparisonType.SMALLER_EQUAL;
			}
			
			SqlTable O = S.GetSize();
			
			int w = m.uF();
			
			int W;
			
			switch (w)
			{
				case 0:
				{
					W = 6;
				}
				break;
				
				case 1:
				{
					W = 5;
				}
				break;
				
				default:
				{
					W = 17;
				}
				break;
			}
			
			SqlValueExpression o = new SqlValueExpression(new SqlValue(W, m, (SourceDataTimeFormats)(null)));
			
			SqlCriteria V = new SqlCriteria(new SqlGeneralColumn(O, e), Z, new SqlConstantColumn(o));
			
			// The new constant is also handed to the slicing via AddCondition. The bound is ANDed
			// onto any existing criteria.
			S.AddCondition(o);
			
			if (s != null)
			{
				return new SqlCondition(s, SqlLogicalOperator.And, V);
			}
			else
			{
				return V;
			}
		}
		
		/// <summary>
		/// For each slicing in the context, the lower bound and then the upper bound are ANDed into
		/// the criteria. No slicings leaves it unchanged.
		/// </summary>
		private SqlConditionNode AddSliceConditions(SqlConditionNode t, IQueryContext A)
		{
			ItemCollection<TimeSpanSlicing> M = A.GetContext().Q();
			
			if (M != null)
			{
				foreach (TimeSpanSlicing d in M)
				{
					t = this.AddSliceBound(t, d, 1 == 1);
					
					t = this.AddSliceBound(t, d, 1 == 0);
				}
			}
			
			return t;
		}
		
		/// <summary>
		/// The order is required. Joins first add every joined table to C so that later column
		/// references can bind to them. The select list is resolved before GROUP BY/ORDER BY so
		/// that aliases, ordinals and OVER flags exist. Cross-apply and nested join handling run
		/// last, over the complete table list.
		/// </summary>
		protected override ItemCollection<SqlTable> GetTables(IQueryPlanner h, SqlStatement H)
		{
			ItemCollection<SqlTable> C = base.GetTables(h, H);
			
			ResolveJoins(C);
			
			ResolveColumns(H, C);
			
			this.ResolveCondition(AddSliceConditions(H.GetCriteria(), h.GetContext()), C, null, false, null);
			
			ApplyGroupingAndOrdering(H, C);
			ApplyHaving(H, C);
			
			ApplyLimits(H, h);
			
			ResolveNested(h, C);
			
			ApplyNestedJoinConditions(h, C);
			
			return C;
		}
		
		/// <summary>
		/// Clears the registered columns together with the base collection.
		/// </summary>
		protected override void ClearCollection(ItemCollection<IVisitorTarget<IQueryContext>> K)
		{
			base.ClearCollection(K);
			
			columnMap.Clear();
		}
		
		/// <summary>
		/// Merges this rewriter's columns into the inner rewriter's map when there is one. It then
		/// validates and publishes this rewriter's own flattened columns along with the ordering
		/// flag.
		/// </summary>
		protected override void ApplyAt(int _, IQueryPlanner O)
		{
			this.MergeColumnMaps(GetInner() == null ? (null) : (((SelectRewriter)(GetInner())).columnMap), columnMap, _);
			
			ValidateGrouping(GetGroupedColumns(), GetNode());
			
			O.SetSources(this.GetGroupedColumns(), needsSeparateOrdering);
		}
		
		/// <summary>
		/// The base table goes through BuildJoinTree, so comma-separated FROM lists become an INNER
		/// join chain.
		/// </summary>
		protected override SqlTable GetStatementTable(SqlStatement j)
		{
			SqlTable Y = base.GetStatementTable(j);
			
			return this.ResolveTable(j, Y);
		}
		
		/// <summary>
		/// Each select item is built without a parent, with its alias, and each of its column
		/// leaves is bound to a table.
		/// </summary>
		protected virtual void ResolveSelectColumns(SqlCollection<SqlColumn> D, ItemCollection<SqlTable> W)
		{
			foreach (SqlColumn q in D)
			{
				IOperand d = BuildExpressionNode(q, q.GetAlias(), null, null, 1 == 0, W);
				
				ItemCollection<IJoinCondition> x = this.ExpandSelectColumns(d, null, null, 1 == 0, W);
				
				foreach (IJoinCondition T in x)
				{
					this.ResolveColumnTable(T, W);
				}
			}
		}
		
		protected virtual SqlCollection<SqlExpression> GetGroupByExpressions(SqlStatement p)
		{
			SqlSelectStatement J = (SqlSelectStatement)(p);
			
			return J.GetGroupBy();
		}
		
		protected virtual SqlCollection<SqlOrderSpec> GetOrderByItems(SqlStatement p)
		{
			SqlSelectStatement O = (SqlSelectStatement)(p);
			
			return O.GetOrderBy();
		}
		
		protected virtual SqlCollection<SqlColumn> GetStatementColumns(SqlStatement a)
		{
			return a.GetColumns();
		}
		
		protected virtual void ApplyHavingFilter(SqlStatement a, ItemCollection<SqlTable> j)
		{
			SqlSelectStatement E = (SqlSelectStatement)(a);
			
			ResolveCondition(E.GetHavingClause(), j, null, true, a.GetColumns());
		}
		
		/// <summary>
		/// Limit is passed to SetSequenceNumber and offset to SetDepthLevel.
		/// </summary>
		protected virtual void ApplyLimitAndOffset(SqlStatement c, IQueryPlanner s)
		{
			SqlSelectStatement B = (SqlSelectStatement)(c);
			
			s.SetSequenceNumber(B.GetLimit());
			
			s.SetDepthLevel(B.GetOffset());
		}
		
		/// <summary>
		/// Walks the join chain from the single starting table. Each joined table is appended
		/// before its ON condition is resolved, so for A JOIN B ON p JOIN C ON q, p sees [A, B] and
		/// q sees [A, B, C].
		/// </summary>
		protected virtual void ResolveJoinChain(ItemCollection<SqlTable> j)
		{
			Assertions.Assert(j.GetCount() == 1);
			
			SqlTable F = j.ItemAt(0);
			
			for (SqlJoin l = F.GetJoin(); l != null; l = F.GetJoin())
			{
				F = l.GetTable();
				
				j.Add(F);
				
				ResolveCondition(l.GetCondition(), j, l, false, null);
			}
		}
		
		/// <summary>
		/// Index 0 is skipped. For each cross-apply table, the outer columns its query references
		/// are bound to the outer tables. An ExecutionContext holding them is then registered with
		/// the planner for that query.
		/// </summary>
		protected virtual void ResolveNestedQueries(IQueryPlanner H, ItemCollection<SqlTable> X)
		{
			for (int Z = 1; Z < X.GetCount(); Z++)
			{
				SqlTable E = X.ItemAt(Z);
				
				if (!CrossApplyRewriter.IsCrossApplyTable(E))
				{
					continue;
				}
				
				ItemCollection<ContextItem> U = CollectCorrelatedColumns(E.GetQuery(), X);
				
				foreach (ContextItem w in U)
				{
					IJoinCondition z = w.e();
					
					w.NM(null);
					
					this.ResolveColumnTable(z, X);
				}
				
				ExecutionContext V = new ExecutionContext(U);
				
				H.RegisterStatementContext(E.GetQuery(), V);
			}
		}
		
		/// <summary>
		/// For every nested-join table, a two-table list of the nested table and its joined table
		/// is built. That level is recursed first, so deeper conditions are added earlier, and then
		/// its join condition is built. The result list is created only when a condition is added,
		/// so it can stay null.
		/// </summary>
		protected virtual ItemCollection<IConditionJoin> BuildNestedJoinConditions(ItemCollection<SqlTable> S, ItemCollection<IConditionJoin> Q)
		{
			foreach (SqlTable Z in S)
			{
				if (!Z.IsNestedJoinTable())
				{
					continue;
				}
				
				ItemCollection<SqlTable> O = new ItemCollection<SqlTable>();
				
				SqlTable d = Z.GetNestedJoin();

				SqlJoin U = d.GetJoin();
				
				O.Add(d);
				
				O.Add(U.GetTable());
				
				Q = BuildNestedJoinConditions(O, Q);
				
				IExpressionBase w = BuildExpressionNode(U.GetCondition(), null, null, U, 1 == 0, O);
				
				if (w is IConditionJoin)
				{
					if (Q == null)
					{
						Q = new ItemCollection<IConditionJoin>();
					}
					
					Q.Add((IConditionJoin)(w));
				}
			}
			
			return Q;
		}
		
		/// <summary>
		/// Rewrites a FROM list of several tables with no explicit join as a right-nested INNER
		/// join chain. FROM a, b, c becomes a JOIN (b JOIN c ON where) ON null. The WHERE criteria
		/// is attached only to the first join built, and the rebuilt tables drop any nested join
		/// and table-valued function. Otherwise u is returned unchanged.
		/// </summary>
		internal static SqlTable BuildJoinTree(SqlTable u, SqlSelectStatement m)
		{
			SqlConditionNode T = m.GetCriteria();
			
			SqlCollection<SqlTable> f = m.GetTables();

			if ((u.GetJoin() == null) && (f.Size() > 1))
			{
				SqlTable k = f.Get(f.Size() - 1);
				
				for (int O = f.Size() - 2; O >= 0; O--)
				{
					SqlJoin p = new SqlJoin(JoinType.INNER, k, T);

					SqlTable x = f.Get(O);
					
					x = SqlTable.CreateBuilder(x.GetCatalog(), x.GetSchema(), x.GetName()).SetAlias(x.GetAlias()).SetJoin(p).SetNestedJoin(null).SetQuery(x.GetQuery()).SetTableValueFunction(null).SetCrossApply(x.GetCrossApply()).SetPivot(x.GetPivot()).Build();
					
					k = x;
					
					T = null;
				}
				
				u = k;
			}
			
			return u;
		}
		
		protected virtual SqlTable ResolveSourceTable(SqlStatement b, SqlTable Z)
		{
			return BuildJoinTree(Z, (SqlSelectStatement)(b));
		}
		
		/// <summary>
		/// Nodes that share one table full name. The ordinal starts at -1, lM reads it and CN sets
		/// it. li returns the group itself and Cp appends a node.
		/// </summary>
		public sealed class ColumnGroup : ItemCollection<IJoinCondition>, IPageState
		{
			public ColumnGroup()
			{
				this.ordinal = -1;
			}
			
			public int lM()
			{
				return this.ordinal;
			}
			
			public void CN(int a)
			{
				this.ordinal = a;
			}
			
			public ItemCollection<IJoinCondition> li()
			{
				return this;
			}
			
			public void Cp(IJoinCondition a)
			{
				this.Add(a);
			}
			
			private int ordinal;
		}
		
		/// <summary>
		/// Placeholder column for an expanded nested-query wildcard. Its value is the column name
		/// typed UNKNOWN. Evaluate does nothing.
		/// </summary>
		internal sealed class ExpandedColumn : DerivedTableBase
		{
			public ExpandedColumn(int V, string a, SqlTable A) : base(new SqlValueExpression(new SqlValue(SqlValueType.UNKNOWN, a)), (IExpressionBase)(null), a, a)
			{
				this.lk(V);
				
				this.NX(V);
				
				this.NT(A);
			}
			
			public override void Evaluate(IQueryContext a)
			{
			}
			
			/// <summary>
			/// The flag is set only for the duration of the base call and is reset even if that
			/// call throws, so IsConstant is false only while lw runs.
			/// </summary>
			public override IValueNode lw(IExpressionCollection a)
			{
				try
				{
					this.evaluating = true;
					
					return base.lw(a);
				}
				finally
				{
					this.evaluating = false;
				}
			}
			
			public override bool IsConstant()
			{
				return !this.evaluating;
			}
			
			/// <summary>
			/// The copy keeps the min rank, the name and the table.
			/// </summary>
			protected override ColumnKey CreateCopy()
			{
				return new ExpandedColumn(this.GetMinRank(), this.iZ(), this.iF());
			}
			
			private bool evaluating = false;
		}
		
		/// <summary>
		/// Passed to every subquery and cursor node built here.
		/// </summary>
		private IDataAccessor dataAccessor;

		/// <summary>
		/// Column registrations for this statement, filled through RegisterColumn and read in
		/// ApplyAt.
		/// </summary>
		private SelectRewriter.ColumnMap columnMap = new SelectRewriter.ColumnMap();

		/// <summary>
		/// Written by ApplyOverClause and ApplyGroupingAndOrdering, and passed to the planner in
		/// ApplyAt.
		/// </summary>
		private bool needsSeparateOrdering = false;

		private static HashSet<string> AggregateNames;

		private static HashSet<string> WindowFunctionNames;

		/// <summary>
		/// Both sets hold upper-cased names. StringAggName and the pivot aggregation marker are
		/// aggregates only. The rank, dense rank, row number, ntile, percent rank and lag names are
		/// window functions only. The other names are in both sets.
		/// </summary>
		static SelectRewriter()
		{
			AggregateNames = new HashSet<string>();
			
			WindowFunctionNames = new HashSet<string>();
			
			AggregateNames.Add(AggregateFunction.AvgName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.MedianName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.CountName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.CountBigName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.MinName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.MaxName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.SumName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.VarName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.StDevName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.StDevPName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.VarPName.ToUpper());
			
			AggregateNames.Add(AggregateFunction.StringAggName.ToUpper());
			
			AggregateNames.Add("_@@@PIVOT_AGGREGATION@@@_".ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.SumName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.MinName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.MaxName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.AvgName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.MedianName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.VarName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.VarPName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.StDevName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.StDevPName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.CountName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.CountBigName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.RankName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.DenseRankName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.RowNumberName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.NTileName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.PercentRankName.ToUpper());
			
			WindowFunctionNames.Add(AggregateFunction.LagName.ToUpper());
		}
	}
}
