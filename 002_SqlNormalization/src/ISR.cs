/*
 * Defines the column-expression nodes and SQL function implementations that evaluate formula
 * columns over a result set. Column classes compute a per-row value through ComputeValue(ctx, rs)
 * and a ResultDataType through GetResultType, and several of them cache that type after the first
 * lookup. Function classes implement IFunction. Prepare runs on the argument bindings to produce
 * either result metadata or a folded constant, and Evaluate works on argument values that have
 * already been computed. When an aggregate is built with return code -99, Prepare derives its type
 * code from the single argument's code and then adjusts it by function name.
 */
using System;
using System.Drawing;

using EvdeFen.Sql;

namespace SqlNormalization {
	/// <summary>
	/// Computes POWER through the base FunctionColumn, then converts the result to the first
	/// argument's data type and scale, so the output keeps that argument's type.
	/// </summary>
	internal sealed class PowerColumn : FunctionColumn
	{		
		private ResultDataType cachedType;

		public PowerColumn(EvdeFen.Sql.SqlFormulaColumn formulaColumn, ItemCollection<ColumnMapping> functions) : base(formulaColumn, "POWER", functions)
		{
		}

		/// <summary>
		/// A null from the base returns at once, so a null row value never reaches GetResultType
		/// and cannot raise its 'Invalid POWER expression' error.
		/// </summary>
		public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext ctx, IResultSet rs) {
			var res = base.ComputeValue(ctx, rs);
			if (res == null) return null;

			var type = GetResultType(ctx);
			return ctx.GetConverter().GetValueAsObject(res, type.DataType, type.Scale, null);
		}

		/// <summary>
		/// The result type is the first argument's type, computed once and cached in cachedType.
		/// With no arguments, or when the argument reports no type, a driver exception is thrown.
		/// Because nothing is cached in that case, the next call tries again.
		/// </summary>
		public override ResultDataType GetResultType(FormulaEvaluationContext ctx) {
			if (this.cachedType == null) {
				int size = ArgumentCount();
				if (size > 0) {
					this.cachedType = GetArgument(0).GetResultType(ctx);
				}
				if (this.cachedType == null) {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.Sql, "Invalid {0} expression.", new object[] { "POWER" });
				}
			}
		
