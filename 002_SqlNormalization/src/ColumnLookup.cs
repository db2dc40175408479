using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Maintains meta information about the database structure where its available.
    /// </summary>
    internal class ColumnLookup
    {
        private ConnectionBase provider;
        private IStatementLogger logger;
        private KeyedMap<string, ColumnInfo> columnCache = new KeyedMap<string, ColumnInfo>();

        /// <summary>
        /// Creates cache that caches meta information available from the metadata channel,
        /// querying the data provider in case of missing entries.
        /// </summary>
        public ColumnLookup(ConnectionBase provider, IStatementLogger diagnostics)
        {
            this.provider = provider;
            this.logger = diagnostics;
        }

        /// <summary>
        /// Creates a (cache) key that matches the given table as close as possible.
        /// </summary>
        private string CreateTableKey(IJoinCondition table)
        {
            SqlTable tbl = table.iF();

            SqlTextBuilder x_r = new SqlTextBuilder(tbl.GetName()).Append(".").Append(table.iZ());

            string scm = tbl.GetSchema();
            if (StringComparisons.IsBlank(scm))
            {
                return x_r.ToString().ToLower();
            }

            x_r.Append("@").Append(scm);

            string cat = tbl.GetCatalog();
            if (StringComparisons.IsBlank(cat))
            {
                return x_r.ToString().ToLower();
            }

            x_r.Append("@").Append(cat);

            return x_r.ToString().ToLower();
        }

        /// <summary>
        /// Creates a (cache) key that matches the given column in the scope of given table.
        /// </summary>
        private string CreateColumnKey(ColumnInfo column, string cat, string scm)
        {
            SqlTextBuilder x_r = new SqlTextBuilder(column.GetTableName()).Append(".").Append(column.GetColumnName());

            if (StringComparisons.IsBlank(scm))
            {
                return x_r.ToString().ToLower();
            }

            x_r.Append("@").Append(column.GetSchemaName());

            if (StringComparisons.IsBlank(cat))
            {
                return x_r.ToString().ToLower();
            }

            x_r.Append("@").Append(column.GetCatalogName());

            return x_r.ToString().ToLower();
        }

        /// <summary>
        /// Retrieves column information for the given table column, querying the data
        /// provider if necessary.
        /// </summary>
        public ColumnInfo FindColumn(IJoinCondition column)
        {
            SqlTable tbl = column.iF();

            // A column without a table cannot be looked up and yields null.
            if (tbl == null)
            {
                return null;
            }

            string ck = this.CreateTableKey(column);

            ColumnInfo info = null;
            if (this.columnCache.ContainsKey(ck))
            {
                info = this.columnCache.v(ck);
            }
            else
            {
                this.logger.LogOperation("Querying meta-data of table '" + tbl.GetName() + "'", LogLevel.X);

                // Every column of the table is cached under its own key. Later lookups of other
                // columns of the same table then avoid a second provider call.
                ColumnInfo[] infos = this.provider.GetColumns(tbl.GetCatalog(), tbl.GetSchema(), tbl.GetName());

                bool multi = false;
                foreach (ColumnInfo inf in infos)
                {
                    string bd = this.CreateColumnKey(inf, tbl.GetCatalog(), tbl.GetSchema());
                    this.columnCache.v(bd, inf);

                    if (StringComparisons.EqualsIgnoreCase(bd, ck))
                    {
                        // A second column that matches the same key makes the answer ambiguous, so
                        // null is returned. Columns not yet reached in that loop are left
                        // uncached.
                        if (multi)
                        {
                            return null;
                        }

                        info = inf;
                        multi = true;
                    }
                }
            }

            return info;
        }
    }
}
