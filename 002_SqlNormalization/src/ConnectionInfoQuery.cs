/*
 * Runs SELECT statements over connection-information and metadata tables by wrapping the current
 * connection in a ProxyConnection and sending execution through one of two lazily created data
 * accesses. The doMetaData flag, fixed at construction, picks the path. On the metadata path,
 * NormalizeStatement expands wildcards against the metadata source and clears the flag for a plain
 * SELECT *. On the other path it drops whichever catalog or schema column the database cannot use,
 * then defers to the base. Prepare runs pass-through, pre-execute hooks and normalization in that
 * order, and OpenResultSet then executes through whichever access doMetaData selects at that
 * moment.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
  /// <summary>
  /// Statement for connection information and metadata tables, executed through a wrapping connection.
  /// </summary>
  internal class ConnectionInfoQuery : DualTableQuery
  {
    /// <summary>
    /// Access for the non-metadata path, built on first use by GetDSAccess through
    /// selectDataAccess(false) and reused afterwards.
    /// </summary>
    private EvdeFen.Sql.IDataAccess driverTdsAccess1;
    /// <summary>
    /// Access for the metadata path, built on first use through selectDataAccess(true); it layers a
    /// DataAccessProxy over an ExecModel.
    /// </summary>
    private EvdeFen.Sql.IDataAccess driverTdsAccess2;
    /// <summary>
    /// Set by the constructor, but NormalizeStatement clears it for a simple SELECT *, so every
    /// later GetDSAccess call returns driverTdsAccess1.
    /// </summary>
    private bool doMetaData;

    /// <summary>
    /// Passed to BuildNormalizationOption on every Normalize call; the array is public, static and
    /// mutable, so changing an entry affects all instances.
    /// </summary>
    public static string[] NormalizationOptionNames = new string[] { "ImplicitNaturalJoin", "TableExprWithQuery", "ConstantColumn", "Distinct", "SemiAntiJoinEXISTS", "CriteriaWithNot", "DistinctFrom", "Criteria", "MinimizeCriteria", "ResolveTableAlias", "FixUniqueAlias", "CriteriaInJoin", "OperationExpression", "AppendNestedQueryTableName", "FormulaAlias", "NestedJoin", "PredictTrue", "EquiInnerJoin", "StrExprOrderBy", "RemoveDistinctIfColumnUnique", "ConcatFlatten", "ReplaceAliasInGroupBy", "ReplaceAliasInOrderBy", "ReplaceAliasInHaving", "EmptyGroupBy", "WrapSubExpr", "DummyTable" };

    /// <summary>
    /// Created by GetConnection_EvdeFen on first use, then shared by Prepare, OpenResultSet and
    /// both data accesses.
    /// </summary>
    private ConnectionInfoQuery.ProxyConnection connection;

    /// <summary>
    /// Creates a new ConnectionInfoQuery.
    /// </summary>
    public ConnectionInfoQuery(bool isMetaData)
    {
      doMetaData = isMetaData;
    }

    /// <summary>
    /// The parameterless form selects the metadata path.
    /// </summary>
    public ConnectionInfoQuery() : this(true)
    {

    }

    public override EvdeFen.Sql.IDataStatement Prepare()
    {
      // The finally block resets the flag even when pass-through or normalization throws.
      IsPreparing = true;

      try
      {
        // Pass-through inspects the statement before NormalizeStatement rewrites or replaces the
        // parser.
        ApplyPassThrough();
        OnBeforeExecute();
        NormalizeStatement();

        // The statement is built over the proxy with an attempt value of 1; OpenResultSet later
        // replaces it with one built from the current Attempt.
        CurrentStatement = new DataStatementBase(GetConnection_EvdeFen(), new EvdeFen.Sql.SQLQuery(Parser, 1));
        return null;
      }
      finally
      {
        IsPreparing = false;
      }
    }

    /// <summary>
    /// Returns false unconditionally; on the metadata path normalization is instead run explicitly
    /// from NormalizeStatement.
    /// </summary>
    public override bool ShouldNormalize()
    {
      return false;
    }

    public override void Normalize(EvdeFen.Sql.SqlParser sqlStatement)
    {
      // The option is rebuilt from NormalizationOptionNames on every call, and Session must be an
      // IDataConnection or the cast throws.
      EvdeFen.Sql.NormalizationOption opt = EvdeFen.Sql.NormalizationOption.BuildNormalizationOption(NormalizationOptionNames);
      EvdeFen.Sql.SqlParser.Normalize(sqlStatement, (EvdeFen.Sql.IDataConnection)Session, opt);
    }

    public override void NormalizeStatement()
    {
      if (doMetaData)
      {
        // sourceTable is captured before the parser is replaced by the wildcard expansion.
        sourceTable = GetTable3();
        // For SELECT * FROM t the expansion alone is enough: modifiers and Normalize are skipped,
        // and the flag moves later data access to the non-metadata path.
        if (IsSimpleSelectAll(Parser.GetSelect()))
        {
          ReplaceParser(WildcardExpander.ExpandForMetadataSource(Parser, this));
          doMetaData = false;
        }
        else
        {
          // Any other shape, such as SELECT * FROM t WHERE x = 1, is expanded, modified and then
          // normalized with the class's own option list.
          ReplaceParser(WildcardExpander.ExpandForMetadataSource(Parser, this));
          ApplyModifiers();
          Normalize(Parser);
        }
      }
      else
      {
        // Columns are only removed when the database reports that it supports just one of catalog
        // or schema.
        bool catalogOnly = Connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsOnlyCatalogOrSchema, false);
        if (catalogOnly)
        {
          bool multipleCatalogs = Connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
          bool multipleSchemas = Connection.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false);
          string[] remove = null;
          // If multiple catalogs are supported but not multiple schemas, SchemaName is removed,
          // and the reverse removes CatalogName; when both flags match, remove stays null and no
          // column is dropped.
          if (multipleCatalogs && !multipleSchemas)
            remove = new string[] { "SchemaName" };
          else if (!multipleCatalogs && multipleSchemas)
            remove = new string[] { "CatalogName" };

          if (remove != null && (remove.Length > 0))
          {
            ExcludeColumnsModifier modifier = new ExcludeColumnsModifier(remove);
            modifier.Modify(Parser);
          }
        }
        // Base normalization runs whether or not a column was removed.
        base.NormalizeStatement();
      }
    }

    public override void ApplyPassThrough()
    {
      base.ApplyPassThrough();
      // Collects every source table of the statement, so joins and nested tables are checked by
      // name as well.
      SqlCollection<SqlTable> sourceTables = EvdeFen.Sql.SqlUtilities.GetSourceTables(Parser.GetStatement());
      bool isConnectionPropertiesQuery = false;
      foreach (SqlTable t1 in sourceTables)
      {
        isConnectionPropertiesQuery = StringHelper.IsKeyMatch("sys_connection_properties", t1.GetName()) || StringHelper.IsKeyMatch("sys_connection_props", t1.GetName());
      }

      // The log entry is written only when pass-through is allowed and the table check above is
      // true.
      if (AllowPassThrough && isConnectionPropertiesQuery)
      {
        Connection.LogByFlags(ConnectionPermissions.u, "SELECT SYS_CONNECTIONPROPS");
      }
    }

    /// <summary>
    /// Returns a fixed value per target table for a SELECT; any other statement type defers to the
    /// base.
    /// </summary>
    public override int GetRetryCount()
    {
      int result;
      if (Parser.GetStatement() is EvdeFen.Sql.SqlSelectStatement)
      {
        // The sys_sqlinfo, sys_information and sys_connection_hierarchy tables give 0.
        if (StringHelper.IsKeyMatch("sys_sqlinfo", Parser.GetSelect().GetTableName())
          || StringHelper.IsKeyMatch("sys_information", Parser.GetSelect().GetTableName())
          || StringHelper.IsKeyMatch("sys_connection_hierarchy", Parser.GetSelect().GetTableName()))
        {
          result = 0;
        }
        else if (StringHelper.IsKeyMatch("sys_connection_properties", Parser.GetSelect().GetTableName())
          || StringHelper.IsKeyMatch("sys_connection_props", Parser.GetSelect().GetTableName()))
        {
          result = 1;
        }
        else if (StringHelper.IsKeyMatch("sys_options", Parser.GetSelect().GetTableName()))
        {
          // A SELECT on sys_options returns 4; any other table name falls through to 6.
          result = 4;
        }
        else
        {
          result = 6;
        }
      }
      else
      {
        result = base.GetRetryCount();
      }

      return result;
    }

    /// <summary>
    /// Maps the lower-cased target to its columns; the map stays empty when no target is given.
    /// </summary>
    protected internal override KeyedMap<string, ColumnCollection> CreateDualTableMap(string catalog, string schema, string target, ItemCollection<EvdeFen.Sql.SqlJoin> joins)
    {
      // Columns are fetched through GetDSAccess before target is checked, so a data access is
      // created even when target is empty.
      EvdeFen.Sql.ColumnInfo[] cols = GetDSAccess().GetColumns(catalog, schema, target, null);

      KeyedMap<string, ColumnCollection> result = new KeyedMap<string, ColumnCollection>();
      // Without a target the returned map has no entries, although the column lookup above has
      // already run.
      if (!StringHelper.IsNullOrEmpty(target))
      {
        result.v(target.ToLower(), new ColumnCollection(cols));
      }
      return result;
    }

    /// <summary>
    /// Executes the statement through the selected data access.
    /// </summary>
    public override EvdeFen.Sql.IResultSet OpenResultSet()
    {
      // A fresh SQLQuery per open carries the current Attempt, so a repeated open uses the new
      // attempt value.
      EvdeFen.Sql.SQLQuery stmt = new EvdeFen.Sql.SQLQuery(Parser, Attempt, null, null);

      // CurrentStatement is replaced so that it always describes the execution in progress.
      CurrentStatement = new DataStatementBase(GetConnection_EvdeFen(), stmt);

      // GetDSAccess is read at this point, so the path is whatever doMetaData holds after
      // normalization.
      return GetDSAccess().ExecuteQuery(CurrentStatement, Parameters, ExecutionFlags);
    }

    /// <summary>
    /// Returns one of two cached accesses; each one is created at most once per instance, and the
    /// choice follows doMetaData at call time.
    /// </summary>
    private EvdeFen.Sql.IDataAccess GetDSAccess()
    {
      EvdeFen.Sql.IDataAccess result;

      if (doMetaData)
      {
        if (driverTdsAccess2 == null)
        {
          driverTdsAccess2 = selectDataAccess(true);
        }
        result = driverTdsAccess2;
      }
      else
      {
        if (driverTdsAccess1 == null)
        {
          driverTdsAccess1 = selectDataAccess(false);
        }
        result = driverTdsAccess1;
      }

      return result;
    }

    /// <summary>
    /// The metadata path layers ExecModel and DataAccessProxy over the proxy and tries to connect;
    /// the other path reads straight from Connection through a ConnectionAccessor.
    /// </summary>
    private EvdeFen.Sql.IDataAccess selectDataAccess(bool forMetaData)
    {
      ProxyConnection evdeFen = GetConnection_EvdeFen();
      EvdeFen.Sql.IDataAccess driverTdsAccess;
      if (forMetaData)
      {
        driverTdsAccess = new ExecModel(evdeFen, new ConnectionAccessor(Connection));
        driverTdsAccess = new DataAccessProxy(evdeFen, driverTdsAccess);
        try
        {
          driverTdsAccess.Connect();
        }
        catch (Exception)
        {
          // Ignore
        }
      }
      else
      {
        driverTdsAccess = new ConnectionAccessor(Connection);
      }

      // Installs the access on the shared proxy, so ResolveDataAccess returns whichever access was
      // created most recently.
      evdeFen.SetDataAccess(driverTdsAccess);

      return driverTdsAccess;
    }

    /// <summary>
    /// Lazily creates the single proxy; repeated calls return the same instance.
    /// </summary>
    private ProxyConnection GetConnection_EvdeFen()
    {
      ProxyConnection evdeFen;
      if (connection == null)
      {
        connection = new ProxyConnection(Connection);
      }
      evdeFen = connection;
      return evdeFen;
    }

    /// <summary>
    /// True for a plain SELECT * over a single table without criteria, ordering, grouping or limit.
    /// </summary>
    private static bool IsSimpleSelectAll(EvdeFen.Sql.SqlQueryStatement query)
    {
      // Requires no criteria, no join, empty or absent ORDER BY and GROUP BY, a table whose
      // Resolve() returns itself, no limit, and exactly one column that is a wildcard. SELECT a
      // FROM t fails the last test, and SELECT * FROM t ORDER BY a fails the ordering test.
      return query.GetCriteria() == null
        && !query.IsJoinQuery()
        && (query.GetOrderBy() == null || query.GetOrderBy().Size() == 0)
        && (query.GetGroupBy() == null || query.GetGroupBy().Size() == 0)
        && query.GetTable() != null
        && ReferenceEquals(query.GetTable().Resolve(), query.GetTable())
        && query.GetLimitExpr() == null
        && query.GetColumns().Size() == 1
        && query.GetColumns().Get(0) is EvdeFen.Sql.SqlWildcardColumn;
    }

    /// <summary>
    /// A connection that delegates to the underlying connection, stores a data access and
    /// registers the type helper functions.
    /// </summary>
    private sealed class ProxyConnection : ConnectionBase, EvdeFen.Sql.IDataConnection
    {
      /// <summary>
      /// Target for almost every call; the proxy overrides only a few answers, such as the
      /// SourceResolvesFunctions option and the data access once one is set.
      /// </summary>
      private DataConnection source;
      /// <summary>
      /// Resolver built from the source's evaluator, holding the two helper functions registered in
      /// the constructor.
      /// </summary>
      private SqlFunctionResolver functionResolver;
      /// <summary>
      /// Null until SetDataAccess runs; while it is null, ResolveDataAccess falls back to the
      /// source.
      /// </summary>
      private EvdeFen.Sql.IDataAccess dataAccess;
      /// <summary>
      /// Built by the first GetEvaluationContext call and returned unchanged afterwards.
      /// </summary>
      private EvdeFen.Sql.FormulaEvaluationContext metaDataContext;
      private string queryId = "Q-Id";

      /// <summary>
      /// Construct a new connection wrapper around the given connection and register the helper functions.
      /// </summary>
      public ProxyConnection(DataConnection source)
      {
        this.source = source;
        // The resolver is initialized before the helper functions are registered into it.
        functionResolver = new SqlFunctionResolver(this, this.source.CreateEvaluator());
        functionResolver.InitializeResolver();
        try
        {
          functionResolver.Register(new ConnectionInfoQuery.DataTypeFunction());
          functionResolver.Register(new ScaleFunction());
        }
        catch (Exception)
        {

        }
      }

      /// <summary>
      /// Prefers the access installed by selectDataAccess and otherwise uses the one from the
      /// source.
      /// </summary>
      public EvdeFen.Sql.IDataAccess ResolveDataAccess()
      {
        EvdeFen.Sql.IDataAccess result;
        if (this.dataAccess != null)
        {
          result = dataAccess;
        }
        else
        {
          result = source.GetDataAccess2();
        }
        return result;
      }

      public EvdeFen.Sql.IDataAccess GetMetadataAccess()
      {
        return source.CreateLoggedDataAccess();
      }

      public CacheConnection GetSessionState()
      {
        return source.GetLinkedCache();
      }

      public EvdeFen.Sql.IRealDbDataAccess GetRealDbAccess(bool requiresLongLived)
      {
        return source.CreateCacheAccess(requiresLongLived);
      }

      public IParameterResolver GetDataSource()
      {
        return source.CreateDefaultOptions();
      }

      public string GetCatalogName()
      {
        return source.GetCatalogName();
      }

      public string GetSchemaName()
      {
        return source.GetSchemaName();
      }

      public ItemCollection<string> ListConnectionPropertyNames()
      {
        return source.ListConnectionPropertyNames();
      }

      public string GetConnectionProperty(string prop)
      {
        string result;
        if (StringHelper.IsKeyMatch("", prop))
        {
          result = "false";
        }
        else
        {
          result = source.GetConnectionProperty(prop);
        }
        return result;
      }

      public bool GetBoolProperty(string prop, bool default_)
      {
        try
        {
          // A CodedException raised by this call yields default_ instead of propagating.
          return StringHelper.Qc(GetConnectionProperty(prop), default_);
        }
        catch (CodedException)
        {
          return default_;
        }
      }

      public int GetIntProperty(string prop, int default_)
      {
        return source.GetIntProperty(prop, default_);
      }

      public object GetDbOptionValue(EvdeFen.Sql.DbOptions profile)
      {
        return GetDbOption(profile);
      }
      public string GetStringOption(EvdeFen.Sql.DbOptions option, string defaultValue)
      {
        object value = GetDbOption(option);
        // A string is returned as is and a string[] goes to StringHelper.Qh with ","; any other
        // value, including null, gives defaultValue.
        return value is string ? (string)value : (value is string[] ? StringHelper.Qh(",", (string[])value, true) : defaultValue);
      }
      public string[] GetStringArrayOption(EvdeFen.Sql.DbOptions option, string[] defaultValue)
      {
        object value = GetDbOption(option);
        // These typed getters check the runtime type before casting, so a mismatched or missing
        // option returns the default rather than throwing.
        return value is string[] ? (string[])value : defaultValue;
      }
      public bool GetBoolOption(EvdeFen.Sql.DbOptions option, bool defaultValue)
      {
        object value = GetDbOption(option);
        // Because GetDbOption returns the string "Disable" for SourceResolvesFunctions, this
        // getter returns defaultValue for that option.
        return value is bool ? (bool)value : defaultValue;
      }
      public int GetIntOption(EvdeFen.Sql.DbOptions option, int defaultValue)
      {
        object value = GetDbOption(option);
        return value is int ? (int)value : defaultValue;
      }

      public string GetQueryId()
      {
        return queryId;
      }
      public void SetQueryId(string s)
      {
        queryId = s;
      }

      public bool HasProperty(string on)
      {
        return source.IsKnownOption(on);
      }

      public string GetIdentifierQuote()
      {
        return source.GetFullConnectionString();
      }
      public EvdeFen.Sql.SourceDataTimeFormats GetTimeFormats()
      {
        return null;
      }

      public ValueConverter2 GetNumericFormats()
      {
        return source.GetTableCommands();
      }
      public ValueConverter2 GetDateFormats()
      {
        return source.GetViewCommands();
      }

      public ValueConverter2 GetStringFormats()
      {
        return source.GetProcCommands();
      }

      public void SetConnectionProperty(string property, string value)
      {
        source.SetConnectionProperty(property, value);
      }
      public EvdeFen.Sql.CatalogInfo[] GetCatalogs()
      {
        return source.GetCatalogs();
      }
      public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog)
      {
        return source.GetSchemas(catalog);
      }
      public EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string tableNamePattern)
      {
        return source.GetTables(catalog, schema, tableNamePattern);
      }
      public EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schema, string tableNamePattern)
      {
        return source.GetViews(catalog, schema, tableNamePattern);
      }
      public EvdeFen.Sql.ColumnInfo[] GetColumns(string catalogName, string schemaName, string tableName)
      {
        return source.GetColumns(catalogName, schemaName, tableName);
      }
      public EvdeFen.Sql.SpInfo[] GetProcedures(string catalogName, string schemaName, string procedureName)
      {
        return source.GetProcedures(catalogName, schemaName, procedureName);
      }
      public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalogName, string schemaName, string procedureName)
      {
        return source.GetProcedureParameters(catalogName, schemaName, procedureName);
      }

      public object GetDbOption(EvdeFen.Sql.DbOptions option)
      {
        object result;
        // Every option getter on the proxy passes through here, so this forced value hides the
        // source's own setting everywhere on the proxy.
        if (option == EvdeFen.Sql.DbOptions.SourceResolvesFunctions)
        {
          result = "Disable";
        }
        else
        {
          result = source.GetDbOption(option);
        }
        return result;
      }

      /// <summary>
      /// Returns a cached evaluation context in which resolving functions at the source is disabled.
      /// </summary>
      public EvdeFen.Sql.FormulaEvaluationContext GetEvaluationContext()
      {
        EvdeFen.Sql.FormulaEvaluationContext result;
        // Created once, so the Disable setting applied below holds for every later caller of this
        // proxy.
        if (metaDataContext != null)
        {
          result = metaDataContext;
        }
        else
        {
          StatementFormulaContext context = new StatementFormulaContext(this, null, null);
          // Matches the value forced in GetDbOption, so evaluation through this context also skips
          // resolving functions at the source.
          context.SetOption(EvdeFen.Sql.DbOptions.SourceResolvesFunctions, "Disable");
          metaDataContext = context;
          result = metaDataContext;
        }
        return result;
      }

      public EvdeFen.Sql.NormalizationOption GetNormalizationOption()
      {
        // Built fresh on each call from the library defaults, not from the query's
        // NormalizationOptionNames list.
        EvdeFen.Sql.NormalizationOption defaultFixes = EvdeFen.Sql.NormalizationOption.BuildNormalizationOption(EvdeFen.Sql.NormalizationOption.DEFAULT_NORMALIZATIONS);
        return defaultFixes;
      }

      public ILogSettings GetFunctionSet()
      {
        return source.GetDefaultOptions();
      }

      public void RegisterFunction(EvdeFen.Sql.IFunction newFunc)
      {
        source.RegisterFunction(newFunc);
      }
      public EvdeFen.Sql.IFunctionResolver GetFunctionResolver(EvdeFen.Sql.SqlStatement s)
      {
        EvdeFen.Sql.IFunctionResolver result;
        // A null statement gets the shared resolver; any other statement gets its own resolver
        // derived from it.
        if (s == null) {
          result = functionResolver;
        } else {
          result = functionResolver.CreateForStatement(s);
        }
        return result;
      }
      public EvdeFen.Sql.IQueryEvaluation GetQueryEvaluation()
      {
        return source.GetQueryEvaluation();
      }

      public CacheSession GetQueryCache()
      {
        return source.GetCacheSession();
      }

      public EvdeFen.Sql.ILogger GetLogger()
      {
        return source.GetLogger();
      }

      public object GetService(Type type)
      {
        return source.ResolveExtension(type);
      }

      public void WriteLog(int level, EvdeFen.Sql.ILogModule module, string message, params object[] parms)
      {
        source.LogMessage(level, module, message, parms);
      }

      public void ResetState()
      {
        source.FlushPending();
      }
      public void SetSessionInfo(string tblNameAsKey, string key, string value)
      {
        source.CreateTable(tblNameAsKey, key, value);
      }

      public KeyedMap<string, ColumnCollection> GetColumnMap(EvdeFen.Sql.SqlStatement statement)
      {
        return source.ExecuteStatementCache(statement);
      }

      public ConnectionCapabilities GetConnectionPool()
      {
        return source.CreateBuilder();
      }
      public uint GetTimeoutSeconds()
      {
        return source.GetConnectionFlags();
      }

      public DataConnection GetOwner()
      {
        return source.GetConnection();
      }

      public void ClearCache()
      {
        source.ReleaseCustomTokens();
      }

      public BulkRowsTable GetErrorHandler()
      {
        return source.GetSessionConnection();
      }
      public ItemCollection<string> ListTableNames(string tableName)
      {
        return source.ListPropertyNames(tableName);
      }
      /// <summary>
      /// The parameter named source shadows the field; only dataAccess is assigned and the wrapped
      /// connection is left unchanged.
      /// </summary>
      internal void SetDataAccess(EvdeFen.Sql.IDataAccess source)
      {
        dataAccess = source;
      }


    }

    /// <summary>
    /// Function returning the data type name for a type code.
    /// </summary>
    public sealed class DataTypeFunction : ScalarFunctionBase
    {
      /// <summary>
      /// Registered in ProxyConnection's constructor under the name given here.
      /// </summary>
      public DataTypeFunction() : base("_EF_DATA_TYPE_", 16, 1, 1)
      {
      }

      public override object Evaluate(EvdeFen.Sql.FunctionEvaluationContext context, object[] args)
      {
        ValidateArguments(args);
        object dataType;
        int type;

        // A null argument gives "varchar", the same result as an unlisted code.
        if (IsNullValue(args[0]))
        {
          dataType = "varchar";
        }
        else
        {
          // The argument is converted to an int before the switch, so numeric values of other
          // types are matched too.
          type = converter.GetValueAsInt(args[0], 16);

          // Each listed code maps to one type name, for example 11 to "int" and 12 to "bigint";
          // any code not listed falls to the default "varchar".
          switch (type)
          {
            case 12:
              dataType = "bigint";
              break;

            case 1:
              dataType = "binary";
              break;

            case 3:
              dataType = "bool";
              break;

            case 14:
              dataType = "tinyint";
              break;

            case 5:
              dataType = "date";
              break;

            case 7:
              dataType = "decimal";
              break;

            case 8:
              dataType = "real";
              break;

            case 11:
              dataType = "int";
              break;

            case 15:
              dataType = "float";
              break;

            case 10:
              dataType = "smallint";
              break;

            case 17:
              dataType = "time";
              break;

            case 6:
              dataType = "datetime";
              break;

            case 16:
              dataType = "varchar";
              break;

            case 9:
              dataType = "uuid";
              break;

            default:
              dataType = "varchar";
              break;
          }
        }
        return dataType;
      }
    }

    /// <summary>
    /// Function returning the scale for a type code.
    /// </summary>
    public sealed class ScaleFunction : ScalarFunctionBase
    {
      /// <summary>
      /// Registered next to DataTypeFunction in ProxyConnection's constructor.
      /// </summary>
      public ScaleFunction() : base("_EF_GET_SCALE_", 11, 1, 1)
      {
      }

      public override object Evaluate(EvdeFen.Sql.FunctionEvaluationContext context, object[] args)
      {
        ValidateArguments(args);
        object obj;

        // A null argument yields a boxed 0 without calling the factory.
        if (IsNullValue(args[0]))
        {
          obj = 0;
        }
        else
        {
          // Any non-null argument is converted to an int and passed to ColumnFactory.f.
          int type = converter.GetValueAsInt(args[0], 0);

          obj = ColumnFactory.f(type);
        }

        return obj;
      }
    }
  }
}
