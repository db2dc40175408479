/*
 * Exposes one row per schema, with CatalogName and SchemaName columns plus custom columns from
 * DbOptions.CustomizedSysSchemas. Any CatalogName condition in the query is extracted first, and
 * it decides whether and how the connection's P lookup is called. Failures accepted by
 * IsRecoverableError yield zero rows.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// <c>SYS_SCHEMAS</c> 테이블의 구현체.
    /// </summary>
    internal sealed class SchemaTable : SystemTableBase
    {
        /// <summary>
        /// Catalog를 지시하는 컬럼 인덱스.
        /// </summary>
        public static readonly int CatalogNameIndex = 0;
        /// <summary>
        /// Schema name을 지시하는 컬럼 인덱스.
        /// </summary>
        public static readonly int SchemaNameIndex = 1;

        public SchemaTable()
          : base("sys_schemas") { }

        public override void Initialize()
        {
            // There are two fixed slots, at indices 0 and 1, so custom columns start at position
            // 2.
            Columns = new ColumnInfo[2];
            Columns[CatalogNameIndex] = CreateBooleanColumn(CatalogNameIndex, "CatalogName", 255);
            Columns[SchemaNameIndex] = CreateBooleanColumn(SchemaNameIndex, "SchemaName", 255);
            base.Initialize();
        }

        protected internal override DbOptions? GetDbOptions()
        {
            return new DbOptions?(DbOptions.CustomizedSysSchemas);
        }

        public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h)
        {
            SchemaInfo[] k = null;

            try
            {
                // This is a value compared with CatalogName by LIKE or EQUAL in an all-AND WHERE
                // clause, or null when there is none.
                string l = this.GetPrimaryFilter(g, "CatalogName", h);
                DataConnection n = (DataConnection)((ConnectionAccessor)a).GetConnection();

                // There are four cases. With SupportMetaQueryFilter, the filter goes to P
                // unchanged. An empty filter, or one passing the StringHelper.pY check, calls P
                // with null. A connection without SupportsMultipleCatalogs whose catalog name
                // doesn't match the filter gets no schemas and P is not called; for example,
                // catalog "main" with filter "other" gives zero rows. Any other filter goes to P.
                if (n.GetDbOptionFlag(DbOptions.SupportMetaQueryFilter))
                    k = n.P(l, true);
                else if (StringHelper.IsNullOrEmpty(l) || StringHelper.pY(l, (SqlTextBuilder)null))
                    k = n.P((string)null, true);
                else if (n.GetDbOptionBool(DbOptions.SupportsMultipleCatalogs, false) == false && StringHelper.IsKeyMatch(l, n.GetCatalogName()) == false)
                    k = new SchemaInfo[0];
                else
                    k = n.P(l, true);
            }
            catch (Exception l)
            {
                if (!IsRecoverableError(a, l))
                    throw;
            }

            var u = new ItemCollection<IPropertyBag>();

            if (k != null)
            {
                var n = LoadCustomColumns(a);
                var o = MergeColumns(Columns, n);
                var p = IndexColumnsByName(o);

                foreach (var q in k)
                {
                    var m = new DataTypeList(o.Length);
                    m.c(o.Length);
                    m.n(CatalogNameIndex, q.GetCatalogName());
                    m.n(SchemaNameIndex, q.GetSchemaName());

                    FillRowValues(n, m, (IExtraInfo)q);

                    var s = new RowSource("", new RowDefinition(false, p, m, (DataTypeList)null));
                    IPropertyBag x = new LocalRowStore(s, true);

                    u.Add(x);
                }
            }

            return u;
        }
    }
}
