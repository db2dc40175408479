/*
 * Nested helpers of DataConnection that shape schema metadata and connection configuration.
 * DataAccessCache builds chains of IDataAccess layers keyed by bit flags. In those chains
 * MetadataProxy rewrites index and table listings to match ConnectionSettings2: it clears catalog
 * or schema, passes names through StringHelper.fc, relabels views as tables and merges the
 * Tables/Views name lists. ConnectionSettings2 reads its values from the owner's properties once
 * and reuses them until Reset. ConnectionStringBuilder writes a property map back out with
 * filtering and masking. CompositeListener fans visitor calls out to several listeners, and
 * ColumnReferenceFinder resolves the column references in a SQL column to known column records.
 */
namespace SqlNormalization
{
    public partial class DataConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, ILogSink
    {
        internal sealed partial class MetadataProxy : EvdeFen.Sql.ProxyIDataAccess, EvdeFen.Sql.IRelationalDataAccess
        {
            /// <summary>
            /// Passes the request down the chain through GetNext(), then rewrites each returned
            /// index to follow the connection's settings. A non-null catalog is cleared when
            /// ReturnCatalog is off, and a non-null schema when ReturnSchema is off. All five names
            /// go through StringHelper.fc when UpperCaseIdentifiers is on. A start line and an end
            /// line bracket the call in the log; the end line reports the result count and the
            /// difference of two Clock.K() readings in the "ms" slot. Failures are logged and then
            /// rethrown.
            /// </summary>
            public override EvdeFen.Sql.IndexInfo[] GetIndexes(string catalogName, string schemaName, string tableName)
            {
                owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.L("Executing indexes schema query: [{0}]", new object[]
                {
                    tableName ?? "<NULL>"
                }), new object[0]);
                // Taken before the downstream call, so the logged difference covers both the query
                // and the rewriting below.
                long num = Clock.K();
                EvdeFen.Sql.IndexInfo[] result;
	            try
	            {
	                EvdeFen.Sql.IndexInfo[] array = GetNext().GetIndexes(catalogName, schemaName, tableName);
	                // A null array from the next layer skips all rewriting; it is logged as 0
	                // results and returned as null.
	                bool flag = array != null;
	                if (flag)
	                {
	                    DataConnection.ConnectionSettings2 settings = owner.GetExtensionInfo();
	                    // flag2 is true only when nothing needs changing: identifiers keep their
	                    // case and both catalog and schema are returned. In that case the array is
	                    // handed back exactly as the next layer produced it.
	                    bool flag2 = !settings.UpperCaseIdentifiers && settings.ReturnCatalog && settings.ReturnSchema;
	                    if (!flag2)
	                    {
	                        for (int i = 0; i < array.Length; i++)
	                        {
	                            EvdeFen.Sql.IndexInfo indexInfo = array[i];
	                            string text = indexInfo.GetCatalogName();
	                            string text2 = indexInfo.GetSchemaName();
	                            string text3 = indexInfo.GetTableName();
	                            string text4 = indexInfo.GetColumnName();
	                            string text5 = indexInfo.GetIndexName();
	                            // flag3 records whether any field changed for this entry; an entry
	                            // with no change keeps its original object.
	                            bool flag3 = false;
	                            // A catalog that is already null counts as unchanged. With
	                            // ReturnCatalog off, an index in catalog "db1" gets catalog null
	                            // and sets flag3, while an index with no catalog is left alone.
	                            bool flag4 = settings.ReturnCatalog || text == null;
	                            if (!flag4)
	                            {
	                                text = null;
	                                flag3 = true;
	                            }
	                            bool flag5 = settings.ReturnSchema || text2 == null;
	                            if (!flag5)
	                            {
	                                text2 = null;
	                                flag3 = true;
	                            }
	                            // Once upper-casing is on, every entry is rebuilt, even one whose
	                            // strings fc leaves as they were, because flag3 is set without
	                            // comparing old and new values.
	                            bool flag6 = settings.UpperCaseIdentifiers;
	                            if (flag6)
	                            {
	                                text = StringHelper.fc(text);
	                                text2 = StringHelper.fc(text2);
	                                text3 = StringHelper.fc(text3);
	                                text4 = StringHelper.fc(text4);
	                                text5 = StringHelper.fc(text5);
	                                flag3 = true;
	                            }
	                            bool flag7 = flag3;
	                            if (flag7)
	                            {
	                                // CreateFrom receives the original record plus the replacement
	                                // names, with the index name (text5) passed before the column
	                                // name (text4). Writing back into the same array keeps the
	                                // caller's results in their original order.
	                                array[i] = EvdeFen.Sql.IndexInfo.CreateFrom(indexInfo, text, text2, text3, text5, text4, indexInfo.GetIsUnique(), indexInfo.GetIsprimary(), indexInfo.GetType(), indexInfo.GetSortOrder(), indexInfo.GetOrdinal());
	                            }
	                        }
	                    }
	                }
	                long num2 = Clock.K();
	                // The success line is logged at level 1 and the start line at level 2; the
	                // count reads 0 when the array is null.
	                this.owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[]
	                {
	                    MessageFormatter.L("Executed  indexes schema query: [{0}]", new object[]
	                    {
	                        tableName ?? "<NULL>"
	                    }),
	                    " ",
	                    MessageFormatter.L("Success: {0} results ({1} ms)", new object[]
	                    {
	                        (array == null) ? 0 : array.Length,
	                        num2 - num
	                    })
	                }), new object[0]);
	                result = array;
	            }
	            catch (System.Exception ex)
	            {
	                // DriverErrors.HasUnsupportedBehavior decides the wording and the level: such
	                // failures are logged as a Warning at level 2, and all others as an Error at
	                // level 1.
	                bool flag8 = DriverErrors.HasUnsupportedBehavior(ex);
	                if (flag8)
	                {
	                    this.owner.LogMessage(2, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[]
	                    {
	                        MessageFormatter.L("Executed  indexes schema query: [{0}]", new object[]
	                        {
	                            tableName ?? "<NULL>"
	                        }),
	                        " ",
	                        MessageFormatter.L("Warning: {0}", new object[]
	                        {
	                            StringHelper.GetMessage(ex)
	                        })
	                    }), new object[0]);
	                }
	                else
	                {
	                    this.owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[]
	                    {
	                        MessageFormatter.L("Executed  indexes schema query: [{0}]", new object[]
	                        {
	                            tableName ?? "<NULL>"
	                        }),
	                        " ",
	                        MessageFormatter.L("Error: {0}", new object[]
	                        {
	                            StringHelper.GetMessage(ex)
	                        })
	                    }), new object[0]);
	                }
	                // Rethrows with the original stack in both branches; the warning branch does
	                // not swallow the exception, so callers still see it.
	                throw;
	            }
	            return result;
	        }
            
            /// <summary>
            /// Delegates to the _next field when it implements IRelationalDataAccess and returns
            /// null otherwise. A null result can therefore mean either a layer without that
            /// interface or a null answer from the layer. No rewriting or logging is applied.
            /// </summary>
            public EvdeFen.Sql.IResultSet GetRelationalCatalogs(string aliasMap)
            {
                bool flag = this._next is EvdeFen.Sql.IRelationalDataAccess;
	            EvdeFen.Sql.IResultSet result;
	            if (flag)
	            {
	                result = ((EvdeFen.Sql.IRelationalDataAccess)this._next).GetRelationalCatalogs(aliasMap);
	            }
	            else
	            {
	                result = null;
	            }
	            return result;
            }

            
            /// <summary>
            /// Same pattern as GetRelationalCatalogs: the call goes to _next when it implements
            /// IRelationalDataAccess, and null is returned otherwise.
            /// </summary>
            public EvdeFen.Sql.IResultSet GetRelationalUsers(string aliasMap)
            {
                bool flag = this._next is EvdeFen.Sql.IRelationalDataAccess;
	            EvdeFen.Sql.IResultSet result;
	            if (flag)
	            {
	                result = ((EvdeFen.Sql.IRelationalDataAccess)this._next).GetRelationalUsers(aliasMap);
	            }
	            else
	            {
	                result = null;
	            }
	            return result;
            }

            
            /// <summary>
            /// Forwarded to _next only when it implements IRelationalDataAccess. Otherwise the call
            /// does nothing and raises no error, so the catalog is not changed.
            /// </summary>
            public void ChangeCatalog(string catalog)
            {
                bool flag = this._next is EvdeFen.Sql.IRelationalDataAccess;
	            if (flag)
	            {
	                ((EvdeFen.Sql.IRelationalDataAccess)this._next).ChangeCatalog(catalog);
	            }
            }

            /// <summary>
            /// Forwarded through GetNext() with no logging and without the catalog, schema or
            /// identifier rewriting that GetIndexes and CollectTables apply.
            /// </summary>
            public override EvdeFen.Sql.ForeignKeyInfo[] GetForeignKeys(string catalogName, string schemaName, string tableName, int foreignKeyType)
            {
                return this.GetNext()
	            	.GetForeignKeys(catalogName, schemaName, tableName, foreignKeyType);
            }

            /// <summary>
            /// Builds the table listing in one of two ways. It takes the next layer's answer as it
            /// is, or, when a Tables or Views connection property applies to the requested types,
            /// it merges the next layer's tables or views with the names listed there. It then
            /// rewrites the results by the same catalog, schema and upper-case rules as GetIndexes
            /// and may relabel views as "TABLE". With ReturnViewsAsTables it may also append the
            /// views through a recursive call.
            /// </summary>
            private EvdeFen.Sql.TableInfo[] CollectTables(string catalog, string schema, string table, string[] tableTypes)
            {
                // Load returns at once after the first full load, so properties are read only on
                // the first call or after Reset.
                owner.ChangeNotifier.Load(owner);
	            DataConnection.ConnectionSettings2 settings = owner.ChangeNotifier;
	            // A null dictionary is treated as "all types", and both the Tables and Views lists
	            // then apply. Otherwise a list applies only when its type key is present, so a
	            // request for just "VIEW" ignores the Tables list.
	            System.Collections.Generic.IDictionary<string, string> dictionary = StringHelper.fs(tableTypes);
	            string text = null;
	            string text2 = null;
	            TableCollection tables = new TableCollection();
	            EvdeFen.Sql.IDataAccess next = this.GetNext();
	            bool flag = dictionary == null;
	            if (flag)
	            {
	                text = settings.TablesList;
	                text2 = settings.ViewsList;
	            }
	            else
	            {
	                bool flag2 = dictionary.ContainsKey("TABLE");
	                if (flag2)
	                {
	                    text = settings.TablesList;
	                }
	                bool flag3 = dictionary.ContainsKey("VIEW");
	                if (flag3)
	                {
	                    text2 = settings.ViewsList;
	                }
	            }
	            // flag4 means at least one applicable list is non-empty. When both are empty, the
	            // else branch passes the caller's tableTypes through unchanged.
	            bool flag4 = !StringHelper.IsNullOrEmpty(text) || !StringHelper.IsNullOrEmpty(text2);
	            if (flag4)
	            {
	                bool flag5 = !StringHelper.IsNullOrEmpty(text);
	                if (flag5)
	                {
	                    // Asks the next layer for the catalog, schema and table arguments using
	                    // the extension's table types, not the caller's tableTypes.
	                    TableCollection existingTables = new TableCollection(next.GetTables(catalog, schema, table, this.owner.GetTableTypeExtension().GetTableTypes()));
	                    TableCollection namedTables = new TableCollection();
	                    // flag6 is true when the list contains "*". That means every existing
	                    // table is included, not only the tables named in the list.
	                    bool flag6 = this.CollectNamedTables(text, namedTables, true, catalog, schema);
	                    bool flag7 = flag6;
	                    if (flag7)
	                    {
	                        // With "*", all existing tables go in first. The loop below then adds
	                        // only the named tables the next layer did not report, so nothing is
	                        // listed twice.
	                        tables.AddAllFrom(existingTables);
	                    }
	                    ItemEnumerator<EvdeFen.Sql.TableInfo> enumerator = namedTables.GetItems().GetItemEnumerator();
	                    try
	                    {
	                        while (enumerator.MoveNext())
	                        {
	                            EvdeFen.Sql.TableInfo tableInfo = enumerator.Current;
	                            // Example: Tables = "Orders,Extra" and the next layer reports
	                            // Orders and Audit. Orders is found, so the next layer's record
	                            // for it is added. Extra is not found, so the entry
	                            // CollectNamedTables built for it is added. Audit is left out.
	                            // With "*,Extra" the result is Orders, Audit, Extra.
	                            int num = existingTables.IndexOfTable(tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName());
	                            bool flag8 = num > -1;
	                            if (flag8)
	                            {
	                                bool flag9 = !flag6;
	                                if (flag9)
	                                {
	                                    tables.AddItem(existingTables.GetItemAt(num));
	                                }
	                            }
	                            else
	                            {
	                                // A named table that the next layer does not know is still
	                                // listed, using the minimal record CollectNamedTables built
	                                // for it.
	                                tables.AddItem(tableInfo);
	                            }
	                        }
	                    }
	                    finally
	                    {
	                        // The enumerator is disposed even when AddItem throws partway through.
	                        bool flag10 = enumerator != null;
	                        if (flag10)
	                        {
	                            ((System.IDisposable)enumerator).Dispose();
	                        }
	                    }
	                }
	                bool flag11 = !StringHelper.IsNullOrEmpty(text2);
	                if (flag11)
	                {
	                    // The views branch mirrors the tables branch, using the extension's view
	                    // types and the Views list. CollectNamedTables then builds entries of type
	                    // "VIEW".
	                    TableCollection existingViews = new TableCollection(next.GetTables(catalog, schema, table, this.owner.GetTableTypeExtension().GetViewTypes()));
	                    TableCollection namedViews = new TableCollection();
	                    bool flag12 = this.CollectNamedTables(text2, namedViews, false, catalog, schema);
	                    bool flag13 = flag12;
	                    if (flag13)
	                    {
	                        // As with tables, "*" in the Views list adds every existing view
	                        // before the named ones.
	                        tables.AddAllFrom(existingViews);
	                    }
	                    ItemEnumerator<EvdeFen.Sql.TableInfo> enumerator2 = namedViews.GetItems().GetItemEnumerator();
	                    try
	                    {
	                        while (enumerator2.MoveNext())
	                        {
	                            EvdeFen.Sql.TableInfo tableInfo2 = enumerator2.Current;
	                            int num2 = existingViews.IndexOfTable(tableInfo2.GetCatalogName(), tableInfo2.GetSchemaName(), tableInfo2.GetTableName());
	                            bool flag14 = num2 > -1;
	                            if (flag14)
	                            {
	                                bool flag15 = !flag12;
	                                if (flag15)
	                                {
	                                    tables.AddItem(existingViews.GetItemAt(num2));
	                                }
	                            }
	                            else
	                            {
	                                tables.AddItem(tableInfo2);
	                            }
	                        }
	                    }
	                    finally
	                    {
	                        bool flag16 = enumerator2 != null;
	                        if (flag16)
	                        {
	                            ((System.IDisposable)enumerator2).Dispose();
	                        }
	                    }
	                }
	            }
	            else
	            {
	                // No list applies, so the next layer's answer for the caller's own tableTypes
	                // is used as it is.
	                tables.AddRange(next.GetTables(catalog, schema, table, tableTypes));
	            }
	            // Rewriting is skipped when every setting is at its pass-through value, which
	            // leaves the collected records untouched.
	            bool flag17 = settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema || settings.ReturnViewsAsTables;
	            if (flag17)
	            {
	                // An index-based loop lets SetItemAt replace entries in place. num4 is read
	                // once, which holds because no entries are added during the loop.
	                int num3 = 0;
	                int num4 = tables.GetCount();
	                for (;;)
	                {
	                    bool flag18 = num3 >= num4;
	                    if (flag18)
	                    {
	                        break;
	                    }
	                    EvdeFen.Sql.TableInfo tableInfo3 = tables.GetItemAt(num3);
	                    string catalogName = tableInfo3.GetCatalogName();
	                    string schemaName = tableInfo3.GetSchemaName();
	                    string tableName = tableInfo3.GetTableName();
	                    string tableType = tableInfo3.GetTableType();
	                    bool flag19 = false;
	                    // Same clearing rule as GetIndexes: only a non-null catalog or schema
	                    // counts as a change.
	                    bool flag20 = settings.ReturnCatalog || catalogName == null;
	                    if (!flag20)
	                    {
	                        catalogName = null;
	                        flag19 = true;
	                    }
	                    bool flag21 = settings.ReturnSchema || schemaName == null;
	                    if (!flag21)
	                    {
	                        schemaName = null;
	                        flag19 = true;
	                    }
	                    bool flag22 = settings.UpperCaseIdentifiers;
	                    if (flag22)
	                    {
	                        catalogName = StringHelper.fc(catalogName);
	                        schemaName = StringHelper.fc(schemaName);
	                        tableName = StringHelper.fc(tableName);
	                        flag19 = true;
	                    }
	                    // An entry is relabelled "TABLE" when ReturnViewsAsTables is set and
	                    // StringHelper.QB returns true for the view types and the entry's type.
	                    bool flag23 = settings.ReturnViewsAsTables && StringHelper.QB(this.owner.GetTableTypeExtension().GetViewTypes(), tableType);
	                    if (flag23)
	                    {
	                        tableType = "TABLE";
	                        flag19 = true;
	                    }
	                    bool flag24 = flag19;
	                    if (flag24)
	                    {
	                        // Properties, remark and hidden flag are copied from the original
	                        // record; only the catalog, schema, name and type can differ.
	                        EvdeFen.Sql.TableInfo tableInfo4 = EvdeFen.Sql.TableInfo.CreateFrom(tableInfo3, catalogName, schemaName, tableName, tableType, tableInfo3.GetProperties(), tableInfo3.GetRemark(), tableInfo3.GetIsHidden());
	                        tables.SetItemAt(num3, tableInfo4);
	                    }
	                    num3++;
	                }
	            }
	            bool flag25 = false;
	            // With ReturnViewsAsTables, a request that includes "TABLE", or asks for every
	            // type while only a Tables list is in force, also gets the views. They are fetched
	            // by calling this method again with the view types, and that call relabels them
	            // "TABLE".
	            bool flag26 = settings.ReturnViewsAsTables;
	            if (flag26)
	            {
	                bool flag27 = dictionary != null;
	                if (flag27)
	                {
	                    flag25 = dictionary.ContainsKey("TABLE");
	                }
	                else
	                {
	                    // With no type filter, views are appended only when some list applies and
	                    // the Views list is empty. When the Views list is set, its views were
	                    // already merged above.
	                    flag25 = flag4 && StringHelper.IsNullOrEmpty(text2);
	                }
	            }
	            bool flag28 = flag25;
	            if (flag28)
	            {
	                // The recursive call runs this whole method again with the view types, so the
	                // lists, the rewriting and the relabelling also apply to the appended rows.
	                tables.AddRange(CollectTables(catalog, schema, table, owner.GetTableTypeExtension().GetViewTypes()));
	            }
	            return tables.A();
            }
			
            /// <summary>
            /// Turns a comma-separated Tables or Views property into TableInfo entries of type
            /// "TABLE" (when isTable) or "VIEW". Only names whose catalog and schema fit the
            /// effective catalog and schema are kept. Returns true when an entry is "*", which the
            /// caller reads as "include everything the next layer reports". An empty list returns
            /// false and adds nothing.
            /// </summary>
            private bool CollectNamedTables(string names, TableCollection tables, bool isTable, string catalog, string schema)
            {
                bool flag = StringHelper.IsNullOrEmpty(names);
	            bool result;
	            if (flag)
	            {
	                result = false;
	            }
	            else
	            {
	                // flag2 marks sources that support only one of catalog or schema. flag3 and
	                // flag4 say whether several catalogs or several schemas are supported, and so
	                // whether the caller's arguments may replace the connection's own catalog and
	                // schema.
	                bool flag2 = this.owner.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsOnlyCatalogOrSchema, false);
	                bool flag3 = this.owner.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
	                bool flag4 = this.owner.GetDbOptionBool(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false);
	                string catalogName = this.owner.GetCatalogName();
	                string schemaName = this.owner.GetSchemaName();
	                // Example: with several catalogs supported and catalog "sales" requested, text
	                // is "sales". With a single catalog, or an empty request, the connection's
	                // catalog from GetCatalogName is used.
	                string text = (flag3 && !StringHelper.IsNullOrEmpty(catalog)) ? catalog : catalogName;
	                string text2 = (flag4 && !StringHelper.IsNullOrEmpty(schema)) ? schema : schemaName;
	                bool flag5 = false;
	                string[] array = StringHelper.t(names, true, ',', true, true);
	                int i = 0;
	                while (i < array.Length)
	                {
	                    string text3 = array[i];
	                    // The "*" entry is matched exactly and is not parsed as a table name; the
	                    // loop moves on to the next entry.
	                    bool flag6 = text3.Equals("*");
	                    if (flag6)
	                    {
	                        flag5 = true;
	                    }
	                    else
	                    {
	                        // Each entry is tokenized and handed to SqlTableParser.L; the SqlTable
	                        // it returns supplies the catalog, schema and name used below.
	                        EvdeFen.Sql.SqlTokenizer sqlTokenizer = new EvdeFen.Sql.SqlTokenizer(text3);
	                        EvdeFen.Sql.SqlTable sqlTable = SqlTableParser.L(sqlTokenizer);
	                        string text4 = sqlTable.GetCatalog();
	                        string text5 = sqlTable.GetSchema();
	                        // For a source with only catalogs, whatever the parser put in the
	                        // schema part is moved to the catalog and the schema is cleared. For a
	                        // source with only schemas, any catalog part is dropped.
	                        bool flag7 = flag2 && flag3;
	                        if (flag7)
	                        {
	                            text4 = text5;
	                            text5 = null;
	                        }
	                        else
	                        {
	                            bool flag8 = flag2 && flag4;
	                            if (flag8)
	                            {
	                                text4 = null;
	                            }
	                        }
	                        // An entry is kept when each of its parts is absent, the effective
	                        // value is empty, or StringHelper.IsKeyMatch pairs the two. Example:
	                        // with effective schema "dbo", "dbo.Orders" and "Orders" are kept,
	                        // while "hr.Staff" is dropped unless IsKeyMatch("hr","dbo") is true.
	                        bool flag9 = (text4 == null || StringHelper.IsNullOrEmpty(text) || StringHelper.IsKeyMatch(text4, text)) && (text5 == null || StringHelper.IsNullOrEmpty(text2) || StringHelper.IsKeyMatch(text5, text2));
	                        if (flag9)
	                        {
	                            // Missing parts take the effective catalog and schema, so a bare
	                            // "Orders" is listed under the connection's own catalog and
	                            // schema.
	                            text4 = ((text4 == null) ? text : text4);
	                            text5 = ((text5 == null) ? text2 : text5);
	                            // Reads UpperCaseIdentifiers from owner.ChangeNotifier, which
	                            // CollectTables loads before calling this method.
	                            string tableName = this.owner.ChangeNotifier.UpperCaseIdentifiers ? StringHelper.fc(sqlTable.GetName()) : sqlTable.GetName();
	                            tables.AddItem(new EvdeFen.Sql.TableInfo(text4, text5, tableName, isTable ? "TABLE" : "VIEW", null, null, false, null));
	                        }
	                    }
	                    i++;
	                }
	                // Only the "*" flag is returned; the parsed names reach the caller through the
	                // tables collection.
	                result = flag5;
	            }
	            return result;
            }
        }

        /// <summary>
        /// An ITableVisitor that forwards each of its five calls to every listener, in the
        /// collection's enumeration order. It keeps the collection reference it is given, and a
        /// null collection makes every call a no-op. An exception from one listener is not caught,
        /// so later listeners miss that call and the exception reaches the caller once the
        /// enumerator is disposed.
        /// </summary>
        internal sealed class CompositeListener : ITableVisitor
        {
	        private readonly ItemCollection<ITableVisitor> listeners;

        	public CompositeListener(ItemCollection<ITableVisitor> proxy)
	        {
	            this.listeners = proxy;
	        }

	        public void NotifyTable(EvdeFen.Sql.TableInfo table)
	        {
	            bool flag = this.listeners != null;
	            if (flag)
	            {
	                ItemEnumerator<ITableVisitor> enumerator = this.listeners.GetItemEnumerator();
	                try
	                {
	                    while (enumerator.MoveNext())
	                    {
	                        ITableVisitor listener = enumerator.Current;
	                        listener.NotifyTable(table);
	                    }
	                }
	                finally
	                {
	                    bool flag2 = enumerator != null;
	                    if (flag2)
	                    {
	                        ((System.IDisposable)enumerator).Dispose();
	                    }
	                }
	            }
	        }

	        /// <summary>
	        /// The same columns array is passed to every listener.
	        /// </summary>
	        public void NotifyColumns(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.ColumnInfo[] columns)
	        {
	            bool flag = this.listeners != null;
	            if (flag)
	            {
	                ItemEnumerator<ITableVisitor> enumerator = this.listeners.GetItemEnumerator();
	                try
	                {
	                    while (enumerator.MoveNext())
	                    {
	                        ITableVisitor listener = enumerator.Current;
	                        listener.NotifyColumns(table, columns);
	                    }
	                }
	                finally
	                {
	                    bool flag2 = enumerator != null;
	                    if (flag2)
	                    {
	                        ((System.IDisposable)enumerator).Dispose();
	                    }
	                }
	            }
	        }

	        /// <summary>
	        /// Begin and End are forwarded in collection order like the other calls; nothing here
	        /// checks that they are paired.
	        /// </summary>
	        public void Begin()
	        {
	            bool flag = this.listeners != null;
	            if (flag)
	            {
	                ItemEnumerator<ITableVisitor> enumerator = this.listeners.GetItemEnumerator();
	                try
	                {
	                    while (enumerator.MoveNext())
	                    {
	                        ITableVisitor listener = enumerator.Current;
	                        listener.Begin();
	                    }
	                }
	                finally
	                {
	                    bool flag2 = enumerator != null;
	                    if (flag2)
	                    {
	                        ((System.IDisposable)enumerator).Dispose();
	                    }
	                }
	            }
	        }

	        public void End()
	        {
	            bool flag = this.listeners != null;
	            if (flag)
	            {
	                ItemEnumerator<ITableVisitor> enumerator = this.listeners.GetItemEnumerator();
	                try
	                {
	                    while (enumerator.MoveNext())
	                    {
	                        ITableVisitor listener = enumerator.Current;
	                        listener.End();
	                    }
	                }
	                finally
	                {
	                    bool flag2 = enumerator != null;
	                    if (flag2)
	                    {
	                        ((System.IDisposable)enumerator).Dispose();
	                    }
	                }
	            }
	        }

	        public void NotifyTableVisited(EvdeFen.Sql.SqlTable table)
	        {
	            bool flag = this.listeners != null;
	            if (flag)
	            {
	                ItemEnumerator<ITableVisitor> enumerator = this.listeners.GetItemEnumerator();
	                try
	                {
	                    while (enumerator.MoveNext())
	                    {
	                        ITableVisitor listener = enumerator.Current;
	                        listener.NotifyTableVisited(table);
	                    }
	                }
	                finally
	                {
	                    bool flag2 = enumerator != null;
	                    if (flag2)
	                    {
	                        ((System.IDisposable)enumerator).Dispose();
	                    }
	                }
	            }
	        }
        }

        /// <summary>
        /// Holds one IDataAccess chain per flag combination, built on first request and reused
        /// afterwards. Bit 2 wraps the chain in MetadataProxy, bit 4 adds CachingDataAccess and
        /// connects it, bit 8 adds MetadataFilteredDataAccess with a pseudo-table reader, and bit
        /// 16 adds UserViewProxy. BuildFlags and RuntimeFlags are fixed when the cache is
        /// constructed.
        /// </summary>
        internal sealed class DataAccessCache
        {
	        /// <summary>
	        /// Always has bit 2, plus bits 8 and 16 as configured; it never has the connect bit 4.
	        /// </summary>
	        public readonly long BuildFlags;
	        /// <summary>
	        /// Same as BuildFlags, plus bit 4 when the metadata cache applies. Example: with a
	        /// pseudo-table provider, a user-defined views path and the cache enabled, the value is
	        /// 2|4|8|16 = 30.
	        /// </summary>
	        public readonly long RuntimeFlags;
	        private DataConnection owner;
	        private KeyedMap<long, EvdeFen.Sql.IDataAccess> cache = new KeyedMap<long, EvdeFen.Sql.IDataAccess>();
	        public DataAccessCache(DataConnection connection)
	        {
	            this.owner = connection;
	            // Both values are computed from the owner here, so the owner's options must
	            // already be in place when the cache is created.
	            this.BuildFlags = this.ComputeBuildFlags();
		        this.RuntimeFlags = this.ComputeRuntimeFlags();
	        }

	        /// <summary>
	        /// Looks the key up first without locking. Only on null does it lock the cache map and
	        /// look again, so CreateAccess runs under the lock and only when the second lookup is
	        /// also null. A failing CreateAccess throws before its result reaches cache.v, so a
	        /// later call tries again.
	        /// </summary>
	        public EvdeFen.Sql.IDataAccess GetAccess(long key)
	        {
	            EvdeFen.Sql.IDataAccess result = this.cache.v(key);
	            bool flag = result == null;
	            if (flag)
	            {
		            bool lockTaken = false;
		            try
		            {
		            	// Monitor.Enter with lockTaken ensures Exit runs only if the lock was
		            	// actually acquired.
		            	System.Threading.Monitor.Enter(this.cache, ref lockTaken);
		                result = this.cache.v(key);
		                bool flag3 = result == null;
		                if (flag3)
		                {
		                    result = this.CreateAccess(key);
		                    this.cache.v(key, result);
		                }
		            }
		            finally
		            {
		                bool flag4 = lockTaken;
		                if (flag4)
		                {
		                    System.Threading.Monitor.Exit(this.cache);
		                }
		            }
	            }
	            return result;
	        }

	        /// <summary>
	        /// Runs under the same lock as GetAccess, so no chain is created while entries are
	        /// being closed. Each entry that implements ISupportClose is closed before its key is
	        /// passed to cache.u; other entries are only passed to cache.u.
	        /// </summary>
	        public void CloseAll()
	        {
	            lock (cache)
	            {
	                IValueHolder keys = this.cache.f();
	                while (keys.pr())
                    {
	                    long l = (long)keys.pE();
	                    EvdeFen.Sql.IDataAccess obj = this.cache.v(l);
	                    bool flag = obj is EvdeFen.Sql.ISupportClose;
	                    if (flag)
	                    {
	                        ((EvdeFen.Sql.ISupportClose)obj).Close();
	                    }
	                    this.cache.u(l);
	                }
	            }
	        }

	        /// <summary>
	        /// Builds the chain from the inside out. The owner's base access from GetDataAccess2
	        /// comes first, and each enabled layer wraps the previous one, so UserViewProxy, when
	        /// enabled, is outermost. Example: flags 2|4 give CachingDataAccess over MetadataProxy
	        /// over the base.
	        /// </summary>
	        private EvdeFen.Sql.IDataAccess CreateAccess(long flags)
	        {
	            EvdeFen.Sql.IDataAccess next = this.owner.GetDataAccess2();
	            bool flag = (flags & proxyFlag) > 0L;
	            if (flag)
	            {
	                next = new DataConnection.MetadataProxy(next, this.owner);
	            }
	            bool flag2 = (flags & connectFlag) > 0L;
	            if (flag2)
	            {
	                next = new CachingDataAccess(this.owner, next);
	                try
	                {
	                    // Connect is called on the caching layer right after wrapping, before the
	                    // filtering and user-view layers are added.
	                    next.Connect();
	                }
	                catch (System.Exception ex)
	                {
	                    // The failure is logged with its message and rethrown as the exception
	                    // DriverErrors.ToOmExceptionFromSource builds with ErrorSource.CORE.
	                    this.owner.LogMessage(1, LogModule.MetaSchema, StringHelper.GetMessage(ex), new object[0]);
	                    throw DriverErrors.ToOmExceptionFromSource(ex, EvdeFen.Sql.ErrorSource.CORE);
	                }
	            }
	            bool flag3 = (flags & pseudoTableFlag) > 0L;
	            if (flag3)
	            {
	                next = new MetadataFilteredDataAccess(this.owner, next, this.CreatePseudoTableProvider());
	            }
	            bool flag4 = (flags & UserViewsFlag) > 0L;
	            if (flag4)
	            {
	                next = new UserViewProxy(this.owner, next);
	                // When a UserDefinedViewsStore property is set, a ReflectiveViewProvider for
	                // it is registered before the JSON provider. The JSON provider for the
	                // user-defined views path is registered in every case.
	                bool flag5 = this.owner.GetPropertyValue("UserDefinedViewsStore") != null;
	                if (flag5)
	                {
	                    object obj = this.owner.GetPropertyValue("UserDefinedViewsStore");
	                    ((UserViewProxy)next).RegisterHandler(new ReflectiveViewProvider(this.owner, obj));
	                }
	                ((UserViewProxy)next).RegisterHandler(JsonViewProvider.GetInstance(this.owner, this.owner.GetUserDefinedViewsPath()));
	            }
	            return next;
	        }
			
	        /// <summary>
	        /// Bit 2 is always set. Bit 8 is added when the PseudoTableProvider option holds a
	        /// Type, and bit 16 when the user-defined views path is non-empty.
	        /// </summary>
	        private long ComputeBuildFlags()
	        {
	            long num = (long)DataConnection.DataAccessCache.proxyFlag;
	            System.Type type = (System.Type)this.owner.GetDbOption(EvdeFen.Sql.DbOptions.PseudoTableProvider);
	            bool flag = type != (System.Type)null;
	            if (flag)
	            {
	                num |= (long)DataConnection.DataAccessCache.pseudoTableFlag;
	            }
	            bool flag2 = !StringHelper.IsNullOrEmpty(this.owner.GetUserDefinedViewsPath());
	            if (flag2)
	            {
	                num |= (long)DataConnection.DataAccessCache.UserViewsFlag;
	            }
	            return num;
	        }

	        private long ComputeRuntimeFlags()
	        {
	            long num = (long)DataConnection.DataAccessCache.proxyFlag;
	            // The connect bit needs two conditions: ConnectionSettings.B() is false or
	            // ForceMetadataCache is true, and HasAnyFlag is true for the restriction
	            // CachingDataAccess.CreateCacheSettings returns.
	            bool flag = !this.owner.ConnectionSettings.B() || this.owner.GetBoolProperty("ForceMetadataCache", false);
	            if (flag)
	            {
	                ColumnRestriction restriction = CachingDataAccess.CreateCacheSettings(this.owner);
	                bool flag2 = DataConnection.HasAnyFlag(restriction);
	                if (flag2)
	                {
	                    num |= (long)DataConnection.DataAccessCache.connectFlag;
	                }
	            }
	            System.Type type = (System.Type)this.owner.GetDbOption(EvdeFen.Sql.DbOptions.PseudoTableProvider);
	            bool flag3 = type != (System.Type)null;
	            if (flag3)
	            {
	                num |= (long)DataConnection.DataAccessCache.pseudoTableFlag;
	            }
	            bool flag4 = !StringHelper.IsNullOrEmpty(this.owner.GetUserDefinedViewsPath());
	            if (flag4)
	            {
	                num |= (long)DataConnection.DataAccessCache.UserViewsFlag;
	            }
	            return num;
	        }

	        /// <summary>
	        /// Instantiates the configured type with Activator.CreateInstance, which needs a public
	        /// parameterless constructor, then casts it to ISchemaReader, which throws
	        /// InvalidCastException for any other type. The reader receives the owner through
	        /// SetConnection before it is returned. Returns null when no type is configured.
	        /// </summary>
	        private ISchemaReader CreatePseudoTableProvider()
	        {
	            System.Type type = (System.Type)this.owner.GetDbOption(EvdeFen.Sql.DbOptions.PseudoTableProvider);
	            ISchemaReader reader = (type == (System.Type)null) ? null : (ISchemaReader)System.Activator.CreateInstance(type);
	            bool flag = type != (System.Type)null;
	            if (flag)
	            {
	                reader.SetConnection(this.owner);
	            }
	            return reader;
	        }
	        
	        /// <summary>
	        /// These bit values make up the flag keys; they must stay distinct powers of two for
	        /// the &amp; tests in CreateAccess to separate them.
	        /// </summary>
	        private static long proxyFlag = 2L;
	        private static long connectFlag = 4L;
	        private static long pseudoTableFlag = 8L;
	        public static long UserViewsFlag = 16L;
        }
        
        /// <summary>
        /// Connection settings read from the owner's properties once and then served from fields.
        /// Until Load runs, every field holds its initializer value; for example ReturnCatalog and
        /// ReturnSchema are false. Readers must therefore load the settings first.
        /// </summary>
        protected internal sealed class ConnectionSettings2
        {
	        public System.Nullable<int> DefaultColumnSize = null;
	        public System.Nullable<int> DefaultDecimalPrecision = null;
	        public System.Nullable<int> DefaultDecimalScale = null;
	        public System.Nullable<int> DefaultTimestampScale = null;
	        public System.Nullable<int> BooleanColumnSize = null;
	        public System.Nullable<int> DateTimeColumnSize = null;
	        public System.Nullable<int> TimeColumnSize = null;
	        public System.Nullable<int> DateColumnSize = null;
	        public string LogFile = null;
	        public string LogModules = null;
	        internal System.Nullable<int> ExtraColumnSize;
	        public System.Nullable<int> MaxPrecision = null;
	        public System.Nullable<int> MaxKeyColumnSize = null;
	        public System.Nullable<bool> Offline;
	        public System.Nullable<bool> QueryPassthrough;
	        public System.Nullable<bool> DisableTelemetry;
	        public bool ReturnCatalog;
	        public bool ReturnSchema;
	        public bool ReturnViewsAsTables = false;
	        public bool MapResultColumnsAsOutParameters = false;
	        public string BrowsableCatalogs = null;
	        public string BrowsableSchemas = null;
	        public string TablesList = null;
	        public string ViewsList = null;
	        public bool UpperCaseIdentifiers = false;
	        public bool ConvertDateTimeToGmt = false;
	        public string QueryEngineMode = null;
	        public bool CaseSensitive = false;
	        /// <summary>
	        /// Set to true at the end of a full Load and cleared by Reset.
	        /// </summary>
	        private bool isLoaded = false;
        	
	        public ConnectionSettings2()
	        {
	            this.isLoaded = false;
	        }

	        /// <summary>
	        /// Locks on this object, so concurrent callers wait and only the first one reads
	        /// properties. Later calls return at once until Reset clears isLoaded. isLoaded is set
	        /// last, so if reading a property throws, the next call starts over.
	        /// </summary>
	        public void Load(DataConnection connection)
	        {
		        lock (this)
	            {
	                bool loaded = this.isLoaded;
	                if (loaded)
	                {
	                    return;
	                }
	                this.DefaultColumnSize = this.ReadIntSetting(connection, "defaultcolumnsize");
	                this.DefaultDecimalPrecision = this.ReadIntSetting(connection, "defaultdecimalprecision");
	                this.DefaultDecimalScale = this.ReadIntSetting(connection, "defaultdecimalscale");
	                this.DefaultTimestampScale = this.ReadIntSetting(connection, "defaulttimestampscale");
	                this.BooleanColumnSize = this.ReadIntSetting(connection, "booleancolumnsize");
	                this.DateTimeColumnSize = this.ReadIntSetting(connection, "datetimecolumnsize");
	                this.DateColumnSize = this.ReadIntSetting(connection, "datecolumnsize");
	                this.TimeColumnSize = this.ReadIntSetting(connection, "timecolumnsize");
	                this.LogFile = this.GetLogFile(connection);
	                this.LogModules = this.GetLogModules(connection);
	                this.MaxPrecision = this.ReadIntSetting(connection, "maxprecision");
	                this.MaxKeyColumnSize = this.ReadIntSetting(connection, "MaxKeyColumnSize");
	                this.Offline = this.ReadBoolSetting(connection, "offline");
	                // The property name for QueryPassthrough comes from the
	                // QueryPassthroughAlternativeName option, with "QueryPassthrough" passed to
	                // GetConfigAsString as the fallback.
	                this.QueryPassthrough = this.ReadBoolSetting(connection, DataProvider.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.QueryPassthroughAlternativeName, "QueryPassthrough"));
	                this.DisableTelemetry = this.ReadBoolSetting(connection, "DisableTelemetry");
	                // An explicit connection property wins. The DisableTelemetry environment
	                // variable is consulted only when the property is absent or cannot be parsed.
	                bool flag = this.DisableTelemetry == null;
	                if (flag)
	                {
	                    this.DisableTelemetry = this.ReadBoolEnvironment("DisableTelemetry");
	                }
	                // ReturnCatalog and ReturnSchema default to true when the property is missing,
	                // unlike their field initializers.
	                this.ReturnCatalog = connection.GetBoolProperty("ReturnCatalog", true);
	                this.ReturnSchema = connection.GetBoolProperty("ReturnSchema", true);
	                this.ReturnViewsAsTables = connection.GetBoolProperty("ReturnViewsAsTables", false);
	                this.MapResultColumnsAsOutParameters = connection.GetBoolProperty("MapResultColumnsAsOutParameters", false);
	                this.BrowsableCatalogs = connection.GetConnectionProperty("BrowsableCatalogs");
	                this.BrowsableSchemas = connection.GetConnectionProperty("BrowsableSchemas");
	                this.TablesList = connection.GetConnectionProperty("Tables");
	                this.ViewsList = connection.GetConnectionProperty("Views");
	                this.UpperCaseIdentifiers = connection.GetBoolProperty("UpperCaseIdentifiers", false);
	                this.ConvertDateTimeToGmt = connection.GetBoolProperty("convertdatetimetogmt", false);
	                this.QueryEngineMode = connection.GetConnectionProperty("QueryEngineMode");
	                // CaseSensitive is derived rather than read: it is true only when
	                // QueryEngineMode matches "CaseSensitive" through StringHelper.IsKeyMatch.
	                bool flag2 = StringHelper.IsKeyMatch(this.QueryEngineMode, "CaseSensitive");
	                if (flag2)
	                {
	                    this.CaseSensitive = true;
	                }
	                else
	                {
	                    this.CaseSensitive = false;
	                }
	                this.isLoaded = true;
	            }
	        }

	        /// <summary>
	        /// Takes no lock and clears no fields; the next Load re-reads every property and
	        /// overwrites the fields.
	        /// </summary>
	        public void Reset()
	        {
	            this.isLoaded = false;
	        }

	        private string GetLogModules(DataConnection connection)
	        {
	            return connection.GetConnectionProperty("Logmodules");
	        }

	        /// <summary>
	        /// The EVDEFEN_LOG_FILE environment variable takes priority over the Logfile property.
	        /// A non-empty value for which StringHelper.fM returns false and which has no "://" is
	        /// passed with the working directory to StringHelper.O. If that call throws, the
	        /// unmodified value is returned.
	        /// </summary>
	        private string GetLogFile(DataConnection connection)
	        {	            
	            string text = ConnectionHelpers.GetEnvironmentVariableOrDefault("EVDEFEN_LOG_FILE", (string)null, (EvdeFen.Sql.ILogger)null);
	            
	            bool flag = StringHelper.IsNullOrEmpty(text);
	            if (flag)
	            {
		            text = connection.GetConnectionProperty("Logfile");
	            }
	            
	            bool flag2 = text != null && text.Length > 0;
	            if (flag2)
	            {
	                bool flag3 = !StringHelper.fM(text) && text.IndexOf("://") < 0;
	                if (flag3)
	                {
	                    try
	                    {
	                       	text = StringHelper.O(connection.GetWorkingDirectory(), text);
	                    }
	                    catch (System.Exception)
	                    {}
	                }
	            }
	            return text;
	        }
			
	        /// <summary>
	        /// Returns null for a missing or empty property, and also when StringHelper.ParseInt
	        /// throws, so a malformed value reads the same as an absent one.
	        /// </summary>
	        private System.Nullable<int> ReadIntSetting(DataConnection connection, string name)
	        {
	            string connectionProperty = connection.GetConnectionProperty(name);
	            System.Nullable<int> result;
	            bool flag = StringHelper.IsNullOrEmpty(connectionProperty);
	            if (flag)
	            {
	                result = default(System.Nullable<int>);
	            } else {
	                try
	                {
	                    result = new System.Nullable<int>(StringHelper.ParseInt(connectionProperty, 0));
	                }
	                catch (System.Exception)
	                {
	                    result = default(System.Nullable<int>);
	                }
	            }
	            return result;
	        }

	        /// <summary>
	        /// Same contract as ReadIntSetting for booleans parsed by StringHelper.Qc: an empty or
	        /// unparsable value gives null, and the caller picks the default.
	        /// </summary>
	        private System.Nullable<bool> ReadBoolSetting(DataConnection connection, string name)
	        {
	            string connectionProperty = connection.GetConnectionProperty(name);
	            System.Nullable<bool> result;
	            bool flag = StringHelper.IsNullOrEmpty(connectionProperty);
	            if (flag)
	            {
	                result = default(System.Nullable<bool>);
	            } else
	            {
	                try
	                {
	                    result = new System.Nullable<bool>(StringHelper.Qc(connectionProperty, false));
	                }
	                catch (System.Exception)
	                {
	                    result = default(System.Nullable<bool>);
	                }
	            }
	            return result;
	        }

	        /// <summary>
	        /// Reads a process environment variable with the same null-on-empty and null-on-failure
	        /// rules as ReadBoolSetting.
	        /// </summary>
	        private System.Nullable<bool> ReadBoolEnvironment(string name)
	        {
	            string environmentVariable = System.Environment.GetEnvironmentVariable(name);
	            System.Nullable<bool> nullable;
	            bool flag = StringHelper.IsNullOrEmpty(environmentVariable);
	            if (flag)
	            {
	                nullable = default(System.Nullable<bool>);
	            }
	            else
	            {
	            	try
	                {
	                    nullable = new System.Nullable<bool>(StringHelper.Qc(environmentVariable, false));
	                }
	                catch (System.Exception)
	                {
                        nullable = default(System.Nullable<bool>);
	                }
	            }
	            return nullable;
	        }
        }

        /// <summary>
        /// Holder for the provider extensions a connection uses. Every field starts null and is
        /// filled by whoever creates the set.
        /// </summary>
        internal sealed class ExtensionSet
        {
	        public EvdeFen.Sql.IProviderOptionsExtension OptionsExtension;
	        public EvdeFen.Sql.IDataTypeExtension DataTypeExtension = null;
	        public ProviderHost Dialect = null;
	        public EvdeFen.Sql.IFunctionResolver FunctionResolver = null;
	        public ExternalBulkInfoProvider Formatter = null;
	        public CapabilityProvider Mapper = null;
	        public EvdeFen.Sql.ITableTypeExtension TableTypeExtension = null;
	        public IColumnResolver Transformer = null;
	        public IColumnSource Validator = null;
	        public ExtensionSet()
	        {
	        }
        }

        /// <summary>
        /// Writes a property map back out as a connection string. It can sort the keys, drop keys
        /// by exclusion list or by owner property category, mask secret values, and rebuild nested
        /// connection strings with the same options.
        /// </summary>
        internal sealed class ConnectionStringBuilder
        {
	        private DataConnection owner;
	        private KeyedMap<string, object> properties;
	        /// <summary>
	        /// Created on the first AddExcludedKey call; while null, nothing is excluded.
	        /// </summary>
	        private ItemCollection<string> excludedKeys;
	        /// <summary>
	        /// Bit options read by Build3 and AppendProperty. Zero gives unsorted output with
	        /// nothing filtered or masked.
	        /// </summary>
	        private int optionFlags;
	        public ConnectionStringBuilder(DataConnection connection)
	        {
	            this.owner = connection;
	            // Shares the owner's connectionProperties map rather than copying it, so the
	            // output reflects the map as it is when Build3 runs.
	            this.properties = connection.connectionProperties;
	        }

	        public ConnectionStringBuilder(DataConnection connection, string connectionString)
	        {
	            this.owner = connection;
	            // ParseConnectionString swallows parse errors, so a malformed string does not
	            // throw from this constructor.
	            this.properties = this.ParseConnectionString(connectionString);
	        }

	        /// <summary>
	        /// Used for nested values. It shares the parent's optionFlags but starts with no
	        /// excluded keys.
	        /// </summary>
	        private ConnectionStringBuilder(DataConnection connection, KeyedMap<string, object> values, int options)
	        {
	            this.owner = connection;
	            this.properties = values;
	            this.optionFlags = options;
	        }

	        public void SetOptions(int options)
	        {
	            this.optionFlags = options;
	        }

	        public void AddExcludedKey(string key)
	        {
	            bool flag = this.excludedKeys == null;
	            if (flag)
	            {
	                this.excludedKeys = new ItemCollection<string>();
	            }
	            this.excludedKeys.Add(key);
	        }

	        /// <summary>
	        /// Keys are first copied into a list so they can be sorted when option bit 1 is set;
	        /// otherwise they keep the map's order. Each key must then pass the exclusion list and
	        /// the filter bits 256, 512, 1024, 2048 and 4096. Those bits drop keys the owner
	        /// classes as public, cache-key, license, sensitive or hidden properties. Example:
	        /// options 1|2048 give sorted output without sensitive properties.
	        /// </summary>
	        public string Build3()
	        {
	            ConnectionStringWriter writer = new ConnectionStringWriter();
	            DataTypeList names = new DataTypeList();
	            IValueHolder keys = this.properties.f();
	            while (keys.pr())
	            {
	                string item = (string)keys.pE();
	                names.Add(item);
	            }
	            bool flag = (this.optionFlags & 1) > 0;
	            if (flag)
	            {
	                names.Sort();
	            }
	            for (int i = 0; i < names.A(); i++)
	            {
	                string text = (string)names.K(i);
	                // A key that matches an entry in excludedKeys is not written, whatever the
	                // option filters below would allow.
	                bool excluded = false;
	                bool flag2 = this.excludedKeys != null;
	                if (flag2)
	                {
	                    ItemEnumerator<string> enumerator = this.excludedKeys.GetItemEnumerator();
	                    try
                        {
		                    while (enumerator.MoveNext())
		                    {
		                        string v = enumerator.Current;
		                        // Matching uses StringHelper.IsKeyMatch, the same comparison used
		                        // for the nested key names, not exact string equality.
		                        bool flag3 = StringHelper.IsKeyMatch(v, text);
		                        if (flag3)
		                        {
		                            excluded = true;
		                        }
		                    }
	                    }
	                    finally
	                    {
	                        if (enumerator != null) ((System.IDisposable)enumerator).Dispose();
	                    }
	                }
	                // Exclusion is checked first. The filter bits are then tested in a fixed
	                // order, and the first one that applies drops the key.
	                bool flag4 = excluded || ((this.optionFlags & 256) > 0 && this.owner.IsPublicProperty(text));
	                if (!flag4)
	                {
	                    bool flag5 = (this.optionFlags & 512) > 0 && this.owner.IsCacheKeyProperty(text);
	                    if (!flag5)
	                    {
	                        bool flag6 = (this.optionFlags & 1024) > 0 && this.owner.IsLicenseProperty(text);
	                        if (!flag6)
	                        {
	                            bool flag7 = (this.optionFlags & 2048) > 0 && this.owner.IsSensitiveProperty(text);
	                            if (!flag7)
	                            {
	                                bool flag8 = (this.optionFlags & 4096) > 0 && this.owner.IsHiddenProperty(text);
	                                if (!flag8)
	                                {
	                                    this.AppendProperty(writer, text);
	                                }
	                            }
	                        }
	                    }
	                }
	            }
	            return writer.H();
	        }

	        private void AppendProperty(ConnectionStringWriter writer, string w)
	        {
	            bool flag = w.Equals("connectionobject");
	            if (flag)
	            {
	                return;
	            }
	            object obj = this.properties.v(w);
	            string text = obj as string;
	            bool flag2 = text == null;
	            if (flag2)
	            {
	                bool flag3 = (this.optionFlags & 8192) > 0;
	                if (flag3)
	                {
	                    return;
	                }
	                // Example: a stored object whose GetHashCode is 42 is written as "42".
	                text = "" + obj.GetHashCode();
	            }
	            bool flag4 = obj is string && !StringHelper.IsNullOrEmpty(text);
	            if (flag4)
	            {
	                bool flag5 = (this.optionFlags & 16) > 0;
	                if (flag5)
	                {
	                    bool flag6 = this.owner.IsReservedOption(w);
	                    if (flag6)
	                    {
	                        text = "*****";
	                    }
	                    else
	                    {
	                        bool flag7 = this.owner.IsExternalToken(w, text);
	                        if (flag7)
	                        {
	                            text = "externalToken://*****";
	                        }
	                    }
	                }
	                bool flag8 = (this.optionFlags & 32) > 0 && this.owner.IsEncryptedProperty(w);
	                if (flag8)
	                {
	                    text = "*****";
	                }
	            }
	            // These four keys hold connection strings of their own. Each value is parsed and
	            // rebuilt by a new builder with the same optionFlags, so masking and filtering
	            // also apply inside it. The new builder has no excluded keys, so the exclusion
	            // list does not reach nested keys.
	            bool flag9 = StringHelper.IsKeyMatch("cacheconnection", w) || StringHelper.IsKeyMatch("other", w) || StringHelper.IsKeyMatch("profilesettings", w) || StringHelper.IsKeyMatch("ssoproperties", w);
	            if (flag9)
	            {
	                text = new DataConnection.ConnectionStringBuilder(this.owner, this.ParseConnectionString(text), this.optionFlags).Build3();
	            }
	            writer.L(w, text);
	        }

	        /// <summary>
	        /// Reads entries until the parser returns null. Any exception ends the reading silently
	        /// and the map is returned as it stands, so this method never throws on a malformed
	        /// string.
	        /// </summary>
	        private KeyedMap<string, object> ParseConnectionString(string w)
	        {
	            KeyedMap<string, object> n = new KeyedMap<string, object>();
	            try
	            {
	                ConnectionStringParser parser = new ConnectionStringParser(w);
	                ConnectionStringEntry entry;
	                while ((entry = parser.ReadNextEntry()) != null)
	                {
	                    n.v(entry.p, entry.C);
	                }
	            }
	            catch (System.Exception)
	            {
	            }
	            return n;
	        }
        }

        /// <summary>
        /// A SqlModifier that walks a SQL column expression and collects the ColumnCollection
        /// entries its column references resolve to. It is given a map from lower-case table name
        /// to that table's columns. Every visited column is returned unchanged.
        /// </summary>
        private sealed class ColumnReferenceFinder : EvdeFen.Sql.SqlModifier
        {
        	private readonly KeyedMap<string, ColumnCollection> tableColumns;
            /// <summary>
            /// Holds the results of the current CollectReferences call. Because it is instance
            /// state, one finder should not run two collections at the same time.
            /// </summary>
            private ColumnCollection found = new ColumnCollection();

        	public ColumnReferenceFinder(KeyedMap<string, ColumnCollection> columns)
	        {
	            this.tableColumns = columns;
	        }

	        /// <summary>
	        /// A general column is first checked against its qualifying table, when that table's
	        /// lower-cased valid name is a map key. It is looked up there by name and alias, and a
	        /// hit is added once and ends the visit. Otherwise every table's columns are searched
	        /// and each hit is added.
	        /// </summary>
	        protected override EvdeFen.Sql.SqlColumn Visit(EvdeFen.Sql.SqlColumn c)
	        {
	            bool flag = c is EvdeFen.Sql.SqlGeneralColumn;
	            if (flag)
	            {
	                EvdeFen.Sql.SqlGeneralColumn sqlGeneralColumn = (EvdeFen.Sql.SqlGeneralColumn)c;
	                EvdeFen.Sql.SqlTable sqlTable = sqlGeneralColumn.GetTable();
	                bool flag2 = sqlTable != null && sqlTable.GetValidName() != null;
	                if (flag2)
	                {
	                    // Because of ToLower, the map's keys must be lower case for this direct
	                    // lookup to succeed.
	                    string key = sqlTable.GetValidName().ToLower();
	                    bool flag3 = this.tableColumns.ContainsKey(key);
	                    if (flag3)
	                    {
		                    ColumnCollection columns = this.tableColumns.v(key);
	                        int num = columns.IndexOfColumn(sqlGeneralColumn.GetColumnName(), sqlGeneralColumn.GetAlias());
	                        bool flag4 = num > -1;
	                        if (flag4)
	                        {
		                        this.found.AddItem(columns.GetItemAt(num));
		                        return c;
	                        }
	                    }
	                }
	                // Fallback for unqualified columns and for qualified misses. An ambiguous name
	                // adds one match per table; for example, "id" found in both orders and
	                // customers adds two columns.
	                IValueHolder keys = this.tableColumns.f();
	                while (keys.pr())
                    {
	                    string text = keys.pE().ToString();
	                    ColumnCollection columns2 = this.tableColumns.v(text);
	                    int num2 = columns2.IndexOfColumn(sqlGeneralColumn.GetColumnName(), sqlGeneralColumn.GetAlias());
	                    bool flag5 = num2 > -1;
	                    if (flag5)
	                    {                    
	                        this.found.AddItem(columns2.GetItemAt(num2));
	                    }
	                }
	                return c;
	            }
	            bool flag6 = c is EvdeFen.Sql.SqlSubQueryColumn;
	            if (flag6)
	            {
	                // A subquery column is not passed to the base walk; only its expression is
	                // visited, which lets the column references nested inside it be collected.
	                this.Visit(c.GetExpr());
	                return c;
	            }
	            // Every other column kind is handled by the SqlModifier base implementation.
	            return base.Visit(c);
	        }
	        
	        /// <summary>
	        /// Starts a fresh result collection, visits the column and returns what was collected.
	        /// Exceptions during the visit are swallowed, so a failure returns the references found
	        /// up to that point instead of an error.
	        /// </summary>
	        public ColumnCollection CollectReferences(EvdeFen.Sql.SqlColumn c)
	        {
	            ColumnCollection result;
	            try
	            {
	                this.found = new ColumnCollection();
	                this.Visit(c);
	            }
	            catch (System.Exception)
	            {
	            }
	            result = this.found;
	            return result;
	        }
	    }
    }
}
