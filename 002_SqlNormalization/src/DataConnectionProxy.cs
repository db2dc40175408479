/*
 * Forwards every IDataConnection member to the wrapped ConnectionBase held in Inner and returns
 * its results unchanged, adding no behavior of its own. Inner must be assigned before any member
 * is called, because none of the members checks it for null and a null reference would throw. Most
 * members are virtual, so a subclass can intercept one call while the rest keep delegating. A few,
 * including ListConnectionPropertyNames, GetConnectionUrl, SetDefaultCatalog, LogFormatted and
 * GetResolvedColumns, are not virtual and cannot be overridden.
 */
using System;
using System.Data.Common;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class DataConnectionProxy : ConnectionBase, IDataConnection
	{
		/// <summary>
		/// The connection that every call is passed to; nothing in this class assigns it, and the
		/// proxy neither creates nor checks it.
		/// </summary>
		protected internal ConnectionBase Inner;

		#region IDataConnection implementation

		/// <summary>
		/// Returns the data access that Inner supplies without wrapping it, so calls made on the
		/// result do not pass through this proxy.
		/// </summary>
		public virtual IDataAccess GetDataAccess()
        {
			IDataAccess ret = Inner.GetDataAccess();
			
			return ret;
		}

		/// <summary>
		/// Passes straight to Inner.ExceptionWrapper and returns its result as is.
		/// </summary>
		public virtual IDataAccess ExceptionWrapper()
        {
			IDataAccess ret = Inner.ExceptionWrapper();
			
			return ret;
		}

		/// <summary>
		/// realOnly is handed on unchanged; Inner decides what it selects.
		/// </summary>
		public virtual IRealDbDataAccess GetRealDataAccess(bool realOnly)
        {
			IRealDbDataAccess ret = Inner.GetRealDataAccess(realOnly);
			return ret;
		}

		public virtual CacheConnection GetOptions()
        {
			CacheConnection ret = Inner.GetOptions();
			return ret;
		}

		public virtual IParameterResolver GetConnectionInfo()
        {
			IParameterResolver ret = Inner.GetConnectionInfo();
			return ret;
		}

		public virtual string GetCatalogName()
        {
			string ret = Inner.GetCatalogName();
			return ret;
		}

		public virtual string GetSchemaName()
        {
			string ret = Inner.GetSchemaName();
			return ret;
		}

        /// <summary>
        /// Non-virtual, unlike most members here, so subclasses cannot change how property names
        /// are listed.
        /// </summary>
        public ItemCollection<string> ListConnectionPropertyNames()
        {
            ItemCollection<string> names = Inner.ListConnectionPropertyNames();
            return names;
        }

		public virtual string GetConnectionProperty(string name)
        {
			string ret = Inner.GetConnectionProperty(name);
			return ret;
		}

		/// <summary>
		/// Writes go straight to Inner; the proxy keeps no copy of connection properties.
		/// </summary>
		public virtual void SetConnectionProperty(string name, string value)
        {
			Inner.SetConnectionProperty(name, value);
		}

		public virtual CatalogInfo[] GetCatalogs()
        {
			CatalogInfo[] ret = Inner.GetCatalogs();
			return ret;
		}

		public virtual SchemaInfo[] GetSchemas(string catalog)
        {
			SchemaInfo[] ret = Inner.GetSchemas(catalog);
			return ret;
		}

		/// <summary>
		/// Filter arguments are passed unchanged, so any pattern matching or null handling belongs
		/// to Inner.
		/// </summary>
		public virtual TableInfo[] GetTables(string catalog, string schema, string table)
        {
			TableInfo[] ret = Inner.GetTables(catalog, schema, table);
			return ret;
		}

		public virtual TableInfo[] GetViews(string catalog, string schema, string view)
        {
			TableInfo[] ret = Inner.GetViews(catalog, schema, view);
			return ret;
		}

		public virtual ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
			ColumnInfo[] ret = Inner.GetColumns(catalog, schema, table);
			return ret;
		}

		public virtual SpInfo[] GetProcedures(string catalog, string schema, string procedure)
        {
			SpInfo[] ret = Inner.GetProcedures(catalog, schema, procedure);
			return ret;
		}

		public virtual SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
        {
			SpParameterInfo[] ret = Inner.GetProcedureParameters(catalog, schema, procedure);
			return ret;
		}

		public virtual object GetDbOption(DbOptions opt)
        {
			object ret = Inner.GetDbOption(opt) ;
			return ret;
		}

		public string GetConnectionUrl()
        {
			string ver = Inner.GetConnectionUrl();
			return ver;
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
		/// The default value is forwarded rather than applied here, so Inner decides when it is
		/// used.
		/// </summary>
		public virtual bool GetBoolOption(string opt, bool defaultValue)
        {
			bool ret = Inner.GetBoolOption(opt, defaultValue);
			return ret;
		}

		public virtual int GetIntOption(string opt, int defaultValue)
        {
			int ret = Inner.GetIntOption(opt, defaultValue);
			return ret;
		}

		public virtual object GetDbOptionValue(DbOptions opt)
        {
			object ret = Inner.GetDbOptionValue(opt) ;
			return ret;
		}

		public virtual string GetStringDbOption(DbOptions opt, string defaultValue)
        {
			string ret = Inner.GetStringDbOption(opt, defaultValue);
			return ret;
		}

		public virtual string[] GetStringArrayDbOption(DbOptions opt, string[] defaultValue)
        {
			string[] ret = Inner.GetStringArrayDbOption(opt, defaultValue);
			return ret;
		}

		public virtual bool GetBoolDbOption(DbOptions opt, bool defaultValue)
        {
			bool ret = Inner.GetBoolDbOption(opt, defaultValue);
			return ret;
		}

		public virtual int GetIntDbOption(DbOptions opt, int defaultValue)
        {
			int ret = Inner.GetIntDbOption(opt, defaultValue);
			return ret;
		}

		public virtual bool HasConnectionProperty(string opt)
        {
			bool ret = Inner.HasConnectionProperty(opt);
			return ret;
		}

		public virtual string GetDataSourceName()
        {
			string ret = Inner.GetDataSourceName();
			return ret;
		}

		public virtual SourceDataTimeFormats GetDateTimeFormats()
        {
			SourceDataTimeFormats ret = Inner.GetDateTimeFormats();
			return ret;
		}

		public virtual ValueConverter2 GetTypeMapping()
        {
			ValueConverter2 ret = Inner.GetTypeMapping();
			return ret;
		}

		public virtual ValueConverter2 GetOperatorMapping()
        {
			ValueConverter2 ret = Inner.GetOperatorMapping();
			return ret;
		}

		public virtual ValueConverter2 GetCapabilities()
        {
			ValueConverter2 ret = Inner.GetCapabilities();
			return ret;
		}

		public virtual IFunctionResolver GetFunctionResolver(SqlStatement stmt)
        {
			IFunctionResolver ret = Inner.GetFunctionResolver(stmt);
			return ret;
		}

		public virtual ILogger GetLogger()
        {
			ILogger ret = Inner.GetLogger();
			return ret;
		}

		public virtual IQueryEvaluation GetQueryEvaluation()
        {
			IQueryEvaluation ret = Inner.GetQueryEvaluation();
			return ret;
		}

		public virtual CacheSession GetSchemaCache()
        {
			CacheSession ret = Inner.GetSchemaCache();
			return ret;
		}

		public virtual FormulaEvaluationContext GetEvaluationContext()
        {
			FormulaEvaluationContext ret = Inner.GetEvaluationContext();
			return ret;
		}

		public virtual NormalizationOption GetNormalizationOptions()
        {
			NormalizationOption ret = Inner.GetNormalizationOptions();
			return ret;
		}

		public virtual ILogSettings GetFunctionRegistry()
        {
			ILogSettings ret = Inner.GetFunctionRegistry();
			return ret;
		}

		public virtual object GetDefaultValue(Type type)
        {
			object ret = Inner.GetDefaultValue(type);
			return ret;
		}

		/// <summary>
		/// The params array is passed on as one array, so Inner receives exactly the arguments the
		/// caller gave.
		/// </summary>
		public void LogFormatted(int level, ILogModule module, string format, params object[] args)
        {
			Inner.LogFormatted(level, module, format, args);
		}

		/// <summary>
		/// Closing the proxy closes Inner; the proxy holds no resources of its own.
		/// </summary>
		public virtual void Close()
        {
			Inner.Close();
		}

		public virtual void RenameTable(string catalog, string schema, string table)
        {
			Inner.RenameTable(catalog, schema, table);
		}

		public KeyedMap<string, ColumnCollection> GetResolvedColumns(SqlStatement stmt)
        {
			KeyedMap<string, ColumnCollection> ret = Inner.GetResolvedColumns(stmt);
			return ret;
		}

		public virtual ConnectionCapabilities GetExecutor()
        {
			ConnectionCapabilities ret = Inner.GetExecutor();
			return ret;
		}

		public virtual uint GetTimeout()
        {
			uint ret = Inner.GetTimeout();
			return ret;
		}

		public virtual DataConnection GetSourceConnection()
        {
			DataConnection ret = Inner.GetSourceConnection();
			return ret;
		}

		/// <summary>
		/// Delegated as is; the proxy caches nothing that would need clearing on refresh.
		/// </summary>
		public virtual void Refresh()
        {
			Inner.Refresh();
		}

		public virtual BulkRowsTable GetProviderSettings()
        {
			BulkRowsTable ret = Inner.GetProviderSettings();
			return ret;
		}

		public virtual ItemCollection<string> GetTableNames(string name)
        {
			ItemCollection<string> names = Inner.GetTableNames(name);
			
			return names;
		}

		#endregion	// IDataConnection implementation


		/// <summary>
		/// Not part of the interface: logs msg under LogModule.Core through Inner's logger, with
		/// flag passed as the level, rather than going through LogFormatted.
		/// </summary>
		public virtual void LogEvent(string msg, int flag)
        {
			Inner.GetLogger().Log(flag, LogModule.Core, msg ) ;
		}

	}
}
