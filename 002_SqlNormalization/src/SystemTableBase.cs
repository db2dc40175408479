/*
 * Base for read-only metadata tables whose rows are built in memory. A subclass fills Columns in
 * Initialize and names a DbOptions entry in GetDbOptions. In BuildRows it calls LoadCustomColumns;
 * MergeColumns appends those columns after the fixed ones, and FillRowValues fills them per row at
 * the same positions. The other helpers read the query's WHERE criteria, taking either one value
 * or lists from IN and OR chains, and resolve named parameters through the supplied collection.
 * Naming is read when columns are created, so SetNaming must be called before Initialize to affect
 * the fixed columns.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// 메타데이터를 제공하는 테이블 또는 뷰의 기본 클래스입니다.
    /// </summary>
    internal abstract class SystemTableBase
    {
        /// <summary>
        /// 테이블 또는 뷰의 이름을 반환합니다.
        /// </summary>
        public readonly string TableName;

        /// <summary>
        /// 컬럼들에 대한 메타 정보를 제공합니다.
        /// </summary>
        protected internal ColumnInfo[] Columns;

        /// <summary>
        /// 시스템 테이블에 대한 설정 정보입니다.
        /// </summary>
        protected internal ColumnOptions Naming;

        /// <summary>
        /// Shared by every FormatExtraInfo call on this instance and reused rather than recreated.
        /// </summary>
        private SqlTextBuilder extraInfoBuilder;

        /// <summary>
        /// Naming starts as a default ColumnOptions, so the column factories never see null before
        /// SetNaming.
        /// </summary>
        protected internal SystemTableBase(string a)
        {
            this.TableName = a;
            this.Naming = new ColumnOptions();
        }

        public virtual string[] GetCustomColumnNames()
        {
            return null;
        }

        /// <summary>
        /// Returns the same layout BuildRows produces: fixed Columns first, then the custom
        /// columns, which are re-read from the connection on every call.
        /// </summary>
        public virtual ColumnInfo[] GetColumns(IDataAccess a)
        {
            ColumnDescriptor2[] g = LoadCustomColumns(a);
            return MergeColumns(Columns, g);
        }

        /// <summary>
        /// Only columns built afterwards are affected; columns already in Columns keep the options
        /// they were created with.
        /// </summary>
        public void SetNaming(ColumnOptions a)
        {
            this.Naming = a;
        }

        /// <summary>
        /// Subclasses assign Columns and then call this; the base does nothing here.
        /// </summary>
        public virtual void Initialize()
        {
        }

        /// <summary>
        /// Null means the table has no customizable columns, so LoadCustomColumns returns an empty
        /// array.
        /// </summary>
        protected internal virtual DbOptions? GetDbOptions()
        {
            return null;
        }

        protected internal ColumnDescriptor2[] LoadCustomColumns(IDataAccess a)
        {
            // The option value is only fetched when the table names an option; with none, h stays
            // null and the empty array at the end is returned.
            DbOptions? g = GetDbOptions();
            object h = null;

            if (g.HasValue)
            {
                ConnectionAccessor k = (ConnectionAccessor)a;
                DataConnection l = (DataConnection)k.GetConnection();
                h = l.GetDbOption(g.Value);
            }

            // A stored descriptor array is used as is: Naming is applied to those objects in place
            // and the same array is returned.
            if (h is ColumnDescriptor2[])
            {
                ColumnDescriptor2[] m = (ColumnDescriptor2[])h;
                int o;

                for (o = 0; o < m.Length; o++)
                    m[o].SetOptions(Naming);

                return m;
            }
            else if (h is string[])
            {
                // Each string entry must contain '='. The text on either side of the first '=',
                // cut by StringSlicer.n and trimmed, goes to the two-argument ColumnDescriptor2
                // constructor.
                string[] p = (string[])h;

                if (p == null)
                    return new ColumnDescriptor2[0];

                ColumnDescriptor2[] q = new ColumnDescriptor2[p.Length];
                int o;

                for (o = 0; o < p.Length; ++o)
                {
                    string s = p[o];

                    int x = s.IndexOf('=');

                    // A single entry without '=' aborts the whole load with a CORE driver
                    // exception, so no partial list is returned.
                    if (x > -1)
                    {
                        string ac = StringSlicer.n(s, 0, x).Trim();
                        string ae = StringSlicer.n(s, x + 1).Trim();

                        q[o] = new ColumnDescriptor2(ac, ae);
                        q[o].SetOptions(Naming);
                    }
                    else
                        throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "CustomizedSysTableOrViewColumns value is invalid.", new object[0]);
                }

                return q;
            }

            // Any other option type, including a missing value, means no custom columns.
            return new ColumnDescriptor2[0];
        }

        /// <summary>
        /// 두 개의 컬럼 정보를 합칩니다.
        /// </summary>
        protected internal ColumnInfo[] MergeColumns(ColumnInfo[] a, ColumnDescriptor2[] g)
        {
            // With no custom columns, the caller's array itself is returned rather than a new one.
            if (g == null || g.Length == 0)
                return a;

            int h = a.Length;
            // For example, 1 fixed column and 2 custom ones give a 3-slot array with the custom
            // columns at indices 1 and 2.
            ColumnInfo[] k = new ColumnInfo[h + g.Length];

            Clock.L(a, 0, k, 0, h);

            int l;

            // Each custom descriptor becomes a ColumnInfo that carries its final index and this
            // table's name, so its ordinal matches its slot.
            for (l = 0; l < g.Length; l++)
                k[h + l] = g[l].ToColumnInfo(h + l, TableName);

            return k;
        }

        /// <summary>
        /// 추가 컬럼 정보를 설정합니다.
        /// </summary>
        protected internal void FillRowValues(ColumnDescriptor2[] a, DataTypeList g, IExtraInfo h)
        {
            // Custom values go to position Columns.Length + l, the same positions MergeColumns
            // gave them, so a must be the array that was passed to MergeColumns.
            if (a != null && a.Length > 0)
            {
                int k = Columns.Length;
                int l;

                for (l = 0; l < a.Length; l++)
                {
                    ColumnDescriptor2 m = a[l];
                    string o = m.GetTypeName();
                    // The position is based on the fixed Columns count, so Columns must already
                    // have been set by Initialize.
                    int p = k + l;
                    string q = m.GetDescription();

                    // Without an extra-info source, every custom column gets its descriptor's
                    // description. With a source, a type name matching "ExtraInfo" gets
                    // FormatExtraInfo's string, or the description if that is null. Any other type
                    // name is used as the key for GetExtraInfo, and the result goes through
                    // StringHelper.NullToEmpty together with the description.
                    if (h != null)
                        if (StringHelper.IsKeyMatch(o, "ExtraInfo"))
                        {
                            string s = FormatExtraInfo(h);
                            g.n(p, s == null ? (object)q : s);
                        }
                        else
                            g.n(p, StringHelper.NullToEmpty(h.GetExtraInfo(o), q));
                    else
                        g.n(p, q);
                }
            }
        }

        /// <summary>
        /// 추가 컬럼 정보를 설정합니다.
        /// </summary>
        /// <returns>설정된 슈도 컬럼</returns>
        protected internal ColumnDescriptor2[] AppendExtraInfoColumn(ColumnDescriptor2[] a, bool g)
        {
            // When the flag is false, the input array comes back unchanged.
            if (!g)
                return a;

            // A new list is built, so the caller's array is not modified, and the ExtraInfo
            // descriptor always comes last.
            ItemCollection<ColumnDescriptor2> h = new ItemCollection<ColumnDescriptor2>();

            h.AddAll(a);

            ColumnDescriptor2 k = new ColumnDescriptor2("ExtraInfo", "ExtraInfo", (string)null, 16);

            // Receives the current Naming, as the loaded descriptors do.
            k.SetOptions(Naming);
            h.Add(k);

            return h.ToArrayOf(typeof(ColumnDescriptor2)) as ColumnDescriptor2[];
        }

        /// <summary>
        /// Same metadata as CreateBooleanColumn, plus the option pair IsPseudoColumn=true in the
        /// last argument.
        /// </summary>
        protected internal ColumnInfo CreatePseudoColumn(int a, string g, int h)
        {
            ItemCollection<string> k = new ItemCollection<string>(2);
            k.Add("IsPseudoColumn");
            k.Add("true");
            // Catalog and schema are literals, while the table and column names come from
            // TableName and g; each is passed through StringHelper.fc when Naming.L is set.
            return new MetaInfo(a, Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen", Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA", Naming.L ? StringHelper.fc(TableName) : TableName, Naming.L ? StringHelper.fc(TableName) : TableName,
                Naming.L ? StringHelper.fc(g) : g, Naming.L ? StringHelper.fc(g) : g, 16, 0, h, h, 0, false, false, false, true, true, false, false, null, null, k);
        }

        /// <summary>
        /// Builds a column with type code 16 whose two size arguments both equal h; CatalogTable
        /// and SchemaTable pass 255.
        /// </summary>
        protected internal ColumnInfo CreateBooleanColumn(int a, string g, int h)
        {
            return new MetaInfo(a, Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen", Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA", Naming.L ? StringHelper.fc(TableName) : TableName, Naming.L ? StringHelper.fc(TableName) : TableName,
                Naming.L ? StringHelper.fc(g) : g, Naming.L ? StringHelper.fc(g) : g, 16, 0, h, h, 0, false, false, false, true, true, false, false, null, null, null);
        }

        /// <summary>
        /// The factories differ only in type code and the numeric arguments after it: 11 with 4 and
        /// 10 here, 10 with 2 and 5 for small ints, and 12 with 8 and 19 for big ints.
        /// </summary>
        protected internal ColumnInfo CreateIntegerColumn(int a, string g)
        {
            return new MetaInfo(a, Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen", Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA", Naming.L ? StringHelper.fc(TableName) : TableName, Naming.L ? StringHelper.fc(TableName) : TableName,
                Naming.L ? StringHelper.fc(g) : g, Naming.L ? StringHelper.fc(g) : g, 11, 0, 4, 10, 0, false, false, false, true, true, false, false, null, null, null);
        }

        protected internal ColumnInfo CreateSmallIntColumn(int a, string g)
        {
            return new MetaInfo(a, Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen", Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA", Naming.L ? StringHelper.fc(TableName) : TableName, Naming.L ? StringHelper.fc(TableName) : TableName,
                Naming.L ? StringHelper.fc(g) : g, Naming.L ? StringHelper.fc(g) : g, 10, 0, 2, 5, 0, false, false, false, true, true, false, false, null, null, null);
        }

        protected internal ColumnInfo CreateBigIntColumn(int a, string g)
        {
            return new MetaInfo(a, Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen", Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA", Naming.L ? StringHelper.fc(TableName) : TableName, Naming.L ? StringHelper.fc(TableName) : TableName,
                Naming.L ? StringHelper.fc(g) : g, Naming.L ? StringHelper.fc(g) : g, 12, 0, 8, 19, 0, false, false, false, true, true, false, false, null, null, null);
        }

        /// <summary>
        /// Shortcut for a bit column without the pseudo-column flag.
        /// </summary>
        protected internal ColumnInfo CreateBitColumn(int a, string g)
        {
            return CreateBitColumnWithOptions(a, g, false);
        }

        protected internal ColumnInfo CreateBitColumnWithOptions(int a, string g, bool h)
        {
            ItemCollection<string> k = null;

            // The column carries IsPseudoColumn=true only when h is true; otherwise the options
            // argument is null.
            if (h)
            {
                k = new ItemCollection<string>();
                k.Add("IsPseudoColumn");
                k.Add("true");
            }

            return new MetaInfo(a, Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen", Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA", Naming.L ? StringHelper.fc(TableName) : TableName, Naming.L ? StringHelper.fc(TableName) : TableName,
                Naming.L ? StringHelper.fc(g) : g, Naming.L ? StringHelper.fc(g) : g, 3, 0, 1, 1, 0, false, false, false, true, true, false, false, null, null, k);
        }

        protected internal ColumnInfo CreateFloatColumn(int a, string g)
        {
            return new MetaInfo(a, Naming.L ? StringHelper.fc("EvdeFen") : "EvdeFen", Naming.L ? StringHelper.fc("PowerBIXMLA") : "PowerBIXMLA", Naming.L ? StringHelper.fc(TableName) : TableName, Naming.L ? StringHelper.fc(TableName) : TableName,
                Naming.L ? StringHelper.fc(g) : g, Naming.L ? StringHelper.fc(g) : g, 6, 0, 8, 0, 7, false, false, false, true, true, false, false, null, null, null);
        }

        /// <summary>
        /// Each column's lowercased name is handed to H together with its position in a.
        /// </summary>
        protected internal PropertyBag IndexColumnsByName(ColumnInfo[] a)
        {
            PropertyBag g = new PropertyBag();
            int h;

            for (h = 0; h < a.Length; h++)
                g.H(a[h].GetColumnName().ToLower(), h);

            return g;
        }

        /// <summary>
        /// Subclasses return one property bag per row, laid out in the column order MergeColumns
        /// produces.
        /// </summary>
        public abstract ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h);

        protected internal ColumnFilterPair BuildFilterPair(SqlQueryStatement a, string g, QueryParameterCollection h)
        {
            ColumnFilterPair k = new ColumnFilterPair();
            // Primary only takes a LIKE comparison on column g.
            k.Primary = ResolveColumnFilter(a, g, h, true);

            SqlTextBuilder l = new SqlTextBuilder();

            // With no LIKE value, Secondary falls back to an EQUAL-or-LIKE value. Otherwise
            // Secondary is the builder text derived from Primary through StringHelper.QO with
            // LikeWildcards and '\\', or null when the StringHelper.pY check passes.
            if (k.Primary == null)
                k.Secondary = GetPrimaryFilter(a, g, h);
            else
                k.Secondary = StringHelper.pY(StringHelper.QO(k.Primary, LikeWildcards, '\\'), l) ? null : l.ToString();

            return k;
        }

        /// <summary>
        /// Accepts EQUAL as well as LIKE, unlike the LIKE-only lookup in BuildFilterPair.
        /// </summary>
        protected internal string GetPrimaryFilter(SqlQueryStatement a, string g, QueryParameterCollection h)
        {
            return ResolveColumnFilter(a, g, h, false);
        }

        /// <summary>
        /// 조건 중 컬럼명으로 지정된 조건에 대한 값을 추출.
        /// </summary>
        protected internal string ResolveColumnFilter(SqlQueryStatement a, string g, QueryParameterCollection h, bool k)
        {
            string l;
            string m;

            // Values are only extracted when every logical operator is AND; an OR anywhere gives
            // null.
            if (IsUniformLogic(a.GetCriteria(), SqlLogicalOperator.And))
            {
                l = g;
                m = g;

                // The requested name may be a select-list alias or a column name. The first select
                // column that passes StringSlicer.O against either one supplies both its real name
                // l and its alias m.
                foreach (SqlColumn o in a.GetColumns())
                {
                    if (StringSlicer.O(g, o.GetAlias()) || StringSlicer.O(g, o.GetColumnName()))
                    {
                        l = o.GetColumnName();
                        m = o.GetAlias();
                        break;
                    }
                }

                var p = FindFilterValue(a, l, h, k);
                // The criteria are searched by real name first, then by alias, but only if the
                // first search found nothing and StringSlicer.O says the two names differ.
                return p != null || StringSlicer.O(l, m) ? p : FindFilterValue(a, m, h, k);
            }

            return null;
        }

        /// <summary>
        /// 조건 중 컬럼명으로 지정된 IN(“값 나열”)에 대한 <strong>문자열화(stringfy)된 값 배열</strong>을 추출.
        /// </summary>
        /// <returns>추출된 값</returns>
        protected internal string[] GetParameterValues(SqlQueryStatement a, string g, QueryParameterCollection h)
        {
            SqlExpression[] k = ConnectionHelpers.CollectInListValues(a.GetCriteria(), g);

            // Returns null rather than an empty array when there is no IN list for the column.
            if (k == null || k.Length == 0)
                return null;

            string[] l = new string[k.Length];
            int m;

            for (m = 0; m < k.Length; m++)
            {
                // In the branch where SqlTableParser.S holds, the item is read as a named
                // parameter and looked up in h; a name missing from h raises a status error with
                // code 400.
                if (SqlTableParser.S(k[m]))
                {
                    QueryParameter o = ConnectionHelpers.FindParameterByName(h, ((SqlValueExpression)k[m]).GetParameterName());

                    if (o == null)
                        throw StatusErrors.e(400, ExceptionMessageBuilder.d("Parameter {0} was not found in the parameter collection.", ((SqlValueExpression)k[m]).GetParameterName()));

                    l[m] = o.GetValueAsString();
                }
                else
                {
                    // Otherwise the expression is evaluated, and its string form from
                    // GetValueAsString(null) is stored.
                    SqlValue p = k[m].Evaluate();

                    if (p.GetValueType() == SqlValueType.NULL)
                        l[m] = null;

                    l[m] = p.GetValueAsString((string)null);
                }
            }

            return l;
        }

        /// <summary>
        /// 조건 중 컬럼명으로 지정된 (x = “값” or x= “값” …)에 대한 <strong>문자열화(stringfy)된 값 배열</strong>을 추출.
        /// </summary>
        /// <returns>추출된 값</returns>
        protected internal string[] GetFilterValues(SqlQueryStatement a, string g, QueryParameterCollection h)
        {
            // There are two strategies. When an AND chain references the column, the first
            // matching comparison wins. Otherwise, an all-OR chain must consist only of
            // comparisons on the column.
            ItemCollection<SqlExpression> k = null;

            if (this.ReferencesColumn(a.GetCriteria(), g))
                k = this.CollectAndValues(a.GetCriteria(), g);
            else if (IsUniformLogic(a.GetCriteria(), SqlLogicalOperator.Or))
                k = this.CollectOrValues(a.GetCriteria(), g);

            // Returns null, not an empty array, when neither strategy finds values.
            if (k == null || k.GetCount() == 0)
                return null;

            string[] l = new string[k.GetCount()];
            int m;

            for (m = 0; m < k.GetCount(); m++)
            {
                // Items resolve as in GetParameterValues: named parameters come from h, with a 400
                // error when absent, and literals are evaluated.
                if (SqlTableParser.S(k.ItemAt(m)))
                {
                    QueryParameter o = ConnectionHelpers.FindParameterByName(h, ((SqlValueExpression)k.ItemAt(m)).GetParameterName());

                    if (o == null)
                        throw StatusErrors.e(400, ExceptionMessageBuilder.d("Parameter {0} was not found in the parameter collection.", ((SqlValueExpression)k.ItemAt(m)).GetParameterName()));

                    l[m] = o.GetValueAsString();
                }
                else
                {
                    SqlValue p = k.ItemAt(m).Evaluate();

                    if (p.GetValueType() == SqlValueType.NULL)
                        l[m] = null;

                    l[m] = p.GetValueAsString((string)null);
                }
            }

            return l;
        }

        /// <summary>
        /// 지정된 문자열을 bool 문자열로 변환
        /// </summary>
        /// <returns>변환된 값 ("true" or "false")</returns>
        protected internal string ResolveBooleanValue(string a, string g)
        {
            // Null or empty input returns the default g; anything else returns "true" or "false",
            // as StringHelper.Qc decides.
            return StringHelper.IsNullOrEmpty(a) ? g : StringHelper.Qc(a, false) ? "true" : "false";
        }

        /// <summary>
        /// 2개 이상의 문자열 배열을 조합하는 함수.
        /// </summary>
        /// <returns>조합된 2차원 문자열 배열</returns>
        protected internal ItemCollection<string[]> CombineTriples(string[] a, string[] g, string[] h)
        {
            // A missing or empty list is replaced by a single null, so it neither empties the
            // product nor drops out of it.
            if (a == null || a.Length == 0)
                a = new string[] { null };

            if (g == null || g.Length == 0)
                g = new string[] { null };

            if (h == null || h.Length == 0)
                h = new string[] { null };

            var k = new ItemCollection<string[]>();

            // The output is the cross product in a, g, h order; for example, a = {"c1","c2"}, g =
            // null, h = {"t"} yields {c1,null,t} then {c2,null,t}.
            for (var l = 0; l < a.Length; l++)
                for (var m = 0; m < g.Length; m++)
                    for (var o = 0; o < h.Length; o++)
                        k.Add(new string[] { a[l], g[m], h[o] });

            return k;
        }

        protected internal bool IsRecoverableError(IDataAccess a, Exception g)
        {
            ConnectionBase h = (ConnectionBase)((ConnectionAccessor)a).GetConnection();
            // True lets BuildRows swallow the exception and return zero rows; false makes it
            // rethrow.
            return DataConnection.HandleMetadataException(h, g);
        }

        protected internal int ToJdbcType(int a)
        {
            // A fixed code-to-code table. Codes not listed, such as 2 or 4, map to 12, as do 16
            // and 13.
            switch (a)
            {
                case 16:
                    return 12;
                case 3:
                    return -7;
                case 14:
                    return -6;
                case 10:
                    return 5;
                case 11:
                    return 4;
                case 12:
                    return -5;
                case 15:
                    return 7;
                case 8:
                    return 8;
                case 21:
                    return 2;
                case 7:
                    return 3;
                case 1:
                    return -3;
                case 17:
                    return 92;
                case 5:
                    return 91;
                case 6:
                    return 93;
                case 9:
                    return -11;
                case 13:
                    return 12;
                default:
                    return 12;
            }
        }

        protected internal int MapSearchability(int a)
        {
            // Codes 0 to 2 map to themselves, while 3, 4 and 5 map to 5, 3 and 4; any other value
            // gives 0.
            switch (a)
            {
                case 0:
                    return 0;
                case 1:
                    return 1;
                case 2:
                    return 2;
                case 4:
                    return 3;
                case 5:
                    return 4;
                case 3:
                    return 5;
                default:
                    return 0;
            }
        }

        /// <summary>
        /// 쿼리의 조건절을 분석하여 바인딩 되는 컬럼명과 파라메터명에서 바인딩 값을 추출해냅니다.
        /// </summary>
        private string FindFilterValue(SqlQueryStatement a, string g, QueryParameterCollection h, bool k)
        {
            var ac = a.GetCriteria();
            var ae = g;

            // Only LIKE when k is true; LIKE or EQUAL otherwise.
            ComparisonType[] q = k
                ? new ComparisonType[] { ComparisonType.LIKE }
                : new ComparisonType[] { ComparisonType.LIKE, ComparisonType.EQUAL };

            // No comparison on the column gives null, which makes ResolveColumnFilter try the
            // alias.
            SqlExpression l = ConnectionHelpers.FindComparisonOperand(ac, ae, q);
            if (l == null)
                return null;

            // In the named-parameter branch, a missing name raises a 400 status error instead of
            // returning null.
            if (SqlTableParser.S(l))
            {
                QueryParameter m = ConnectionHelpers.FindParameterByName(h, ((SqlValueExpression)l).GetParameterName());

                if (m == null)
                    throw StatusErrors.e(400, ExceptionMessageBuilder.d("Parameter {0} was not found in the parameter collection.", ((SqlValueExpression)l).GetParameterName()));

                return m.GetValueAsString();
            }
            else
            {
                SqlValue o = l.Evaluate();

                // A literal NULL is reported as no value, the same as an absent condition.
                if (o.GetValueType() == SqlValueType.NULL)
                    return null;

                return o.GetValueAsString((string)null);
            }
        }

        /// <summary>
        /// Walks the criteria tree and returns values from the first IN, EQUAL or LIKE comparison
        /// on column g; an IN comparison contributes all of its list items.
        /// </summary>
        private ItemCollection<SqlExpression> CollectAndValues(SqlConditionNode a, string g)
        {
            ItemList2<SqlExpression> l = new ItemList2<SqlExpression>();
            l.Add(a);

            var k = new ItemCollection<SqlExpression>();

            while (l.K() > 0)
            {
                SqlExpression m = l.t(0);

                if (m is SqlCriteria)
                {
                    SqlCriteria o = (SqlCriteria)m;

                    if (o.GetLeft() is SqlGeneralColumn && StringHelper.IsKeyMatch(g, ((SqlGeneralColumn)o.GetLeft()).GetColumnName()))
                    {
                        // The right side of an IN comparison is cast to SqlExpressionList.
                        if (o.GetOperator() == ComparisonType.IN)
                        {
                            SqlExpression[] p = ((SqlExpressionList)o.GetRight()).GetExprList();

                            int q;

                            for (q = 0; q < p.Length; q++)
                                k.Add(p[q]);

                            return k;
                        }

                        // Other operators on the column are passed over and the walk continues.
                        if (o.GetOperator() == ComparisonType.EQUAL || o.GetOperator() == ComparisonType.LIKE)
                        {
                            k.Add(o.GetRight());

                            return k;
                        }
                    }
                }
                else if (m is SqlCondition)
                {
                    SqlCondition r = (SqlCondition)m;
                    l.Add(r.GetLeft());
                    l.Add(r.GetRight());
                }
            }

            // Returns null when no usable comparison exists.
            return null;
        }

        /// <summary>
        /// Succeeds only if every leaf compares column g with IN, EQUAL or LIKE. For example, for
        /// x, "x = 'a' OR x IN ('b','c')" gives a, b and c, while "x = 'a' OR y = 'b'" gives null.
        /// </summary>
        private ItemCollection<SqlExpression> CollectOrValues(SqlConditionNode a, string g)
        {
            ItemList2<SqlExpression> l = new ItemList2<SqlExpression>();
            l.Add(a);

            var k = new ItemCollection<SqlExpression>();

            while (l.K() > 0)
            {
                SqlExpression m = l.t(0);

                if (m is SqlCriteria)
                {
                    SqlCriteria o = (SqlCriteria)m;

                    // A comparison on another column, or one with any other operator, ends the
                    // walk with null.
                    if (o.GetLeft() is SqlGeneralColumn && StringHelper.IsKeyMatch(g, ((SqlGeneralColumn)o.GetLeft()).GetColumnName()))
                    {
                        if (o.GetOperator() == ComparisonType.IN)
                        {
                            SqlExpression[] p = ((SqlExpressionList)o.GetRight()).GetExprList();

                            int q;

                            for (q = 0; q < p.Length; q++)
                                k.Add(p[q]);
                        }
                        else if (o.GetOperator() == ComparisonType.EQUAL || o.GetOperator() == ComparisonType.LIKE)
                            k.Add(o.GetRight());
                        else
                            return null;
                    }
                    else
                        return null;

                }
                else if (m is SqlCondition)
                {
                    SqlCondition r = (SqlCondition)m;
                    l.Add(r.GetLeft());
                    l.Add(r.GetRight());
                }
                else
                    return null;
            }

            // May return an empty collection when the tree held no comparisons, which
            // GetFilterValues treats like null.
            return k;
        }

        /// <summary>
        /// 조건이 지정된 논리 연산자로만 연결된 조건식인지 확인합니다.
        /// </summary>
        private bool IsUniformLogic(SqlConditionNode a, SqlLogicalOperator g)
        {
            // Only condition nodes carry an operator and leaves are ignored, so a bare comparison
            // counts as uniform.
            ItemList2<SqlExpression> l = new ItemList2<SqlExpression>();
            l.Add(a);

            while (l.K() > 0)
            {
                SqlExpression k = l.t(0);

                if (k is SqlCondition)
                {
                    SqlCondition m = (SqlCondition)k;

                    // The first condition with a different operator ends the check with false.
                    if (m.GetLogicOp() != g)
                        return false;

                    l.Add(m.GetLeft());
                    l.Add(m.GetRight());
                }
            }

            return true;
        }

        /// <summary>
        /// Recurses only through AND nodes; an OR node, even a nested one, yields false for its
        /// whole subtree.
        /// </summary>
        private bool ReferencesColumn(SqlExpression a, string g)
        {
            bool h = false;

            if (a is SqlCondition)
            {
                SqlCondition k = (SqlCondition)a;

                if (k.GetLogicOp() != SqlLogicalOperator.And)
                    return h;

                h = this.ReferencesColumn(k.GetLeft(), g);

                if (!h)
                    h = this.ReferencesColumn(k.GetRight(), g);
            }
            else if (a is SqlCriteria)
            {
                SqlCriteria l = (SqlCriteria)a;

                // The column may appear on either side of the comparison.
                if (l.GetLeft() is SqlGeneralColumn && StringHelper.IsKeyMatch(g, ((SqlGeneralColumn)l.GetLeft()).GetColumnName()))
                    h = true;
                else if (l.GetRight() is SqlGeneralColumn && StringHelper.IsKeyMatch(g, ((SqlGeneralColumn)l.GetRight()).GetColumnName()))
                    h = true;
                else
                    h = false;
            }

            return h;
        }

        /// <summary>
        /// The output has the form {name:value,name:value}, with each name and value passed through
        /// StringHelper.ui with true.
        /// </summary>
        private string FormatExtraInfo(IExtraInfo a)
        {
            string[] g = a.ListExtraInfoNames();

            // Returns null when the source has no names, so FillRowValues uses the description
            // instead.
            if (g == null || g.Length == 0)
                return null;

            // The builder is created on first use, and on later calls W(0) is applied to it before
            // the new text is added.
            if (extraInfoBuilder == null)
                extraInfoBuilder = new SqlTextBuilder();
            else
                extraInfoBuilder.W(0);

            extraInfoBuilder.Append("{");

            int h;

            for (h = 0; h < g.Length; h++)
            {
                if (h != 0)
                    extraInfoBuilder.Append(",");

                extraInfoBuilder.Append(StringHelper.ui(g[h], true)).Append(":").Append(StringHelper.ui(a.GetExtraInfo(g[h]), true));
            }

            extraInfoBuilder.Append("}");

            return extraInfoBuilder.ToString();
        }

        /// <summary>
        /// Passed to StringHelper.QO with '\\' when deriving Secondary from a LIKE value.
        /// </summary>
        static readonly char[] LikeWildcards = { '%', '_', '^', '[', ']', '\\' };

        /// <summary>
        /// Result of BuildFilterPair: Primary comes from a LIKE-only match, and Secondary is
        /// computed there.
        /// </summary>
        public sealed class ColumnFilterPair
        {
            public string Primary;
            public string Secondary;

            public ColumnFilterPair() { }
        }
    }
}
