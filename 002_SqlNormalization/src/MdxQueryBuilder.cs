/*
 * Translates a parsed SQL SELECT over cube tables into one MDX query string. BuildMdx is the
 * driver. It turns select and GROUP BY columns into hierarchies, measures and calculated members,
 * then checks an estimated row count. It loads table metadata, then splits WHERE into member sets,
 * HAVING terms and leftover PostFilterExpressions. Finally it adds HAVING and ORDER BY and writes
 * the WITH MEMBER, axis 0, axis 1, FROM and WHERE parts. tableInfos and tableColumns are shared
 * caches keyed by lower-cased resolved table name, filled lazily by several methods. Callers run
 * Translate before GetMdx and HasNoRows. PrepareMetadata repeats the column and criteria passes
 * without writing MDX.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
 internal class MdxQueryBuilder
 {
  /// <summary>
  /// Criteria nodes that AnalyzeCriteria could not express as member sets. The list is public so
  /// the caller can read it after Translate or PrepareMetadata. Both runs clear it first, so
  /// repeated calls do not accumulate entries.
  /// </summary>
  public ItemCollection<SqlExpression> PostFilterExpressions = new ItemCollection<SqlExpression>();
  /// <summary>
  /// Sentinel compared by reference. When AnalyzeCriteria returns it as the first entry, BuildMdx
  /// stops before assigning mdx, so mdx and hasNoRows keep their previous values.
  /// </summary>
  private readonly Hierarchy invalidHierarchy = new Hierarchy("INVALID");
  /// <summary>
  /// Sentinel for a WHERE comparison on a measure that was turned into a HAVING term. BuildMdx
  /// drops it when it splits criteria hierarchies into axis and slicer lists.
  /// </summary>
  private readonly Hierarchy measureHierarchy = new Hierarchy("MEASURE");
  /// <summary>
  /// Set only when the query selects no measures, no calculated members and no hierarchies; mdx is
  /// then null.
  /// </summary>
  private bool hasNoRows;
  /// <summary>
  /// When true, AnalyzeCriteria keeps a level for every matched dimension criterion, even with no
  /// known members. PrepareMetadata sets it to true and BuildMdx sets it to false.
  /// </summary>
  private bool collectAllLevels;
  private SqlStatement statement;
  private IDataConnection connection;
  /// <summary>
  /// Member lists supplied per level. BuildMdx records each entry's position by level name, and
  /// AppendLevel and AppendHierarchySet read members back through that position.
  /// </summary>
  private ItemCollection<LevelMembers> levelMembers;
  /// <summary>
  /// Per-table metadata keyed by lower-cased resolved table name. Any method that reads
  /// tableColumns needs the table loaded here first, which LoadAllTableMetadata does for every
  /// table in FROM and its joins.
  /// </summary>
  private KeyedMap<string, TableInfo> tableInfos;
  private KeyedMap<string, ColumnCollection> tableColumns;
  /// <summary>
  /// Stays empty until a Translate run reaches its final assignment.
  /// </summary>
  private string mdx = "";
  /// <summary>
  /// Key-property references for measure-typed columns, gathered when ExposeMemberKeys is on.
  /// ProcessColumns replaces the list on each run, and BuildMdx then turns the entries into
  /// calculated members.
  /// </summary>
  private ItemList2<CubeReference> memberKeyReferences;
  /// <summary>
  /// Only stores its arguments; no metadata is fetched until Translate or PrepareMetadata runs.
  /// </summary>
  public MdxQueryBuilder(SqlStatement statement, IDataConnection connection, ItemCollection<LevelMembers> levelMembers)
  {
   this.statement = statement;
   this.connection = connection;
   this.levelMembers = levelMembers;
  }
  /// <summary>
  /// When paged is true, the SUBSET on axis 1 gets both offset and count parameters even without a
  /// LIMIT.
  /// </summary>
  public void Translate(string cubeName, bool paged)
  {
   BuildMdx(cubeName, paged);
  }
  public string GetMdx()
  {
   return mdx;
  }
  public bool HasNoRows()
  {
   return hasNoRows;
  }
  /// <summary>
  /// Rejects anything that is not a SELECT, and a SELECT whose FROM table is a subquery. Nothing
  /// else about the statement is checked here.
  /// </summary>
  public static void ValidateStatement(SqlStatement statement)
  {
   SqlSelectStatement select = statement as SqlSelectStatement;
   if (select == null)
   {
    throw ErrorFactory.CreateException("SqlException", "Only SELECT statements are currently supported.");
   }
   if (select.GetTable().GetQuery() != null)
   {
    throw ErrorFactory.CreateException("SqlException", "Subqueries are not supported.");
   }
  }
  /// <summary>
  /// Order matters here. ProcessColumns resets memberKeyReferences before the ExposeMemberKeys loop
  /// reads it. LoadAllTableMetadata must run before AnalyzeCriteria and ProcessOrderBy, which read
  /// tableColumns without loading it. HAVING and ORDER BY run after WHERE because they may add
  /// measures, calculated members or hierarchy names that the writing steps then emit.
  /// </summary>
  private void BuildMdx(string cubeName, bool paged)
  {
   ItemList2<string> measures = new ItemList2<string>();
   ItemList2<string> hierarchyNames = new ItemList2<string>();
   ItemList2<CubeReference> calculatedMembers = new ItemList2<CubeReference>();
   tableInfos = new KeyedMap<string, TableInfo>();
   tableColumns = new KeyedMap<string, ColumnCollection>();
   KeyedMap<string, Hierarchy> hierarchies = new KeyedMap<string, Hierarchy>();
   KeyedMap<string, int> levelIndexes = new KeyedMap<string, int>();
   KeyedMap<string, string> formulaAliases = new KeyedMap<string, string>();
   ItemList2<Measure> orderings = new ItemList2<Measure>();
   // LIMIT feeds CheckResponseRowLimit, and a positive value makes SUBSET receive an explicit
   // count parameter.
   int limit = ((SqlSelectStatement) statement).GetLimit();
   // Records each level name with its position in levelMembers; later lookups use that position
   // with ItemAt.
   for (int i = 0; i < levelMembers.GetCount(); i++)
   {
    levelIndexes.v(levelMembers.ItemAt(i).levelName, i);
   }
   ProcessColumns(hierarchies, hierarchyNames, measures, calculatedMembers, formulaAliases);
   // GROUP BY columns are processed as non-aggregates with a throwaway measures list. A grouped
   // dimension column therefore adds its hierarchy to axis 1, but a grouped measure adds nothing
   // to axis 0.
   ProcessGroupBy(hierarchies, hierarchyNames);
   // With ExposeMemberKeys on, the key-property references collected by the column passes become
   // calculated members. This happens after both passes, so references from GROUP BY are included.
   if (StringHelper.Qc(connection.GetConnectionProperty("ExposeMemberKeys"), false))
   {
    for (int i = 0; i < memberKeyReferences.K(); i++)
    {
     calculatedMembers.Add(memberKeyReferences.d(i));
    }
   }
   // The same member lists keyed by level name, read by the row-limit check and by criteria
   // analysis.
   KeyedMap<string, LevelMembers> membersByLevel = new KeyedMap<string, LevelMembers>();
   PostFilterExpressions.Clear();
   using (ItemEnumerator<LevelMembers> enumerator = levelMembers.GetItemEnumerator())
   {
    while (enumerator.MoveNext())
    {
     LevelMembers members = enumerator.get_Current();
     membersByLevel.v(members.levelName, members);
    }
   }
   // Estimates rows from the hierarchies registered so far. Those all come from select and GROUP
   // BY columns, because WHERE-only hierarchies are registered later by AnalyzeCriteria.
   CheckResponseRowLimit(hierarchies, membersByLevel, limit);
   // Sorting makes the axis 0 list and the axis 1 crossjoin order alphabetical and independent of
   // column order. Names added later by HAVING or ORDER BY come after the sorted ones.
   measures.Sort();
   hierarchyNames.Sort();
   // AnalyzeCriteria looks up tableColumns for any table named in WHERE, including joined tables
   // that no select column referenced.
   LoadAllTableMetadata();
   SqlTextBuilder having = new SqlTextBuilder();
   collectAllLevels = false;
   // Returns the hierarchies that WHERE restricts to member sets. It writes measure comparisons
   // into having and adds the criteria it cannot map to PostFilterExpressions.
   ItemCollection<Hierarchy> criteriaHierarchies = AnalyzeCriteria((SqlExpression) statement.GetCriteria(), hierarchies, membersByLevel, having);
   if (criteriaHierarchies.GetCount() > 0 && criteriaHierarchies.ItemAt(0) == invalidHierarchy)
   {
    return;
   }
   SqlTextBuilder groupCrossJoin = new SqlTextBuilder();
   ItemCollection<Hierarchy> loadedHierarchies = new ItemCollection<Hierarchy>();
   ItemCollection<Hierarchy> slicerHierarchies = new ItemCollection<Hierarchy>();
   ItemCollection<Hierarchy> allHierarchies = new ItemCollection<Hierarchy>();
   // Hierarchies already on the axis (IsLoaded) are separated from WHERE-only ones, which become
   // the slicer. The measure sentinel is left out of both lists because its condition lives in
   // having.
   using (ItemEnumerator<Hierarchy> enumerator = criteriaHierarchies.GetItemEnumerator())
   {
    while (enumerator.MoveNext())
    {
     Hierarchy hierarchy = enumerator.get_Current();
     if (hierarchy != measureHierarchy)
     {
      if (hierarchy.IsLoaded)
      {
       loadedHierarchies.Add(hierarchy);
      }
      else
      {
       slicerHierarchies.Add(hierarchy);
      }
      allHierarchies.Add(hierarchy);
     }
    }
   }
   // groupCrossJoin is used only inside wrapped aggregate calculated members. With GROUP BY it
   // covers only loaded hierarchies, and the WHERE-only ones go to the slicer. Without GROUP BY it
   // covers every criteria hierarchy.
   if (((SqlQueryStatement) statement).GetGroupBy().Size() > 0)
   {
    AppendHierarchyCrossJoin(groupCrossJoin, loadedHierarchies, 0, levelIndexes);
   }
   else
   {
    AppendHierarchyCrossJoin(groupCrossJoin, allHierarchies, 0, levelIndexes);
   }
   // HAVING appends to the same builder as the WHERE measure comparisons, so those WHERE terms
   // come first.
   ProcessHaving(((SqlSelectStatement) statement).GetHavingClause(), having, formulaAliases, hierarchies, hierarchyNames, measures, calculatedMembers);
   // ORDER BY may register key-property hierarchies, which must happen before axis 1 is written
   // from hierarchyNames.
   ProcessOrderBy(orderings, ((SqlSelectStatement) statement).GetOrderBy(), formulaAliases, hierarchies, hierarchyNames, measures, calculatedMembers);
   SqlTextBuilder builder = new SqlTextBuilder();
   ItemCollection<string> memberDefinitions = new ItemCollection<string>();
   // Axis 0 still needs a measure when only dimension columns are selected, so a constant member
   // with value 1 is defined and used. With no hierarchies either there is nothing to query: mdx
   // becomes null and hasNoRows true.
   if (measures.K() == 0 && calculatedMembers.K() == 0)
   {
    if (hierarchyNames.K() <= 0)
    {
     mdx = null;
     hasNoRows = true;
     return;
    }
    memberDefinitions.Add("[Measures].[Microsoft.Mashup.Engine.One] AS 1");
    measures.Add("[Measures].[Microsoft.Mashup.Engine.One]");
   }
   SqlTextBuilder member = new SqlTextBuilder();
   // Each calculated member becomes one WITH MEMBER definition and one [Measures].[Catalog] entry
   // on axis 0, so the axis refers to the member by the same name used in its definition.
   foreach (CubeReference reference in calculatedMembers)
   {
    member.W(0);
    AppendCalculatedMember(member, reference, criteriaHierarchies, levelIndexes, groupCrossJoin);
    memberDefinitions.Add(member.ToString());
    measures.Add(string.Concat("[Measures].[", reference.Catalog, "]"));
   }
   // WITH is written once, before the first definition, and each definition is followed by a blank
   // line.
   for (int i = 0; i < memberDefinitions.GetCount(); i++)
   {
    if (i == 0)
    {
     builder.Append("WITH ");
    }
    builder.Append("MEMBER ").Append(memberDefinitions.ItemAt(i)).Append("\r\n\r\n");
   }
   // HAVING follows axis 0 directly only when there is no axis 1 and some HAVING text exists.
   // Otherwise it is written after the SUBSET on axis 1.
   if (measures.K() > 0)
   {
    AppendSelectAxis(measures, builder);
    if (hierarchyNames.K() > 0 || having.P() == 0)
    {
     builder.Append(" ON 0");
    }
    else if (having.P() > 0)
    {
     builder.Append("\r\n");
     builder.Append(having);
     builder.Append("\r\n");
     Indent(builder, 1);
     builder.Append("ON 0");
    }
   }
   // Axis 1 has the shape SUBSET(ORDER(...ORDER(NONEMPTY(crossjoin, {measures}), key, BASC)...),
   // @offset[, @limit]). The ORDER openers are written first and closed after the NONEMPTY, so the
   // first ordering closes around the innermost ORDER. depth tracks nesting for indentation.
   if (hierarchyNames.K() > 0)
   {
    int depth = 0;
    builder.Append(",\r\n");
    Indent(builder, 1 + depth);
    builder.Append("SUBSET(\r\n");
    depth++;
    // One ORDER( per ORDER BY item, each indented one level deeper than the previous one.
    for (int i = 0; i < orderings.K(); i++)
    {
     Indent(builder, 1 + depth);
     builder.Append("ORDER(\r\n");
     depth++;
    }
    if (measures.K() > 0)
    {
     Indent(builder, 1 + depth);
     builder.Append("NONEMPTY(\r\n");
     depth++;
    }
    string[] names = StringHelper.pk(StringHelper.pV(hierarchyNames));
    // Emits a left-nested CROSSJOIN of each selected hierarchy's member set, in hierarchyNames
    // order.
    AppendCrossJoin(builder, names, depth, hierarchies, levelIndexes);
    if (measures.K() > 0)
    {
     builder.Append(",\r\n");
     Indent(builder, 1 + depth);
     builder.Append("{\r\n");
     for (int i = 0; i < measures.K(); i++)
     {
      Indent(builder, 2 + depth);
      builder.Append(measures.d(i)).Append(i + 1 < measures.K() ? ",\r\n" : "\r\n");
     }
     Indent(builder, 1 + depth);
     builder.Append("}\r\n");
     Indent(builder, depth);
     builder.Append(")");
    }
    // Closes each ORDER with its sort key. A formula or measure ordering uses its Name. A
    // dimension ordering uses the hierarchy's current member raised with .Parent to the ordered
    // level and then takes its caption.
    for (int i = 0; i < orderings.K(); i++)
    {
     Measure ordering = orderings.d(i);
     builder.Append(",\r\n");
     Indent(builder, depth);
     if (ordering.Name != null)
     {
      builder.Append(ordering.Name);
     }
     else
     {
      builder.Append(ordering.Hierarchy.Name).Append(".CurrentMember");
      // The number of .Parent steps is the distance from the ordered level to the deepest level
      // registered for the hierarchy. Example: Child.Index 3 and Position 1 give two .Parent
      // steps; with no Child, Parent.Index is the bottom.
      int deepest = ordering.Hierarchy.Parent.Index;
      if (ordering.Hierarchy.Child != null)
      {
       deepest = ordering.Hierarchy.Child.Index;
      }
      for (int level = ordering.Position; level < deepest; level++)
      {
       builder.Append(".Parent");
      }
      builder.Append(".MEMBER_CAPTION");
     }
     // UniqueName holds BASC or BDESC as set by ProcessOrderBy; the depth decrement after it
     // matches the ORDER( opened for this item.
     builder.Append(", ").Append(ordering.UniqueName).Append("\r\n");
     Indent(builder, depth = depth - 1);
     builder.Append(")");
    }
    builder.Append("\r\n");
    Indent(builder, 1);
    // The @__EVDEFEN_OFFSET and @__EVDEFEN_LIMIT parameters become SUBSET's start and count.
    // Without paging or a LIMIT, only the start is passed, which leaves the subset open-ended.
    if (paged || limit > 0)
    {
     builder.Append(",@").Append("__EVDEFEN_OFFSET").Append(",@").Append("__EVDEFEN_LIMIT").Append(")");
    }
    else
    {
     builder.Append(",@").Append("__EVDEFEN_OFFSET").Append(")\r\n");
    }
    builder.Append("\r\n");
    // HAVING sits after the SUBSET and before the axis 1 PROPERTIES clause.
    if (having.P() > 0)
    {
     builder.Append("\r\n");
     builder.Append(having);
    }
    Indent(builder, depth);
    // Asks for each axis 1 member's caption.
    builder.Append("PROPERTIES MEMBER_CAPTION ON 1\r\n");
   }
   else
   {
    builder.Append("\r\n");
   }
   // The cube name is written between square brackets exactly as passed.
   builder.Append("FROM [").Append(cubeName).Append("]");
   // A WHERE slicer is written only for criteria hierarchies that are not on an axis. When
   // calculated members exist without GROUP BY, those hierarchies were built into groupCrossJoin
   // for the wrapped aggregates instead, so they are not repeated here.
   if (statement.GetCriteria() != null && slicerHierarchies.GetCount() > 0 && (calculatedMembers.K() == 0 || ((SqlQueryStatement) statement).GetGroupBy().Size() > 0))
   {
    SqlTextBuilder slicer = new SqlTextBuilder();
    AppendHierarchyCrossJoin(slicer, slicerHierarchies, 0, levelIndexes);
    if (slicer.P() > 0)
    {
     builder.Append("\r\n");
     builder.Append("WHERE\r\n");
     builder.Append(slicer);
    }
   }
   // Limits returned cell properties to VALUE.
   builder.Append(builder.P() > 0 ? "\r\nCELL PROPERTIES VALUE" : "");
   mdx = builder.ToString();
  }
  /// <summary>
  /// Estimates result rows as a product with one factor per hierarchy caption. Each factor is the
  /// largest cardinality seen for that caption across the loaded hierarchies. A hierarchy's
  /// cardinality is its Child level's Ordinal, else its Parent's, replaced by the count of supplied
  /// member names when that level has a list. Example: months with Ordinal 12 plus a product level
  /// with 3 supplied members give 36 rows. A ResponseRowLimit of zero or below turns the check off.
  /// </summary>
  private void CheckResponseRowLimit(KeyedMap<string, Hierarchy> hierarchies, KeyedMap<string, LevelMembers> membersByLevel, int limit)
  {
   long rowLimit = StringHelper.ParseInt(connection.GetConnectionProperty("ResponseRowLimit"), 1000000);
   if (rowLimit <= 0L)
   {
    return;
   }
   KeyedMap<string, int> cardinalities = new KeyedMap<string, int>();
   double rows = 1.0;
   IValueHolder keys = hierarchies.f();
   while (keys.pr())
   {
    Hierarchy hierarchy = hierarchies.v((string) keys.pE());
    // Only hierarchies from select or GROUP BY are counted; WHERE-only ones are not yet registered
    // when this runs.
    if (!hierarchy.IsLoaded)
    {
     continue;
    }
    // With neither level set, the name stays empty and the factor is 1 unless supplied members
    // match that empty name.
    string levelName = "";
    int cardinality = 1;
    if (hierarchy.Child != null)
    {
     levelName = hierarchy.Child.Name;
     cardinality = hierarchy.Child.Ordinal;
    }
    else if (hierarchy.Parent != null)
    {
     levelName = hierarchy.Parent.Name;
     cardinality = hierarchy.Parent.Ordinal;
    }
    if (membersByLevel.ContainsKey(levelName))
    {
     cardinality = membersByLevel.v(levelName).memberNames.GetCount();
    }
    // Zero cardinalities are skipped so they cannot zero the product. Hierarchies sharing a
    // caption count once, with their largest value.
    if (cardinality > 0)
    {
     int known = 0;
     if (cardinalities.ContainsKey(hierarchy.Caption))
     {
      known = cardinalities.v(hierarchy.Caption);
     }
     if (cardinality > known)
     {
      cardinalities.v(hierarchy.Caption, cardinality);
     }
    }
   }
   IValueHolder captions = cardinalities.f();
   while (captions.pr())
   {
    rows *= cardinalities.v((string) captions.pE());
   }
   // First throw: no LIMIT, or LIMIT at or above the estimate. The second test is reached only
   // with LIMIT positive and below the estimate, so its only live part is rows of at least
   // 1000000. Example: ResponseRowLimit 1000 and LIMIT 100 throw for 2000000 rows but not for
   // 5000.
   if (rows > rowLimit)
   {
    if (limit <= 0 || rows <= limit)
    {
     string[] array = new string[5];
     array[0] = "The total number of rows selected will be [";
     array[1] = StringHelper.nn(rows);
     array[2] = "], which exceeds [";
     array[3] = StringHelper.nf(rowLimit);
     array[4] = "], the value specified in the ResponseRowLimit connection property. Either set ResponseRowLimit to a higher value, or modify your query to select less data.";
     string message = string.Concat(array);
     throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, message));
    }
    if (limit < 0 || rows >= 1000000.0 || limit >= rows)
    {
     string[] array = new string[7];
     array[0] = "The total number of rows SSAS must calculate for the crossjoin is [";
     array[1] = StringHelper.nn(rows);
     array[2] = "], which exceeds [";
     array[3] = StringHelper.nf(rowLimit);
     array[4] = "], the value specified in the ResponseRowLimit connection property. Although LIMIT is set to [";
     array[5] = StringHelper.nQ(limit);
     array[6] = "], it will be applied in SSAS after the crossjoin has taken place and  will still likely result in a very slow response time. Please set ResponseRowLimit to a higher value, or modify  your query to select less data.";
     string message = string.Concat(array);
     throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, message));
    }
   }
  }
  /// <summary>
  /// Writes one member definition as "Measures.[Catalog] AS expression". Aggregates are wrapped as
  /// Name( set , expression ) when they are COUNT, or when groupCrossJoin has text and there is no
  /// GROUP BY. Other references use Schema unchanged. Example: SUM without GROUP BY but with WHERE
  /// hierarchies is wrapped over groupCrossJoin; SUM with GROUP BY is not.
  /// </summary>
  private void AppendCalculatedMember(SqlTextBuilder builder, CubeReference reference, ItemCollection<Hierarchy> criteriaHierarchies, KeyedMap<string, int> levelIndexes, SqlTextBuilder groupCrossJoin)
  {
   builder.W(0);
   builder.Append("Measures.[").Append(reference.Catalog).Append("] AS ");
   bool isAggregate = IsAggregateFunction(reference.Name);
   bool isCount = StringHelper.QN(reference.Name, "count");
   bool wrap = isAggregate && (groupCrossJoin.P() != 0 && ((SqlQueryStatement) statement).GetGroupBy().Size() <= 0 ? true : isCount);
   if (!wrap)
   {
    builder.Append(reference.Schema).Append("\r\n");
   }
   else
   {
    builder.Append(reference.Name).Append(" (\r\n");
    // COUNT with no Hierarchy (a wildcard or literal argument) counts over the crossjoin of the
    // deepest non-measure level of each hierarchy in the involved tables. Grouped hierarchies are
    // pinned to their current member so the count is taken per group row.
    if (isCount && reference.Hierarchy == null)
    {
     SqlSelectStatement select = (SqlSelectStatement) statement;
     ItemCollection<SqlTable> tables = new ItemCollection<SqlTable>();
     KeyedMap<string, string> groupedHierarchies = new KeyedMap<string, string>();
     KeyedMap<string, string> hierarchyLevels = new KeyedMap<string, string>();
     KeyedMap<string, int> levelNumbers = new KeyedMap<string, int>();
     KeyedMap<string, string> levelHierarchies = new KeyedMap<string, string>();
     // Levels of grouped columns are recorded with no exclusion map, and their hierarchies are
     // remembered so the table scan below skips them.
     foreach (SqlExpression expression in select.GetGroupBy())
     {
      SqlGeneralColumn column = (SqlGeneralColumn) expression;
      SqlTable table = column.GetTable();
      if (column.GetTable() == null)
      {
       table = select.GetTable();
      }
      else
      {
       table = select.GetResolvedTable(table.GetName());
      }
      ColumnCollection columns = tableColumns.v(table.GetName().ToLower());
      ColumnInfo columnInfo = columns.ColumnByName(column.GetColumnName());
      string hierarchyName = columnInfo.GetExtraInfo("other:hierarchyuniquename");
      groupedHierarchies.v(hierarchyName, hierarchyName);
      RegisterGroupLevel(columnInfo, hierarchyLevels, levelNumbers, levelHierarchies, null);
     }
     // Table is set only for wildcard references. Without one, every table in FROM and its joins
     // is scanned.
     if (reference.Table == null)
     {
      tables = GetTables();
     }
     else
     {
      tables.Add(reference.Table);
     }
     using (ItemEnumerator<SqlTable> enumerator = tables.GetItemEnumerator())
     {
      while (enumerator.MoveNext())
      {
       SqlTable table = enumerator.get_Current();
       SqlTable resolved = select.GetResolvedTable(table.GetName());
       string tableName = resolved.GetName().ToLower();
       // Joined tables may not be cached yet, so their metadata is loaded here under the same
       // lower-cased key.
       if (!tableInfos.ContainsKey(tableName))
       {
        TableInfo tableInfo = ConnectionHelpers.GetTableInfo(connection, resolved.GetCatalog(), resolved.GetSchema(), resolved.GetName(), true, false);
        tableInfos.v(tableName, tableInfo);
        tableColumns.v(tableName, ConnectionHelpers.CreateColumnSet(connection, tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName()));
       }
       ColumnCollection columns = tableColumns.v(tableName);
       for (int i = 0; i < columns.GetCount(); i++)
       {
        RegisterGroupLevel(columns.ColumnAt(i), hierarchyLevels, levelNumbers, levelHierarchies, groupedHierarchies);
       }
      }
     }
     // Hierarchies with supplied member lists are later restricted to those members instead of
     // taking all members of the level.
     KeyedMap<string, ItemCollection<string>> membersByHierarchy = new KeyedMap<string, ItemCollection<string>>();
     using (ItemEnumerator<LevelMembers> enumerator = levelMembers.GetItemEnumerator())
     {
      while (enumerator.MoveNext())
      {
       LevelMembers members = enumerator.get_Current();
       string hierarchyName = levelHierarchies.v(members.levelName);
       membersByHierarchy.v(hierarchyName, members.memberNames);
      }
     }
     // With no dimension levels at all, COUNT runs over an empty set.
     if (hierarchyLevels.S() == 0)
     {
      builder.Append("{}");
     }
     else
     {
      // n hierarchies give n-1 CROSSJOIN( openers, each placed before every hierarchy but the last
      // and all closed at the end. Example a, b, c gives CROSSJOIN(a,CROSSJOIN(b,c)).
      string[] hierarchyNames = StringHelper.Qw(hierarchyLevels, true);
      int open = 0;
      for (int i = 0; i < hierarchyNames.Length; i++)
      {
       string hierarchyName = hierarchyNames[i];
       if (i > 0)
       {
        builder.Append(",");
       }
       if (i < hierarchyNames.Length - 1)
       {
        open++;
        builder.Append("CROSSJOIN(");
       }
       string levelName = hierarchyLevels.v(hierarchyName);
       if (membersByHierarchy.ContainsKey(hierarchyName))
       {
        // DESCENDANTS({members}, level, SELF) takes the members at the deepest recorded level that
        // lie under the supplied members.
        builder.Append("DESCENDANTS(").Append("{");
        ItemCollection<string> memberNames = membersByHierarchy.v(hierarchyName);
        for (int j = 0; j < memberNames.GetCount(); j++)
        {
         if (j > 0)
         {
          builder.Append(",");
         }
         builder.Append(memberNames.ItemAt(j));
        }
        builder.Append("},").Append(levelName).Append(", SELF)");
       }
       else if (groupedHierarchies.ContainsKey(hierarchyName))
       {
        builder.Append(hierarchyName).Append(".CurrentMember");
       }
       else
       {
        builder.Append(levelName).Append(".AllMembers");
       }
      }
      while (open > 0)
      {
       open--;
       builder.Append(")");
      }
     }
    }
    else if (isCount && reference.Hierarchy.Name == null)
    {
     // A counted column whose hierarchy has no unique name counts over an empty set.
     builder.Append("{}");
    }
    else if (isCount)
    {
     // Counting a dimension column starts from the column's own level. If WHERE restricts the same
     // hierarchy, the two levels are ordered so first has the lower Index. Example: counting
     // months (Index 2) with WHERE on years (Index 1) gives DESCENDANTS({year members}, month
     // level, SELF). Without such a WHERE, the descendants of the current member at the column's
     // level are counted.
     Level first = reference.Hierarchy.Levels.ItemAt(0);
     Level second = null;
     using (ItemEnumerator<Hierarchy> enumerator = criteriaHierarchies.GetItemEnumerator())
     {
      while (enumerator.MoveNext())
      {
       Hierarchy hierarchy = enumerator.get_Current();
       if (hierarchy.Name.Equals(reference.Hierarchy.Name) && hierarchy.Levels.GetCount() > 0)
       {
        second = first;
        first = hierarchy.Levels.ItemAt(0);
        if (first.Index > second.Index)
        {
         Level swap = first;
         first = second;
         second = swap;
        }
        break;
       }
      }
     }
     AppendDescendants(builder, 1, reference.Hierarchy, first, second, levelIndexes, true);
    }
    else
    {
     // Other wrapped aggregates run over the WHERE crossjoin, e.g. SUM(crossjoin, expression).
     builder.Append(groupCrossJoin).Append(",\r\n").Append("    ").Append(reference.Schema);
    }
    builder.Append("\r\n)");
   }
  }
  /// <summary>
  /// Records the deepest level seen per hierarchy in hierarchyLevels. Measures and
  /// EVDEFEN_REFERENCE columns are ignored, and so are hierarchies listed in groupedHierarchies
  /// when that map is given.
  /// </summary>
  private void RegisterGroupLevel(ColumnInfo columnInfo, KeyedMap<string, string> hierarchyLevels, KeyedMap<string, int> levelNumbers, KeyedMap<string, string> levelHierarchies, KeyedMap<string, string> groupedHierarchies)
  {
   if (StringHelper.QN(columnInfo.GetExtraInfo("OLAPType"), "Measure"))
   {
    return;
   }
   string levelName = columnInfo.GetExtraInfo("other:leveluniquename");
   if (levelName.Equals("EVDEFEN_REFERENCE"))
   {
    return;
   }
   string hierarchyName = columnInfo.GetExtraInfo("other:hierarchyuniquename");
   if (groupedHierarchies != null && groupedHierarchies.ContainsKey(hierarchyName))
   {
    return;
   }
   // Example: levels numbered 1 and 3 of one hierarchy leave the level numbered 3 recorded,
   // whichever column comes first.
   int levelNumber = StringHelper.ParseInt(columnInfo.GetExtraInfo("other:levelnumber"), 0);
   levelNumbers.v(levelName, levelNumber);
   levelHierarchies.v(levelName, hierarchyName);
   if (!hierarchyLevels.ContainsKey(hierarchyName) || levelNumbers.v(hierarchyLevels.v(hierarchyName)) < levelNumber)
   {
    hierarchyLevels.v(hierarchyName, levelName);
   }
  }
  /// <summary>
  /// Only plain column expressions in GROUP BY are handled; other expressions there are ignored by
  /// this pass.
  /// </summary>
  private void ProcessGroupBy(KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames)
  {
   for (int i = 0; i < ((SqlQueryStatement) statement).GetGroupBy().Size(); i++)
   {
    SqlExpression expression = ((SqlQueryStatement) statement).GetGroupBy().Get(i);
    if (expression is SqlGeneralColumn)
    {
     ProcessColumn((SqlGeneralColumn) expression, false, null, hierarchies, hierarchyNames, new ItemList2<string>());
    }
   }
  }
  /// <summary>
  /// Walks the select list once. COUNT formulas are reduced to the column they count, and the
  /// wildcard is allowed only inside COUNT. Every formula is then registered as a calculated
  /// member, so formula aliases exist before HAVING and ORDER BY look them up.
  /// </summary>
  private void ProcessColumns(KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, ItemList2<string> measures, ItemList2<CubeReference> calculatedMembers, KeyedMap<string, string> formulaAliases)
  {
   memberKeyReferences = new ItemList2<CubeReference>();
   for (int i = 0; i < statement.GetColumns().Size(); i++)
   {
    SqlColumn column = statement.GetColumns().Get(i);
    bool isFormula = false;
    bool isAggregate = false;
    bool isCount = false;
    SqlFormulaColumn formula = null;
    if (column is SqlFormulaColumn)
    {
     formula = (SqlFormulaColumn) column;
     isFormula = true;
     isAggregate = IsAggregateFormula(formula);
     // GetCountColumn returns null unless COUNT has one argument of a supported shape, and that
     // case is rejected.
     if (isAggregate && StringHelper.QN("COUNT", formula.GetColumnName()))
     {
      isCount = true;
      column = GetCountColumn(formula);
      if (column == null)
      {
       throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "The count formula may only be executed for a specific column name."));
      }
     }
    }
    if (column is SqlWildcardColumn)
    {
     // A plain * in the select list also fails here, since isCount is false for it.
     if (!isCount)
     {
      throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Aggregating on the wildcard column is not supported. Please specify an individual column name."));
     }
     LoadColumnMetadata(column);
    }
    else if (column is SqlGeneralColumn)
    {
     ProcessColumn((SqlGeneralColumn) column, isAggregate, formula, hierarchies, hierarchyNames, measures);
    }
    else
    {
     // Formulas other than COUNT reach this branch and only have the metadata of tables used in
     // their arguments loaded.
     LoadColumnMetadata(column);
    }
    if (isFormula)
    {
     RegisterFormula(formula, column, hierarchies, hierarchyNames, measures, calculatedMembers, formulaAliases);
    }
   }
  }
  /// <summary>
  /// Creates a calculated member for a formula and records its canonical text (name included) in
  /// formulaAliases, so HAVING and ORDER BY can refer to it as [Measures].[alias]. Returns false,
  /// without adding anything, when the column maps to a EVDEFEN_REFERENCE level.
  /// </summary>
  private bool RegisterFormula(SqlFormulaColumn formula, SqlColumn column, KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, ItemList2<string> measures, ItemList2<CubeReference> calculatedMembers, KeyedMap<string, string> formulaAliases)
  {
   SqlTable table = column.GetTable();
   ColumnInfo columnInfo = null;
   if (column is SqlGeneralColumn)
   {
    if (table == null)
    {
     table = statement.GetTable();
    }
    table = statement.GetResolvedTable(table.GetName());
    if (!(column is SqlWildcardColumn))
    {
     // Column names are looked up lower-cased against the cached set of the resolved table.
     columnInfo = tableColumns.v(table.GetName().ToLower()).ColumnByName(column.GetColumnName().ToLower());
    }
   }
   // The expression omits the top-level function name because AppendCalculatedMember adds Name
   // itself when wrapping. Nested COUNTs become their own members and are referenced as
   // Measures.[alias].
   string expression = FormatFormula(formula, false, hierarchies, hierarchyNames, measures, calculatedMembers, formulaAliases);
   CubeReference reference = new CubeReference(formula.GetFullName().ToUpper(), expression, formula.GetAlias());
   if (column is SqlWildcardColumn)
   {
    reference.Table = column.GetTable();
   }
   if (columnInfo != null)
   {
    reference.Hierarchy = new Hierarchy();
    reference.Hierarchy.Name = columnInfo.GetExtraInfo("other:hierarchyuniquename");
    reference.Hierarchy.Caption = columnInfo.GetTableName();
    Level level = new Level();
    level.Index = StringHelper.ParseInt(columnInfo.GetExtraInfo("other:levelnumber"), 0);
    level.Ordinal = StringHelper.ParseInt(columnInfo.GetExtraInfo("other:levelcardinality"), 0);
    level.Name = columnInfo.GetExtraInfo("other:leveluniquename");
    if ("EVDEFEN_REFERENCE".Equals(level.Name))
    {
     return false;
    }
    reference.Hierarchy.Levels.Add(level);
   }
   calculatedMembers.Add(reference);
   // The key includes function names and is built the same way ProcessHaving and ProcessOrderBy
   // build theirs, so the same formula text maps to this alias.
   string key = FormatFormula(formula, true, hierarchies, hierarchyNames, measures, calculatedMembers, formulaAliases);
   formulaAliases.v(key, "[Measures].[" + formula.GetAlias() + "]");
   return true;
  }
  /// <summary>
  /// Recurses through formula arguments and loads the metadata of each referenced column's table if
  /// it is not cached. Other expression kinds are ignored.
  /// </summary>
  private void LoadColumnMetadata(SqlExpression expression)
  {
   if (expression is SqlFormulaColumn)
   {
    foreach (SqlExpression parameter in ((SqlFormulaColumn) expression).GetParameters())
    {
     LoadColumnMetadata(parameter);
    }
   }
   else if (expression is SqlGeneralColumn)
   {
    SqlTable table = ((SqlGeneralColumn) expression).GetTable();
    if (table == null)
    {
     table = statement.GetTable();
    }
    // The table is resolved through its alias here, while the cache key is the resolved table's
    // lower-cased name.
    table = statement.GetResolvedTable(table.GetAlias());
    if (!tableInfos.ContainsKey(table.GetName().ToLower()))
    {
     TableInfo tableInfo = ConnectionHelpers.GetTableInfo(connection, table.GetCatalog(), table.GetSchema(), table.GetName(), true, false);
     ColumnCollection columns = ConnectionHelpers.CreateColumnSet(connection, table.GetCatalog(), table.GetSchema(), table.GetName());
     tableInfos.v(table.GetName().ToLower(), tableInfo);
     tableColumns.v(table.GetName().ToLower(), columns);
    }
   }
  }
  /// <summary>
  /// Records one column. Dimension columns add their hierarchy to axis 1 and register their level
  /// as loaded, unless the column is aggregated. Measure columns go to axis 0, or to
  /// memberKeyReferences when ExposeMemberKeys applies. Columns on the EVDEFEN_REFERENCE level are
  /// skipped.
  /// </summary>
  private void ProcessColumn(SqlGeneralColumn column, bool isAggregate, SqlFormulaColumn formula, KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, ItemList2<string> measures)
  {
   SqlTable table = column.GetTable();
   ColumnCollection columns = null;
   if (table == null)
   {
    table = statement.GetTable();
   }
   table = statement.GetResolvedTable(table.GetAlias());
   if (tableInfos.ContainsKey(table.GetName().ToLower()))
   {
    columns = tableColumns.v(table.GetName().ToLower());
   }
   else
   {
    // On a cache miss the table is resolved again by name before its metadata is fetched and
    // stored.
    table = statement.GetResolvedTable(table.GetName());
    TableInfo tableInfo = ConnectionHelpers.GetTableInfo(connection, table.GetCatalog(), table.GetSchema(), table.GetName(), true, false);
    columns = ConnectionHelpers.CreateColumnSet(connection, tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), tableInfo.GetTableName());
    tableInfos.v(table.GetName().ToLower(), tableInfo);
    tableColumns.v(table.GetName().ToLower(), columns);
   }
   ColumnInfo columnInfo = columns.ColumnByName(column.GetColumnName());
   if ("EVDEFEN_REFERENCE".Equals(columnInfo.GetExtraInfo("other:leveluniquename")))
   {
    return;
   }
   if (!StringHelper.QN(columnInfo.GetExtraInfo("OLAPType"), "Measure"))
   {
    string hierarchyName = columnInfo.GetExtraInfo("other:hierarchyuniquename");
    // The first branch covers a hierarchy seen for the first time. The second covers one already
    // registered elsewhere, for instance by criteria, that is not yet listed for the axis. An
    // aggregated column's hierarchy is never put on the axis.
    if (!hierarchies.ContainsKey(hierarchyName) && !isAggregate)
    {
     hierarchyNames.Add(hierarchyName);
    }
    else if (!isAggregate && !hierarchyNames.Contains(hierarchyName))
    {
     hierarchyNames.Add(hierarchyName);
    }
    if (!isAggregate)
    {
     RegisterLevel(columnInfo, hierarchies, true, columnInfo.GetExtraInfo("other:hierarchyuniquename"), false);
    }
   }
   else if (formula == null && measures != null)
   {
    if (StringHelper.Qc(connection.GetConnectionProperty("ExposeMemberKeys"), false) && columnInfo.GetExtraInfo("other:keyproperty") != null)
    {
     memberKeyReferences.Add(new CubeReference(columnInfo.GetColumnName(), columnInfo.GetExtraInfo("other:keyproperty"), column.GetAlias()));
     RegisterLevel(columnInfo, hierarchies, true, columnInfo.GetExtraInfo("other:hierarchyuniquename"), false);
     if (!hierarchyNames.Contains(columnInfo.GetExtraInfo("other:hierarchyuniquename")))
     {
      hierarchyNames.Add(columnInfo.GetExtraInfo("other:hierarchyuniquename"));
     }
    }
    else
    {
     measures.Add("[Measures].[" + columnInfo.GetColumnName() + "]");
    }
   }
  }
  /// <summary>
  /// Collects every table in FROM and its join chain through a work stack. Nested-join wrapper
  /// tables are not returned themselves, but the tables they contain are.
  /// </summary>
  private ItemCollection<SqlTable> GetTables()
  {
   ItemCollection<SqlTable> tables = new ItemCollection<SqlTable>();
   NodeStack<SqlTable> pending = new NodeStack<SqlTable>();
   pending.m(statement.GetTable());
   while (pending.c() > 0)
   {
    SqlTable table = pending.e();
    if (!table.IsNestedJoinTable())
    {
     tables.Add(table);
    }
    if (table.HasJoin())
    {
     pending.m(table.GetJoin().GetTable());
    }
    if (table.IsNestedJoinTable())
    {
     pending.m(table.GetNestedJoin());
    }
   }
   return tables;
  }
  /// <summary>
  /// Ensures tableInfos and tableColumns hold every table of the statement, skipping tables already
  /// cached.
  /// </summary>
  private void LoadAllTableMetadata()
  {
   ItemCollection<SqlTable> tables = GetTables();
   using (ItemEnumerator<SqlTable> enumerator = tables.GetItemEnumerator())
   {
    while (enumerator.MoveNext())
    {
     SqlTable table = enumerator.get_Current();
     if (!tableInfos.ContainsKey(table.GetName().ToLower()))
     {
      SqlTable resolved = statement.GetResolvedTable(table.GetName());
      TableInfo tableInfo = ConnectionHelpers.GetTableInfo(connection, resolved.GetCatalog(), resolved.GetSchema(), resolved.GetName(), true, false);
      ColumnCollection columns = ConnectionHelpers.CreateColumnSet(connection, resolved.GetCatalog(), resolved.GetSchema(), resolved.GetName());
      tableInfos.v(resolved.GetName().ToLower(), tableInfo);
      tableColumns.v(resolved.GetName().ToLower(), columns);
     }
    }
   }
  }
  /// <summary>
  /// Writes a level's supplied members, or LEVEL.ALLMEMBERS when the level has no list. With braces
  /// set, two or more members are enclosed in { }, while a single member is written bare.
  /// </summary>
  private void AppendLevel(string levelName, KeyedMap<string, int> levelIndexes, int depth, SqlTextBuilder builder, bool braces)
  {
   if (levelIndexes.ContainsKey(levelName))
   {
    ItemCollection<string> memberNames = levelMembers.ItemAt(levelIndexes.v(levelName)).memberNames;
    if (braces && memberNames.GetCount() > 1)
    {
     Indent(builder, depth++);
     builder.Append("{\r\n");
    }
    for (int i = 0; i < memberNames.GetCount(); i++)
    {
     Indent(builder, depth);
     builder.Append(memberNames.ItemAt(i)).Append(i + 1 < memberNames.GetCount() ? ",\r\n" : "");
    }
    if (braces && memberNames.GetCount() > 1)
    {
     builder.Append("\r\n");
     Indent(builder, depth = depth - 1);
     builder.Append("}");
    }
   }
   else
   {
    Indent(builder, depth);
    builder.Append(levelName).Append(".ALLMEMBERS");
   }
  }
  /// <summary>
  /// Tracks levels per hierarchy. With asList set, levels are appended to Levels. Otherwise Parent
  /// holds the shallowest level and Child the deepest. Example: registering levels 2, 1, 3 gives
  /// Parent 2, then Parent 1 with Child 2, then Child 3. IsLoaded and Caption are set only when the
  /// hierarchy is first created, so later calls do not change them.
  /// </summary>
  private void RegisterLevel(ColumnInfo columnInfo, KeyedMap<string, Hierarchy> hierarchies, bool isLoaded, string hierarchyName, bool asList)
  {
   Hierarchy hierarchy = null;
   if (hierarchies.ContainsKey(hierarchyName))
   {
    hierarchy = hierarchies.v(hierarchyName);
   }
   else
   {
    hierarchy = new Hierarchy();
    hierarchy.Name = hierarchyName;
    hierarchy.IsLoaded = isLoaded;
    hierarchy.Caption = columnInfo.GetTableName();
    hierarchies.v(hierarchyName, hierarchy);
   }
   int levelNumber = StringHelper.fk(columnInfo.GetExtraInfo("other:levelnumber"));
   int cardinality = StringHelper.fk(columnInfo.GetExtraInfo("other:levelcardinality"));
   if (asList)
   {
    Level level = new Level();
    level.Index = levelNumber;
    level.Ordinal = cardinality;
    level.Name = columnInfo.GetExtraInfo("other:leveluniquename");
    hierarchy.Levels.Add(level);
   }
   else if (hierarchy.Parent == null)
   {
    hierarchy.Parent = new Level();
    hierarchy.Parent.Index = levelNumber;
    hierarchy.Parent.Ordinal = cardinality;
    hierarchy.Parent.Name = columnInfo.GetExtraInfo("other:leveluniquename");
   }
   else if (levelNumber < hierarchy.Parent.Index)
   {
    // When a shallower level arrives, the old Parent moves down to Child if no Child exists yet,
    // and the new level becomes Parent.
    if (hierarchy.Child == null)
    {
     hierarchy.Child = new Level();
     hierarchy.Child.Index = hierarchy.Parent.Index;
     hierarchy.Child.Ordinal = hierarchy.Parent.Ordinal;
     hierarchy.Child.Name = hierarchy.Parent.Name;
    }
    hierarchy.Parent.Index = levelNumber;
    hierarchy.Parent.Ordinal = cardinality;
    hierarchy.Parent.Name = columnInfo.GetExtraInfo("other:leveluniquename");
   }
   else if (levelNumber > hierarchy.Parent.Index && (hierarchy.Child == null || hierarchy.Child.Index < levelNumber))
   {
    if (hierarchy.Child == null)
    {
     hierarchy.Child = new Level();
    }
    hierarchy.Child.Index = levelNumber;
    hierarchy.Child.Ordinal = cardinality;
    hierarchy.Child.Name = columnInfo.GetExtraInfo("other:leveluniquename");
   }
  }
  /// <summary>
  /// Builds a left-nested crossjoin: all n-1 CROSSJOIN( openers come first, then the sets, each set
  /// after the first closing one opener. Example: a, b, c gives CROSSJOIN(CROSSJOIN(a, b), c).
  /// Indents are computed so each ")" lines up with its opener; one name gives a bare set.
  /// </summary>
  private void AppendCrossJoin(SqlTextBuilder builder, string[] hierarchyNames, int depth, KeyedMap<string, Hierarchy> hierarchies, KeyedMap<string, int> levelIndexes)
  {
   for (int i = 0; i < hierarchyNames.Length - 1; i++)
   {
    Indent(builder, i + 1 + depth);
    builder.Append("CROSSJOIN(\r\n");
   }
   int indent = 0;
   for (int i = 0; i < hierarchyNames.Length; i++)
   {
    if (i > 0)
    {
     indent = hierarchyNames.Length - i + depth + 1;
    }
    else
    {
     indent = hierarchyNames.Length - i + depth;
    }
    AppendHierarchySet(hierarchies.v(hierarchyNames[i]), builder, indent, levelIndexes);
    if (i == 0 && hierarchyNames.Length > 1)
    {
     builder.Append(",\r\n");
    }
    else if (hierarchyNames.Length > 1)
    {
     builder.Append("\r\n");
     Indent(builder, indent = indent - 1);
     builder.Append(")").Append(i + 1 < hierarchyNames.Length ? ",\r\n" : "");
    }
   }
  }
  /// <summary>
  /// Same layout as AppendCrossJoin, taking Hierarchy objects directly instead of names to look up.
  /// </summary>
  private void AppendHierarchyCrossJoin(SqlTextBuilder builder, ItemCollection<Hierarchy> hierarchies, int depth, KeyedMap<string, int> levelIndexes)
  {
   for (int i = 0; i < hierarchies.GetCount() - 1; i++)
   {
    Indent(builder, i + 1 + depth);
    builder.Append("CROSSJOIN(\r\n");
   }
   int indent = 0;
   for (int i = 0; i < hierarchies.GetCount(); i++)
   {
    if (i > 0)
    {
     indent = hierarchies.GetCount() - i + depth + 1;
    }
    else
    {
     indent = hierarchies.GetCount() - i + depth;
    }
    Hierarchy hierarchy = hierarchies.ItemAt(i);
    AppendHierarchySet(hierarchy, builder, indent, levelIndexes);
    if (i == 0 && hierarchies.GetCount() > 1)
    {
     builder.Append(",\r\n");
    }
    else if (hierarchies.GetCount() > 1)
    {
     builder.Append("\r\n");
     Indent(builder, indent = indent - 1);
     builder.Append(")").Append(i + 1 < hierarchies.GetCount() ? ",\r\n" : "");
    }
   }
  }
  /// <summary>
  /// Writes "SELECT { m1, m2 }" with each measure on its own line; the caller then adds ON 0 and
  /// possibly HAVING.
  /// </summary>
  private void AppendSelectAxis(ItemList2<string> measures, SqlTextBuilder builder)
  {
   SqlTextBuilder list = new SqlTextBuilder();
   foreach (string measure in measures)
   {
    list.Append(list.P() > 0 ? ",\r\n" : "").Append("        ").Append(measure);
   }
   builder.Append("SELECT\r\n").Append("    {\r\n").Append(list).Append("\r\n    }");
  }
  /// <summary>
  /// Picks the set text for one hierarchy. Explicit Levels from criteria give a braced list of each
  /// level's members or ALLMEMBERS. A Parent without Child gives that level. Parent with a Child
  /// lacking members gives DESCENDANTS down to LEAVES. A Child with members gives exactly those
  /// members.
  /// </summary>
  private void AppendHierarchySet(Hierarchy hierarchy, SqlTextBuilder builder, int depth, KeyedMap<string, int> levelIndexes)
  {
   if (hierarchy.Levels.GetCount() > 0)
   {
    Indent(builder, depth++);
    builder.Append("{\r\n");
    for (int i = 0; i < hierarchy.Levels.GetCount(); i++)
    {
     if (i > 0)
     {
      builder.Append(",\r\n");
     }
     AppendLevel(hierarchy.Levels.ItemAt(i).Name, levelIndexes, depth, builder, false);
    }
    builder.Append("\r\n");
    Indent(builder, depth = depth - 1);
    builder.Append("}");
   }
   else if (hierarchy.Child == null)
   {
    AppendLevel(hierarchy.Parent.Name, levelIndexes, depth, builder, true);
   }
   else if (!levelIndexes.ContainsKey(hierarchy.Child.Name))
   {
    AppendDescendants(builder, depth, hierarchy, hierarchy.Parent, hierarchy.Child, levelIndexes, false);
   }
   else
   {
    LevelMembers members = levelMembers.ItemAt(levelIndexes.v(hierarchy.Child.Name));
    if (members.memberNames.GetCount() > 1)
    {
     Indent(builder, depth++);
     builder.Append("{\r\n");
    }
    for (int i = 0; i < members.memberNames.GetCount(); i++)
    {
     Indent(builder, depth);
     builder.Append(members.memberNames.ItemAt(i)).Append(i + 1 < members.memberNames.GetCount() ? ",\r\n" : "");
    }
    if (members.memberNames.GetCount() > 1)
    {
     builder.Append("\r\n");
     Indent(builder, depth = depth - 1);
     builder.Append("}");
    }
   }
  }
  /// <summary>
  /// Writes ADDCALCULATEDMEMBERS(DESCENDANTS({start}, target, SELF or LEAVES)). With second set,
  /// start is first's members or first.ALLMEMBERS and target is second. Without it, start is the
  /// hierarchy's current member and target is first. The count path passes self true and
  /// AppendHierarchySet passes false.
  /// </summary>
  private void AppendDescendants(SqlTextBuilder builder, int depth, Hierarchy hierarchy, Level first, Level second, KeyedMap<string, int> levelIndexes, bool self)
  {
   Indent(builder, depth++);
   builder.Append("ADDCALCULATEDMEMBERS(\r\n");
   Indent(builder, depth++);
   builder.Append("DESCENDANTS( \r\n");
   Indent(builder, depth++);
   builder.Append("{\r\n");
   if (second != null)
   {
    AppendLevel(first.Name, levelIndexes, depth, builder, false);
   }
   else
   {
    Indent(builder, depth);
    builder.Append(hierarchy.Name).Append(".CurrentMember");
   }
   builder.Append("\r\n");
   Indent(builder, depth = depth - 1);
   builder.Append("},\r\n");
   Indent(builder, depth);
   builder.Append(second != null ? second.Name : first.Name).Append(",\r\n");
   Indent(builder, depth--);
   if (self)
   {
    builder.Append("SELF\r\n");
   }
   else
   {
    builder.Append("LEAVES\r\n");
   }
   Indent(builder, depth--);
   builder.Append(")\r\n");
   Indent(builder, depth);
   builder.Append(")");
  }
  /// <summary>
  /// Four spaces per level; zero or a negative depth writes nothing.
  /// </summary>
  private void Indent(SqlTextBuilder builder, int depth)
  {
   for (int i = 0; i < depth; i++)
   {
    builder.Append("    ");
   }
  }
  /// <summary>
  /// Runs the column and criteria passes with collectAllLevels on. This fills the metadata caches
  /// and PostFilterExpressions without writing MDX or touching mdx and hasNoRows. Members come from
  /// the argument rather than the constructor list, and the calculated members, aliases and HAVING
  /// text it builds are discarded.
  /// </summary>
  public void PrepareMetadata(ItemCollection<LevelMembers> members)
  {
   PostFilterExpressions.Clear();
   ItemList2<string> hierarchyNames = new ItemList2<string>();
   ItemList2<string> measures = new ItemList2<string>();
   tableInfos = new KeyedMap<string, TableInfo>();
   tableColumns = new KeyedMap<string, ColumnCollection>();
   KeyedMap<string, Hierarchy> hierarchies = new KeyedMap<string, Hierarchy>();
   ProcessColumns(hierarchies, hierarchyNames, measures, new ItemList2<CubeReference>(), new KeyedMap<string, string>());
   KeyedMap<string, LevelMembers> membersByLevel = new KeyedMap<string, LevelMembers>();
   PostFilterExpressions.Clear();
   using (ItemEnumerator<LevelMembers> enumerator = members.GetItemEnumerator())
   {
    while (enumerator.MoveNext())
    {
     LevelMembers levelMember = enumerator.get_Current();
     membersByLevel.v(levelMember.levelName, levelMember);
    }
   }
   LoadAllTableMetadata();
   collectAllLevels = true;
   AnalyzeCriteria((SqlExpression) statement.GetCriteria(), hierarchies, membersByLevel, new SqlTextBuilder());
  }
  /// <summary>
  /// Walks AND/OR nodes recursively. Each formula-versus-literal comparison found is appended
  /// through AppendHavingCondition, and other comparison shapes are ignored. Example: "10 &lt;
  /// SUM(x)" has the formula on the right, so reversed flips the operator and the term is written
  /// as "alias &gt; 10".
  /// </summary>
  private void ProcessHaving(SqlExpression expression, SqlTextBuilder having, KeyedMap<string, string> formulaAliases, KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, ItemList2<string> measures, ItemList2<CubeReference> calculatedMembers)
  {
   if (expression is SqlCondition)
   {
    SqlCondition condition = (SqlCondition) expression;
    ProcessHaving(condition.GetLeft(), having, formulaAliases, hierarchies, hierarchyNames, measures, calculatedMembers);
    ProcessHaving(condition.GetRight(), having, formulaAliases, hierarchies, hierarchyNames, measures, calculatedMembers);
   }
   else if (expression is SqlCriteria)
   {
    SqlCriteria criteria = (SqlCriteria) expression;
    bool reversed = false;
    SqlFormulaColumn formula = null;
    SqlValueExpression value = null;
    if (criteria.GetLeft() is SqlFormulaColumn && criteria.GetRight() is SqlValueExpression)
    {
     formula = (SqlFormulaColumn) criteria.GetLeft();
     value = (SqlValueExpression) criteria.GetRight();
    }
    else if (criteria.GetRight() is SqlFormulaColumn && criteria.GetLeft() is SqlValueExpression)
    {
     formula = (SqlFormulaColumn) criteria.GetRight();
     value = (SqlValueExpression) criteria.GetLeft();
     reversed = true;
    }
    if (formula != null)
    {
     // The key is built as in RegisterFormula. When no alias is found for it,
     // AppendHavingCondition writes the key text itself.
     string key = FormatFormula(formula, true, hierarchies, hierarchyNames, measures, calculatedMembers, formulaAliases);
     string alias = formulaAliases.v(key);
     string comparison = GetComparisonOperator(criteria, reversed);
     AppendHavingCondition(having, alias, comparison, value.Evaluate().GetValueAsString(""), key);
    }
   }
  }
  /// <summary>
  /// Uses the shared metadata caches and starts at the top level, so nested is false.
  /// </summary>
  private string FormatFormula(SqlFormulaColumn formula, bool includeName, KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, ItemList2<string> measures, ItemList2<CubeReference> calculatedMembers, KeyedMap<string, string> formulaAliases)
  {
   SqlTextBuilder builder = new SqlTextBuilder();
   AppendFormula(formula, builder, includeName, tableColumns, hierarchies, hierarchyNames, tableInfos, false, measures, calculatedMembers, formulaAliases);
   return builder.ToString();
  }
  /// <summary>
  /// Renders a formula as text. With includeName off, a nested COUNT becomes its own calculated
  /// member and is referenced as Measures.[alias]. CASE goes to AppendExpression. Anything else is
  /// written as NAME(arg, arg) when includeName is on, or as a bare (arg, arg) otherwise. Column
  /// arguments become level unique names, or key properties under ExposeMemberKeys.
  /// </summary>
  private void AppendFormula(SqlFormulaColumn formula, SqlTextBuilder builder, bool includeName, KeyedMap<string, ColumnCollection> columnsByTable, KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, KeyedMap<string, TableInfo> infos, bool nested, ItemList2<string> measures, ItemList2<CubeReference> calculatedMembers, KeyedMap<string, string> formulaAliases)
  {
   if (!includeName && nested && StringHelper.QN("COUNT", formula.GetColumnName()))
   {
    SqlGeneralColumn countColumn = GetCountColumn(formula);
    if (countColumn == null)
    {
     throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "The count formula may only be executed for a specific column name."));
    }
    if (!(countColumn is SqlWildcardColumn))
    {
     ProcessColumn(countColumn, true, formula, hierarchies, hierarchyNames, measures);
    }
    builder.Append("Measures.[").Append(formula.GetAlias()).Append("]");
    RegisterFormula(formula, countColumn, hierarchies, hierarchyNames, measures, calculatedMembers, formulaAliases);
   }
   else if (StringHelper.QY("CASE", formula.GetColumnName()))
   {
    AppendExpression(columnsByTable, formula, builder, statement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
   }
   else
   {
    string separator = ", ";
    int index = 0;
    // EXPR takes its first argument as the separator between the remaining ones. Example:
    // EXPR('+', a, b) gives "(a+b)", with a and b replaced by their level unique names.
    if (StringHelper.QN("EXPR", formula.GetColumnName()))
    {
     separator = ((SqlValueExpression) formula.GetParameters().Get(0)).Evaluate().GetValueAsString("");
     index = 1;
    }
    else if (includeName)
    {
     builder.Append(formula.GetColumnName().ToUpper());
    }
    builder.Append("(");
    bool first = true;
    for (; index < formula.GetParameters().Size(); index++)
    {
     SqlExpression parameter = formula.GetParameters().Get(index);
     if (!first)
     {
      builder.Append(separator);
     }
     if (parameter is SqlFormulaColumn)
     {
      AppendFormula((SqlFormulaColumn) parameter, builder, includeName, columnsByTable, hierarchies, hierarchyNames, infos, true, measures, calculatedMembers, formulaAliases);
     }
     else if (!(parameter is SqlWildcardColumn))
     {
      if (parameter is SqlGeneralColumn)
      {
       // Columns without a table qualifier belong to the statement's main table.
       string tableName = statement.GetTableName();
       SqlGeneralColumn column = (SqlGeneralColumn) parameter;
       LoadColumnMetadata(column);
       SqlTable table = column.GetTable();
       if (table != null)
       {
        tableName = statement.GetResolvedTableName(table.GetName());
       }
       ColumnInfo columnInfo = columnsByTable.v(tableName.ToLower()).ColumnByName(column.GetColumnName().ToLower());
       if (StringHelper.Qc(connection.GetConnectionProperty("ExposeMemberKeys"), false) && columnInfo.GetExtraInfo("other:keyproperty") != null)
       {
        builder.Append(columnInfo.GetExtraInfo("other:keyproperty"));
        RegisterLevel(columnInfo, hierarchies, true, columnInfo.GetExtraInfo("other:hierarchyuniquename"), false);
        if (!hierarchyNames.Contains(columnInfo.GetExtraInfo("other:hierarchyuniquename")))
        {
         hierarchyNames.Add(columnInfo.GetExtraInfo("other:hierarchyuniquename"));
        }
       }
       else
       {
        builder.Append(columnInfo.GetExtraInfo("other:leveluniquename"));
       }
      }
      else if (parameter is SqlValueExpression)
      {
       builder.Append(((SqlValueExpression) formula.GetParameters().Get(index)).Evaluate().GetValueAsString(""));
      }
     }
     // Wildcard arguments write nothing, but they still count as an argument for separator
     // placement.
     first = false;
    }
    builder.Append(")");
   }
  }
  /// <summary>
  /// Translates a CASE body into MDX expression text, registering every column it meets as an axis
  /// hierarchy so its current member can be read. A null expression, such as a CASE without an
  /// operand, writes nothing.
  /// </summary>
  private void AppendExpression(KeyedMap<string, ColumnCollection> columnsByTable, SqlExpression expression, SqlTextBuilder builder, SqlStatement sqlStatement, KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, KeyedMap<string, TableInfo> infos, ItemList2<string> measures, ItemList2<CubeReference> calculatedMembers, KeyedMap<string, string> formulaAliases)
  {
   if (expression == null)
   {
    return;
   }
   if (expression is SqlFormulaColumn)
   {
    SqlFormulaColumn formula = (SqlFormulaColumn) expression;
    if (StringHelper.QN("CASE", formula.GetColumnName()))
    {
     builder.Append("\r\n  CASE");
     AppendExpression(columnsByTable, formula.GetParameters().Get(0), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
     // Arguments are operand, WHEN/THEN pairs, then an optional ELSE, and i advances twice per
     // pair. Example: six arguments give WHEN 1 THEN 2 and WHEN 3 THEN 4; the even count then adds
     // ELSE 5. Five arguments stop after the pairs.
     for (int i = 1; i < formula.GetParameters().Size() - 1; i++)
     {
      builder.Append("\r\n  WHEN ");
      AppendExpression(columnsByTable, formula.GetParameters().Get(i++), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
      builder.Append("THEN");
      AppendExpression(columnsByTable, formula.GetParameters().Get(i), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
     }
     if (formula.GetParameters().Size() % 2 == 0)
     {
      builder.Append("\r\n  ELSE ");
      AppendExpression(columnsByTable, formula.GetParameters().Get(formula.GetParameters().Size() - 1), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
     }
     builder.Append("\r\nEND ");
    }
    else if (StringHelper.QN("EXPR", formula.GetColumnName()))
    {
     AppendFormula(formula, builder, false, columnsByTable, hierarchies, hierarchyNames, infos, false, measures, calculatedMembers, formulaAliases);
    }
   }
   else if (expression is SqlGeneralColumn)
   {
    SqlGeneralColumn column = (SqlGeneralColumn) expression;
    LoadColumnMetadata(column);
    // A null measures list means a measure column here adds nothing to axis 0, while a dimension
    // column's hierarchy joins axis 1.
    ProcessColumn(column, false, null, hierarchies, hierarchyNames, null);
    SqlTable table = sqlStatement.GetTable();
    if (column.GetTable() != null)
    {
     table = sqlStatement.GetResolvedTable(column.GetTable().GetName());
    }
    ColumnInfo columnInfo = columnsByTable.v(table.GetName().ToLower()).ColumnByName(column.GetColumnName());
    string hierarchyName = columnInfo.GetExtraInfo("other:hierarchyuniquename");
    // Dimension columns compare by the current member's caption; columns without a hierarchy name
    // use their level unique name.
    if (!StringHelper.IsNullOrEmpty(hierarchyName))
    {
     builder.Append(" ").Append(hierarchyName).Append(".CurrentMember.MEMBER_CAPTION ");
    }
    else
    {
     builder.Append(" ").Append(columnInfo.GetExtraInfo("other:leveluniquename")).Append(" ");
    }
    if (StringHelper.Qc(connection.GetConnectionProperty("ExposeMemberKeys"), false) && columnInfo.GetExtraInfo("other:keyproperty") != null)
    {
     RegisterLevel(columnInfo, hierarchies, true, columnInfo.GetExtraInfo("other:hierarchyuniquename"), false);
     if (!hierarchyNames.Contains(columnInfo.GetExtraInfo("other:hierarchyuniquename")))
     {
      hierarchyNames.Add(columnInfo.GetExtraInfo("other:hierarchyuniquename"));
     }
    }
   }
   else if (expression is SqlValueExpression)
   {
    SqlValueExpression value = (SqlValueExpression) expression;
    bool quoted = false;
    // Values of parameter data type 16 are written as single-quoted literals with embedded quotes
    // doubled, e.g. O'Neil becomes 'O''Neil'.
    if (value.GetParameterDataType() == 16)
    {
     quoted = true;
    }
    string text = value.Evaluate().GetValueAsString("");
    if (quoted && text != null)
    {
     text = text.Replace("'", "''");
    }
    builder.Append(" ").Append(quoted ? "'" : "").Append(text).Append(quoted ? "'" : "").Append(" ");
   }
   else if (expression is SqlConditionNot)
   {
    SqlConditionNot not = (SqlConditionNot) expression;
    builder.Append(" NOT ");
    AppendExpression(columnsByTable, not.GetCondition(), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
   }
   else if (expression is SqlCondition)
   {
    SqlCondition condition = (SqlCondition) expression;
    AppendExpression(columnsByTable, condition.GetLeft(), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
    builder.Append(" " + StringHelper.fc(condition.GetLogicOp().ToString()) + " ");
    AppendExpression(columnsByTable, condition.GetRight(), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
   }
   else if (expression is SqlCriteria)
   {
    SqlCriteria criteria = (SqlCriteria) expression;
    // These comparison kinds have no MDX form in a calculated expression and are rejected.
    if (criteria.GetOperator() == ComparisonType.LIKE || criteria.GetOperator() == ComparisonType.CUSTOM || criteria.GetOperator() == ComparisonType.CONTAINS || criteria.GetOperator() == ComparisonType.FALSE)
    {
     throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Comparison type used with a calculated column is not available in Analysis Services."));
    }
    string comparison = GetComparisonOperator(criteria, false);
    // IN becomes a chain of equalities, e.g. "(x = 1 OR x = 2)", and NOT IN puts NOT before the
    // parentheses.
    if (criteria.GetRight() is SqlExpressionList)
    {
     if (criteria.GetOperator() == ComparisonType.NOT_IN)
     {
      builder.Append("NOT ");
     }
     builder.Append("(");
     comparison = "=";
     SqlExpressionList list = (SqlExpressionList) criteria.GetRight();
     bool first = true;
     foreach (SqlExpression item in list.GetExprList())
     {
      if (!first)
      {
       builder.Append("\r\n    OR");
      }
      first = false;
      AppendExpression(columnsByTable, criteria.GetLeft(), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
      builder.Append(comparison);
      AppendExpression(columnsByTable, item, builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
     }
     builder.Append(")");
    }
    else
    {
     bool isNullCheck = false;
     // Comparing with a null literal becomes isempty(x), and IS NOT turns it into NOT isempty(x).
     if (criteria.GetRight() is SqlValueExpression && ((SqlValueExpression) criteria.GetRight()).GetParameterValue() == null)
     {
      isNullCheck = true;
      if (criteria.GetOperator() == ComparisonType.IS_NOT)
      {
       comparison = "NOT ";
      }
      else if (criteria.GetOperator() == ComparisonType.IS)
      {
       comparison = "";
      }
     }
     if (isNullCheck)
     {
      builder.Append(comparison);
      builder.Append("isempty(");
      AppendExpression(columnsByTable, criteria.GetLeft(), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
      builder.Append(") ");
     }
     else
     {
      AppendExpression(columnsByTable, criteria.GetLeft(), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
      builder.Append(comparison);
      AppendExpression(columnsByTable, criteria.GetRight(), builder, sqlStatement, hierarchies, hierarchyNames, infos, measures, calculatedMembers, formulaAliases);
     }
    }
   }
  }
  /// <summary>
  /// Maps the SQL operator to MDX text. With reversed set (value left, column right) the direction
  /// flips, so "5 &lt; x" yields "&gt;". NOT_EQUAL gives "&lt;&gt;", and every other operator,
  /// including EQUAL and IN, gives "=".
  /// </summary>
  private string GetComparisonOperator(SqlCriteria criteria, bool reversed)
  {
   string result = "=";
   ComparisonType op = criteria.GetOperator();
   if ((op == ComparisonType.BIGGER && !reversed) || (op == ComparisonType.SMALLER && reversed))
   {
    result = ">";
   }
   else if ((op == ComparisonType.BIGGER_EQUAL && !reversed) || (op == ComparisonType.SMALLER_EQUAL && reversed))
   {
    result = ">=";
   }
   else if ((op == ComparisonType.SMALLER && !reversed) || (op == ComparisonType.BIGGER && reversed))
   {
    result = "<";
   }
   else if ((op == ComparisonType.SMALLER_EQUAL && !reversed) || (op == ComparisonType.BIGGER_EQUAL && reversed))
   {
    result = "<=";
   }
   else if (op == ComparisonType.NOT_EQUAL)
   {
    result = "<>";
   }
   return result;
  }
  /// <summary>
  /// The first call writes an indented HAVING keyword, and later calls start a new indented AND
  /// line. The alias is used when present; otherwise the raw expression text is written.
  /// </summary>
  private void AppendHavingCondition(SqlTextBuilder having, string alias, string comparison, string value, string expression)
  {
   if (having.P() == 0)
   {
    Indent(having, 1);
    having.Append("HAVING ");
   }
   else
   {
    having.Append("\r\n");
    Indent(having, 1);
    having.Append("AND ");
   }
   if (StringHelper.IsNullOrEmpty(alias))
   {
    having.Append(expression).Append(" ").Append(comparison).Append(" ").Append(value);
   }
   else
   {
    having.Append(alias).Append(" ").Append(comparison).Append(" ").Append(value);
   }
  }
  /// <summary>
  /// Builds one Measure per ORDER BY item. A formula is keyed by its alias. A measure column uses
  /// its level unique name. A dimension column records its level number and registered hierarchy.
  /// Sort order 0 becomes BASC and any other value BDESC.
  /// </summary>
  private void ProcessOrderBy(ItemList2<Measure> orderings, SqlCollection<SqlOrderSpec> orderBy, KeyedMap<string, string> formulaAliases, KeyedMap<string, Hierarchy> hierarchies, ItemList2<string> hierarchyNames, ItemList2<string> measures, ItemList2<CubeReference> calculatedMembers)
  {
   if (orderBy == null)
   {
    return;
   }
   for (int i = 0; i < orderBy.Size(); i++)
   {
    SqlOrderSpec spec = orderBy.Get(i);
    Measure ordering = new Measure();
    if (spec.GetExpr() is SqlFormulaColumn)
    {
     string key = FormatFormula((SqlFormulaColumn) spec.GetExpr(), true, hierarchies, hierarchyNames, measures, calculatedMembers, formulaAliases);
     ordering.Name = formulaAliases.v(key);
    }
    else if (spec.GetExpr() is SqlGeneralColumn)
    {
     SqlGeneralColumn column = (SqlGeneralColumn) spec.GetExpr();
     string tableName = statement.GetTableName();
     if (column.GetTable() != null)
     {
      tableName = statement.GetResolvedTableName(column.GetTableName());
     }
     ColumnInfo columnInfo = tableColumns.v(tableName.ToLower()).ColumnByName(column.GetColumnName());
     if (StringHelper.QN(columnInfo.GetExtraInfo("OLAPType"), "Measure"))
     {
      ordering.Name = columnInfo.GetExtraInfo("other:leveluniquename");
      // Under ExposeMemberKeys the ordered column's hierarchy is also registered and listed, so it
      // reaches axis 1.
      if (StringHelper.Qc(connection.GetConnectionProperty("ExposeMemberKeys"), false) && columnInfo.GetExtraInfo("other:keyproperty") != null)
      {
       RegisterLevel(columnInfo, hierarchies, true, columnInfo.GetExtraInfo("other:hierarchyuniquename"), false);
       if (!hierarchyNames.Contains(columnInfo.GetExtraInfo("other:hierarchyuniquename")))
       {
        hierarchyNames.Add(columnInfo.GetExtraInfo("other:hierarchyuniquename"));
       }
      }
     }
     else
     {
      ordering.Position = StringHelper.ParseInt(columnInfo.GetExtraInfo("other:levelnumber"), 0);
      // BuildMdx reads this Hierarchy's Parent and Child to count the .Parent steps up to
      // Position.
      ordering.Hierarchy = hierarchies.v(columnInfo.GetExtraInfo("other:hierarchyuniquename"));
     }
    }
    ordering.UniqueName = (int) spec.GetOrder() == 0 ? "BASC" : "BDESC";
    orderings.u(0, ordering);
   }
  }
  /// <summary>
  /// Converts a WHERE tree into hierarchies whose Levels hold the constrained levels. An empty
  /// result means the node was sent to PostFilterExpressions, and a result starting with
  /// invalidHierarchy stops BuildMdx. Leaves are column-versus-literal comparisons. AND merges its
  /// children's hierarchies; OR keeps only unions on one hierarchy and defers other ORs whole.
  /// </summary>
  private ItemCollection<Hierarchy> AnalyzeCriteria(SqlExpression expression, KeyedMap<string, Hierarchy> hierarchies, KeyedMap<string, LevelMembers> membersByLevel, SqlTextBuilder having)
  {
   ItemCollection<Hierarchy> result = new ItemCollection<Hierarchy>();
   if (expression is SqlCondition)
   {
    SqlCondition condition = (SqlCondition) expression;
    // Remembers the list length so an OR with one unusable side can drop what its children added
    // and defer the whole OR instead.
    int postFilterStart = PostFilterExpressions.GetCount();
    ItemCollection<Hierarchy> left = AnalyzeCriteria(condition.GetLeft(), hierarchies, membersByLevel, having);
    ItemCollection<Hierarchy> right = AnalyzeCriteria(condition.GetRight(), hierarchies, membersByLevel, having);
    bool isOr = condition.GetLogicOp() == SqlLogicalOperator.Or;
    bool isAnd = condition.GetLogicOp() == SqlLogicalOperator.And;
    if ((left.GetCount() != 0 || right.GetCount() != 0) && ((left.GetCount() != 0 && right.GetCount() != 0) || !isOr))
    {
     // An AND with one usable side passes that side through. When the left is empty the right is
     // scanned for the invalid sentinel first, so it is returned alone.
     if (left.GetCount() == 0 && isAnd)
     {
      using (ItemEnumerator<Hierarchy> enumerator = right.GetItemEnumerator())
      {
       while (enumerator.MoveNext())
       {
        Hierarchy hierarchy = enumerator.get_Current();
        if (hierarchy == invalidHierarchy)
        {
         result.Add(hierarchy);
         break;
        }
       }
      }
      if (result.GetCount() == 0)
      {
       result = right;
      }
     }
     else if (right.GetCount() == 0 && isAnd)
     {
      result = left;
     }
     else if (left.GetCount() == 1 && right.GetCount() == 1 && isOr)
     {
      Hierarchy leftHierarchy = left.ItemAt(0);
      Hierarchy rightHierarchy = right.ItemAt(0);
      // An OR of a measure comparison with a dimension restriction keeps only the dimension side
      // as a member set; the measure term stays in HAVING.
      if (leftHierarchy == measureHierarchy)
      {
       result = right;
      }
      else if (rightHierarchy == measureHierarchy)
      {
       result = left;
      }
      else if (leftHierarchy.Name.Equals(rightHierarchy.Name))
      {
       for (int i = 0; i < leftHierarchy.Levels.GetCount(); i++)
       {
        Level level = leftHierarchy.Levels.ItemAt(i);
        if (!rightHierarchy.Properties.ContainsKey(level.Name))
        {
         Level copy = new Level();
         copy.Name = level.Name;
         rightHierarchy.Levels.Add(copy);
         rightHierarchy.Properties.v(copy.Name, copy.Name);
        }
       }
       result = right;
      }
      else
      {
       // An OR across different hierarchies cannot be one member set, so the whole expression is
       // deferred.
       left.Clear();
       result = new ItemCollection<Hierarchy>();
       PostFilterExpressions.Add(expression);
      }
     }
     else if (left.GetCount() > 0 && right.GetCount() > 0 && isAnd)
     {
      result = right;
      bool invalid = false;
      for (int i = 0; i < left.GetCount(); i++)
      {
       Hierarchy leftHierarchy = left.ItemAt(i);
       if (invalid || leftHierarchy == invalidHierarchy)
       {
        invalid = true;
        break;
       }
       if (leftHierarchy == measureHierarchy)
       {
        continue;
       }
       bool matched = false;
       for (int j = 0; j < right.GetCount(); j++)
       {
        Hierarchy rightHierarchy = right.ItemAt(j);
        if (rightHierarchy == invalidHierarchy)
        {
         invalid = true;
         break;
        }
        if (rightHierarchy != measureHierarchy && leftHierarchy.Name.Equals(rightHierarchy.Name))
        {
         if (!LevelsMatch(leftHierarchy, rightHierarchy))
         {
          int leftDepth = GetDeepestLevel(leftHierarchy);
          int rightDepth = GetDeepestLevel(rightHierarchy);
          if (leftDepth > rightDepth || (leftDepth == rightDepth && leftHierarchy.Levels.GetCount() > rightHierarchy.Levels.GetCount()))
          {
           CopyLevels(rightHierarchy, leftHierarchy);
           PostFilterExpressions.Add(condition.GetRight());
          }
          else
          {
           PostFilterExpressions.Add(condition.GetLeft());
          }
         }
         matched = true;
         break;
        }
       }
       if (!matched)
       {
        right.Add(leftHierarchy);
       }
      }
      if (invalid)
      {
       result.Clear();
       result.Add(invalidHierarchy);
      }
     }
    }
    else if (isOr && (left.GetCount() != 0 || right.GetCount() != 0))
    {
     while (PostFilterExpressions.GetCount() > postFilterStart)
     {
      PostFilterExpressions.RemoveAt(PostFilterExpressions.GetCount() - 1);
     }
     PostFilterExpressions.Add(expression);
    }
   }
   else if (expression is SqlConditionNot)
   {
    // NOT conditions and bare formulas are never mapped to members.
    PostFilterExpressions.Add(expression);
   }
   else if (expression is SqlFormulaColumn)
   {
    PostFilterExpressions.Add(expression);
   }
   else if (expression is SqlCriteria)
   {
    SqlCriteria criteria = (SqlCriteria) expression;
    ColumnMatch expected = new ColumnMatch();
    ColumnMatch actual = new ColumnMatch();
    // The table comes from whichever side names one, else the main table, and is then resolved and
    // lower-cased to match the cache key.
    string tableName = statement.GetTableName().ToLower();
    if (criteria.GetLeft() is SqlGeneralColumn && !StringHelper.IsNullOrEmpty(((SqlGeneralColumn) criteria.GetLeft()).GetTableName()))
    {
     tableName = ((SqlGeneralColumn) criteria.GetLeft()).GetTableName().ToLower();
    }
    else if (criteria.GetRight() is SqlGeneralColumn && !StringHelper.IsNullOrEmpty(((SqlGeneralColumn) criteria.GetRight()).GetTableName()))
    {
     tableName = ((SqlGeneralColumn) criteria.GetRight()).GetTableName().ToLower();
    }
    tableName = statement.GetResolvedTableName(tableName).ToLower();
    ColumnCollection columns = tableColumns.v(tableName);
    ComparisonType op = criteria.GetOperator();
    bool matchedColumn = ConnectionHelpers.ApplyCriteria(criteria, expected, actual, columns, ref op, "other:leveluniquename");
    // These operators cannot be expressed as member sets, so such criteria are deferred.
    if (matchedColumn && (criteria.GetOperator() == ComparisonType.LIKE || criteria.GetOperator() == ComparisonType.CUSTOM || criteria.GetOperator() == ComparisonType.CONTAINS || criteria.GetOperator() == ComparisonType.FALSE))
    {
     matchedColumn = false;
    }
    if (matchedColumn && !StringHelper.IsNullOrEmpty(expected.c) && expected.y == ConnectionHelpers.ValueKind.kt && actual.y != ConnectionHelpers.ValueKind.kt)
    {
     if (StringHelper.QN(expected.R.GetExtraInfo("OLAPType"), "Measure"))
     {
      // A comparison on a measure becomes a HAVING term, reversed when the column is on the right,
      // e.g. "100 < Sales" is written as Sales > 100.
      AppendHavingCondition(having, "[Measures].[" + expected.R.GetColumnName() + "]", GetComparisonOperator(criteria, criteria.GetRight() is SqlGeneralColumn), actual.c, null);
      result.Add(measureHierarchy);
     }
     else
     {
      string hierarchyName = expected.R.GetExtraInfo("other:hierarchyuniquename");
      // Registering with isLoaded false marks WHERE-only hierarchies for the slicer, while
      // hierarchies already selected stay loaded. The returned copy carries only this criterion's
      // level, so the shared entry's Levels are not changed.
      RegisterLevel(expected.R, hierarchies, false, hierarchyName, false);
      Hierarchy registered = hierarchies.v(hierarchyName);
      Hierarchy hierarchy = new Hierarchy();
      hierarchy.Name = registered.Name;
      hierarchy.IsLoaded = registered.IsLoaded;
      hierarchy.Caption = registered.Caption;
      string levelName = expected.R.GetExtraInfo("other:leveluniquename");
      if ("EVDEFEN_REFERENCE".Equals(levelName))
      {
       result.Add(invalidHierarchy);
      }
      else
      {
       LevelMembers members = null;
       if (membersByLevel.ContainsKey(levelName))
       {
        members = membersByLevel.v(levelName);
       }
       // A level is kept when collectAllLevels is set or the level has a non-empty member list.
       // With no list at all, an EQUAL or IN criterion returns the invalid sentinel; other cases
       // fall through and are deferred.
       if (collectAllLevels || (members != null && members.memberNames.GetCount() > 0))
       {
        Level level = new Level();
        level.Index = StringHelper.ParseInt(expected.R.GetExtraInfo("other:levelnumber"), -1);
        level.Ordinal = StringHelper.ParseInt(expected.R.GetExtraInfo("other:levelcardinality"), 1);
        level.Name = levelName;
        hierarchy.Levels.Add(level);
        hierarchy.Properties.v(levelName, levelName);
        result.Add(hierarchy);
       }
       else if (members == null && (criteria.GetOperator() == ComparisonType.EQUAL || criteria.GetOperator() == ComparisonType.IN))
       {
        result.Add(invalidHierarchy);
       }
      }
     }
    }
    if (result.GetCount() == 0)
    {
     PostFilterExpressions.Add(expression);
    }
   }
   return result;
  }
  /// <summary>
  /// True only when every level of first has the same Index as every level of second. Examples: [1]
  /// and [1] match, [1] and [1, 2] do not, and an empty side matches anything.
  /// </summary>
  private bool LevelsMatch(Hierarchy first, Hierarchy second)
  {
   bool result = true;
   using (ItemEnumerator<Level> outer = first.Levels.GetItemEnumerator())
   {
    while (outer.MoveNext())
    {
     Level level = outer.get_Current();
     using (ItemEnumerator<Level> inner = second.Levels.GetItemEnumerator())
     {
      while (inner.MoveNext())
      {
       Level other = inner.get_Current();
       if (level.Index != other.Index)
       {
        result = false;
        break;
       }
      }
     }
    }
   }
   return result;
  }
  public static bool IsAggregateFormula(SqlFormulaColumn formula)
  {
   return IsAggregateFunction(formula.GetFullName());
  }
  /// <summary>
  /// Recognises AVG, COUNT, EXEC, MAX, MIN and SUM. The result decides wrapping in
  /// AppendCalculatedMember and whether a column's hierarchy reaches the axis in ProcessColumn.
  /// </summary>
  public static bool IsAggregateFunction(string name)
  {
   return StringHelper.QN(name, "AVG") || StringHelper.QN(name, "COUNT") || StringHelper.QN(name, "EXEC") || StringHelper.QN(name, "MAX") || StringHelper.QN(name, "MIN") || StringHelper.QN(name, "SUM");
  }
  /// <summary>
  /// Resolves a single COUNT argument. A column is returned as itself, a literal such as COUNT(1)
  /// becomes a new wildcard column, and a single-column DISTINCT yields that column. Any other
  /// shape, or more than one argument, returns null, which callers reject.
  /// </summary>
  public static SqlGeneralColumn GetCountColumn(SqlFormulaColumn formula)
  {
   SqlGeneralColumn column = null;
   if (formula.GetParameters().Size() == 1)
   {
    SqlExpression parameter = formula.GetParameters().Get(0);
    if (parameter is SqlGeneralColumn)
    {
     column = (SqlGeneralColumn) parameter;
    }
    else if (parameter is SqlValueExpression)
    {
     column = new SqlWildcardColumn();
    }
    else if (parameter is SqlFormulaColumn && StringHelper.QY("DISTINCT", ((SqlFormulaColumn) parameter).GetColumnName()))
    {
     SqlFormulaColumn distinct = (SqlFormulaColumn) parameter;
     if (distinct.GetParameters().Size() == 1 && distinct.GetParameters().Get(0) is SqlGeneralColumn)
     {
      column = (SqlGeneralColumn) distinct.GetParameters().Get(0);
     }
    }
   }
   return column;
  }
  /// <summary>
  /// Highest level Index, floored at 0, so an empty or all-negative hierarchy reports 0.
  /// </summary>
  private int GetDeepestLevel(Hierarchy hierarchy)
  {
   int deepest = 0;
   for (int i = 0; i < hierarchy.Levels.GetCount(); i++)
   {
    Level level = hierarchy.Levels.ItemAt(i);
    if (level.Index > deepest)
    {
     deepest = level.Index;
    }
   }
   return deepest;
  }
  /// <summary>
  /// Replaces target's levels with source's Level objects themselves, not copies, and rebuilds
  /// Properties with each level name as both key and value.
  /// </summary>
  private void CopyLevels(Hierarchy target, Hierarchy source)
  {
   target.Levels.Clear();
   target.Properties.Clear();
   using (ItemEnumerator<Level> enumerator = source.Levels.GetItemEnumerator())
   {
    while (enumerator.MoveNext())
    {
     Level level = enumerator.get_Current();
     target.Levels.Add(level);
     target.Properties.v(level.Name, level.Name);
    }
   }
  }
 }
}
