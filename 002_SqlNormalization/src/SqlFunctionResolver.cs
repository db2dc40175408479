/*
 * Finds the IFunction that implements a SQL function name, choosing among local implementations,
 * functions the server runs, and user or registered ones. A static store holds the built-ins and
 * global registrations, while each resolver lazily builds its own server-function map from
 * connection options plus globally registered server-side functions. Lookup asks the connection's
 * own resolver first, then searches these maps in an order set by the lookup type and a precedence
 * string read in InitializeResolver. SelectFunction and CanRunOnServer decide, for a formula
 * column in a statement, whether to look the name up as a server or a local function, recursing
 * into nested formula parameters.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	public sealed class SqlFunctionResolver : IFunctionResolver
	{
		/// <summary>
		/// Shared by every resolver; keys are upper-cased function names.
		/// </summary>
		private static OrderedStoreBase<string, IFunction> globalFunctions;
		/// <summary>
		/// Server-side functions registered globally; merged into a resolver's serverFunctions only
		/// when that map is first built, so one already built does not see later additions.
		/// </summary>
		private static ItemCollection<IFunction> serverFunctionList;

		/// <summary>
		/// Built once per resolver by GetServerFunctions, then cached.
		/// </summary>
		private KeyedMap<string, IFunction> serverFunctions;

		private KeyedMap<string, IFunction> userFunctions;

		private KeyedMap<string, IFunction> registeredFunctions;

		private SqlStatement statement;

		private readonly ConnectionBase connection;

		private bool useCustomFunctions = true;

		private IFunctionResolver sourceResolver;

		private string defaultPrecedence;

		private bool supportSeparateParams;

		static SqlFunctionResolver()
		{
			RegisterBuiltins();
		}

		public SqlFunctionResolver(ConnectionBase connection) : this(connection, null)
		{
		}

		/// <summary>
		/// With a parent, the user and registered maps are the same objects as the parent's, so
		/// additions through either resolver are seen by both. This path does not call
		/// InitializeResolver.
		/// </summary>
		public SqlFunctionResolver(ConnectionBase connection, SqlFunctionResolver parent)
		{
			this.connection = connection;
			if (parent != null)
			{
				registeredFunctions = parent.registeredFunctions;
				userFunctions = parent.userFunctions;
			}
		}

		/// <summary>
		/// Until this runs, sourceResolver and defaultPrecedence stay null and
		/// supportSeparateParams stays false.
		/// </summary>
		public void InitializeResolver()
		{
			sourceResolver = (IFunctionResolver)connection.GetService(typeof(IFunctionResolver));
			defaultPrecedence = connection.GetStringOption(DbOptions.SourceResolvesFunctions, "WithoutPrecedence");
			supportSeparateParams = connection.GetBoolOption(DbOptions.SupportServerFuncWithSeparateParams, false);
		}

		/// <summary>
		/// Calling it again replaces the whole store, so earlier non-server global registrations
		/// are dropped; serverFunctionList is left as it is.
		/// </summary>
		public static void RegisterBuiltins()
		{
			globalFunctions = FunctionStoreFactory.Create();
			globalFunctions.Set("CASE", new CaseFunction());
			globalFunctions.Set("CAST", new CastFunction());
			globalFunctions.Set("ISNULL", new IsNullFunction());
			globalFunctions.Set("SCOPE_IDENTITY", new ScopeIdentityFunction());
			globalFunctions.Set("SYSTEM_VARIABLE", new SystemVariableFunction());
		}

		/// <summary>
		/// The new resolver reads the connection options afresh, shares this resolver's user and
		/// registered maps, and is bound to the statement that ResolveFunction later passes to
		/// SelectFunction.
		/// </summary>
		public SqlFunctionResolver CreateForStatement(SqlStatement sqlStatement)
		{
			SqlFunctionResolver retVal = new SqlFunctionResolver(connection);
			retVal.InitializeResolver();
			retVal.userFunctions = userFunctions;
			retVal.registeredFunctions = registeredFunctions;
			retVal.useCustomFunctions = useCustomFunctions;
			retVal.statement = sqlStatement;
			return retVal;
		}

		/// <summary>
		/// Server-side functions go to the static list, all others into the global store under the
		/// upper-cased name; a null function or an empty name is ignored.
		/// </summary>
		public static void RegisterGlobalFunction(IFunction iFunction)
		{
			string namespaceUri = (iFunction != null) ? iFunction.GetName() : null;
			if (StringHelper.IsNullOrEmpty(namespaceUri))
			{
				return;
			}
			string key = namespaceUri.ToUpper();
			if (iFunction.IsServerSideFunction())
			{
				if (serverFunctionList == null)
				{
					serverFunctionList = new ItemCollection<IFunction>();
				}
				serverFunctionList.Add(iFunction);
			}
			else
			{
				globalFunctions.Set(key, iFunction);
			}
		}

		public void AddUserFunction(IFunction iFunction)
		{
			string namespaceUri = (iFunction != null) ? iFunction.GetName() : null;
			if (StringHelper.IsNullOrEmpty(namespaceUri))
			{
				return;
			}
			string key = namespaceUri.ToUpper();
			if (userFunctions == null)
			{
				userFunctions = new KeyedMap<string, IFunction>();
			}
			userFunctions.Put(key, iFunction);
		}

		public void SetUseCustomFunctions(bool bFlag)
		{
			useCustomFunctions = bFlag;
		}

		/// <summary>
		/// The connection's resolver answers first, and any exception it throws is ignored. Type 1
		/// searches only the global store. Type 2 searches the server map and, depending on
		/// precedence, may build a default function. Type 0 searches both, in an order set by
		/// precedence. If nothing is found, user functions are tried, then registered ones if
		/// custom functions are enabled.
		/// </summary>
		public IFunction Lookup(string funcName, int lookupFunctionType, string precedence)
		{
			if (precedence == null)
			{
				precedence = defaultPrecedence;
			}
			IFunction iFunction = null;
			if (sourceResolver != null)
			{
				try
				{
					iFunction = sourceResolver.Lookup(funcName, lookupFunctionType, precedence);
					if (iFunction != null)
					{
						return iFunction;
					}
				}
				catch (Exception)
				{
				}
			}
			KeyedMap<string, IFunction> serverFunctionMap = GetServerFunctions();
			string text = funcName.ToUpper();
			if (lookupFunctionType == 1)
			{
				if (globalFunctions.ContainsKey(text))
				{
					return globalFunctions.Get(text);
				}
			}
			else if (lookupFunctionType == 2)
			{
				if (serverFunctionMap.ContainsKey(text))
				{
					return serverFunctionMap.Get(text);
				}
				// FullFunction builds a default function for any name not in the server map, even
				// one in the global store.
				if (StringHelper.IsKeyMatch("FullFunction", precedence))
				{
					return CreateDefaultFunction(funcName);
				}
				// UnregisteredFunction builds one only for names the global store lacks.
				if (StringHelper.IsKeyMatch("UnregisteredFunction", precedence) && !globalFunctions.ContainsKey(text))
				{
					return CreateDefaultFunction(funcName);
				}
			}
			else if (lookupFunctionType == 0)
			{
				if (StringHelper.IsKeyMatch("WithoutPrecedence", precedence))
				{
					if (globalFunctions.ContainsKey(text))
					{
						return globalFunctions.Get(text);
					}
					if (serverFunctionMap.ContainsKey(text))
					{
						return serverFunctionMap.Get(text);
					}
				}
				else if (StringHelper.IsKeyMatch("Disable", precedence))
				{
					if (globalFunctions.ContainsKey(text))
					{
						return globalFunctions.Get(text);
					}
				}
				else
				{
					if (serverFunctionMap.ContainsKey(text))
					{
						return serverFunctionMap.Get(text);
					}
					if (globalFunctions.ContainsKey(text))
					{
						return globalFunctions.Get(text);
					}
				}
			}
			if (userFunctions != null && userFunctions.ContainsKey(text))
			{
				iFunction = userFunctions.Get(text);
			}
			if (iFunction == null && useCustomFunctions && registeredFunctions != null && registeredFunctions.ContainsKey(text))
			{
				iFunction = registeredFunctions.Get(text);
			}
			if (iFunction != null)
			{
				// A local-only lookup rejects a user or registered function that reports itself as
				// server side.
				if (lookupFunctionType == 1 && iFunction.IsServerSideFunction())
				{
					return null;
				}
				if (lookupFunctionType == 2 && !iFunction.IsServerSideFunction())
				{
					return iFunction;
				}
			}
			return iFunction;
		}

		/// <summary>
		/// When recustion is true, no query evaluation is fetched, so CanRunOnServer skips the
		/// executability check.
		/// </summary>
		public IFunction ResolveFunction(SqlFormulaColumn sqlFormulaColumn, bool recustion)
		{
			if (sourceResolver != null)
			{
				IFunction iFunction = sourceResolver.ResolveFunction(sqlFormulaColumn, recustion);
				if (iFunction != null)
				{
					return iFunction;
				}
			}
			IQueryEvaluation queryEvaluation = null;
			if (!recustion)
			{
				queryEvaluation = connection.GetQueryEvaluation();
			}
			return SelectFunction(this, queryEvaluation, statement, sqlFormulaColumn, defaultPrecedence);
		}

		/// <summary>
		/// Lookup with type 0 covers the connection's resolver, the global store and server map,
		/// and the user and registered maps, so a name already known to any of them is refused.
		/// </summary>
		public void Register(IFunction iFunction)
		{
			string namespaceUri = (iFunction != null) ? iFunction.GetName() : null;
			if (StringHelper.IsNullOrEmpty(namespaceUri))
			{
				return;
			}
			string text = namespaceUri.ToUpper();
			if (Lookup(namespaceUri, 0, defaultPrecedence) != null)
			{
				throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The function '{0}' already exists.", namespaceUri);
			}
			if (registeredFunctions == null)
			{
				registeredFunctions = new KeyedMap<string, IFunction>();
			}
			registeredFunctions.Put(text, iFunction);
		}

		/// <summary>
		/// Option names come first, each upper-cased and paired with a default function; the
		/// globally registered server-side functions are put in afterwards under their upper-cased
		/// names.
		/// </summary>
		public KeyedMap<string, IFunction> GetServerFunctions()
		{
			if (serverFunctions == null)
			{
				serverFunctions = new KeyedMap<string, IFunction>();
				string[] array = connection.GetStringArrayOption(DbOptions.ServerSideFunctions, null);
				for (int i = 0; array != null && i < array.Length; i++)
				{
					string text = array[i].ToUpper();
					if (!serverFunctions.ContainsKey(text))
					{
						serverFunctions.Put(text, CreateDefaultFunction(text));
					}
				}
				if (serverFunctionList != null)
				{
					for (int j = 0; j < serverFunctionList.GetCount(); j++)
					{
						IFunction iFunction = serverFunctionList.ItemAt(j);
						if (iFunction != null)
						{
							string name = iFunction.GetName();
							if (!StringHelper.IsNullOrEmpty(name))
							{
								serverFunctions.Put(name.ToUpper(), iFunction);
							}
						}
					}
				}
			}
			return serverFunctions;
		}

		public bool SupportsSeparateParams()
		{
			return supportSeparateParams;
		}

		/// <summary>
		/// The formula column's name is the function name. flag2 is true when the statement has no
		/// usable table, and flag says whether the connection allows queries without one. Disable
		/// gives a local implementation. FullFunction, when a table exists or table-less queries
		/// are allowed, looks up a server function and falls back to a default one. Otherwise
		/// CanRunOnServer chooses between a server and a local lookup.
		/// </summary>
		public static IFunction SelectFunction(SqlFunctionResolver resolver, IQueryEvaluation queryEvaluation, SqlStatement sqlStatement, SqlFormulaColumn sqlFormulaColumn, string text)
		{
			string columnName = sqlFormulaColumn.GetColumnName();
			bool flag = resolver.connection.GetBoolOption(DbOptions.SupportNoTableQuery, false);
			bool flag2 = sqlStatement == null || sqlStatement.GetTable() == null || SqlUtilities.IsNoTable(sqlStatement.GetTable().GetName());
			IFunction iFunction = null;
			if (text != null && StringSlicer.EqualsIgnoreCase(text, "Disable"))
			{
				iFunction = CreateDisabledFunction(resolver, columnName, flag2);
			}
			else if (text != null && StringSlicer.EqualsIgnoreCase(text, "FullFunction") && (!flag2 || flag))
			{
				try
				{
					// Lookup failures are swallowed here so that the default function below is
					// used.
					iFunction = resolver.Lookup(columnName, 2, null);
				}
				catch (Exception)
				{
				}
				if (iFunction == null)
				{
					iFunction = CreateDefaultFunction(columnName);
				}
			}
			else
			{
				if (CanRunOnServer(resolver, queryEvaluation, sqlStatement, sqlFormulaColumn))
				{
					iFunction = resolver.Lookup(columnName, 2, null);
				}
				else
				{
					iFunction = resolver.Lookup(columnName, 1, null);
				}
				// Under UnregisteredFunction, a name that neither lookup found still becomes a
				// SimpleFunction when a table exists or table-less queries are allowed.
				if (iFunction == null && text != null && StringSlicer.EqualsIgnoreCase(text, "UnregisteredFunction") && (!flag2 || flag))
				{
					iFunction = new SimpleFunction(columnName.ToUpper(), -99, 0, 1000);
				}
			}
			return iFunction;
		}

		/// <summary>
		/// A known local function stops at once with false, and a known server-side aggregate
		/// passes at once with true. Otherwise the query evaluation may reject this column, then
		/// the parameter checks run, and every nested formula parameter must pass the same test.
		/// For example, F(G(x)) with G local gives false.
		/// </summary>
		private static bool CanRunOnServer(SqlFunctionResolver resolver, IQueryEvaluation queryEvaluation, SqlStatement sqlStatement, SqlFormulaColumn sqlFormulaColumn)
		{
			string columnName = sqlFormulaColumn.GetColumnName();
			IFunction iFunction = resolver.Lookup(columnName, 0, null);
			if (iFunction != null)
			{
				if (!iFunction.IsServerSideFunction())
				{
					return false;
				}
				if (iFunction.IsAggregateFunction())
				{
					return true;
				}
			}
			if (queryEvaluation != null && sqlStatement != null)
			{
				// The column counts as not runnable on the server when the evaluation of the whole
				// statement lists it among unsupported elements.
				ItemCollection<object> unsupportedElements = queryEvaluation.CanExecute(new DataStatementBase(resolver.connection, new SQLQuery(new SqlParser(sqlStatement), 1))).GetUnsupportedElements();
				if (unsupportedElements != null && unsupportedElements.Contains(sqlFormulaColumn))
				{
					return false;
				}
			}
			if (HasMixedOrAggregateParams(resolver, sqlFormulaColumn, resolver.SupportsSeparateParams(), sqlStatement))
			{
				return false;
			}
			using (SqlCollectionEnum<SqlExpression> enumerator = sqlFormulaColumn.GetParameters().GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlExpression current = enumerator.Current;
					if (current is SqlFormulaColumn && !CanRunOnServer(resolver, queryEvaluation, sqlStatement, (SqlFormulaColumn)current))
					{
						return false;
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Only column parameters are examined. Without separate-parameter support, every column's
		/// table alias must match the first alias seen, so f(a.x, b.y) returns true. A column that
		/// resolves to a formula column of a nested query returns true when that formula's function
		/// is an aggregate.
		/// </summary>
		private static bool HasMixedOrAggregateParams(IFunctionResolver functionResolver, SqlFormulaColumn sqlFormulaColumn, bool supportSeparatedParams, SqlStatement sqlStatement)
		{
			string text = null;
			SqlCollection<SqlExpression> parameters = sqlFormulaColumn.GetParameters();
			for (int i = 0; i < parameters.Size(); i++)
			{
				SqlExpression sqlExpression = parameters.Get(i);
				if (!(sqlExpression is SqlGeneralColumn))
				{
					continue;
				}
				SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)sqlExpression;
				SqlTable table = sqlGeneralColumn.GetTable();
				if (table != null)
				{
					if (!supportSeparatedParams)
					{
						if (text != null)
						{
							if (!StringHelper.IsKeyMatch(text, table.GetAlias()))
							{
								return true;
							}
						}
						else
						{
							text = table.GetAlias();
						}
					}
				}
				// Runs for every column parameter, including ones with no table, so nested query
				// columns are checked for aggregates as well.
				sqlExpression = ResolveNestedColumn(sqlGeneralColumn, sqlStatement);
				if (!(sqlExpression is SqlFormulaColumn))
				{
					continue;
				}
				IFunction iFunction = functionResolver.Lookup(((SqlFormulaColumn)sqlExpression).GetColumnName(), 0, null);
				if (iFunction != null && iFunction.IsAggregateFunction())
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Only select statements with an aliased column table are searched. The FROM tables are
		/// tried first, then the joins, for a nested query with that alias that has a column with
		/// the column's alias. The first match is returned, otherwise the column itself.
		/// </summary>
		private static SqlExpression ResolveNestedColumn(SqlGeneralColumn sqlGeneralColumn, SqlStatement sqlStatement)
		{
			if (!(sqlStatement is SqlSelectStatement))
			{
				return sqlGeneralColumn;
			}
			if (sqlGeneralColumn.GetTable() == null || StringHelper.IsNullOrEmpty(sqlGeneralColumn.GetTable().GetAlias()))
			{
				return sqlGeneralColumn;
			}
			string alias = sqlGeneralColumn.GetTable().GetAlias();
			SqlCollection<SqlTable> tables = ((SqlSelectStatement)sqlStatement).GetTables();
			for (int i = 0; i < tables.Size(); i++)
			{
				SqlTable sqlTable = tables.Get(i);
				if (sqlTable.IsNestedQueryTable() && StringHelper.IsKeyMatch(sqlTable.GetAlias(), alias))
				{
					SqlQueryStatement query = sqlTable.GetQuery();
					SqlColumn sqlColumn = FindColumnByAlias(sqlGeneralColumn.GetAlias(), query.GetColumns());
					if (sqlColumn != null)
					{
						return sqlColumn;
					}
				}
			}
			SqlCollection<SqlJoin> joins = ((SqlSelectStatement)sqlStatement).GetJoins();
			for (int j = 0; j < joins.Size(); j++)
			{
				SqlJoin sqlJoin = joins.Get(j);
				if (sqlJoin.GetTable().IsNestedQueryTable() && StringHelper.IsKeyMatch(sqlJoin.GetTable().GetAlias(), alias))
				{
					SqlQueryStatement query2 = sqlJoin.GetTable().GetQuery();
					SqlColumn sqlColumn2 = FindColumnByAlias(sqlGeneralColumn.GetAlias(), query2.GetColumns());
					if (sqlColumn2 != null)
					{
						return sqlColumn2;
					}
				}
			}
			return sqlGeneralColumn;
		}

		/// <summary>
		/// First column whose alias matches by StringHelper.IsKeyMatch; null when the name is empty
		/// or the list is empty.
		/// </summary>
		private static SqlColumn FindColumnByAlias(string text, SqlCollection<SqlColumn> sqlCollection)
		{
			if (StringHelper.IsNullOrEmpty(text) || sqlCollection == null || sqlCollection.Size() == 0)
			{
				return null;
			}
			for (int i = 0; i < sqlCollection.Size(); i++)
			{
				if (StringHelper.IsKeyMatch(text, sqlCollection.Get(i).GetAlias()))
				{
					return sqlCollection.Get(i);
				}
			}
			return null;
		}

		/// <summary>
		/// The connection's resolver can only confirm server-side status, not deny it. Otherwise
		/// bFlag is passed on as recustion, and any exception while resolving gives false.
		/// </summary>
		public bool IsServerSideFunction(SqlTable sqlTable, SqlFormulaColumn sqlFormulaColumn, bool bFlag)
		{
			if (sourceResolver != null && sourceResolver.IsServerSideFunction(sqlTable, sqlFormulaColumn, bFlag))
			{
				return true;
			}
			try
			{
				IFunction iFunction = ResolveFunction(sqlFormulaColumn, bFlag);
				return iFunction != null && iFunction.IsServerSideFunction();
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// Names with a dedicated local class get a fresh instance; the aggregate classes receive
		/// !bFlag, where bFlag is the no-table result from SelectFunction. Any other name falls
		/// back to a local-only lookup.
		/// </summary>
		private static IFunction CreateDisabledFunction(IFunctionResolver functionResolver, string text, bool bFlag)
		{
			IFunction result;
			if (StringSlicer.EqualsIgnoreCase(text, "CAST"))
			{
				result = new CastFunction();
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "CASE"))
			{
				result = new CaseFunction();
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "ISNULL"))
			{
				result = new IsNullFunction();
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "COUNT"))
			{
				result = new CountFunction2(!bFlag);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "COUNT_BIG"))
			{
				result = new CountBigFunction2(!bFlag);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "SUM"))
			{
				result = new SumFunction2(!bFlag);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "AVG"))
			{
				result = new AverageFunction(!bFlag);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "MIN"))
			{
				result = new MinFunction3(!bFlag);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "MAX"))
			{
				result = new MaxFunction3(!bFlag);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "STRING_AGG"))
			{
				result = new StringAggFunction2(!bFlag);
			}
			else
			{
				result = functionResolver.Lookup(text, 1, null);
			}
			return result;
		}

		/// <summary>
		/// Known names get server-flavoured objects, such as IsNullFunction(true), which reports
		/// itself as server side. Any other name becomes a SimpleFunction that takes its return
		/// type from the global store when that store has the name with a type other than -99, and
		/// -99 otherwise.
		/// </summary>
		public static IFunction CreateDefaultFunction(string text)
		{
			IFunction iFunction;
			if (StringSlicer.EqualsIgnoreCase(text, "SUM"))
			{
				iFunction = new SimpleFunction("SUM", -99, 1, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "AVG"))
			{
				iFunction = new SimpleFunction("AVG", -99, 1, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "MIN"))
			{
				iFunction = new SimpleFunction("MIN", -99, 1, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "MAX"))
			{
				iFunction = new SimpleFunction("MAX", -99, 1, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "COUNT"))
			{
				iFunction = new SimpleFunction("COUNT", 11, 0, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "COUNT_BIG"))
			{
				iFunction = new SimpleFunction("COUNT_BIG", 12, 1, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "COUNT_DISTINCT"))
			{
				iFunction = new SimpleFunction("COUNT_DISTINCT", 11, 1, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "STRING_AGG"))
			{
				iFunction = new SimpleFunction("STRING_AGG", 16, 1, 1, bFlag: true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "CASE"))
			{
				iFunction = new CaseFunction(true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "CAST"))
			{
				iFunction = new CastFunction(true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "EXPR"))
			{
				iFunction = new SqlOperationParser(true);
			}
			else if (StringSlicer.EqualsIgnoreCase(text, "ISNULL"))
			{
				iFunction = new IsNullFunction(bFlag: true);
			}
			else
			{
				int dataType = -99;
				if (globalFunctions.ContainsKey(text))
				{
					IFunction iFunction2 = globalFunctions.Get(text);
					if (iFunction2 != null && iFunction2.GetReturnDataType(null) != -99)
					{
						dataType = iFunction2.GetReturnDataType(null);
					}
				}
				iFunction = new SimpleFunction(text, dataType, 0, 255);
			}
			return iFunction;
		}
	}
}
