/*
 * Adapts a PropertyBag of connection settings to IDataConnection so that data access objects can
 * read their options from it. Every setting is read through GetConnectionProperty, which
 * lower-cases the name first, and GetBooleanOption and GetIntOption add fallbacks on top of that.
 * Three ValueConverter2 objects are built from these settings on first request and then reused.
 * Logging goes to the wrapped connection when there is one, and to DefaultLogger otherwise. The
 * settings bag and the wrapped connection are fixed by the constructor.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class ConnectionAdapter2 : ConnectionBase, IDataConnection
    {
        /// <summary>
        /// Only GetLogger reads this field, and it accepts null here by falling back to the default
        /// logger.
        /// </summary>
        private IDataConnection innerConnection;

        /// <summary>
        /// Built on the first GetDateTimeSettings call and returned as is afterwards, so later
        /// property changes do not reach it.
        /// </summary>
        private ValueConverter2 dateTimeSettings;

        /// <summary>
        /// Built on the first GetSourceDateSettings call and reused after that, in the same way as
        /// dateTimeSettings.
        /// </summary>
        private ValueConverter2 sourceDateSettings;

        /// <summary>
        /// Built unconfigured on the first GetDefaultDateSettings call and reused after that.
        /// </summary>
        private ValueConverter2 defaultDateSettings;

        /// <summary>
        /// The constructor replaces this with the caller's bag by reference and does not copy it,
        /// so the adapter and its creator share one bag and the empty initial bag is discarded.
        /// </summary>
        private PropertyBag properties = new PropertyBag();

        /// <summary>
        /// Returned by GetQueryIdName until SetQueryIdName stores another value, which is kept
        /// without any check.
        /// </summary>
        private string queryIdName = "Q-Id";

        public ConnectionAdapter2(PropertyBag parameters, IDataConnection connection)
        {
            this.properties = parameters;
            this.innerConnection = connection;
        }

        public string GetCatalogName()
        {
            return null;
        }

        public string GetSchemaName()
        {
            return null;
        }

        public ItemCollection<string> ListConnectionPropertyNames()
        {
            ItemCollection<string> list = new ItemCollection<string>();
            // Loops while pr() returns true, casting each pE() result to string, so every item the
            // bag's y() holder yields must be a string or the cast throws.
            IValueHolder enumerator = this.properties.y();
            while (enumerator.pr())
            {
                list.Add((string)enumerator.pE());
            }
            return list;
        }

        public IDataAccess GetDataAccess()
        {
            throw new Exception("Not implemented");
        }

        public IDataAccess GetTransactionDataAccess()
        {
            throw new Exception("Not implemented");
        }

        public CacheConnection GetConnectionInfo()
        {
            throw new Exception("Not implemented");
        }

        public IRealDbDataAccess GetRealDbDataAccess(bool openNew)
        {
            throw new Exception("Not implemented");
        }

        public IParameterResolver GetProviderCapabilities()
        {
            throw new Exception("Not implemented");
        }

        public string GetConnectionProperty(string name)
        {
            // The name is lower-cased before it reaches the bag, so "UseGMTForDates" and
            // "usegmtfordates" read the same entry. A null name throws NullReferenceException from
            // ToLower.
            return (string)this.properties.I(name.ToLower());
        }

        public void SetConnectionProperty(string name, string value)
        {
            // H is called only when the lower-cased name is not already a key, so the first value
            // written for a name stays and later calls with that name change nothing.
            bool flag = !this.properties.ContainsKey(name.ToLower());
            if (flag)
            {
                this.properties.H(name.ToLower(), value);
            }
        }

        public CatalogInfo[] GetCatalogs()
        {
            throw new Exception("Not implemented");
        }

        public SchemaInfo[] GetSchemas(string catalogName)
        {
            throw new Exception("Not implemented");
        }

        public TableInfo[] GetTables(string catalogName, string schemaName, string tableName)
        {
            throw new Exception("Not implemented");
        }

        public TableInfo[] GetViews(string catalogName, string schemaName, string viewName)
        {
            throw new Exception("Not implemented");
        }

        public ColumnInfo[] GetColumns(string catalogName, string schemaName, string tableName)
        {
            throw new Exception("Not implemented");
        }

        public SpInfo[] GetProcedures(string catalogName, string schemaName, string spName)
        {
            throw new Exception("Not implemented");
        }

        public SpParameterInfo[] GetProcedureParameters(string catalogName, string schemaName, string spName)
        {
            throw new Exception("Not implemented");
        }

        /// <summary>
        /// Returns null for every key.
        /// </summary>
        public object GetDbOption(DbOptions key)
        {
            return null;
        }

        public string GetQueryIdName()
        {
            return this.queryIdName;
        }

        public void SetQueryIdName(string name)
        {
            this.queryIdName = name;
        }

        public void RegisterFunction(IFunction function)
        {
        }

        public IFunctionResolver GetFunctionResolver(SqlStatement sqlStmt)
        {
            return null;
        }

        public IQueryEvaluation GetQueryEvaluation()
        {
            throw new Exception("Not implemented");
        }

        public CacheSession GetFunctionSet()
        {
            throw new Exception("Not implemented");
        }

        public FormulaEvaluationContext GetFormulaEvaluationContext()
        {
            throw new Exception("Not implemented");
        }

        public NormalizationOption GetNormalizationOption()
        {
            throw new Exception("Not implemented");
        }

        public ILogSettings GetSettings()
        {
            throw new Exception("Not implemented");
        }

        public object GetService(Type type)
        {
            throw new Exception("Not implemented");
        }

        public void Log(int level, ILogModule module, string message, params object[] formatArgs)
        {
            throw new Exception("Not implemented");
        }

        public void Flush()
        {
            throw new Exception("Not implemented");
        }

        public void DropTable(string catalogName, string schemaName, string tableName)
        {
            throw new Exception("Not implemented");
        }

        public KeyedMap<string, ColumnCollection> ResolveStatement(SqlStatement sqlStmt)
        {
            throw new Exception("Not implemented");
        }

        public ConnectionCapabilities GetSchemaMetadata()
        {
            throw new Exception("Not implemented");
        }

        public uint GetMaxIdentifierLength()
        {
            throw new Exception("Not implemented");
        }

        public DataConnection GetTableDefinition()
        {
            throw new Exception("Not implemented");
        }

        public void ClearCache()
        {
            throw new Exception("Not implemented");
        }

        public BulkRowsTable GetValidationRules()
        {
            throw new Exception("Not implemented");
        }

        public ItemCollection<string> GetStatementList(string sql)
        {
            throw new Exception("Not implemented");
        }

        public ILogger GetLogger()
        {
            ILogger result;
            // A null inner connection is allowed, and DefaultLogger.m() supplies the logger in
            // that case.
            bool flag = this.innerConnection == null;
            if (flag)
            {
                result = DefaultLogger.m();
            }
            else
            {
                result = this.innerConnection.GetLogger();
            }
            return result;
        }

        public ValueConverter2 GetDateTimeSettings()
        {
            // Lazy initialisation: the settings are configured once from the current properties,
            // then the same instance is returned on every later call.
            bool flag = this.dateTimeSettings == null;
            if (flag)
            {
                this.dateTimeSettings = ValueConverter2.cbf.H();
                // UseGMTForDates goes to H, and convertdatetimetogmt is read for both t and c.
                // Each one defaults to false when it is missing or unreadable.
                this.dateTimeSettings.H(this.GetBooleanOption("UseGMTForDates", false));
                this.dateTimeSettings.t(this.GetBooleanOption("convertdatetimetogmt", false));
                this.dateTimeSettings.c(this.GetBooleanOption("convertdatetimetogmt", false));
                // Any exception from ES("Current") or gS is swallowed, so the format strings below
                // are still applied.
                try
                {
                    this.dateTimeSettings.gS(ValueConverter2.ES("Current"));
                }
                catch (Exception)
                {
                }
                // Each of the three formats falls back to a fixed pattern when its property is
                // null or empty. For date-times the pattern is ISO style with milliseconds and a
                // UTC offset; for dates it is year-month-day; for times it is 24-hour time with
                // milliseconds.
                string text = this.GetConnectionProperty("DateTimeStringFormat");
                flag = StringHelper.IsNullOrEmpty(text);
                if (flag)
                {
                    text = "yyyy-MM-dd'T'HH:mm:ss.fffzzz";
                }
                this.dateTimeSettings.gI(text);
                text = this.GetConnectionProperty("DateStringFormat");
                flag = StringHelper.IsNullOrEmpty(text);
                if (flag)
                {
                    text = "yyyy-MM-dd";
                }
                this.dateTimeSettings.gt(text);
                text = this.GetConnectionProperty("TimeStringFormat");
                flag = StringHelper.IsNullOrEmpty(text);
                if (flag)
                {
                    text = "HH:mm:ss.fff";
                }
                this.dateTimeSettings.gc(text);
                // An empty array is passed here, whereas the source settings pass a one-element
                // array holding PreferredDateFormats.
                this.dateTimeSettings.gd(new string[0]);
                this.dateTimeSettings.gB(ValueConverter2.DateHandlingMode.ReportTime);
                // BooleanAsBit defaults to false.
                this.dateTimeSettings.Eg(this.GetBooleanOption("BooleanAsBit", false));
            }
            return this.dateTimeSettings;
        }

        public ValueConverter2 GetSourceDateSettings()
        {
            // Lazy initialisation, like GetDateTimeSettings, but with source-side options:
            // ReplicationTime mode, invalid-value handling, timestamp scale and an empty-date
            // value.
            bool flag = this.sourceDateSettings == null;
            if (flag)
            {
                this.sourceDateSettings = ValueConverter2.cbf.H();
                this.sourceDateSettings.H(this.GetBooleanOption("UseGMTForDates", false));
                this.sourceDateSettings.c(this.GetBooleanOption("convertdatetimetogmt", false));
                // ReportsGMTTime is the only boolean option here that defaults to true.
                this.sourceDateSettings.t(this.GetBooleanOption("ReportsGMTTime", true));
                // The array always has exactly one element, holding whatever GetConnectionProperty
                // returns for PreferredDateFormats.
                this.sourceDateSettings.gd(new string[]
                {
                    this.GetConnectionProperty("PreferredDateFormats")
                });
                // The property is read twice, once for the test and once for the value. An unset
                // or empty format becomes "" and does not fall back to a default pattern.
                flag = !StringHelper.IsNullOrEmpty(this.GetConnectionProperty("SourceDatetimeStringFormat"));
                if (flag)
                {
                    this.sourceDateSettings.gI(this.GetConnectionProperty("SourceDatetimeStringFormat"));
                }
                else
                {
                    this.sourceDateSettings.gI("");
                }
                this.sourceDateSettings.gt("yyyy-MM-dd");
                this.sourceDateSettings.gL(this.GetBooleanOption("replaceinvaliddateswithnull", false));
                // One flag covers both options: if either ReplaceInvalidValuesWithNull or
                // ReplaceInvalidTypesWithNull is true, S receives true.
                this.sourceDateSettings.S(this.GetBooleanOption("ReplaceInvalidValuesWithNull", false) || this.GetBooleanOption("ReplaceInvalidTypesWithNull", false));
                this.sourceDateSettings.gB(ValueConverter2.DateHandlingMode.ReplicationTime);
                // A missing or unparsable defaulttimestampscale gives 3.
                this.sourceDateSettings.gn(this.GetIntOption("defaulttimestampscale", 3));
                this.sourceDateSettings.gQ(StringHelper.NullToEmpty(this.GetConnectionProperty("EmptyDateValue"), null));
            }
            return this.sourceDateSettings;
        }

        public ValueConverter2 GetDefaultDateSettings()
        {
            // No options are applied, so this converter carries only what cbf.H() gives it.
            bool flag = this.defaultDateSettings == null;
            if (flag)
            {
                this.defaultDateSettings = ValueConverter2.cbf.H();
            }
            return this.defaultDateSettings;
        }

        /// <summary>
        /// Both the property lookup and Qc run inside the try block, so any exception returns the
        /// default v instead of propagating.
        /// </summary>
        public bool GetBooleanOption(string key, bool v)
        {
            bool result;
            try
            {
                result = StringHelper.Qc(this.GetConnectionProperty(key), v);
            }
            catch (Exception)
            {
                result = v;
            }
            return result;
        }

        /// <summary>
        /// A missing or unparsable value, or any exception during the lookup, gives the default v.
        /// For example, defaulttimestampscale set to "abc" yields 3 in GetSourceDateSettings.
        /// </summary>
        public int GetIntOption(string key, int v)
        {
            int result;
            try
            {
                result = StringHelper.ParseInt(this.GetConnectionProperty(key), v);
            }
            catch (Exception)
            {
                result = v;
            }
            return result;
        }

        public object GetOptionValue(DbOptions key)
        {
            throw new Exception("Not implemented");
        }

        public string GetOptionString(DbOptions key, string value)
        {
            throw new Exception("Not implemented");
        }

        public string[] GetOptionStrings(DbOptions key, string[] value)
        {
            throw new Exception("Not implemented");
        }

        /// <summary>
        /// The key is ignored and the caller's default is returned for every option.
        /// </summary>
        public bool GetOptionBool(DbOptions key, bool value)
        {
            return value;
        }

        public int GetOptionInt(DbOptions key, int value)
        {
            throw new Exception("Not implemented");
        }

        public bool IsSupportedFeature(string feature)
        {
            throw new Exception("Not implemented");
        }

        public string GetProviderName()
        {
            throw new Exception("Not implemented");
        }

        public SourceDataTimeFormats GetSourceDateTimeFormats()
        {
            throw new Exception("Not implemented");
        }
    }
}
