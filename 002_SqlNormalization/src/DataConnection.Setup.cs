/*
 * Sets up a connection from its options and connection properties, and builds column metadata for
 * parsed SQL statements. The setup methods create optional extension objects from type-valued
 * options and hand this connection to each one. They also read value modes and a profile, and
 * combine permission flags; a missing permission either removes related properties or throws. The
 * remaining methods resolve catalog and schema names and probe a writable location. They walk a
 * statement's unions, CTEs, joins and subqueries into a shared map of table name to columns, then
 * project the select list against that map.
 */
using System;
using System.IO;

namespace SqlNormalization {
    public partial class DataConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, ILogSink {
        /// <summary>
        /// Each extension slot has its own try block, so a failing option or constructor is only
        /// logged and the remaining slots still load. When a slot fails, its extensions field is
        /// not assigned at all. Each option is read as a Type and instantiated with its
        /// parameterless constructor.
        /// </summary>
        private void LoadExtensions()
        {
            try
            {
                // A non-null option value that is not a Type makes this cast throw
                // InvalidCastException, which the catch below logs.
                Type type = (Type)GetDbOptionValue(EvdeFen.Sql.DbOptions.DataTypeExtensionClass);
                EvdeFen.Sql.IDataTypeExtension dataTypeExtension = type == null ? null : (EvdeFen.Sql.IDataTypeExtension)Activator.CreateInstance(type);
                if (dataTypeExtension != null)
                {
                    AttachConnection(dataTypeExtension);
                }
                // This is assigned even when no type was configured, so the slot then holds null.
                extensions.DataTypeExtension = dataTypeExtension;
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
            try
            {
                Type type = (Type)GetDbOptionValue(EvdeFen.Sql.DbOptions.CustomizedDataTypeDescriptor);
                // Unlike the slots above, the dialect always gets an instance: the configured
                // type, or a plain ConnectionForwarder when none is set.
                ConnectionForwarder dialect;
                if (type != null)
                {
                    dialect = (ConnectionForwarder)Activator.CreateInstance(type);
                }
                else
                {
                    dialect = new ConnectionForwarder();
                }
                // SetConnection is called on the ConnectionForwarder type itself, whatever
                // interfaces the configured subclass implements; AttachConnection below only acts
                // if the object is also an ISupportConnection.
                dialect.SetConnection(this);
                AttachConnection(dialect);
                extensions.Dialect = dialect;
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
            try
            {
                Type type = (Type)GetDbOptionValue(EvdeFen.Sql.DbOptions.FunctionResolverExtension);
                EvdeFen.Sql.IFunctionResolver functionResolver = type == null ? null : (EvdeFen.Sql.IFunctionResolver)Activator.CreateInstance(type);
                // No null check is needed here: AttachConnection's type test is false for null, so
                // an unset option simply stores null.
                AttachConnection(functionResolver);
                extensions.FunctionResolver = functionResolver;
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
            try
            {
                object value = GetDbOptionValue(EvdeFen.Sql.DbOptions.ExternalBulkInfoColumns);
                // The `is Type` test means a value of any other kind is skipped without an
                // exception, and extensions.Formatter keeps whatever it held.
                if (value is Type)
                {
                    Type type = (Type)value;
                    ExternalBulkInfoProvider bulkInfoProvider = (ExternalBulkInfoProvider)Activator.CreateInstance(type);
                    AttachConnection(bulkInfoProvider);
                    extensions.Formatter = bulkInfoProvider;
                }
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
            try
            {
                object value = GetDbOptionValue(EvdeFen.Sql.DbOptions.CustomizedCapabilities);
                // Same pattern as the bulk-info slot: only a Type value creates a provider;
                // anything else leaves extensions.Mapper untouched.
                if (value is Type)
                {
                    Type type = (Type)value;
                    CapabilityProvider capabilities = (CapabilityProvider)Activator.CreateInstance(type);
                    AttachConnection(capabilities);
                    extensions.Mapper = capabilities;
                }
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
            try
            {
                Type type = (Type)GetDbOptionValue(EvdeFen.Sql.DbOptions.CustomizedTableTypeExtension);
                EvdeFen.Sql.ITableTypeExtension tableTypeExtension = type == null ? null : (EvdeFen.Sql.ITableTypeExtension)Activator.CreateInstance(type);
                if (tableTypeExtension != null)
                {
                    AttachConnection(tableTypeExtension);
                }
                extensions.TableTypeExtension = tableTypeExtension;
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
            try
            {
                Type type = (Type)GetDbOptionValue(EvdeFen.Sql.DbOptions.UpdateQueryKeyColumnProvider);
                // With no configured type, a ColumnCollectionBuilder serves as the default
                // update-key provider, so this slot is filled even when the option is unset.
                IColumnResolver updateKeyProvider = type == null ? new ColumnCollectionBuilder() : (IColumnResolver)Activator.CreateInstance(type);
                if (updateKeyProvider != null)
                {
                    AttachConnection(updateKeyProvider);
                }
                extensions.Transformer = updateKeyProvider;
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
            try
            {
                Type type = (Type)GetDbOptionValue(EvdeFen.Sql.DbOptions.DeleteQueryKeyColumnProvider);
                // With no configured type, a NonKeyColumnProvider serves as the default delete-key
                // provider.
                IColumnSource deleteKeyProvider = type == null ? new NonKeyColumnProvider() : (IColumnSource)Activator.CreateInstance(type);
                if (deleteKeyProvider != null)
                {
                    AttachConnection(deleteKeyProvider);
                }
                extensions.Validator = deleteKeyProvider;
            }
            catch (Exception ex)
            {
                LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
            }
        }

        /// <summary>
        /// Each mode is set only when its lowercase key is present, so an absent key leaves
        /// DefaultIsolation or FallbackIsolation at its current value.
        /// </summary>
        private void LoadValueModes()
        {
            if (connectionProperties.ContainsKey("emptyvaluemode"))
            {
                DefaultIsolation = MetaCache.ParseEmptyValueMode((string)connectionProperties.Get("emptyvaluemode"));
            }
            if (connectionProperties.ContainsKey("nullvaluemode"))
            {
                FallbackIsolation = MetaCache.ParseNullValueMode((string)connectionProperties.Get("nullvaluemode"));
            }
        }

        /// <summary>
        /// Runs only while no profile is loaded. The "profile" property is tried first, and then
        /// the location path; either one is used only if it ends in ".APIP", with
        /// StringHelper.EndsWith called with its flag set to true. If neither matches,
        /// PoolCountersInstance stays null.
        /// </summary>
        private void LoadProfile()
        {
            if (PoolCountersInstance == null)
            {
                string profile = GetConnectionProperty("profile");
                if (StringHelper.EndsWith(profile, ".APIP", true))
                {
                    PoolCountersInstance = new ProfileFile(profile);
                }
                else
                {
                    profile = GetLocationPath();
                    if (StringHelper.EndsWith(profile, ".APIP", true))
                    {
                        PoolCountersInstance = new ProfileFile(profile);
                    }
                }
            }
        }

        /// <summary>
        /// Builds the permission mask and then enforces it against the connection properties. The
        /// mask starts from ConnectionPermissions.Default. Each entry of the comma-separated
        /// ProviderPermissions value adds a flag, or removes it when prefixed with '-'. Entries
        /// apply in order, so with "A,-A" the flag for A ends up cleared.
        /// </summary>
        private void ApplyProviderPermissions()
        {
            string permissions = GetConnectionProperty("ProviderPermissions");
            uint flags = ConnectionPermissions.Default;
            if (!StringHelper.IsNullOrEmpty(permissions))
            {
                ConnectionStringParser parser = new ConnectionStringParser(permissions);
                parser.SetKeySeparator(',');
                parser.SetStrictMode(true);
                ConnectionStringEntry entry;
                while ((entry = parser.ReadNextEntry()) != null)
                {
                    string name = StringHelper.Trim(entry.Key);
                    bool grant = true;
                    // Only a leading '-' marks a revoke; a '-' anywhere else stays part of the
                    // name passed to ParseConstraintFlag.
                    if (name.IndexOf('-') == 0)
                    {
                        grant = false;
                        name = StringSlicer.Substring(name, 1);
                    }
                    // If this returns 0, the entry has no effect: OR-ing or masking with 0 leaves
                    // flags unchanged.
                    uint flag = ConnectionHelpers.ParseConstraintFlag(name, 0u);
                    if (grant)
                    {
                        flags |= flag;
                    }
                    else
                    {
                        flags &= ~flag;
                    }
                }
            }
            // This runs after the list is parsed, so readonly removes the DefaultFlags bits even
            // when the list explicitly granted them.
            if (GetBoolProperty("readonly", false))
            {
                flags &= ~DefaultFlags;
            }
            // The mask is stored before the HasFlag checks that follow.
            PendingWaitId = flags;

            string logFile = GetCustomSchema();
            if (!StringHelper.IsNullOrEmpty(logFile) && LogFactory.ParseLevel(logFile) == 1)
            {
                LogByFlags(ConnectionPermissions.LogFile, "Write to logfile");
            }

            // Without the HttpTestFile permission, each HTTP test-file property that has a value
            // is removed by its lowercase name rather than rejected, so the connection proceeds
            // without it.
            if (!HasFlag(ConnectionPermissions.HttpTestFile))
            {
                if (!StringHelper.IsNullOrEmpty(GetConnectionProperty("HTTPTestFile")))
                {
                    RemoveMatchingProperties("HTTPTestFile".ToLower());
                }
                if (!StringHelper.IsNullOrEmpty(GetConnectionProperty("GenerateHTTPTestFile")))
                {
                    RemoveMatchingProperties("GenerateHTTPTestFile".ToLower());
                }
                if (!StringHelper.IsNullOrEmpty(GetConnectionProperty("GenerateHTTPTestFileParams")))
                {
                    RemoveMatchingProperties("GenerateHTTPTestFileParams".ToLower());
                }
                if (!StringHelper.IsNullOrEmpty(GetConnectionProperty("GenerateHTTPTestFileStreamDir")))
                {
                    RemoveMatchingProperties("GenerateHTTPTestFileStreamDir".ToLower());
                }
            }

            // Without the Disk permission, a connection that would write cache files to a real
            // location throws. That is the default cache driver, no cacheconnection, and a
            // non-empty cachelocation other than ":memory:", combined with cachemetadata or
            // autocache. Any other cache setup passes this check.
            if (!HasFlag(ConnectionPermissions.Disk))
            {
                if (CacheDriverChecker.IsDefaultDriver(GetConnectionProperty("cachedriver"))
                    && StringHelper.IsNullOrEmpty(GetConnectionProperty("cacheconnection")))
                {
                    string cacheLocation = GetConnectionProperty("cachelocation");
                    if (!(StringHelper.IsNullOrEmpty(cacheLocation) || StringHelper.IsKeyMatch(cacheLocation, ":memory:")))
                    {
                        if (GetBoolProperty("cachemetadata", false))
                        {
                            throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Access to the disk is denied.", new object[0]);
                        }
                        if (GetBoolProperty("autocache", false))
                        {
                            throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Access to the disk is denied.", new object[0]);
                        }
                    }
                }
                // The RecordToFile check runs whether or not the cache checks above applied; the
                // property is removed rather than causing an error.
                if (!StringHelper.IsNullOrEmpty(GetConnectionProperty("RecordToFile")))
                {
                    RemoveMatchingProperties("RecordToFile".ToLower());
                }
            }
        }

        /// <summary>
        /// Returns the full path of "stat.txt" after showing that it can be opened for read/write
        /// or created. The file sits in the location folder, or in the location's parent when the
        /// location is not a directory. Returns null when no location is set, and throws when the
        /// probe fails.
        /// </summary>
        public string GetWritableDirectory()
        {
            string location = GetLocationPath();
            bool writable = false;
            LogFile statFile = null;
            if (!StringHelper.IsNullOrEmpty(location))
            {
                LogFile folder = new LogFile(location);
                // When IsDisposed is true and the location's last segment matches "schema", the
                // check moves up one level to that folder's parent.
                if (IsDisposed && StringHelper.IsKeyMatch(folder.GetName(), "schema"))
                {
                    folder = new LogFile(folder.GetParent());
                }
                if (folder.IsDirectory())
                {
                    statFile = new LogFile(folder.GetPath(), "stat.txt");
                }
                else
                {
                    statFile = new LogFile(folder.GetParent(), "stat.txt");
                }
                if (File.Exists(statFile.GetPath()))
                {
                    try
                    {
                        // Opening the existing file for ReadWrite and closing it at once is the
                        // write probe; any exception counts as not writable.
                        using (new FileStream(statFile.GetPath(), FileMode.Open, FileAccess.ReadWrite))
                        {
                        }
                        writable = true;
                    }
                    catch
                    {
                        writable = false;
                    }
                }
                else
                {
                    try
                    {
                        // Only an IOException is caught while creating the file; any other
                        // exception type escapes this method unlogged.
                        writable = statFile.CreateNewFile();
                    }
                    catch (IOException ex)
                    {
                        writable = false;
                        LogMessage(1, LogModule.InfoConnect, StringHelper.GetMessage(ex), new object[0]);
                    }
                }
                if (!(writable && statFile != null))
                {
                    // The message reports the location from the connection, not the stat.txt path
                    // that was probed.
                    throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "The file or the folder provided in the connection string is not writable. Please create a path where the driver can write files. Location: {0}", new object[]
                    {
                        location,
                    });
                }
            }
            return statFile == null ? null : statFile.GetPath();
        }

        private void InitializeContext()
        {
            EventSinkInstance = LimiterFactory.CreateLimiter(this);
        }

        /// <summary>
        /// Looks up the catalog from the property named by the CatalogProperty option, or "catalog"
        /// when that option is empty. With raw true, no defaults are applied. Either way, null or
        /// empty becomes "", so the result is never null.
        /// </summary>
        private string GetCatalogName3(bool raw)
        {
            string catalog;
            string catalogProperty = GetDbOptionText(EvdeFen.Sql.DbOptions.CatalogProperty);
            if (StringHelper.IsNullOrEmpty(catalogProperty))
            {
                catalog = GetConnectionProperty("catalog");
            }
            else
            {
                catalog = GetConnectionProperty(catalogProperty);
            }
            // The defaults apply in this order: the DefaultCatalog option, then, for
            // single-catalog sources, CustomizedDefaultCatalogName or the fixed name. Example: raw
            // false, no catalog property, no DefaultCatalog, SupportsMultipleCatalogs false and no
            // custom name gives "EvdeFen", or "EVDEFEN" if identifiers are upper-cased. A
            // multi-catalog source with no default falls through and returns "".
            if (!raw && catalog == null)
            {
                string defaultCatalog = GetDbOptionText(EvdeFen.Sql.DbOptions.DefaultCatalog);
                if (!StringHelper.IsNullOrEmpty(defaultCatalog))
                {
                    catalog = defaultCatalog;
                }
                else if (!GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false))
                {
                    string customName = GetConnectionProperty("CustomizedDefaultCatalogName");
                    if (!StringHelper.IsNullOrEmpty(customName))
                    {
                        catalog = customName;
                    }
                    else
                    {
                        catalog = "EvdeFen";
                    }
                }
            }
            if (StringHelper.IsNullOrEmpty(catalog))
            {
                catalog = "";
            }
            if (IsUpperCaseIdentifiers() && catalog != null)
            {
                catalog = catalog.ToUpper();
            }
            return catalog;
        }

        /// <summary>
        /// A non-empty GetSchemaName4 value wins. Otherwise the property named by the
        /// SchemaProperty option is read, or "schema" when that option is empty.
        /// </summary>
        private string GetSchemaName3(bool raw)
        {
            string schema = GetSchemaName4();
            if (!(schema != null && schema.Length > 0))
            {
                string schemaProperty = GetDbOptionText(EvdeFen.Sql.DbOptions.SchemaProperty);
                if (StringHelper.IsNullOrEmpty(schemaProperty))
                {
                    schema = GetConnectionProperty("schema");
                }
                else
                {
                    schema = GetConnectionProperty(schemaProperty);
                }
            }
            // Unlike the catalog, only null triggers a default, so an empty schema property is
            // returned as "". With raw true, an unset schema returns null.
            if (!raw && schema == null)
            {
                string customName = GetConnectionProperty("CustomizedDefaultSchemaName");
                if (!StringHelper.IsNullOrEmpty(customName))
                {
                    schema = customName;
                }
                else
                {
                    // Example: raw false with no schema anywhere and no
                    // CustomizedDefaultSchemaName gives "PowerBIXMLA", upper-cased when
                    // IsUpperCaseIdentifiers is true.
                    schema = "PowerBIXMLA";
                }
            }
            if (IsUpperCaseIdentifiers() && schema != null)
            {
                schema = schema.ToUpper();
            }
            return schema;
        }

        /// <summary>
        /// Concatenates every table's columns into one collection in the order the map yields its
        /// keys. It throws on the first column whose name and alias are already present, so two
        /// tables that both have an "id" column cannot be merged.
        /// </summary>
        private ColumnCollection MergeColumnInfos(KeyedMap<string, ColumnCollection> tables)
        {
            ColumnCollection merged = new ColumnCollection();
            IValueHolder keys = tables.GetKeys();
            while (keys.MoveNext())
            {
                string key = keys.GetCurrent().ToString();
                ColumnCollection columns = tables.Get(key);
                for (int i = 0; i < columns.GetCount(); i++)
                {
                    EvdeFen.Sql.ColumnInfo column = columns.ColumnAt(i);
                    if (merged.HasColumn(column.GetColumnName(), column.GetColumnAlias()))
                    {
                        throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "The column name [{0}] already exists.", new object[]
                        {
                            column.GetColumnName(),
                        });
                    }
                    merged.AddItem(column);
                }
            }
            return merged;
        }

        /// <summary>
        /// Projects the statement's select list into result columns using the tables map, whose
        /// keys are lowercase valid table names. Wildcards expand to stored column lists. Plain
        /// columns copy the metadata of the column they resolve to, while expressions get a type
        /// evaluated from their mapping. A plain column that cannot be resolved adds nothing to the
        /// result.
        /// </summary>
        private ColumnCollection CollectColumns(EvdeFen.Sql.SqlStatement statement, KeyedMap<string, ColumnCollection> tables)
        {
            ColumnCollection result = new ColumnCollection();
            foreach (EvdeFen.Sql.SqlColumn column in statement.GetColumns())
            {
                // A wildcard adds the table's column list to the result collected so far.
                if (column is EvdeFen.Sql.SqlWildcardColumn)
                {
                    EvdeFen.Sql.SqlTable table = column.GetTable();
                    if (table == null)
                    {
                        // For an unqualified "*", the statement's own table is used if it is in
                        // the map. Otherwise all known tables are merged, and that throws if two
                        // of them share a column name.
                        string tableName = statement.GetTable().GetValidName().ToLower();
                        if (tables.ContainsKey(tableName))
                        {
                            result.AddAllFrom(tables.Get(tableName));
                        }
                        else
                        {
                            result.AddAllFrom(MergeColumnInfos(tables));
                        }
                    }
                    else if (tables.ContainsKey(table.GetValidName().ToLower()))
                    {
                        result.AddAllFrom(tables.Get(table.GetValidName().ToLower()));
                    }
                }
                else if (column is EvdeFen.Sql.SqlGeneralColumn)
                {
                    EvdeFen.Sql.SqlTable table = column.GetTable();
                    EvdeFen.Sql.ColumnInfo info = null;
                    string columnName = column.GetColumnName();
                    if (table == null)
                    {
                        // An unqualified column is looked up only in the statement's main table,
                        // not in joined tables.
                        string tableName = statement.GetTable() == null ? null : statement.GetTable().GetValidName().ToLower();
                        if (tableName != null && tables.ContainsKey(tableName))
                        {
                            ColumnCollection columns = tables.Get(tableName);
                            if (columns.ContainsName(columnName))
                            {
                                info = columns.ColumnByName(columnName);
                            }
                        }
                    }
                    else
                    {
                        // A qualifier may be an alias, so it is resolved to its table first. The
                        // column name is then resolved through GetResolvedColumn, which receives
                        // the qualifier as written.
                        EvdeFen.Sql.SqlTable resolvedTable = statement.GetResolvedTable(table.GetValidName());
                        if (resolvedTable != null)
                        {
                            string tableName = resolvedTable.GetValidName().ToLower();
                            if (tables.ContainsKey(tableName))
                            {
                                ColumnCollection columns = tables.Get(tableName);
                                string resolvedName = statement.GetResolvedColumn(table.GetName(), columnName).GetColumnName();
                                if (columns.ContainsName(resolvedName))
                                {
                                    info = columns.ColumnByName(resolvedName);
                                }
                            }
                        }
                    }
                    if (info != null)
                    {
                        // The source column's metadata is reused with the select item's alias in
                        // place of the stored alias, so "SELECT t.a AS x" reports x with a's type
                        // and size.
                        result.AddItem(new EvdeFen.Sql.ColumnInfo(info.GetOrdinal(), info.GetCatalogName(), info.GetSchemaName(), info.GetTableName(), column.GetAlias(), info.GetDataType(), info.GetBinaryDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetIsDbGenerated(), info.GetIsOwnedByDB(), info.GetIsHidden(), info.GetIsNullable(), info.GetIsReadonly(), info.GetIsKey(), info.GetIsAutoIncrement(), info.GetDescription(), info.GetReference(), EvdeFen.Sql.InfoUtilities.CloneExtraInfo(info)));
                    }
                }
                else
                {
                    // For an expression, the referenced columns give the formula context, and the
                    // mapping evaluates a result type from it. The new column has ordinal 0, no
                    // catalog, schema or table, and every flag false. An unsigned result type is
                    // converted to its signed counterpart.
                    ColumnMapping mapping = GetDefaultOptions().GetMapping(column);
                    ColumnCollection references = new ColumnReferenceFinder(tables).CollectReferences(column);
                    StatementFormulaContext context = new StatementFormulaContext(this, statement, references.ToArray());
                    EvdeFen.Sql.ResultDataType resultType = mapping.Evaluate(context);
                    EvdeFen.Sql.ColumnInfo computed = new EvdeFen.Sql.ColumnInfo(0, (string)null, (string)null, (string)null, column.GetAlias(), EvdeFen.Sql.UnsignedDataTypes.ConvertToSignedDataType(resultType.DataType), 0, resultType.ColumnSize, resultType.Precision, resultType.Scale, false, false, false, false, false, false, false, (string)null, (string)null, (System.Collections.Generic.IList<string>)null);
                    result.AddItem(computed);
                }
            }
            return result;
        }

        /// <summary>
        /// Recursively fills the tables map for everything the statement reads, before
        /// CollectColumns projects against it. Both sides of a union are collected. CTEs are
        /// collected in order into the same map, so a later CTE can read an earlier one. cteName is
        /// passed down so a CTE that names itself is not fetched as a base table.
        /// </summary>
        private void CollectTableColumns(EvdeFen.Sql.SqlStatement statement, KeyedMap<string, ColumnCollection> tables, string cteName, PseudoColumnSet pseudoColumns)
        {
            if (statement is EvdeFen.Sql.SqlSelectUnionStatement)
            {
                EvdeFen.Sql.SqlSelectUnionStatement union = (EvdeFen.Sql.SqlSelectUnionStatement)statement;
                CollectTableColumns((EvdeFen.Sql.SqlStatement)union.GetLeft(), tables, cteName, pseudoColumns);
                CollectTableColumns((EvdeFen.Sql.SqlStatement)union.GetRight(), tables, cteName, pseudoColumns);
            }
            if (statement.GetWithClause() != null)
            {
                foreach (EvdeFen.Sql.SqlCommonTableExpression cte in statement.GetWithClause())
                {
                    if (cte.GetQuery() == null)
                    {
                        continue;
                    }
                    CollectTableColumns((EvdeFen.Sql.SqlStatement)cte.GetQuery(), tables, cte.GetName(), pseudoColumns);
                    // The CTE's own sources are collected first, because projecting its select
                    // list needs them in the map.
                    ColumnCollection cteColumns = CollectColumns((EvdeFen.Sql.SqlStatement)cte.GetQuery(), tables);
                    ItemCollection<string> aliases = cte.GetColumns();
                    if (aliases != null)
                    {
                        for (int i = 0; i < cteColumns.GetCount(); i++)
                        {
                            EvdeFen.Sql.ColumnInfo column = cteColumns.ColumnAt(i);
                            // An explicit column list renames columns by position; once the list
                            // runs out, the remaining columns keep their names. Example: "c(a) AS
                            // (SELECT x, y ...)" yields columns a and y.
                            if (i >= aliases.GetCount())
                            {
                                break;
                            }
                            string alias = aliases.ItemAt(i);
                            EvdeFen.Sql.ColumnInfo renamed = EvdeFen.Sql.ColumnInfo.CreateFrom(column, column.GetOrdinal(), column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetTableAlias(), alias, alias, column.GetDataType(), column.GetBinaryDataType(), column.GetColumnSize(), column.GetPrecision(), column.GetScale(), column.GetIsDbGenerated(), column.GetIsOwnedByDB(), column.GetIsHidden(), column.GetIsNullable(), column.GetIsReadonly(), column.GetIsKey(), column.GetIsAutoIncrement(), column.GetDescription(), column.GetReference());
                            cteColumns.SetItemAt(i, renamed);
                        }
                    }
                    // Stored under the lowercase CTE name, the same form the table lookups use, so
                    // later references to the CTE find it.
                    tables.Set(cte.GetName().ToLower(), cteColumns);
                }
            }

            bool multipleTables = false;
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlJoin> joins = null;
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> selectTables = null;
            if (statement is EvdeFen.Sql.SqlQueryStatement)
            {
                joins = ((EvdeFen.Sql.SqlQueryStatement)statement).GetJoins();
                if (statement is EvdeFen.Sql.SqlSelectStatement)
                {
                    selectTables = ((EvdeFen.Sql.SqlSelectStatement)statement).GetTables();
                }
            }
            // Example: "FROM a, b" (two tables) or "FROM a JOIN b" (one join) sets multipleTables,
            // and each base table's columns are then copied before they are stored.
            if ((selectTables != null && selectTables.Size() > 1) || (joins != null && joins.Size() > 0))
            {
                multipleTables = true;
            }
            if (joins != null)
            {
                foreach (EvdeFen.Sql.SqlJoin join in joins)
                {
                    if (join.GetTable() != null)
                    {
                        CollectTableSources(join.GetTable(), tables, multipleTables, cteName, pseudoColumns);
                    }
                }
            }
            if (selectTables != null)
            {
                foreach (EvdeFen.Sql.SqlTable table in selectTables)
                {
                    CollectTableSources(table, tables, multipleTables, cteName, pseudoColumns);
                }
            }
            if (statement.GetTable() != null)
            {
                CollectTableSources(statement.GetTable(), tables, multipleTables, cteName, pseudoColumns);
            }
            // A MERGE source is always collected with multipleTables false, whatever the rest of
            // the statement contains.
            if (statement is EvdeFen.Sql.SqlMergeStatement && ((EvdeFen.Sql.SqlMergeStatement)statement).GetSourceTable() != null)
            {
                CollectTableSources(((EvdeFen.Sql.SqlMergeStatement)statement).GetSourceTable(), tables, false, cteName, pseudoColumns);
            }
        }

        /// <summary>
        /// Adds one table source and anything reachable from it to the map. A derived table is
        /// stored under its name as its projected columns. A nested join is followed in place of
        /// the table itself. Otherwise the join chain is followed and the base table's columns are
        /// fetched.
        /// </summary>
        private void CollectTableSources(EvdeFen.Sql.SqlTable table, KeyedMap<string, ColumnCollection> tables, bool multipleTables, string cteName, PseudoColumnSet pseudoColumns)
        {
            if (table.GetQuery() != null)
            {
                CollectTableColumns((EvdeFen.Sql.SqlStatement)table.GetQuery(), tables, cteName, pseudoColumns);
                // Because the subquery's columns are stored under this key first, the lookup below
                // finds the key and skips fetching it from the source.
                tables.Set(table.GetValidName().ToLower(), CollectColumns((EvdeFen.Sql.SqlStatement)table.GetQuery(), tables));
            }
            EvdeFen.Sql.SqlTable nestedJoin = table.GetNestedJoin();
            if (nestedJoin != null)
            {
                CollectTableSources(nestedJoin, tables, multipleTables, cteName, pseudoColumns);
            }
            else
            {
                if (table.GetJoin() != null)
                {
                    EvdeFen.Sql.SqlTable joinedTable = table.GetJoin().GetTable();
                    if (joinedTable != null)
                    {
                        CollectTableSources(joinedTable, tables, multipleTables, cteName, pseudoColumns);
                    }
                }
                if (table.GetTableValueFunction() == null && !StringHelper.IsNullOrEmpty(table.GetName()))
                {
                    // An unqualified name matching the CTE being collected is a self-reference, so
                    // no metadata is fetched for it.
                    bool isCteReference = StringHelper.IsNullOrEmpty(table.GetCatalog()) && StringHelper.IsNullOrEmpty(table.GetSchema()) && StringHelper.IsKeyMatch(cteName, table.GetName());
                    string key = table.GetValidName().ToLower();
                    // Only the first source that uses a key is fetched; later tables with the same
                    // lowercase valid name reuse the stored columns.
                    if (!isCteReference && !tables.ContainsKey(key))
                    {
                        ConnectionFlags flags = new ConnectionFlags();
                        flags.UseCache = true;
                        flags.ValidateInput = false;
                        flags.TrackChanges = true;
                        flags.CompressOutput = true;
                        if (GetBoolProperty("ShowAPICallColumn", false))
                        {
                            // LogErrors is set only when the ShowAPICallColumn property is true;
                            // the other flags are fixed for every fetch.
                            flags.LogErrors = true;
                        }
                        // The fetched columns are extended with the set's pseudo-columns for this
                        // table name before being stored.
                        ColumnCollection columns = new ColumnCollection(GetColumns2(table.GetCatalog(), table.GetSchema(), table.GetName(), flags)).WithPseudoColumns(table.GetName(), false, pseudoColumns);
                        if (multipleTables)
                        {
                            columns = CopyColumns(columns);
                        }
                        tables.Set(key, columns);
                    }
                }
            }
        }

        /// <summary>
        /// Hands this connection to an extension that implements ISupportConnection. Null and other
        /// objects are ignored, which lets callers pass an extension without testing it for null
        /// first.
        /// </summary>
        private void AttachConnection(object extension)
        {
            if (extension is EvdeFen.Sql.ISupportConnection)
            {
                EvdeFen.Sql.ISupportConnection supportConnection = (EvdeFen.Sql.ISupportConnection)extension;
                supportConnection.SetConnection(this);
            }
        }

        /// <summary>
        /// The table types passed to GetTables2 come from the table type extension, so the listing
        /// follows whatever types that extension reports.
        /// </summary>
        public EvdeFen.Sql.TableInfo[] GetTableInfos(string catalog, string schema, string table, ExecutionFlags flags)
        {
            EvdeFen.Sql.ITableTypeExtension tableTypeExtension = GetTableTypeExtension();
            return GetTables2(catalog, schema, table, tableTypeExtension.GetTableTypes(), flags);
        }
    }
}
