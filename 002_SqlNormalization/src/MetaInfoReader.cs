/*
 * Builds metadata records for the columns of a SQL statement, using a SqlColumnResolver held by
 * the reader. GetMetaInfos and GetMetaInfo create a fresh MetaInfoCollector and pass it as the
 * visitor to ResolveColumn. Each call the collector receives through AddColumnInfo becomes one
 * MetaInfo. Each MetaInfo keeps the stored table and column names and adds display names taken
 * from aliases.
 */
using System.Xml.Serialization;
namespace SqlNormalization {
    ///<summary>Class used to compute MetaInfo for a SQL Query</summary>
    public sealed class MetaInfoReader {
        /// <summary>
        /// The resolver that does the column lookups; both GetStatement and the per-column
        /// resolution go through it.
        /// </summary>
        private SqlColumnResolver impl;

        //==================================================================================
        //== Constructors
        //==================================================================================
        public MetaInfoReader(SqlColumnResolver _impl) {
            impl = _impl;
        }

        /// <summary>
        /// Builds its own resolver from the connection and statement instead of taking one that
        /// already exists.
        /// </summary>
        public MetaInfoReader(EvdeFen.Sql.IDataConnection _conn, EvdeFen.Sql.SqlStatement _stmt) {
            impl = new SqlColumnResolver(_conn, _stmt);
        }

        //==================================================================================
        //== Methods
        //==================================================================================
        public EvdeFen.Sql.SqlStatement GetStatement() {
            return impl.GetStatement();
        }

        public ItemCollection<EvdeFen.Sql.MetaInfo> GetMetaInfos() {
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = GetStatement().GetColumns();
            MetaInfoCollector collector   = new MetaInfoReader.MetaInfoCollector();
            // Resolves columns in statement order into one shared collector, so ordinals run
            // across all columns; a wildcard column may add several entries.
            for(int i = 0; i < columns.Size(); i++) {
                impl.ResolveColumn(columns.Get(i), collector);
            }
            return collector.Results;
        }

        public EvdeFen.Sql.MetaInfo GetMetaInfo(EvdeFen.Sql.SqlColumn column) {
            MetaInfoCollector collector = new MetaInfoReader.MetaInfoCollector();
            impl.ResolveColumn(column, collector);
            // Only the first collected entry is returned, even if a wildcard produced several;
            // null means nothing was collected.
            return collector.Results.GetCount() > 0 ? collector.Results.ItemAt(0) : null;
        }

        /// <summary>
        /// Results is filled only by AddColumnInfo; OnColumnsVisited records nothing.
        /// </summary>
        internal sealed class MetaInfoCollector : IJoinVisitor {
            public readonly ItemCollection<EvdeFen.Sql.MetaInfo> Results = new ItemCollection<EvdeFen.Sql.MetaInfo>();
      
            public void AddColumnInfo(MetaInfoReader impl, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlColumn column, EvdeFen.Sql.ColumnInfo info) {
                EvdeFen.Sql.MetaInfo meta = null;
                // The ordinal of each new entry is the current count, so entries are numbered 0,
                // 1, 2 in the order they are added.
                if(column is EvdeFen.Sql.SqlWildcardColumn) {
                    var colTable = column.GetTable();
                    if (colTable == null)
                    {
                        // An unqualified wildcard keeps both table and column names exactly as
                        // stored in the info.
                        meta = Copy(Results.GetCount(), info, null, null);
                    }
                    else
                    {
                        // A table-qualified wildcard takes the alias of the table passed in (or of its
                        // nested join), while the column names stay as stored in the info.
                        meta = Copy(Results.GetCount(), info, table.GetNestedJoin() == null ? table.GetAlias() : table.GetNestedJoin().GetAlias(), null);
                    }
                } else if(column is EvdeFen.Sql.SqlGeneralColumn) {
                    string tableName = null;
                    // With no table the table display name stays null, and Copy falls back to the
                    // stored table name.
                    if (table != null)
                        tableName = table.GetNestedJoin() == null ? table.GetAlias() : table.GetNestedJoin().GetAlias();
                    // A column with no alias passes null here and keeps its stored name, e.g. info
                    // Orders.Id with table alias o gives table Orders shown as o, column Id shown
                    // as Id.
                    meta = Copy(Results.GetCount(), info, tableName, column.GetAlias());
                } else {
                    // Any other column kind overrides only the column display name, with its
                    // alias.
                    meta = Copy(Results.GetCount(), info, null, column.GetAlias());
                }
                Results.Add(meta);
            }

            public void OnColumnsVisited(MetaInfoReader impl, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlColumn column, CodedException def, bool[] restraints) {
                //no action
            }

            /// <summary>
            /// A null override falls back to the matching stored name from info.
            /// </summary>
            private EvdeFen.Sql.MetaInfo Copy(int ordinal, EvdeFen.Sql.ColumnInfo info, string tableNameOverride, string columnNameOverride) {
                if (tableNameOverride == null)
                {
                    tableNameOverride = info.GetTableName();
                }
                if (columnNameOverride == null)
                {
                    columnNameOverride = info.GetColumnName();
                }
                // The stored table and column names are passed alongside the overrides, so a
                // MetaInfo carries both the real and the display names; the extra info is cloned
                // instead of shared.
                return new EvdeFen.Sql.MetaInfo(ordinal, info.GetCatalogName(), info.GetSchemaName(), info.GetTableName(), tableNameOverride, info.GetColumnName(), columnNameOverride, info.GetDataType(), info.GetBinaryDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetIsDbGenerated(), info.GetIsOwnedByDB(), info.GetIsHidden(), info.GetIsNullable(), info.GetIsReadonly(), info.GetIsKey(), info.GetIsAutoIncrement(), info.GetDescription(), info.GetReference(), EvdeFen.Sql.InfoUtilities.CloneExtraInfo(info));
            }
        }
  }
} // END NAMESPACE