			return cachedType;
		}
	}

	internal sealed class RowNumberColumn2 : FunctionColumn
	{
		public RowNumberColumn2(EvdeFen.Sql.SqlFormulaColumn formulaColumn, ItemCollection<ColumnMapping> functions) : base(formulaColumn, "_ROW_NUMBER_", functions)
		{
		}

		/// <summary>
		/// The cast requires ctx to be a StatementFormulaContext; any other context type throws
		/// InvalidCastException.
		/// </summary>
		public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext ctx, IResultSet rs) {
		    return ((StatementFormulaContext)ctx).GetRowIndex();
		}
		
		public override bool IsSpecified() {
			return false;
		}
	}
	
	/// <summary>
	/// Wraps a SqlIntervalExpression. Of the formula members, only IsSpecified is overridden here,
	/// and it returns false.
	/// </summary>
	internal sealed class IntervalExpressionFilter : ColumnFormulaBase
	{
		private readonly SqlIntervalExpression interval;
		
		public IntervalExpressionFilter(SqlIntervalExpression interval)
		{
			this.interval = interval;
		}
		
		public override bool IsSpecified() {
			return false;
		}
	}

	/// <summary>
	/// Returns the same string for every row, whatever ctx or rs hold. GetResultType returns null,
	/// so no type is available from this node, while IsSpecified is true.
	/// </summary>
	internal sealed class ConstantStringColumn : ColumnFormulaBase
	{
		private readonly string constantValue;

		public ConstantStringColumn(string constantValue) {
			this.constantValue = constantValue;
		}

		public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext ctx, IResultSet rs) {
			return constantValue;
		}
		public override ResultDataType GetResultType(FormulaEvaluationContext ctx) {
			return null;
		}
		
		public override bool IsSpecified() {
			return true;
		}
	}

	/// <summary>
	/// Types a subquery used as a column by the type of that subquery's single select column.
	/// </summary>
	internal sealed class SubQueryColumn : ColumnExpression
	{
		public SubQueryColumn(EvdeFen.Sql.SqlSubQueryColumn column) : base(column)
		{
		}

		/// <summary>
		/// The type is resolved once into CachedResultType, and only when the subquery selects
		/// exactly one column. Otherwise the method returns null and repeats the work on the next
		/// call. The cast assumes the column's expression is a SqlSubQueryExpression.
		/// </summary>
		public override ResultDataType GetResultType(EvdeFen.Sql.FormulaEvaluationContext ctx) {
			if (this.CachedResultType == null) {
				var sqe = (EvdeFen.Sql.SqlSubQueryExpression) Column.GetExpr();
				var subQuery = sqe.GetQuery();
			
				var columns = subQuery.GetColumns();
				if (columns.Size() == 1) {
					var column = columns.Get(0);
					
					// When the outer context has no metadata for the inner column, the subquery is
					// run to get its own metadata. A new StatementFormulaContext built on that
					// metadata replaces ctx, so the type is resolved against the subquery and not
					// the outer statement.
					if (ctx.GetMetadata(column) == null) {
						var connection = (DataConnection) ctx.GetConnection();
						var metadata   = GetQueryMetadata(subQuery, connection);
						ctx = new StatementFormulaContext(connection, subQuery, metadata);
					}

					// The select column is translated into a ColumnMapping and asked for its type
					// under whichever context now applies.
					ColumnMapping fn = new ExpressionBuilder().Translate(column);
					this.CachedResultType = fn.GetResultType(ctx);
				}
			}

			return this.CachedResultType;
		}

		/// <summary>
		/// Reads result-set metadata without fetching matching rows by adding
		/// SqlCriteria.FALSE_CRITERIA as a condition. The result set is closed in finally, even
		/// when GetMetadata throws.
		/// </summary>
		private static ColumnInfo[] GetQueryMetadata(SqlQueryStatement query, DataConnection c)
		{
			// Cloning first keeps AddCondition from altering the subquery held by the column.
			query = (SqlQueryStatement) query.Clone();
			query.AddCondition(SqlCriteria.FALSE_CRITERIA);
			IResultSet rs = null;
			try {
				rs = c.CreateLoggedDataAccess().ExecuteQuery(new DataStatementBase(c, new SQLQuery(new SqlParser(query), 1)), null, 2);
				return rs.GetMetadata();
			}
			finally {
				if (rs != null) {
					rs.Close();
				}
			}
		}

	}

	/// <summary>
	/// Widens the SUM type taken from the base. Codes 2, 18 or 19, 14, and 10 or 11 map to 19, 20,
	/// 11 and 12 respectively. Any other code keeps the base type. The remaining ResultDataType
	/// arguments are the first three entries of the array returned by ColumnFactory.v for the new
	/// code.
	/// </summary>
	internal sealed class SumColumn : FunctionColumn
	{	
		private ResultDataType resultType;

		public SumColumn(EvdeFen.Sql.SqlFormulaColumn formulaColumn, ItemCollection<ColumnMapping> functions) : base(formulaColumn, "SUM", functions)
		{
		}

		/// <summary>
		/// Computed once and cached in resultType. A sqlType of -1 means no mapping applies.
		/// </summary>
		public override ResultDataType GetResultType(FormulaEvaluationContext ctx) {
			if(resultType == null) {
				var folts = base.GetResultType(ctx);
				int sqlType = -1;
		
				switch(folts.DataType) {
				case 2:    sqlType = 19; break;
				case 18:
				case 19:   sqlType = 20; break; 
				case 14:    sqlType = 11; break; 
				case 10:
				case 11:    sqlType = 12; break; 
				// Codes 12 and 13, like any code not listed, leave sqlType at -1, so the base type
				// is returned unchanged. For example, base code 12 stays 12, while 10 becomes 12.
				case 12:   break; 
				case 13:    break;
				}
			
				if(sqlType == -1) {
					resultType = folts;
				} else {
					int[] v = ColumnFactory.v(ctx.GetConnection(), sqlType, null, null, null, false);
					resultType = new ResultDataType(sqlType, v[0], v[1], v[2]);
				}
			}
			
			return resultType;
		}
	}
	 
	/// <summary>
	/// Returns resultArg's value when conditionArg holds true, and the shared NoValue object
	/// otherwise. Because NoValue is a distinct object and not null, a false condition can be told
	/// apart from a branch whose value is null.
	/// </summary>
	internal sealed class ConditionalValueExpression : ColumnFormulaBase
	{
		public static object NoValue = new object();
		private readonly ColumnMapping conditionArg;
		private readonly ColumnMapping resultArg;

		public ConditionalValueExpression(ColumnMapping conditionArg, ColumnMapping resultArg) {
			this.conditionArg = conditionArg;
			this.resultArg = resultArg;
		}
		
		public ColumnMapping GetLeftOperand() {
			return conditionArg;
		}
		
		public ColumnMapping GetRightOperand() {
			return resultArg;
		}
		
		/// <summary>
		/// A boxed true takes the first branch. Any other value, including null, goes through the
		/// converter's GetValueAsBoolean with false as its second argument, and a true result there
		/// also selects resultArg.
		/// </summary>
		public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext ctx, IResultSet rs) {
			object checkValue = conditionArg.ComputeValue(ctx, rs);
			if(checkValue is bool == true && (bool)checkValue) {
				return resultArg.ComputeValue(ctx, rs);
			} else if(ctx.GetConverter().GetValueAsBoolean(checkValue, false)) {
				return resultArg.ComputeValue(ctx, rs);
			}
			return NoValue;
		}

		/// <summary>
		/// The type is always resultArg's type, even on rows where ComputeValue returns NoValue.
		/// </summary>
		public override ResultDataType GetResultType(FormulaEvaluationContext ctx) {
			return resultArg.GetResultType(ctx);
		}
		
		/// <summary>
		/// Specified only when both operands exist and each reports itself as specified.
		/// </summary>
		public override bool IsSpecified() {
			if (conditionArg == null || resultArg == null) {
				return false;
			} else if (conditionArg.IsSpecified() && resultArg.IsSpecified()) {
				return true;
			}
			return false;
		}

	}

	#region SqlFunction

	/// <summary>
	/// Base for IFunction implementations with a fixed name, return code and argument bounds.
	/// Evaluate is left to subclasses, and Prepare here only ever returns metadata, never a static
	/// value.
	/// </summary>
	internal abstract class SqlFunctionBase : IFunction
	{
		private readonly string name;
		private readonly int returnType;
		private readonly int minArgs;
		private readonly int maxArgs;
		
		public SqlFunctionBase(string name, int returnType, int minArgs, int maxArgs) {
			this.name = name;
			this.returnType = returnType;
			this.minArgs = minArgs;
			this.maxArgs = maxArgs;
		}
		
		public string GetName() {
			return name;
		}
		
		/// <summary>
		/// The arguments are ignored. A stored code of -99 tells Prepare to take the type from the
		/// argument instead.
		/// </summary>
		public int GetReturnDataType(object[] args) {
			return returnType;
		}

		public int GetMaxArgs() {
			return maxArgs;
		}
		
		public int GetMinArgs() {
			return minArgs;
		}
		
		public virtual bool IsServerSideFunction() {
			return false;
		}
		
		public virtual bool IsAggregateFunction() {
			return false;
		}

		/// <summary>
		/// For an aggregate with return code -99, the type comes from the single argument: its
		/// static binding first, then its dynamic binding. The type is then adjusted by name. SUM
		/// maps 14 to 11 and 10 or 11 to 12. AVG and MEDIAN keep 5, 6, 7 and 17 and turn every
		/// other code into 8. COUNT always gives 11. For example, AVG over code 11 reports 8. Both
		/// branches build the same MetaInfo shape and differ only in returnType.
		/// </summary>
		public virtual IFunctionArg Prepare(IFunctionArg[] args) {
			int returnType = GetReturnDataType(args);
			
			if(returnType == -99 && IsAggregateFunction()) {
				// Exactly one argument is required here; any other count throws.
				if(args.Length != 1) throw ErrorFactory.d("Wrong list of parameters in the aggregate function {0}", new object[] { GetName() });
				if(args[0].GetStaticBinding() != null) {
					SqlValue sv = args[0].GetStaticBinding();
					returnType  = sv.GetDataType();
					
				} else if(args[0].GetDynamicBinding() != null) {
					ColumnInfo col = args[0].GetDynamicBinding();
					returnType     = col.GetDataType();
				}	
				
				// If neither binding is set, returnType is still -99 at this point. SUM then
				// leaves it at -99, while the AVG/MEDIAN default case turns it into 8.
				if     (StringHelper.IsKeyMatch("SUM", GetName())) {
					switch(returnType) {
					case 14:    returnType = 11; break; 
					case 10:
					case 11:   returnType = 12; break; 
					}
				}
				else if(StringHelper.IsKeyMatch("AVG", GetName()) || StringHelper.IsKeyMatch("MEDIAN", GetName())) {
					switch(returnType) {
						case 5:
						case 6:
						case 7:
						case 17:break;
						default:returnType = 8; break;
					}
				}
				else if(StringHelper.IsKeyMatch("COUNT", GetName())) {
					returnType = 11;
				}
				
				return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), returnType, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null);
				
			} else {
				return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), returnType, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null);						
			}
			
		}

		public virtual bool IsPreEvaluatable()	{
		    return true;
	    }
	    
		public abstract object Evaluate(FunctionEvaluationContext ctx, object[] args);
	}

	#endregion

	#region SYSTEM_VARIABLE

	internal sealed class SystemVariableFunction : SqlFunctionBase
	{
		public SystemVariableFunction() : base("SYSTEM_VARIABLE", 11, 1, 1)
		{}
		
		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {

			// ctx and its connection may each be null. In that case statement stays null and a
			// matching name returns null instead of throwing.
			if (args != null && args.Length > 0) {
				CacheSession statement = null;
				if (ctx != null) {
					ConnectionBase connection = (ConnectionBase)ctx.GetConnection();
					if (connection != null) {
						statement = connection.GetCacheSession();
					}
				}

                // The argument must be a string; any other type throws InvalidCastException at
                // this cast.
                string name = (string)args[0];

				if (StringSlicer.O(name, "@@ROWCOUNT")) {
					// The value from statement.z() is returned only when it is zero or more. Any
					// negative value, including the -1 used when there is no session, becomes
					// null.
					int row = statement != null ? statement.z() : -1;

					return row > -1 ? row : (object)null;
				}
			}

			return null;
		}
	}
	#endregion

	#region ScalarFunction

	/// <summary>
	/// Base for scalar functions. It stores the name, return code and argument bounds, and provides
	/// helpers for argument-count checks, null detection, double results, boolean options and date
	/// conversion.
	/// </summary>
	internal abstract class ScalarFunctionBase : IFunction
	{
		private readonly string name;
		private readonly int returnType;
		private readonly int minArgs;
		private readonly int maxArgs;

		/// <summary>
		/// A single converter shared by every instance and subclass; AverageFunction uses it to
		/// convert its argument.
		/// </summary>
		protected static ValueConverter3 converter = new ValueConverter3();

		public ScalarFunctionBase(string name, int returnType, int minArgs, int maxArgs) {
			this.name = name;
			this.returnType = returnType;
			this.minArgs = minArgs;
			this.maxArgs = maxArgs;
		}

		public string GetName() {
			return name;
		}

		public virtual int[] GetArgumentTypes() {
			return null;
		}

		public virtual int GetReturnDataType(object[] args) {
			return returnType;
		}

		public virtual bool IsSetFunction() {
			return false;
		}

		public int GetMaxArgs() {
			return maxArgs;
		}

		public int GetMinArgs() {
			return minArgs;
		}

		public virtual bool IsPreEvaluatable() {
			return true;
		}

		public virtual bool IsServerSideFunction() {
			return false;
		}

		public virtual bool IsAggregateFunction() {
			return false;
		}

		/// <summary>
		/// Counts leading arguments that have a static binding, stopping at the first null or
		/// non-static one. If every argument is static and there is at least one, Evaluate runs now
		/// with a null ctx, and its result is returned as a SqlValue of the return code. Otherwise
		/// only metadata is returned, so a zero-argument call is never folded here.
		/// </summary>
		public virtual IFunctionArg Prepare(IFunctionArg[] args) {
			int staticCount = 0;
			while (staticCount < args.Length && args[staticCount] != null && args[staticCount].GetStaticBinding() != null) {
				staticCount++;
			}

			if (args.Length == staticCount && args.Length != 0) {
				object[] values = new object[args.Length];
				for (int i = 0; i < args.Length; i++) {
					values[i] = SqlUtilities.GetObjectFromSqlValue(args[i].GetStaticBinding());
				}
				object result = Evaluate(null, values);
				return new FunctionArgument(null, new SqlValue(GetReturnDataType(args), result, (SourceDataTimeFormats)null));
			}

			return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), GetReturnDataType(args), 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null);
		}

		/// <summary>
		/// Throws when the argument count is outside the bounds, and a null args counts as zero.
		/// With equal bounds, each branch pairs one bound value with its own message and requires
		/// exactly that count.
		/// </summary>
		protected void ValidateArguments(object[] args) {
			int count = args == null ? 0 : args.Length;

			if (minArgs == maxArgs) {
				if (minArgs == 0 && count != 0) {
					throw ErrorFactory.P("Function", ErrorFactory.y("No parameters are accepted.", new object[0]), new object[0]);
				}
				if (minArgs == 1 && count != 1) {
					throw ErrorFactory.P("Function", ErrorFactory.y("You must set one parameter.", new object[0]), new object[0]);
				}
				if (minArgs == 2 && count != 2) {
					throw ErrorFactory.P("Function", ErrorFactory.y("Two parameters are required.", new object[0]), new object[0]);
				}
				if (minArgs == 3 && count != 3) {
					throw ErrorFactory.P("Function", ErrorFactory.y("You must set three parameters.", new object[0]), new object[0]);
				}
				if (minArgs == 4 && count != 4) {
					throw ErrorFactory.P("Function", ErrorFactory.y("You must set four parameters.", new object[0]), new object[0]);
				}
				if (minArgs == 5 && count != 5) {
					throw ErrorFactory.P("Function", ErrorFactory.y("You must set five parameters.", new object[0]), new object[0]);
				}
				if (minArgs == 7 && count != 7) {
					throw ErrorFactory.P("Function", ErrorFactory.y("You must set seven parameters.", new object[0]), new object[0]);
				}
				if (minArgs == 8 && count != 8) {
					throw ErrorFactory.P("Function", ErrorFactory.y("Eight parameters are required.", new object[0]), new object[0]);
				}
			} else {
				// A negative bound disables that side of the check. For example, CASE has bounds 1
				// and 255, so zero or 256 arguments fail here.
				if (minArgs > -1 && count < minArgs) {
					throw ErrorFactory.P("Function", ErrorFactory.y("You must set {0} to {1} parameters.", new object[] { minArgs, maxArgs }), new object[0]);
				}
				if (maxArgs > -1 && count > maxArgs) {
					throw ErrorFactory.P("Function", ErrorFactory.y("You must set {0} to {1} parameters.", new object[] { minArgs, maxArgs }), new object[0]);
				}
			}
		}

		/// <summary>
		/// Treats both a CLR null and a SqlValue whose value type is NULL as null.
		/// </summary>
		protected bool IsNullValue(object value) {
			if (value == null) {
				return true;
			}
			return value is SqlValue && ((SqlValue)value).GetValueType() == SqlValueType.NULL;
		}

		/// <summary>
		/// NaN and both infinities become null, so they never reach a result as a double.
		/// </summary>
		protected object DoubleToValue(double value) {
			if (double.IsNaN(value) || double.IsInfinity(value)) {
				return null;
			}
			return value;
		}

		/// <summary>
		/// Only a boxed bool counts. A missing or differently typed option falls back to
		/// defaultValue.
		/// </summary>
		protected bool GetBooleanDbOption(IDataConnection connection, DbOptions option, bool defaultValue) {
			object value = connection.GetDbOption(option);
			if (value is bool) {
				return (bool)value;
			}
			return defaultValue;
		}

		/// <summary>
		/// A DateValue input returns the DateValue produced by its uK call. Anything else goes
		/// through the client converter, with defaultValue as the fallback.
		/// </summary>
		protected DateValue ToDateTimeValue(FunctionEvaluationContext ctx, object value, DateValue defaultValue) {
			if (value is DateValue) {
				return (DateValue)((DateValue)value).uK();
			}
			return ctx.GetClientConverter().GetValueAsRSBDateTime(value, defaultValue);
		}

		public abstract object Evaluate(FunctionEvaluationContext ctx, object[] args);
	}

	#endregion

	#region Identity

	/// <summary>
	/// Fetches column metadata using the names from the cache session's e(), v() and R(). At the
	/// first key column for which the session's A() collection has entries, it returns what jl
	/// gives for the lower-cased column name on the first entry. Exceptions during this lookup are
	/// swallowed. A non-DataConnection, a missing session, an empty R() or no match all yield null.
	/// </summary>
	internal sealed class ScopeIdentityFunction : ScalarFunctionBase
	{
		public ScopeIdentityFunction() : base( "SCOPE_IDENTITY", 16, 0, 0 )
		{}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {

			// ctx must be non-null here. The function takes no arguments, so Prepare never folds
			// it with a null context.
			IDataConnection connection = ctx.GetConnection();
			if(connection is DataConnection) {

				CacheSession statement = ((DataConnection) connection).GetCacheSession();
				
				if(statement != null && !StringHelper.IsNullOrEmpty(statement.R())) {

					try {
						ColumnInfo[] meta = connection.GetColumns(statement.e(), statement.v(), statement.R());

						for(int i = 0; meta != null && i < meta.Length; i++) {

							if(meta[i].GetIsKey()) {

								string columnName = meta[i].GetColumnName();

								ItemCollection<IPropertyBag> key = statement.A();

								if(key != null && key.GetCount() > 0 && columnName != null) {
    							    return key.ItemAt(0).jl(columnName.ToLower());
                                }
							}
						}
					}
					catch(Exception) {}
				}
			}

			return null;
		}
	}

	#endregion

	#region SqlAggregateFunction

	/// <summary>
	/// Aggregates take exactly one argument and report both IsSetFunction and IsAggregateFunction
	/// as true; the server-side flag is chosen per instance.
	/// </summary>
	internal abstract class AggregateFunctionBase : ScalarFunctionBase
	{
		private bool serverSide;

		public AggregateFunctionBase(string name, int returnType, bool isServerSide) : base(name, returnType, 1, 1) {
			this.serverSide = isServerSide;
		}

		public override bool IsSetFunction() {
			return true;
		}

		/// <summary>
		/// Overrides the folding Prepare of ScalarFunctionBase with the same type mapping as
		/// SqlFunctionBase.Prepare, so aggregates never fold to a static value. For example, MIN
		/// over an argument with code 14 keeps 14, while SUM over 14 reports 11.
		/// </summary>
		public override IFunctionArg Prepare(IFunctionArg[] args) {
			int returnType = GetReturnDataType(args);
			
			if(returnType == -99 && IsAggregateFunction()) {
				if(args.Length != 1) throw ErrorFactory.d("Wrong list of parameters in the aggregate function {0}", new object[] { GetName() });
				if(args[0].GetStaticBinding() != null) {
					SqlValue sv = args[0].GetStaticBinding();
					returnType  = sv.GetDataType();
					
				} else if(args[0].GetDynamicBinding() != null) {
					ColumnInfo col = args[0].GetDynamicBinding();
					returnType     = col.GetDataType();
				}				

				if     (StringHelper.IsKeyMatch("SUM", GetName())) {
					switch(returnType) {
					case 14:    returnType = 11; break; 
					case 10:
					case 11:   returnType = 12; break; 
					}
				}
				else if(StringHelper.IsKeyMatch("AVG", GetName()) || StringHelper.IsKeyMatch("MEDIAN", GetName())) {
					switch(returnType) {
						case 5:
						case 6:
						case 7:
						case 17:break;
						default:returnType = 8; break;
					}
				}
				else if(StringHelper.IsKeyMatch("COUNT", GetName())) {
					returnType = 11;
				}
				
				return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), returnType, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null);
			} else {
				return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), returnType, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null);						
			}
		}
		
		public override bool IsAggregateFunction() {
			return true;
		}
		
		public override bool IsServerSideFunction() {
			return serverSide;
		}

		public abstract override object Evaluate(FunctionEvaluationContext ctx, object[] args);
	}

	#endregion

	#region Count
	
	/// <summary>
	/// Evaluate returns the constant 1 whatever the argument; no running total is kept in this
	/// class.
	/// </summary>
	internal sealed class CountFunction2 : AggregateFunctionBase
	{
		public CountFunction2(bool isServerSide) : base( "COUNT", 11, isServerSide )
		{
		}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {
			return 1;
		}
	}
	
	#endregion
	
	#region Count_Big
	
	/// <summary>
	/// Same as CountFunction2, but reports return code 12.
	/// </summary>
	internal sealed class CountBigFunction2 : AggregateFunctionBase
	{
		public CountBigFunction2(bool isServerSide) : base( "COUNT_BIG", 12, isServerSide )
		{
		}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {
			return 1;
		}
	}
	#endregion

	#region Min
	
	/// <summary>
	/// Evaluate passes the first argument through unchanged, or returns null when there is none.
	/// The -99 code makes Prepare take the type from the argument.
	/// </summary>
	internal sealed class MinFunction3 : AggregateFunctionBase
	{
		public MinFunction3(bool isServerSide) : base( "MIN", -99, isServerSide )
		{
		}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {
			object returnValue;
			
			if(args != null && args.Length > 0) {
				returnValue = args[0];
			} else {
				returnValue = null; 
			}
			return returnValue;
		}
	}
	#endregion

	#region Max
	
	/// <summary>
	/// Mirrors MinFunction3: the first argument is passed through, and the type comes from the
	/// argument through -99.
	/// </summary>
	internal sealed class MaxFunction3 : AggregateFunctionBase
	{
		public MaxFunction3(bool isServerSide) : base( "MAX", -99, isServerSide )
		{
		}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {
			object returnValue;
			
			if(args != null && args.Length > 0) {
				returnValue = args[0];
			} else {
				returnValue = null; 
			}
			return returnValue;
		}
	}
	#endregion

	#region STRING_AGG
	
	/// <summary>
	/// Evaluate always yields null; only the name, code 16 and server-side flag carry information
	/// here.
	/// </summary>
	internal sealed class StringAggFunction2 : AggregateFunctionBase
	{
		public StringAggFunction2(bool isServerSide) : base( "STRING_AGG", 16, isServerSide )
		{
		}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {
			return null;
		}
	}
	#endregion
	
	#region Avg
	
	/// <summary>
	/// Evaluate converts the first argument to double, with 0 as the converter default, and returns
	/// the int 0 when there is no argument. Prepare reports code 8 unless the argument's code is 5,
	/// 6, 7 or 17.
	/// </summary>
	internal sealed class AverageFunction : AggregateFunctionBase
	{
		public AverageFunction(bool isServerSide) : base( "AVG", -99, isServerSide )
		{
		}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {
			object returnValue;
			
			if(args != null && args.Length > 0) {
				returnValue = converter.GetValueAsDouble(args[0], 0);
			} else {
				returnValue = 0;
			}
			return returnValue;
		}
	}

	#endregion

	#region case

	/// <summary>
	/// Handles both CASE forms over a flat argument list. args[0] is the operand, or null for the
	/// searched form. Condition/result pairs follow, and when the count is even a trailing ELSE
	/// value comes last. For example, 6 arguments are the operand, two pairs and an ELSE, while 5
	/// arguments are the operand and two pairs.
	/// </summary>
	internal sealed class CaseFunction : ScalarFunctionBase
	{
		private bool serverSide;
		
		public CaseFunction() : this( false )
		{
		}

		public CaseFunction(bool isServerSide) : base( "CASE", -99, 1, 255 )
		{
			this.serverSide = isServerSide;
		}

		public override object Evaluate(FunctionEvaluationContext ctx, object[] args) {
			if (args.Length > 0) {
				// odd is true when the count is even, which marks an ELSE value. size is the
				// highest index the pairs use, 4 for both 5 and 6 arguments.
				bool odd = (args.Length % 2) == 0;
				int size = odd ? args.Length - 2 : args.Length - 1;

				// A null operand selects the searched form. Each condition's ToString result goes
				// to StringHelper.Qc with false, and any exception, including a null condition
				// failing on ToString, counts as false.
				if(args[0] == null) {
					
					for (int i = 1; i <= size; i = i + 2) {

						bool l = false;
						try {
							l = StringHelper.Qc(args[i].ToString(), false);							
						} catch(Exception) { }
						
						if(l) return args[i + 1];
					}
					
				} else {
						
					// Otherwise the operand is tested against each WHEN value through comparer.H
					// with ComparisonType.EQUAL, and the first match returns its paired value.
					object leftOperand = args[0];
					
					for (int i = 1; i <= size; i = i + 2) {

						bool l = comparer.H(leftOperand, args[i], ComparisonType.EQUAL);
						
						if(l) return args[i + 1];
					}
						
				}
				
				return odd ? args[args.Length - 1] : (object) null;
			}
			return null;
		}

		/// <summary>
		/// Derives the return type from result positions only, never folding to a constant. Static
		/// non-NULL results are merged through MergeTypes, while a dynamic binding replaces the
		/// running type outright. With 6 arguments, i takes 1, 3 and then 4, because the step drops
		/// to one once i+2 passes size, so args[2], args[4] and the ELSE args[5] are read.
		/// </summary>
		public override IFunctionArg Prepare(IFunctionArg[] args) {

			bool odd = (args.Length % 2) == 0;
			int size = odd ? args.Length - 2 : args.Length - 1;

			int returnType = -99;

			for (int i = 1; i <= size; ) {
				if(args[i + 1].GetStaticBinding() != null) {
					if(args[i + 1].GetStaticBinding().GetValueType() != SqlValueType.NULL) {
						returnType = MergeTypes(returnType, args[i + 1].GetStaticBinding().GetDataType());
					}
				} else if(args[i + 1].GetDynamicBinding() != null) {
					returnType = args[i + 1].GetDynamicBinding().GetDataType();
				}

				i += odd && i + 2 > size ? 1 : 2;
			}

			return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), returnType, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null);
		}

		public override bool IsServerSideFunction() {
			return serverSide;
		}

		/// <summary>
		/// -99 or equal codes return type2. Among different codes from 10, 11 and 14 the result is
		/// 11, or 12 if either code is 12. One of 7, 8 or 15 combined with any of 7, 8, 10, 11, 12,
		/// 14 or 15 gives 8. Every other pair returns 16; for example, 12 with 5 gives 16.
		/// </summary>
		private static int MergeTypes(int type1, int type2) {
			if (type1 == -99) {
				return type2;
			} else if (type1 == type2) {
				return type2;
			} else if (type1 == 12) {
				switch(type2) {
				case 10:
				case 11:
				case 12:
				case 14: return 12;
				case 7:
				case 8:
				case 15: return 8;
				}
			} else if (type1 == 10 || type1 == 11 || type1 == 14) {
				switch(type2) {
				case 12:    return 12;
				case 10:
				case 11:
				case 14:    return 11;
				case 7:
				case 8:
				case 15:    return 8;
				}
			}
			else if (type1 == 8 || type1 == 15 || type1 == 7) {
				switch(type2) {
				case 7:
				case 8:
				case 10:
				case 11:
				case 12:
				case 14:
				case 15:    return 8;
				}
			}

			return 16;
		}

		/// <summary>
		/// One comparer shared by every CaseFunction for the simple-form equality test.
		/// </summary>
		private static ComparisonHelper comparer = new ComparisonHelper();
	}

	#endregion
}
