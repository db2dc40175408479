/*
 * Implements IDataConnection by forwarding every member to the ConnectionBase held in Inner. A
 * subclass can override any virtual member to intercept that one call while all others pass
 * through unchanged. The proxy keeps no state besides Inner. No constructor sets Inner, so it must
 * be assigned before the first call; otherwise each member throws NullReferenceException.
 */
using System;
using System.Data.Common;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class DataConnectionProxy : ConnectionBase, IDataConnection
	{
		/// <summary>
		/// The only forwarding target. It is protected internal so subclasses and code in this
		/// assembly can assign or swap it.
		/// </summary>
		protected internal ConnectionBase Inner;

		#region IDataConnection implementation

		/// <summary>
		/// Returns the inner connection's data access as is; the proxy adds no wrapping of its own.
		/// </summary>
		public virtual IDataAccess GetDataAccess()
        {
			return Inner.GetDataAccess();
		}

		public virtual IDataAccess ExceptionWrapper()
        {
			return Inner.ExceptionWrapper();
		}

		/// <summary>
		/// realOnly is passed through unchanged, so its effect is decided entirely by the inner
		/// connection.
		/// </summary>
		public virtual IRealDbDataAccess GetRealDataAccess(bool realOnly)
        {
			return Inner.GetRealDataAccess(realOnly);
		}

		public virtual CacheConnection GetOptions()
        {
			return Inner.GetOptions();
		}

		public virtual IParameterResolver GetConnectionInfo()
        {
			return Inner.GetConnectionInfo();
		}

		public virtual string GetCatalogName()
        {
			return Inner.GetCatalogName();
		}

		public virtual string GetSchemaName()
        {
			return Inner.GetSchemaName();
		}

        /// <summary>
        /// Non-virtual, so a subclass can hide but not override it. Calls made through
        /// IDataConnection still reach this forwarder.
        /// </summary>
        public ItemCollection<string> ListConnectionPropertyNames()
        {
            return Inner.ListConnectionPropertyNames();
        }

		public virtual string GetConnectionProperty(string name)
        {
			return Inner.GetConnectionProperty(name);
		}

		/// <summary>
		/// Writes go straight to the inner connection; the proxy keeps no copy of any property.
		/// </summary>
		public virtual void SetConnectionProperty(string name, string value)
        {
			Inner.SetConnectionProperty(name, value);
		}

		public virtual CatalogInfo[] GetCatalogs()
        {
			return Inner.GetCatalogs();
		}

		public virtual SchemaInfo[] GetSchemas(string catalog)
        {
			return Inner.GetSchemas(catalog);
		}

		/// <summary>
		/// Catalog, schema and table filters are handed over exactly as given, nulls included.
		/// </summary>
		public virtual TableInfo[] GetTables(string catalog, string schema, string table)
        {
			return Inner.GetTables(catalog, schema, table);
		}

		public virtual TableInfo[] GetViews(string catalog, string schema, string view)
        {
			return Inner.GetViews(catalog, schema, view);
		}

		public virtual ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
			return Inner.GetColumns(catalog, schema, table);
		}

		public virtual SpInfo[] GetProcedures(string catalog, string schema, string procedure)
        {
			return Inner.GetProcedures(catalog, schema, procedure);
		}

		public virtual SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
        {
			return Inner.GetProcedureParameters(catalog, schema, procedure);
		}

		/// <summary>
		/// GetDbOption and GetDbOptionValue forward the same DbOptions value to two different inner
		/// members.
		/// </summary>
		public virtual object GetDbOption(DbOptions opt)
        {
			return Inner.GetDbOption(opt);
		}

		public string GetConnectionUrl()
        {
			return Inner.GetConnectionUrl();
		}

		public void SetDefaultCatalog(string catalog)
        {
			Inner.SetDefaultCatalog(catalog);
		}

		public virtual void RegisterFunction(IFunction func)
        {
			Inner.RegisterFunction(func);
		}

		/// <summary>
		/// The default value travels with each option call, so the fallback for a missing option is
		/// applied by the inner connection.
		/// </summary>
		public virtual bool GetBoolOption(string opt, bool defaultValue)
        {
			return Inner.GetBoolOption(opt, defaultValue);
		}

		public virtual int GetIntOption(string opt, int defaultValue)
        {
			return Inner.GetIntOption(opt, defaultValue);
		}

		public virtual object GetDbOptionValue(DbOptions opt)
        {
			return Inner.GetDbOptionValue(opt);
		}

		public virtual string GetStringDbOption(DbOptions opt, string defaultValue)
        {
			return Inner.GetStringDbOption(opt, defaultValue);
		}

		public virtual string[] GetStringArrayDbOption(DbOptions opt, string[] defaultValue)
        {
			return Inner.GetStringArrayDbOption(opt, defaultValue);
		}

		public virtual bool GetBoolDbOption(DbOptions opt, bool defaultValue)
        {
			return Inner.GetBoolDbOption(opt, defaultValue);
		}

		public virtual int GetIntDbOption(DbOptions opt, int defaultValue)
        {
			return Inner.GetIntDbOption(opt, defaultValue);
		}

		public virtual bool HasConnectionProperty(string opt)
        {
			return Inner.HasConnectionProperty(opt);
		}

		public virtual string GetDataSourceName()
        {
			return Inner.GetDataSourceName();
		}

		public virtual SourceDataTimeFormats GetDateTimeFormats()
        {
			return Inner.GetDateTimeFormats();
		}

		public virtual ValueConverter2 GetTypeMapping()
        {
			return Inner.GetTypeMapping();
		}

		public virtual ValueConverter2 GetOperatorMapping()
        {
			return Inner.GetOperatorMapping();
		}

		public virtual ValueConverter2 GetCapabilities()
        {
			return Inner.GetCapabilities();
		}

		/// <summary>
		/// The statement is forwarded so the inner connection chooses the resolver for that
		/// particular statement.
		/// </summary>
		public virtual IFunctionResolver GetFunctionResolver(SqlStatement stmt)
        {
			return Inner.GetFunctionResolver(stmt);
		}

		public virtual ILogger GetLogger()
        {
			return Inner.GetLogger();
		}

		public virtual IQueryEvaluation GetQueryEvaluation()
        {
			return Inner.GetQueryEvaluation();
		}

		public virtual CacheSession GetSchemaCache()
        {
			return Inner.GetSchemaCache();
		}

		public virtual FormulaEvaluationContext GetEvaluationContext()
        {
			return Inner.GetEvaluationContext();
		}

		public virtual NormalizationOption GetNormalizationOptions()
        {
			return Inner.GetNormalizationOptions();
		}

		public virtual ILogSettings GetFunctionRegistry()
        {
			return Inner.GetFunctionRegistry();
		}

		public virtual object GetDefaultValue(Type type)
        {
			return Inner.GetDefaultValue(type);
		}

		/// <summary>
		/// Non-virtual; the params array is forwarded as one argument, not expanded again.
		/// </summary>
		public void LogFormatted(int level, ILogModule module, string format, params object[] args)
        {
			Inner.LogFormatted(level, module, format, args);
		}

		/// <summary>
		/// Closes the inner connection; the proxy itself holds nothing else to release.
		/// </summary>
		public virtual void Close()
        {
			Inner.Close();
		}

		public virtual void RenameTable(string catalog, string schema, string table)
        {
			Inner.RenameTable(catalog, schema, table);
		}

		/// <summary>
		/// Non-virtual like the other few forwarders declared without virtual.
		/// </summary>
		public KeyedMap<string, ColumnCollection> GetResolvedColumns(SqlStatement stmt)
        {
			return Inner.GetResolvedColumns(stmt);
		}

		public virtual ConnectionCapabilities GetExecutor()
        {
			return Inner.GetExecutor();
		}

		public virtual uint GetTimeout()
        {
			return Inner.GetTimeout();
		}

		public virtual DataConnection GetSourceConnection()
        {
			return Inner.GetSourceConnection();
		}

		public virtual void Refresh()
        {
			Inner.Refresh();
		}

		public virtual BulkRowsTable GetProviderSettings()
        {
			return Inner.GetProviderSettings();
		}

		public virtual ItemCollection<string> GetTableNames(string name)
        {
			return Inner.GetTableNames(name);
		}

		#endregion	// IDataConnection implementation


		/// <summary>
		/// Asks Inner for the logger directly, so a subclass override of GetLogger is bypassed
		/// here. The flag is passed first as the level and LogModule.Core as the module.
		/// </summary>
		public virtual void LogEvent(string msg, int flag)
        {
			Inner.GetLogger().Log(flag, LogModule.Core, msg ) ;
		}

	}
}
