/*
 * Translates SQL WHERE criteria into a filter on the members schema rowset, keeps catalog metadata
 * per connection, and reads XMLA SOAP responses into schema columns and rows on a document store.
 * MemberSchemaQuery walks the parsed select's condition tree and groups each translatable
 * comparison under its level unique name. It sends the resulting statement through the store and
 * collects LEVEL_UNIQUE_NAME and MEMBER_UNIQUE_NAME rows into LevelMembers; conditions it cannot
 * express go back to the caller's collection. XmlaResponseParser is a state machine driven by
 * element start, end and text events. SoapEnvelopeBuilder wraps request bodies in a SOAP envelope
 * with a session header and resends the request on some server messages.
 */
using System;
using EvdeFen;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// Keeps state for one ExecuteMemberQuery call. BuildFilter resets the group maps and the table
    /// column sets, and BuildCondition reads tableName, tableColumns and selectStatement.
    /// ExecuteMemberQuery sets these in that order, so calling BuildFilter or BuildCondition on
    /// their own would find them unset or stale.
    /// </summary>
    internal class MemberSchemaQuery : SchemaOperationBase {
        /// <summary>
        /// The {0} slot receives the WHERE text produced by BuildFilter; the loop in
        /// ExecuteMemberQuery reads only the two selected columns.
        /// </summary>
        private static String MembersQuery = @"select [LEVEL_UNIQUE_NAME], [MEMBER_UNIQUE_NAME] from $system.mdschema_members {0} order by [MEMBER_UNIQUE_NAME]";
        /// <summary>
        /// Holds the caller's collection itself, assigned and not copied. Every condition the
        /// translator cannot express is added to it, and anything it held before the call also
        /// counts in HasFilters.
        /// </summary>
        private ItemCollection<SqlExpression> unhandledConditions;
        private String catalogName, cubeName;
        private SqlQueryStatement selectStatement;
        private String tableName;
        /// <summary>
        /// One column set per table in the FROM and join chain, keyed by lowercased table name, so
        /// a comparison can be resolved against the table its column belongs to.
        /// </summary>
        private KeyedMap<String, ColumnCollection> tableColumns;
        /// <summary>
        /// Groups are found here by level unique name. groupList holds the same groups in
        /// first-seen order, and that order fixes the order of the OR branches in the final filter.
        /// </summary>
        internal KeyedMap<String, MemberGroup> levelGroups;
        internal ItemCollection<MemberGroup> groupList;
        /// <summary>
        /// Sets catalogName before ExecuteMemberQuery runs, which then passes it together with the
        /// select table's catalog to StringHelper.NullToEmpty to choose the catalog to filter on.
        /// </summary>
        public ItemCollection<LevelMembers> QueryMembers(IDocumentStore store, ItemCollection<SqlExpression> conditions, IPropertyBag properties, String catalog) {
            this.catalogName = catalog;
            return ExecuteMemberQuery(store, conditions, properties);
        }
        /// <summary>
        /// Counts every entry in the caller's collection, including ones it held before. The field
        /// is null until ExecuteMemberQuery has run, so calling this earlier throws.
        /// </summary>
        public bool HasFilters() {
            return unhandledConditions.GetCount() > 0;
        }
        /// <summary>
        /// Builds a members filter from the select's criteria, runs it, and returns one
        /// LevelMembers per distinct level, in the order the levels first appear in the rows. Each
        /// level holds its member names without duplicates. Conditions that cannot become member
        /// filters are appended to the conditions argument. When no condition translates, no
        /// command is sent and the returned list is empty.
        /// </summary>
        public ItemCollection<LevelMembers> ExecuteMemberQuery(IDocumentStore store, ItemCollection<SqlExpression> conditions, IPropertyBag properties) {
            ItemCollection<LevelMembers> result;
            SqlTextBuilder filter;
            PropertyBag renameMap;
            ExecuteCommand command;
            IPropertyBag[] rows;
            KeyedMap<String, LevelMembers> levels;
            IPropertyBag row;
            String levelName, memberName;
            LevelMembers level;
            try {
                result = new ItemCollection<LevelMembers>();
                // Connection has to be assigned before BuildFilter, because BuildFilter loads each
                // table's column set through it.
                Connection = (DataConnection)store.jo("connection");
                selectStatement = ((SqlParser)store.jo("query")).GetSelect();
                // Lowercased so that it matches the lowercased keys BuildFilter writes into
                // tableColumns. It is also the default table for comparisons whose columns carry
                // no table qualifier.
                this.tableName = selectStatement.GetTableName().ToLower();
                this.catalogName = StringHelper.NullToEmpty(this.catalogName, selectStatement.GetTable().GetCatalog());
                cubeName = selectStatement.GetTable().GetSchema();
                unhandledConditions = conditions;
                // The catalog and cube filters are appended first, then the grouped level
                // conditions; if no group exists, BuildFilter calls W(0) on the builder instead.
                filter = BuildFilter(selectStatement.GetCriteria());
                // When P() of the filter is zero, the method returns the empty list here and
                // nothing is sent to the store.
                if ((filter.P() == 0)) {
                    return result;
                }
                // The finished statement reaches the command through the properties bag under
                // command_statement.
                properties.ME("command_statement", StringHelper.pK(MembersQuery, filter.ToString()));
                // Both result columns are mapped to their own names and registered under renamemap
                // before Xa runs the command.
                renameMap = new PropertyBag();
                renameMap.H("LEVEL_UNIQUE_NAME", "LEVEL_UNIQUE_NAME");
                renameMap.H("MEMBER_UNIQUE_NAME", "MEMBER_UNIQUE_NAME");
                store.Xj("renamemap", renameMap);
                command = new ExecuteCommand();
                // The catalog property is written only when a catalog name is known; otherwise
                // whatever the bag already holds is left as it is.
                if (!StringHelper.IsNullOrEmpty(this.catalogName)) {
                    properties.ME("catalog", this.catalogName);
                }
                rows = store.Xa(command, properties);
                levels = new KeyedMap<String, LevelMembers>();
                // Example: the rows (L1,M1), (L2,M2), (L1,M1), (L1,M3) give two LevelMembers: L1
                // with M1 and M3, then L2 with M2. The repeated (L1,M1) row sets level back to
                // null and is skipped.
                for (int i = 0; (i < rows.Length); i = (i + 1)) {
                    row = rows[i];
                    levelName = row.jl(@"LEVEL_UNIQUE_NAME");
                    memberName = row.jl(@"MEMBER_UNIQUE_NAME");
                    level = null;
                    if (levels.ContainsKey(levelName)) {
                        level = levels.v(levelName);
                        // The duplicate test runs Contains on the list, so each row scans all
                        // names already collected for that level.
                        if (level.memberNames.Contains(memberName)) {
                            level = null;
                        }
                    }
                    else {
                        level = new LevelMembers();
                        result.Add(level);
                        level.levelName = levelName;
                        levels.v(level.levelName, level);
                    }
                    if ((level != null)) {
                        level.memberNames.Add(memberName);
                    }
                }
            }
            catch (CodedException ex) {
                // A CodedException that DriverErrors marks for retry first clears the session and
                // is then rethrown; any other CodedException propagates unchanged.
                if (DriverErrors.HasRetryBehavior(ex)) {
                    this.ClearSession();
                    throw;
                }
                throw;
            }
            return result;
        }
        /// <summary>
        /// Produces the WHERE text: equality filters on CATALOG_NAME and CUBE_NAME through
        /// AppendFilter, then every level group joined into one OR list. It also resets
        /// levelGroups, groupList and tableColumns, and it fetches a fresh column set for each
        /// table in the join chain on every call, so it has to run before BuildCondition.
        /// </summary>
        private SqlTextBuilder BuildFilter(SqlConditionNode criteria) {
            SqlTextBuilder filter = new SqlTextBuilder();
            SchemaOperationBase.AppendFilter(filter, "CATALOG_NAME", "=", this.catalogName);
            SchemaOperationBase.AppendFilter(filter, "CUBE_NAME", "=", this.cubeName);
            levelGroups = new KeyedMap<String, MemberGroup>();
            groupList = new ItemCollection<MemberGroup>();
            tableColumns = new KeyedMap<String, ColumnCollection>();
            SqlTable table = selectStatement.GetTable();
            // Walks the join chain. Each table's join supplies the next table; a null join, or a
            // join without a table, ends the loop.
            while ((table != null)) {
                ColumnCollection columns = ConnectionHelpers.CreateColumnSet(Connection, table.GetCatalog(), table.GetSchema(), table.GetName());
                tableColumns.v(table.GetName().ToLower(), columns);
                table = table.GetJoin() == null || table.GetJoin().GetTable() == null ? null : table.GetJoin().GetTable();
            }
            SqlTextBuilder conditionText = new SqlTextBuilder();
            // The top-level call starts with negated set to false. A root AND or OR node files its
            // children into groups inside BuildCondition and returns an empty expression, so the
            // AddToGroup call below adds nothing for it; only a root comparison, or a NOT around
            // one, is grouped here.
            ConditionResult condition = BuildCondition(conditionText, criteria, false);
            if (condition != null && condition.isValid && conditionText.P() > 0) {
                AddToGroup(condition, "AND", conditionText);
            }
            if (groupList.GetCount() > 0) {
                AppendGroups(filter);
            }
            else {
                // ExecuteMemberQuery tests the returned filter with P() straight after this call
                // and returns an empty list when it is zero.
                filter.W(0);
            }
            return filter;
        }
        /// <summary>
        /// Translates one node of the criteria tree, recursively. An AND or OR node translates both
        /// children into separate builders and files each into its level group, using the node's
        /// operator as separator. A comparison writes one parenthesised clause on LEVEL_UNIQUE_NAME
        /// and MEMBER_CAPTION into output and returns its level name. Anything that cannot be
        /// translated goes to unhandledConditions and yields an invalid result. The negated flag
        /// inverts comparison operators instead of wrapping the text in NOT.
        /// </summary>
        private ConditionResult BuildCondition(SqlTextBuilder output, SqlExpression expression, bool negated) {
            // Starts out invalid with an empty expression; every branch that gives up returns it
            // unchanged.
            ConditionResult result = new ConditionResult(false, "");
            if (expression is SqlCondition) {
                SqlTextBuilder leftText = new SqlTextBuilder();
                SqlTextBuilder rightText = new SqlTextBuilder();
                ConditionResult left = BuildCondition(leftText, ((SqlCondition)(expression)).GetLeft(), negated);
                ConditionResult right = BuildCondition(rightText, ((SqlCondition)(expression)).GetRight(), negated);
                // When an OR has a side that cannot be translated, this node returns invalid and
                // writes no text of its own. The translatable side's expression is added to
                // unhandledConditions, while the parts of the failing side were recorded during
                // its own recursion.
                if ((!(left.isValid && right.isValid) && ((SqlCondition)(expression)).GetLogicOp() == SqlLogicalOperator.Or)) {
                    if ((left.isValid)) {
                        unhandledConditions.Add(((SqlCondition)(expression)).GetLeft());
                    }
                    else if ((right.isValid)) {
                        unhandledConditions.Add(((SqlCondition)(expression)).GetRight());
                    }
                }
                else if ((left.isValid || right.isValid)) {
                    // The children are filed into their level groups rather than written to
                    // output, so an AND or OR node returns valid with an empty expression and
                    // output stays untouched. Clauses on different levels land in different
                    // groups, and AppendGroups joins those groups with OR.
                    string separator = ((SqlCondition)(expression)).GetLogicOp() == SqlLogicalOperator.Or ? " OR " : " AND ";
                    AddToGroup(left, separator, leftText);
                    AddToGroup(right, separator, rightText);
                    result.isValid = true;
                }
            }
            else {
                if (expression is SqlConditionNot) {
                    // NOT is pushed down by flipping the negated flag, so the operators below it
                    // are inverted instead of wrapped. The result of the inner call is returned
                    // as this node's result.
                    result = BuildCondition(output, ((SqlConditionNot)(expression)).GetCondition(), !negated);
                }
                else if (expression is SqlFormulaColumn) {
                    // Formula columns are never translated; they go straight to the caller.
                    unhandledConditions.Add(expression);
                    return result;
                }
                else if (expression is SqlCriteria) {
                    SqlCriteria criteria = (SqlCriteria)(expression);
                    ColumnMatch leftMatch = new ColumnMatch();
                    ColumnMatch rightMatch = new ColumnMatch();
                    ColumnCollection columns = null;
                    String table = this.tableName;
                    // The column lookup uses the left operand's table qualifier, then the right
                    // operand's, then the select's own table. The chosen name is passed through
                    // GetResolvedTableName and lowercased so it matches the tableColumns keys.
                    if (((criteria.GetLeft() is SqlGeneralColumn) && !StringHelper.IsNullOrEmpty(((SqlGeneralColumn)(criteria.GetLeft())).GetTableName()))) {
                        table = ((SqlGeneralColumn)(criteria.GetLeft())).GetTableName().ToLower();
                    }
                    else if (((criteria.GetRight() is SqlGeneralColumn) && !StringHelper.IsNullOrEmpty(((SqlGeneralColumn)(criteria.GetRight())).GetTableName()))) {
                        table = ((SqlGeneralColumn)(criteria.GetRight())).GetTableName().ToLower();
                    }
                    table = selectStatement.GetResolvedTableName(table).ToLower();
                    columns = tableColumns.v(table);
                    ComparisonType op = criteria.GetOperator();
                    // ApplyCriteria fills leftMatch and rightMatch and may change op through ref.
                    // GetOperatorText then works on that op, while the IN and NOT IN joiner and
                    // the IS check below still read criteria.GetOperator().
                    bool matched = ConnectionHelpers.ApplyCriteria(criteria, leftMatch, rightMatch, columns, ref op, @"other:leveluniquename");
                    // Translation requires all of the following: a match, a left column whose
                    // OLAPType extra info is not Measure, non-empty text in leftMatch.c (written
                    // below as the level unique name), a left side of kind V, and a right side of
                    // any other kind. If any of these fails, the whole comparison is unhandled.
                    if ((matched && !StringHelper.IsKeyMatch(leftMatch.R.GetExtraInfo(@"OLAPType"), @"Measure") && !StringHelper.IsNullOrEmpty(leftMatch.c) && leftMatch.y == ConnectionHelpers.ValueKind.V && rightMatch.y != ConnectionHelpers.ValueKind.V)) {
                        String operatorText = this.GetOperatorText(op, negated);
                        // An empty text means GetOperatorText has no mapping for op, so the
                        // comparison is handed to the caller.
                        if ((operatorText.Equals(""))) {
                            unhandledConditions.Add(expression);
                            return result;
                        }
                        result.expression = leftMatch.c;
                        result.isValid = true;
                        // Example: with leftMatch.c holding [Geo].[City] and the value Paris, the
                        // output is ( [LEVEL_UNIQUE_NAME] = '[Geo].[City]' AND [MEMBER_CAPTION] =
                        // 'Paris'). Only the compared values pass through EscapeLiteral.
                        output.Append(@"( [LEVEL_UNIQUE_NAME] = '").Append(leftMatch.c).Append("\' AND ");
                        // A right side of kind J supplies its values through L, and each value
                        // becomes its own MEMBER_CAPTION test inside one pair of parentheses.
                        if ((rightMatch.y == ConnectionHelpers.ValueKind.J)) {
                            String joiner = @" OR ";
                            // The values are OR-ed for IN and AND-ed for NOT IN, and negation
                            // flips that choice to match the operator flip. Example: NOT (x IN
                            // ('a','b')) gives [MEMBER_CAPTION] <> 'a' AND [MEMBER_CAPTION] <>
                            // 'b'.
                            if (((criteria.GetOperator() == ComparisonType.NOT_IN) != negated)) {
                                joiner = @" AND ";
                            }
                            output.Append(@"(");
                            for (int i = 0; (i < rightMatch.L.GetCount()); i = (i + 1)) {
                                String value = rightMatch.L.ItemAt(i);
                                if ((i > 0)) {
                                    output.Append(joiner);
                                }
                                output.Append(@"[MEMBER_CAPTION] ").Append(operatorText).Append(" \'").Append(SchemaOperationBase.EscapeLiteral(value)).Append("\'");
                            }
                            output.Append(@")");
                        }
                        else if ((criteria.GetOperator() == ComparisonType.IS || criteria.GetOperator() == ComparisonType.IS_NOT)) {
                            // IS and IS_NOT map to = and <> (flipped when negated), so the clause
                            // reads [MEMBER_CAPTION] = NULL or [MEMBER_CAPTION] <> NULL.
                            output.Append(@"[MEMBER_CAPTION] ").Append(operatorText).Append(" NULL");
                        }
                        else {
                            output.Append(@"[MEMBER_CAPTION] ").Append(operatorText).Append(" \'").Append(SchemaOperationBase.EscapeLiteral(rightMatch.c)).Append("\'");
                        }
                        output.Append(@")");
                    }
                    else {
                        unhandledConditions.Add(expression);
                        return result;
                    }
                }
                else {
                    unhandledConditions.Add(expression);
                    return result;
                }
            }
            return result;
        }
        /// <summary>
        /// Appends one translated clause to the group for its level, creating the group on first
        /// use and adding it to groupList. A result that is invalid, has no level name, or produced
        /// no P() is ignored, which is how AND and OR results pass through without effect.
        /// </summary>
        private void AddToGroup(ConditionResult condition, String separator, SqlTextBuilder text) {
            if ((condition.isValid && !StringHelper.IsNullOrEmpty(condition.expression) && text.P() > 0)) {
                MemberGroup group;
                if ((levelGroups.ContainsKey(condition.expression))) {
                    group = levelGroups.v(condition.expression);
                }
                else {
                    group = new MemberGroup(condition.expression);
                    levelGroups.v(condition.expression, group);
                    groupList.Add(group);
                }
                // The separator is written only before the second and later clauses. Example: two
                // clauses c1 and c2 on the same level under an OR node give the group text c1 OR
                // c2.
                group.filterBuilder.Append((group.filterBuilder.P() > 0 ? separator : "")).Append(text);
            }
        }
        /// <summary>
        /// Attaches the groups after the catalog and cube filters as one parenthesised OR list.
        /// Example: groups g1 and g2 add the text AND (g1 OR g2).
        /// </summary>
        private void AppendGroups(SqlTextBuilder filter) {
            if ((groupList.GetCount() > 0)) {
                filter.Append(" AND (");
                for (int i = 0; (i < groupList.GetCount()); i = (i + 1)) {
                    MemberGroup group = groupList.ItemAt(i);
                    if ((i > 0)) {
                        filter.Append(" OR ");
                    }
                    filter.Append(group.filterBuilder);
                }
                filter.Append(@")");
            }
        }
        /// <summary>
        /// Maps a comparison to its operator text. When negated, the operator is replaced by its
        /// complement and mapped again without negation; for example, negated BIGGER becomes
        /// SMALLER_EQUAL and then &lt;=. EQUAL, IN and IS share =, and NOT_EQUAL, NOT_IN and IS_NOT
        /// share &lt;&gt;. Any other operator yields an empty string, which BuildCondition treats
        /// as untranslatable.
        /// </summary>
        private String GetOperatorText(ComparisonType op, bool negated) {
            string operatorText = "";
            if ((negated == true)) {
                if (op == ComparisonType.EQUAL || op == ComparisonType.IN || op == ComparisonType.IS)
                    {operatorText = GetOperatorText(ComparisonType.NOT_EQUAL, false);}
                else if (op == ComparisonType.NOT_EQUAL || op == ComparisonType.NOT_IN || op == ComparisonType.IS_NOT)
                    {operatorText = GetOperatorText(ComparisonType.EQUAL, false);}
                else if (op == ComparisonType.BIGGER)
                    {operatorText = GetOperatorText(ComparisonType.SMALLER_EQUAL, false);}
                else if (op == ComparisonType.BIGGER_EQUAL)
                    {operatorText = GetOperatorText(ComparisonType.SMALLER, false);}
                else if (op == ComparisonType.SMALLER)
                    {operatorText = GetOperatorText(ComparisonType.BIGGER_EQUAL, false);}
                else if (op == ComparisonType.SMALLER_EQUAL)
                    {operatorText = GetOperatorText(ComparisonType.BIGGER, false);}
            }
            else {
                if (op == ComparisonType.EQUAL || op == ComparisonType.IN || op == ComparisonType.IS)
                    {operatorText = "=";}
                else if (op == ComparisonType.NOT_EQUAL || op == ComparisonType.NOT_IN || op == ComparisonType.IS_NOT)
                    {operatorText = "<>";}
                else if (op == ComparisonType.BIGGER)
                    {operatorText = ">";}
                else if (op == ComparisonType.BIGGER_EQUAL)
                    {operatorText = ">=";}
                else if (op == ComparisonType.SMALLER)
                    {operatorText = "<";}
                else if (op == ComparisonType.SMALLER_EQUAL)
                    {operatorText = "<=";}
            }
            return operatorText;
        }
    }
    /// <summary>
    /// Collects the clauses for one level unique name. The constructor sets levelName, and
    /// AddToGroup grows filterBuilder.
    /// </summary>
    internal sealed class MemberGroup {
        internal String levelName = @"";
        internal SqlTextBuilder filterBuilder = new SqlTextBuilder();
        public MemberGroup(string levelName) {
            this.levelName = levelName;
        }
    }
    /// <summary>
    /// Result of translating one criteria node. isValid says whether the node produced a usable
    /// filter; expression carries the level unique name for a single comparison and stays empty for
    /// AND and OR nodes.
    /// </summary>
    internal sealed class ConditionResult {
        internal bool isValid = false;
        internal string expression = "";
        public ConditionResult(bool isValid, string expression) {
            this.isValid = isValid;
            this.expression = expression;
        }
    }
    /// <summary>
    /// Catalog metadata for one connection, kept in that connection's result cache under
    /// as_catalogs and keyed by lowercased catalog name. Entries arrive through RegisterCatalog,
    /// and GetOrLoad starts loading when asked to and the map is empty.
    /// </summary>
    internal class CatalogCache : IReleasable {
        private KeyedMap<String, CatalogInfo2> catalogs = new KeyedMap<String, CatalogInfo2>();
        /// <summary>
        /// Name list derived from catalogs. GetCatalogNames rebuilds it when needed, and it is set
        /// back to null whenever a new catalog is registered.
        /// </summary>
        private String[] catalogNames = null;
        /// <summary>
        /// Distinct non-empty descriptions, each stored as both key and value; HasCatalog reads
        /// this map.
        /// </summary>
        private KeyedMap<String, String> descriptions = new KeyedMap<String, String>();
        /// <summary>
        /// Finds or creates the cache for the store's connection. When load is set and S() of
        /// catalogs is zero, it calls GetCatalogs on the connection and, if S() is still zero, runs
        /// DataProvider.CreateProcedure through the store. Exceptions that are not CodedExceptions
        /// are converted by DriverErrors.ToOmException, and coded ones pass through unchanged.
        /// </summary>
        public static CatalogCache GetOrLoad(IDocumentStore store, IPropertyBag properties, bool load) {
            DataConnection connection = (DataConnection)store.jo("connection");
            IHandlerRegistry registry = connection.GetResultCache();
            CatalogCache cache = (CatalogCache)(registry.Get(@"as_catalogs"));
            // The first caller registers the new instance with the connection's registry, so later
            // callers on that connection get the same cache.
            if ((cache == null)) {
                cache = new CatalogCache();
                registry.qX(@"as_catalogs", cache);
            }
            if ((load && cache.catalogs.S() == 0)) {
                try {
                    connection.GetCatalogs();
                    // Checked again after GetCatalogs, so the procedure runs only when that call
                    // left S() at zero.
                    if ((cache.catalogs.S() == 0)) {
                        store.Xa(DataProvider.CreateProcedure(), properties);
                    }
                }
                catch (CodedException) {
                    throw;
                }
                catch (System.Exception ex) {
                    throw DriverErrors.ToOmException(ex);
                }
                // Runs only after a load attempt that did not throw; the session id is copied from
                // the connection into the properties.
                SchemaOperationBase.CopySessionId(properties, connection);
            }
            return cache;
        }
        /// <summary>
        /// Registering a name whose lowercased form is already present does nothing, so the first
        /// registration's caption, description, source and version remain. Example: registering
        /// Sales and then SALES keeps the Sales entry.
        /// </summary>
        public void RegisterCatalog(String name, String caption, String description, String source, String version) {
            String key = name.ToLower();
            if ((!this.catalogs.ContainsKey(key))) {
                CatalogInfo2 info = new CatalogInfo2(name, caption, description, source, version);
                this.catalogs.v(key, info);
                // Clears the cached array so that GetCatalogNames rebuilds it with the new entry.
                this.catalogNames = null;
                if ((!StringHelper.IsNullOrEmpty(description))) {
                    if ((!this.descriptions.ContainsKey(description) && !StringHelper.IsNullOrEmpty(description))) {
                        this.descriptions.v(description, description);
                    }
                }
            }
        }
        /// <summary>
        /// Matches description text exactly as it was registered, not a catalog name.
        /// </summary>
        public bool HasCatalog(String description) {
            return this.descriptions.ContainsKey(description);
        }
        /// <summary>
        /// Returns the same array instance until a new catalog is registered.
        /// </summary>
        public String[] GetCatalogNames() {
            if ((this.catalogNames == null)) {
                this.catalogNames = StringHelper.fp(this.catalogs);
            }
            return this.catalogNames;
        }
        /// <summary>
        /// Unlike the other getters, this one does not lowercase its argument, so callers must pass
        /// the lowercased key; the Name it returns keeps its original casing.
        /// </summary>
        public String GetName(String key) {
            string name;
            if ((!this.catalogs.ContainsKey(key))) {
                name = null;
            }
            else {
                name = this.catalogs.v(key).Name;
            }
            return name;
        }
        /// <summary>
        /// Lowercases the catalog to find its entry and returns null when the catalog is unknown.
        /// The description, source and version getters below work the same way.
        /// </summary>
        public String GetCaption(String catalog) {
            String key = catalog.ToLower();
            string caption;
            if ((!this.catalogs.ContainsKey(key))) {
                caption = null;
            }
            else {
                caption = this.catalogs.v(key).Caption;
            }
            return caption;
        }
        public string GetDescription(string catalog) {
            string key = catalog.ToLower();
            string description;
            if ((!this.catalogs.ContainsKey(key))) {
                description = null;
            }
            else {
                description = catalogs.v(key).Description;
            }
            return description;
        }
        public string GetSource(String catalog) {
            string key = catalog.ToLower();
            string source;
            if ((!this.catalogs.ContainsKey(key))) {
                source = null;
            }
            else {
                source = this.catalogs.v(key).Source;
            }
            return source;
        }
        public String GetVersion(String catalog) {
            string key = catalog.ToLower();
            string version;
            if ((!this.catalogs.ContainsKey(key))) {
                version = null;
            }
            else {
                version = this.catalogs.v(key).Version;
            }
            return version;
        }
        /// <summary>
        /// The body is empty, so resetting leaves every registered catalog in place.
        /// </summary>
        public void Reset() {
        }
    }
    /// <summary>
    /// Fixed record of one catalog's registration values; CatalogCache returns them one field at a
    /// time.
    /// </summary>
    internal sealed class CatalogInfo2 {
        public readonly string Name, Caption, Description, Source, Version;
        public CatalogInfo2(String name, String caption, String description, String source, String version)
        {
            this.Name = name;
            this.Caption = caption;
            this.Description = description;
            this.Source = source;
            this.Version = version;
        }
    }
    /// <summary>
    /// One level unique name with its distinct member unique names in row order, as built by
    /// ExecuteMemberQuery.
    /// </summary>
    internal class LevelMembers {
        public String levelName = null;
        public ItemCollection<String> memberNames = new ItemCollection<String>();
    }
    /// <summary>
    /// Takes a snapshot of four properties when constructed and writes them back, together with an
    /// offset parameter and an optional limit parameter, each time WriteParameters runs.
    /// SetCurrentOffset moves the window between calls.
    /// </summary>
    internal class ParameterBinder2 : IReleasable {
        private int offset, limit, currentOffset;
        private KeyedMap<String, string> savedValues;
        /// <summary>
        /// Properties captured by the constructor and restored by WriteParameters, in this order.
        /// </summary>
        private static string[] PropertyNames = { @"catalog", @"azureserver", @"_workspaceObjectID", @"command_statement" };
        public ParameterBinder2(IPropertyBag properties, int offset, int limit)
        {
            this.offset = offset;
            this.limit = limit;
            this.currentOffset = 0;
            this.savedValues = new KeyedMap<String, string>();
            foreach (string name in PropertyNames) {
                // The values are read only here, so any later change to these properties in the
                // bag is overwritten by WriteParameters.
                this.savedValues.v(name, properties.jl(name));
            }
        }
        public void WriteParameters(IPropertyBag properties) {
            foreach (string name in PropertyNames) {
                properties.ME(name, this.savedValues.v(name));
            }
            // The trailing argument pairs each name with its value: 0 for the offset and 1 for the
            // limit. Example: offset 100, limit 50 and current offset 20 write __EVDEFEN_OFFSET
            // 120 and __EVDEFEN_LIMIT 30.
            properties.qX(@"paramname", @"__EVDEFEN_OFFSET", 0);
            properties.qX(@"paramvalue", ((this.offset + this.currentOffset) + ""), 0);
            // With a limit of zero or less, no limit parameter is written at all.
            if ((this.limit > 0)) {
                properties.qX(@"paramname", @"__EVDEFEN_LIMIT", 1);
                properties.qX(@"paramvalue", ((this.limit - this.currentOffset) + ""), 1);
            }
        }
        public void SetCurrentOffset(int value) {
            currentOffset = value;
        }
        public void Reset() {
        }
    }
    /// <summary>
    /// Element paths of the SOAP fault code and fault string, each held in a one-element array that
    /// the static constructor fills once.
    /// </summary>
    internal class FaultPaths {
        public static string[] FaultCodePaths, FaultStringPaths;
        static FaultPaths()
        {
            FaultPaths.FaultCodePaths = new string[1] {@"/Envelope/Body/Fault/faultcode"};
            FaultPaths.FaultStringPaths = new string[1] {@"/Envelope/Body/Fault/faultstring"};
        }
    }
    /// <summary>
    /// Builds CodedExceptions for data-source errors. As the IStringResolver, it returns message
    /// text unchanged.
    /// </summary>
    internal class ErrorFactory : IStringResolver {
        public static ErrorFactory Instance = new ErrorFactory();
        protected internal ErrorFactory()
        {
        }
        public string Localize(string key, string text)
        {
            return text;
        }
        public static ErrorRecord.Builder BuildRecord(string message, params Object[] args) {
            return new ErrorRecord.Builder().WithMessage(ErrorFactory.Instance, message, args);
        }
        public static CodedException CreateException(String code, String message, params Object[] args) {
            // The numeric code is fixed at 0, the caller's code string travels as the
            // exception.code property, and the source is DATA_SOURCE.
            return DriverErrors.CreateFromRecord(ErrorFactory.BuildRecord(message, args).WithCode(0).WithSource(ErrorSource.DATA_SOURCE).WithProperty(@"exception.code", code).Build());
        }
    }
    /// <summary>
    /// Turns the events of an XMLA SOAP response into schema columns and rows on the document
    /// store. state chooses the handler: 0 is top level, 10 inside soap:Header, 2 and 3 inside a
    /// fault and its faultstring, 1 inside Messages, 11 and 12 inside xsd:schema and its row
    /// complexType, 13 inside a row, and 14 inside one cell. The first error is kept in
    /// pendingError; after that, every start, end and text event returns at once until
    /// ThrowPendingError raises it.
    /// </summary>
    internal class XmlaResponseParser : aa {
        /// <summary>
        /// Rows held back while some column still lacks a type. They are written out once every
        /// type is known, or at the end of the envelope.
        /// </summary>
        private ItemCollection<DataTypeList> pendingRows = new ItemCollection<DataTypeList>();
        private CodedException pendingError;
        private IDocumentStore store;
        private Timer2 parser;
        private bool schemaWithResults, schemaOnly, schemaRead;
        private int state, columnIndex;
        /// <summary>
        /// pendingTypeColumn names a cell whose column type has to come from that cell's first
        /// text.
        /// </summary>
        private string sessionId, pendingTypeColumn;
        private SqlTextBuilder text;
        private PropertyBag columnMap;
        private KeyedMap<string, int> columnPositions;
        /// <summary>
        /// When captionMap is set, it limits schema columns to the fields it lists and maps them
        /// under their captions. untypedColumns maps element names to the field names that still
        /// wait for a type.
        /// </summary>
        private KeyedMap<string, string> captionMap, untypedColumns;
        private bool hasValue, isMeasure;
        private DataTypeList currentRow;
        /// <summary>
        /// Configures the Timer2 instance with this object and the option strings.
        /// schemawithresults and schemaonly are read from the store through StringHelper.Qc with
        /// false as the second argument.
        /// </summary>
        public XmlaResponseParser(IDocumentStore store) {
            this.parser = new Timer2(this);
            this.parser.e(false);
            this.parser.K(false);
            this.parser.cQ(@"CacheContent=False");
            this.parser.cQ(@"Charset=utf-8");
            this.parser.cQ(@"StringProcessingOptions=1");
            this.parser.cQ(@"DisableEvalEntityEvent=True");
            this.store = store;
            this.schemaWithResults = StringHelper.Qc(store.jk(@"schemawithresults"), false);
            this.schemaOnly = StringHelper.Qc(store.jk(@"schemaonly"), false);
            this.schemaRead = false;
            this.state = 0;
            this.columnMap = new PropertyBag();
            this.columnPositions = new KeyedMap<string, int>();
            this.untypedColumns = new KeyedMap<string, string>();
            this.text = new SqlTextBuilder();
        }
        /// <summary>
        /// An element name that is already mapped keeps its first entry. Otherwise columnMap's P()
        /// is read before the lowercased column is added, so the element name and the column are
        /// stored with the same value.
        /// </summary>
        private void AddColumnMapping(string name, string column) {
            if ((this.columnPositions.ContainsKey(name))) {
                return;
            }
            this.columnPositions.v(name, this.columnMap.P());
            this.columnMap.H(column.ToLower(), this.columnMap.P());
        }
        /// <summary>
        /// Registers each parameter name against its column through AddColumnMapping, in the order
        /// the key enumeration yields them.
        /// </summary>
        public void RegisterParameters(PropertyBag parameters) {
            IValueHolder keys = StringHelper.xA(parameters);
            while (keys.pr()) {
                String name = ((String)(keys.pE()));
                String column = ((String)(parameters.I(name)));
                this.AddColumnMapping(name, column);
            }
        }
        /// <summary>
        /// Has to be set before the schema is parsed to take effect, because it changes how state
        /// 12 maps xsd:element fields.
        /// </summary>
        public void SetCaptionMap(KeyedMap<String, String> map) {
            this.captionMap = map;
        }
        public bool IsSchemaRead() {
            return this.schemaRead;
        }
        public String GetSessionId() {
            return this.sessionId;
        }
        /// <summary>
        /// Rethrows the first error captured while parsing; returns quietly when none was captured.
        /// </summary>
        public void ThrowPendingError() {
            if ((this.pendingError == null)) {
                return;
            }
            throw pendingError;
        }
        public void AppendCharacters(char[] buffer, int offset, int count) {
            this.parser.e(buffer, offset, count);
        }
        /// <summary>
        /// Advances the state machine on an opening tag. Tags are matched on the full qName, prefix
        /// included, and a tag is recognized only in the state that checks for it; in state 0, for
        /// example, a Session tag is ignored.
        /// </summary>
        public void StartElement(string namespaceUri, string qName, string localName, bool isEmpty)
        {
            if ((this.pendingError != null)) {
                return;
            }
            switch (this.state) {
                case 0:
                    if ((@"soap:Header".Equals(qName))) {
                        this.state = 10;
                    }
                    else if ((@"soap:Fault".Equals(qName))) {
                        this.state = 2;
                    }
                    else if ((@"Messages".Equals(qName))) {
                        this.state = 1;
                    }
                    else if ((@"xsd:schema".Equals(qName))) {
                        this.state = 11;
                    }
                    else if ((@"row".Equals(qName))) {
                        this.state = 13;
                        // In schema-only mode with no type left to discover, the row is still
                        // tracked through state 13, but no value list is created for it.
                        if ((this.schemaOnly && this.untypedColumns.S() == 0)) {
                            break;
                        }
                        this.currentRow = new DataTypeList();
                        // The new row is prepared with columnMap's current P(), so column mappings
                        // registered after this point are not counted for this row.
                        this.currentRow.c(this.columnMap.P());
                    }
                    break;
                case 10:
                    if ((@"Session".Equals(qName))) {
                        // The session id comes from the SessionId attribute of the Session element
                        // inside the header; GetSessionId returns it.
                        this.sessionId = this.parser.cU(@"SessionId");
                    }
                    break;
                case 2:
                    if ((@"faultstring".Equals(qName))) {
                        this.state = 3;
                    }
                    break;
                case 1:
                    if ((@"Error".Equals(qName))) {
                        // An Error element inside Messages becomes the pending error, built from
                        // its Description attribute, and every later event is then ignored.
                        this.pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, 0, this.parser.cU(@"Description")));
                    }
                    break;
                case 11:
                    // Only the complexType named row describes result columns; any other
                    // complexType is skipped while state stays 11.
                    if ((@"xsd:complexType".Equals(qName) && @"row".Equals(this.parser.cU(@"name")))) {
                        this.state = 12;
                    }
                    break;
                case 12:
                    if ((!@"xsd:element".Equals(qName))) {
                        break;
                    }
                    // The field attribute, passed through StringHelper.nV, names the source field;
                    // the name attribute is the tag that the row cells will use.
                    String fieldName = StringHelper.nV(this.parser.cU(@"field"));
                    String elementName = this.parser.cU(@"name");
                    if ((this.captionMap != null)) {
                        // With a caption map, a field ending in .[MEMBER_CAPTION] is cut back to
                        // the part before it, then mapped under its caption only if the map lists
                        // it. Example: [Geo].[City].[MEMBER_CAPTION] is looked up as [Geo].[City].
                        // Unlisted fields get no mapping, so their cells are dropped.
                        if ((fieldName.EndsWith(@".[MEMBER_CAPTION]"))) {
                            fieldName = StringSlicer.n(fieldName, 0, fieldName.IndexOf(@".[MEMBER_CAPTION]"));
                        }
                        if ((this.captionMap.ContainsKey(fieldName))) {
                            string caption = this.captionMap.v(fieldName);
                            this.AddColumnMapping(elementName, caption);
                        }
                    }
                    else if ((!StringHelper.IsNullOrEmpty(fieldName))) {
                        this.AddColumnMapping(elementName, fieldName);
                        // With schemawithresults, a typed element becomes a schema column at once,
                        // while an untyped one waits in untypedColumns for a type from the row
                        // data.
                        if ((this.schemaWithResults)) {
                            String typeName = this.parser.cU(@"type");
                            this.store.Np().ja(false);
                            if ((StringHelper.IsNullOrEmpty(typeName))) {
                                this.untypedColumns.v(elementName, fieldName);
                            }
                            else {
                                this.AddSchemaColumn(fieldName, typeName);
                            }
                        }
                    }
                    break;
                case 13:
                    // Every child of a row is treated as a cell, and state 14 holds until that
                    // cell's end tag.
                    this.state = 14;
                    // A cell whose column is still untyped takes the type from its own type
                    // attribute; without one, HandleText works it out from the cell's text.
                    if ((this.untypedColumns.ContainsKey(qName))) {
                        string typeName = this.parser.cU(@"type");
                        if ((StringHelper.IsNullOrEmpty(typeName))) {
                            this.pendingTypeColumn = qName;
                        }
                        else {
                            this.AddSchemaColumn(this.untypedColumns.v(qName), typeName);
                            this.untypedColumns.u(qName);
                        }
                    }
                    // An unmapped cell gets columnIndex -1, and its text is ignored. For a mapped
                    // cell, hasValue is reset, W(0) is called on the text buffer, and a tag
                    // starting with _x005B_Measures_x005D_. marks the cell as a measure.
                    if ((!this.columnPositions.ContainsKey(qName))) {
                        this.columnIndex = -1;
                    }
                    else {
                        this.columnIndex = this.columnPositions.v(qName);
                        this.isMeasure = qName.StartsWith(@"_x005B_Measures_x005D_.");
                        this.hasValue = false;
                        this.text.W(0);
                    }
                    break;
            }
        }
        /// <summary>
        /// Writes one schema column to the store. The namespace prefix is cut from the type, so
        /// xsd:int becomes int, and the type passes through NullToEmpty with double as the second
        /// argument. A store error is kept as pendingError rather than thrown, so the next event
        /// sees it and stops.
        /// </summary>
        public void AddSchemaColumn(string columnName, string dataType)
        {
            if ((!StringHelper.IsNullOrEmpty(dataType) && dataType.IndexOf(':') > -1)) {
                dataType = StringSlicer.n(dataType, dataType.IndexOf(':') + 1);
            }
            try {
                store.XN(@"@isschema", @"true");
                store.XN(@"ColumnName", columnName);
                store.XN(@"IsReadOnly", @"true");
                store.XN(@"DataTypeName", StringHelper.NullToEmpty(dataType, @"double"));
                store.Na();
            }
            catch (CodedException ex) {
                pendingError = ex;
            }
        }
        public void EndElement(String namespaceUri, String qName, String localName, bool isEmpty)
        {
            if ((pendingError != null)) {
                return;
            }
            switch (this.state) {
                case 0:
                    // The closing soap:Envelope writes any rows still held back, first giving the
                    // remaining untyped columns the string type.
                    if ((StringHelper.IsKeyMatch(qName, @"soap:Envelope"))) {
                        try {
                            FlushRows();
                        }
                        catch (CodedException ex) {
                            pendingError = ex;
                        }
                    }
                    break;
                case 1:
                    if ((qName.Equals(@"Messages"))) {
                        state = 0;
                    }
                    break;
                case 3:
                    // Any end tag in state 3 turns the accumulated text into the pending error.
                    pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, 0, this.text.ToString()));
                    break;
                case 10:
                    if ((qName.Equals(@"soap:Header"))) {
                        this.state = 0;
                    }
                    break;
                case 11:
                    if ((qName.Equals(@"xsd:schema"))) {
                        this.state = 0;
                        this.schemaRead = true;
                    }
                    break;
                case 12:
                    if ((qName.Equals(@"xsd:complexType"))) {
                        this.state = 11;
                    }
                    break;
                case 13:
                    // Only the closing row tag ends the row here, because cell end tags are
                    // handled in state 14.
                    if ((!qName.Equals(@"row"))) {
                        break;
                    }
                    this.state = 0;
                    // In schema-only mode, no rows are collected.
                    if ((this.schemaOnly)) {
                        break;
                    }
                    try {
                        // While some column is still untyped, the row is only queued; otherwise
                        // this row and any queued ones are written now, in arrival order.
                        if ((this.untypedColumns.S() > 0)) {
                            pendingRows.Add(this.currentRow);
                        }
                        else {
                            pendingRows.Add(this.currentRow);
                            FlushRows();
                        }
                    }
                    catch (CodedException ex) {
                        pendingError = ex;
                    }
                    break;
                case 14:
                    this.state = 13;
                    // Unmapped cells, cells without text, and schema-only parsing once all types
                    // are known leave the row's slot unset rather than storing text.
                    if (((this.schemaOnly && this.untypedColumns.S() == 0) || this.columnIndex == -1 || !this.hasValue)) {
                        break;
                    }
                    currentRow.n(this.columnIndex, this.text.ToString());
                    break;
            }
        }
        /// <summary>
        /// Writes the queued rows to the store in arrival order. Columns that still have no type
        /// are declared as string first, so a column whose cells never carried a type or text ends
        /// up string-typed. Each row receives the column map and its values before Na() is called,
        /// and the queue is emptied after the loop.
        /// </summary>
        private void FlushRows() {
            if ((this.untypedColumns.S() > 0)) {
                object[] keys = StringHelper.fx(this.untypedColumns);
                foreach (String key in keys) {
                    String column = this.untypedColumns.v(key);
                    AddSchemaColumn(column, @"string");
                }
            }

            IPropertyBag row = this.store.Np();
            row.ja(true);
            ItemEnumerator<DataTypeList> rows = pendingRows.GetItemEnumerator();
            try {
                while (rows.MoveNext()) {
                    DataTypeList values = rows.Current;
                    row.jj(columnMap);
                    row.jU(values);
                    store.Na();
                }
            } finally {
                if (rows != null) {
                    rows.Dispose();
                }
            }
            pendingRows.Clear();
        }
        public void HandleText(string value)
        {
            if ((pendingError != null)) {
                return;
            }
            switch (this.state) {
                case 3:
                    this.text.Append(value);
                    break;
                case 14:
                    // Text in an unmapped cell is dropped, and so is all cell text in schema-only
                    // mode once no type remains to discover.
                    if ((columnIndex == -1)) {
                        break;
                    }
                    if ((schemaOnly && untypedColumns.S() == 0)) {
                        break;
                    }
                    this.hasValue = true;
                    // The first text of a cell whose column still needs a type settles that type
                    // through a dC built for the column, and the column leaves untypedColumns, so
                    // later cells of that column count as typed.
                    if ((pendingTypeColumn != null)) {
                        String column = untypedColumns.v(pendingTypeColumn);
                        AddSchemaColumn(column, new dC(column).u(value));
                        untypedColumns.u(pendingTypeColumn);
                        pendingTypeColumn = null;
                    }
                    // The literal NA in a measure cell is not buffered, but hasValue is already
                    // set, so a cell holding only NA stores the empty buffer.
                    if (((isMeasure && value.Equals(@"NA")))) {
                        break;
                    }
                    this.text.Append(value);
                    break;
            }
        }
        /// <summary>
        /// This handler and the ones below ignore their events.
        /// </summary>
        public void OnProcessingInstruction(string target, string data)
        {
        }
        public void OnComment(string comment)
        {
        }
        public void OnWarning(int code, string message)
        {
        }
        public void OnEntityDeclaration(string name, string[] values)
        {
        }
        public void OnDocumentType(string name)
        {
        }
        public void OnEntityReference(string name)
        {
        }
        public void OnNotation(string name)
        {
        }
        public void OnUnparsedEntity(string name, string notation)
        {
        }
        public void OnSkippedEntity(string name)
        {
        }
    }
    /// <summary>
    /// Wraps an XMLA request body in a SOAP envelope whose header either begins a new session or
    /// reuses the store's _sessionid, and resends the request for a few known server messages.
    /// </summary>
    internal class SoapEnvelopeBuilder {
        private static string BuildHeader(IDocumentStore store, bool newSession)
        {
            string header;
            // A new session is requested when newSession is set or the store has no _sessionid;
            // otherwise the stored id goes into the Session element.
            if ((newSession || StringHelper.IsNullOrEmpty(store.jk(@"_sessionid")))) {
                header = "    <BeginSession xmlns=\"urn:schemas-microsoft-com:xml-analysis\" type=\"int\" mustUnderstand=\"1\"/>\r\n";
            }
            else {
                String template = "    <Session xmlns=\"urn:schemas-microsoft-com:xml-analysis\" SessionId=\"{0}\"/>\r\n";
                string[] values = new string[1] { store.jk(@"_sessionid")};
                header = StringHelper.QD(template, values, false);
            }
            return header;
        }
        private static String BuildEnvelope(IDocumentStore store, String body, bool newSession)
        {
            String template = "<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" soap:encodingStyle=\"http://schemas.xmlsoap.org/soap/encoding/\">\r\n  <soap:Header>\r\n{0}  </soap:Header>\r\n  <soap:Body>\r\n{1}  </soap:Body>\r\n</soap:Envelope>";
            string envelope;
            string[] values = new string[2] {BuildHeader(store, newSession), body};
            envelope = StringHelper.QD(template, values, false);
            return envelope;
        }
        /// <summary>
        /// The first attempt reuses the session. An expired session leads to one resend that begins
        /// a new session. The unexpected internal error leads to one resend of the same envelope. A
        /// change of owning service or of security context is rethrown as a new exception. Other
        /// errors, and failures of a resend, propagate unchanged.
        /// </summary>
        public static String ExecuteRequest(IDocumentStore store, String body, String action, bool flag)
        {
            string envelope = BuildEnvelope(store, body, false);
            XmlaRequestCommand command = new XmlaRequestCommand();
            try {
                command.SendRequest(store, envelope, action, flag);
                return command.GetResult();
            }
            catch (CodedException ex) {
                String message = StringHelper.GetMessage(ex);
                if ((message.Contains(@"Either the session does not exist or it has already expired."))) {
                    envelope = BuildEnvelope(store, body, true);
                    command = new XmlaRequestCommand();
                    command.SendRequest(store, envelope, action, flag);
                    return command.GetResult();
                }
                else if ((message.Contains(@"Internal error: An unexpected error occurred (file '', line , function '')."))) {
                    command = new XmlaRequestCommand();
                    command.SendRequest(store, envelope, action, flag);
                    return command.GetResult();
                }
                else if ((message.Contains(@"The session was cancelled because the session's current owning core service has changed") || message.Contains(@"The security context of the connection does not match the security context of the session. Create a new connection and run authentication again."))) {
                    // The new exception keeps the original message and cause and carries a retry
                    // wait of 1000 ms; no resend happens here.
                    CodedException retry = DriverErrors.CreateWithCause(new ErrorRecord(StringHelper.GetMessage(ex)), ex);
                    DriverErrors.SetRetryWaitTimeMs(retry, 1000);
                    throw retry;
                }
                throw;
            }
        }
    }
}
