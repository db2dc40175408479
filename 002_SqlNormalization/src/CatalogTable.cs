/*
 * Exposes one row per catalog reported by the connection, with a CatalogName column followed by
 * any custom columns configured under DbOptions.CustomizedSysCatalogs. Failures that
 * IsRecoverableError accepts produce an empty result instead of an exception.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// <c>SYS_CATALOGS</c> 테이블의 구현체.
    /// </summary>
    internal sealed class CatalogTable : SystemTableBase
    {
        /// <summary>
        /// Catalog name을 지시하는 컬럼 인덱스.
        /// </summary>
        public static readonly int CatalogNameIndex = 0;

        public CatalogTable()
          : base("sys_catalogs") { }

        public override void Initialize()
        {
            // There is one fixed column, at CatalogNameIndex 0, and it must be set before
            // base.Initialize runs.
            Columns = new ColumnInfo[1];
            Columns[CatalogNameIndex] = CreateBooleanColumn(CatalogNameIndex, "CatalogName", 255);
            base.Initialize();
        }

        protected internal override DbOptions? GetDbOptions()
        {
            return new DbOptions?(DbOptions.CustomizedSysCatalogs);
        }

        public override ItemCollection<IPropertyBag> BuildRows(IDataAccess a, SqlQueryStatement g, QueryParameterCollection h)
        {
            CatalogInfo[] k = null;

            try
            {
                // The casts are inside the try, so an access object of another type also goes
                // through IsRecoverableError.
                DataConnection m = (DataConnection)((ConnectionAccessor)a).GetConnection();
                k = m.GetCatalogs();
            }
            catch (Exception l)
            {
                if (!IsRecoverableError(a, l))
                    throw;
            }

            var u = new ItemCollection<IPropertyBag>();

            // k is still null after a recoverable failure, which gives zero rows.
            if (k != null)
            {
                var n = LoadCustomColumns(a);
                var o = MergeColumns(Columns, n);
                var p = IndexColumnsByName(o);

                foreach (CatalogInfo q in k)
                {
                    DataTypeList m = new DataTypeList(o.Length);
                    m.c(o.Length);

                    m.n(CatalogNameIndex, q.GetCatalogName());

                    // Custom values land after the fixed column, in the same order MergeColumns
                    // used.
                    FillRowValues(n, m, (IExtraInfo)q);

                    RowSource s = new RowSource("", new RowDefinition(false, p, m, (DataTypeList)null));
                    IPropertyBag x = new LocalRowStore(s, true);

                    u.Add(x);
                }
            }

            return u;
        }
    }
}
