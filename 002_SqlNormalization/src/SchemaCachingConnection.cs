/*
 * Base for metadata-only data access that can write schema resource files for the tables and views
 * it reports. Connect and GetColumns read the GenerateSchemaFiles connection property: OnStart
 * makes Connect generate files for the whole catalog or schema, and OnUse makes GetColumns
 * generate the file for the one table asked about. Both run under the generating flag, so a nested
 * call on the same instance skips generation, and both bracket the work with the
 * defaultSchemaFiles n and O calls when d returns non-null. AttachConnection must supply a
 * DataConnection before either runs, since both read properties from connection.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    abstract class SchemaCachingConnection : IDataAccess
    {
        abstract public CatalogInfo[] GetCatalogs();

        abstract public SchemaInfo[] GetSchemas(string catalogName);

        abstract public TableInfo[] GetTables(string catalogName, string schemaName, string tableName, string[] tableTypeList);

        abstract public SpInfo[] GetProcedures(string catalogName, string schemaName, string procedureName);

        abstract public SpParameterInfo[] GetProcedureParameters(string catalogName, string schemaName, string procedureName);

        abstract public SpInfo[] GetFunctions(string catalogName, string schemaName, string functionName);

        abstract public SpParameterInfo[] GetFunctionParameters(string catalogName, string schemaName, string functionName);

        /// <summary>
        /// This base version returns an empty array whether or not a file was generated.
        /// </summary>
        virtual public ColumnInfo[] GetColumns(string catalogName, string schemaName, string tableName, string columnName)
        {
            // A call made while generation is already running on this instance skips straight to
            // the empty result.
            if (!generating)
            {
                var exiting = false;
                try
                {
                    generating = true;
                    var generateSchemaFiles = connection.GetConnectionProperty("GenerateSchemaFiles");
                    // Unlike in Connect, the ignore flag is read with GetBoolProperty, defaulting
                    // to false. When it is true it suppresses generation.
                    var _ignore_generateschemafiles = connection.GetBoolProperty("_ignore_generateschemafiles", false);
                    if (StringHelper.Qg("OnUse", generateSchemaFiles) && !_ignore_generateschemafiles)
                    {
                        // exiting records that n was called, so the finally block calls O only in
                        // that case, even if generation throws.
                        if (BaseDataAccess2.defaultSchemaFiles.d() != null)
                        {
                            BaseDataAccess2.defaultSchemaFiles.n();
                            exiting = true;
                        }
                        // The table type is not known here, so the literal UNKNOWN goes into the
                        // TableType property.
                        generateMetadataResource(catalogName, schemaName, tableName, "UNKNOWN");
                    }

                }
                finally
                {
                    if (exiting)
                    {
                        BaseDataAccess2.defaultSchemaFiles.O();
                    }

                    // Reset in finally so that an exception does not leave later calls skipping
                    // generation.
                    generating = false;
                }
            }

            return new ColumnInfo[0];
        }

        /// <summary>
        /// Returns null, not an empty array as GetIndexes does, so callers must check for null.
        /// </summary>
        virtual public PrimaryKeyInfo[] GetPrimaryKeys(string catalogName, string schemaName, string tableName)
        {
            return null;
        }

        virtual public ForeignKeyInfo[] GetForeignKeys(string catalogName, string schemaName, string tableName, int foreignKeyType)
        {
            return null;
        }

        virtual public IndexInfo[] GetIndexes(string catalogName, string schemaName, string tableName)
        {
            return new IndexInfo[0];
        }

        /// <summary>
        /// With OnStart, generates one file per table and view at connect time.
        /// </summary>
        virtual public void Connect()
        {
            if (!generating)
            {
                var exiting = false;
                try
                {
                    generating = true;
                    var generateSchemaFiles = connection.GetConnectionProperty("GenerateSchemaFiles");
                    var value = connection.GetConnectionProperty("_ignore_generateschemafiles");
                    // Here the ignore flag arrives as a raw property value and is converted by Qc
                    // with a default of false.
                    var _ignore_generateschemafiles = StringHelper.Qc(value, false);
                    if (StringHelper.Qg("OnStart", generateSchemaFiles) && !_ignore_generateschemafiles)
                    {
                        if (BaseDataAccess2.defaultSchemaFiles.d() != null)
                        {
                            BaseDataAccess2.defaultSchemaFiles.n();
                            exiting = true;
                        }
                        // With multiple schemas, each schema of the connection's catalog gets its
                        // own pass. Otherwise only the connection's own catalog and schema are
                        // processed.
                        if (connection.GetDbOptionBool(DbOptions.SupportsMultipleSchemas, false))
                        {
                            var schemas = GetSchemas(connection.GetCatalogName());
                            foreach (var schemaInfo in schemas)
                            {
                                generateSchemaFile(schemaInfo.GetCatalogName(), schemaInfo.GetSchemaName());
                            }
                        }
                        else
                        {
                            generateSchemaFile(connection.GetCatalogName(), connection.GetSchemaName());
                        }

                    }

                }
                finally
                {
                    if (exiting)
                    {
                        BaseDataAccess2.defaultSchemaFiles.O();
                    }

                    generating = false;
                }
            }
        }

        /// <summary>
        /// Auto-commit reads false, and the transaction, isolation, reset and cancel methods below
        /// do nothing.
        /// </summary>
        public bool GetAutoCommit()
        {
            return false;
        }

        public void SetAutoCommit(bool autocommit)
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

        public int GetIsolationLevel()
        {
            return 0;
        }

        public void SetIsolationLevel(int isolationLevel)
        {
        }

        public void Reset()
        {
        }

        public void CancelQuery(IDataStatement ds)
        {
        }

        /// <summary>
        /// Anything other than a DataConnection is ignored and leaves the previous connection in
        /// place.
        /// </summary>
        public virtual void AttachConnection(IDataConnection dataConnection)
        {
            var isDataConnection = dataConnection is DataConnection;
            if (isDataConnection)
            {
                connection = (DataConnection)dataConnection;
            }

        }

        abstract public IDataStatement CreateStatement(SQLQuery parsedQuery);

        abstract public PreparedResult PrepareQuery(IDataStatement ds);

        abstract public IResultSet ExecuteQuery(IDataStatement ds, QueryParameterCollection qparams, int timeout);

        abstract public void TestConnection();

        abstract public void Disconnect();

        abstract public IDataAccess GetNext();

        /// <summary>
        /// Writes one schema resource for a table unless ColumnFactory.m reports
        /// SchemaFileStatus.Exists, then runs the CreateSchema.rsb script with the table's names as
        /// parameters. Failures in both the existence check and the script run are logged to
        /// MetaCache, and the method returns normally.
        /// </summary>
        private void generateMetadataResource(string catalogName, string schemaName, string tableName, string tableType)
        {
            // The cache is created once, on first use, and bound to this connection and this
            // instance.
            if (cache == null)
            {
                cache = new CacheStore(connection, this);
            }

            // For table Orders the file is Orders.rsd. A null tableName gives just .rsd, since
            // concatenating null adds nothing.
            var rsdName = tableName + ".rsd";
            try
            {
                var status = ColumnFactory.m(connection.GetQualifiedLocation(), cache.L(), tableName);
                if (status == SchemaFileStatus.Exists)
                {
                    return;
                }
            }
            catch (Exception ex)
            {
                // A failed check is logged, and generation goes ahead as if the file were absent.
                connection.LogMessage(0, LogModule.MetaCache, StringHelper.GetMessage(ex));
            }

            var values = new PropertyBag();
            var text = "FileName";
            values.H(text, StringHelper.O(connection.GetQualifiedLocation(), rsdName));
            // Null names are left out of the bag, so the script sees only the parameters that were
            // supplied.
            var flag = catalogName != null;
            if (flag)
            {
                values.H("CatalogName", catalogName);
            }

            var flag2 = schemaName != null;
            if (flag2)
            {
                values.H("SchemaName", schemaName);
            }

            var flag3 = tableName != null;
            if (flag3)
            {
                values.H("TableName", tableName);
            }

            var flag4 = tableType != null;
            if (flag4)
            {
                values.H("TableType", tableType);
            }

            try
            {
                // With createSchemaScript set to CreateSchema, the script name is
                // CreateSchema.rsb.
                runCreateSchema(createSchemaScript + ".rsb", values);
            }
            catch (Exception ex)
            {
                connection.LogMessage(0, LogModule.MetaCache, StringHelper.GetMessage(ex));
            }
        }

        /// <summary>
        /// Lists tables and views in two separate calls, so a failure listing one kind is logged
        /// and the other kind is still processed.
        /// </summary>
        private void generateSchemaFile(string catalogName, string schemaName)
        {
            TableInfo[] array = null;
            TableInfo[] array2 = null;
            try
            {
                array = GetTables(catalogName, schemaName, null, new string[]
                {
                    "TABLE"
                });
            }
            catch (Exception ex)
            {
                connection.LogMessage(0, LogModule.MetaCache, StringHelper.GetMessage(ex));
            }

            try
            {
                array2 = GetTables(catalogName, schemaName, null, new string[]
                {
                    "VIEW"
                });
            }
            catch (Exception ex2)
            {
                connection.LogMessage(0, LogModule.MetaCache, StringHelper.GetMessage(ex2));
            }

            for (var i = 0; array != null && i < array.Length; i++)
            {
                var tableInfo = array[i];
                // Only entries whose reported type passes Qg against TABLE are generated, with
                // TABLE as their type.
                var flag = StringHelper.Qg("TABLE", tableInfo.GetTableType());
                if (flag)
                {
                    generateMetadataResource(tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName(), "TABLE");
                }

            }

            for (var i = 0; array2 != null && i < array2.Length; i++)
            {
                var tableInfo2 = array2[i];
                // Views get the same check against VIEW.
                var flag2 = StringHelper.Qg("VIEW", tableInfo2.GetTableType());
                if (flag2)
                {
                    generateMetadataResource(tableInfo2.GetCatalogName(), tableInfo2.GetSchemaName(), tableInfo2.GetTableName(), "VIEW");
                }

            }

        }

        /// <summary>
        /// Turns each property into a query parameter and runs the script through the cache. If a
        /// definition is found, it writes the definition out with TableDefinitionWriter. The
        /// returned results come from the batch the cache call filled.
        /// </summary>
        private ItemCollection<IPropertyBag> runCreateSchema(string typeName, PropertyBag properties)
        {
            var queryParameterCollection = new QueryParameterCollection();
            var enumerator = properties.y();
            while (enumerator.pr())
            {
                var key = (string)enumerator.pE();
                // Values are cast to string, so every property in the bag must be a string or
                // null.
                var value = (string)properties.I(key);
                queryParameterCollection.Add(new QueryParameter(key, (object)value));
            }

            var sQLQuery = new StatementRequest(null, null, queryParameterCollection, 0, typeName, 1, AuthMode.None, properties);
            var batch = new ResultBatch();
            var store = cache.G(sQLQuery, batch);
            try
            {
                var location = StringHelper.pJ(connection.GetQualifiedLocation(), false);
                var text3 = StringHelper.Q(store, typeName);
                var text4 = StringHelper.m(store, typeName);
                var definition = cache.L().v(text3);
                // No definition under text3 means the object is unknown. The name is logged,
                // prefixed with the schema when one is set (for example, dbo and Orders give
                // dbo.Orders), and an empty collection is returned.
                var flag2 = StringHelper.IsNullOrEmpty(definition);
                if (flag2)
                {
                    var text5 = text4;
                    var text6 = connection.GetSchemaName4();
                    if (text6 != null && text6.Length > 0)
                    {
                        text5 = text6 + "." + text5;
                    }

                    connection.LogMessage(2, LogModule.MetaCache, MessageFormatter.L("Invalid object name '{0}'", text5));
                    return new ItemCollection<IPropertyBag>();
                }

                var sink = ((ConnectionStatement)(object)store).e();
                var writer = new TableDefinitionWriter((string)null);
                sink.XO().p = true;
                sink.XO().q = connection.GetLocationPath();
                writer.H(location, text3, definition, null, null);
                writer.jE(sink);
            }
            catch (CodedException)
            {
            }

            // Also reached after a swallowed CodedException, so the batch results are returned
            // either way.
            return batch.GetResults();
        }

        /// <summary>
        /// True while generation runs, and it keeps Connect and GetColumns from re-entering it.
        /// </summary>
        private bool generating;

        private CacheStore cache;

        private DataConnection connection;

        private static readonly string createSchemaScript = "CreateSchema";
    }

}
