/*
 * Wraps a result set and rewrites its column metadata the first time it is requested, then serves
 * values through type converters where that rewrite changed a column's data type. A column is
 * rebuilt when a definition matches its name, when the known table column disagrees on the key
 * flag, or when keys are to be cleared; the rebuilt column may take a new type, size, precision,
 * scale and key flag. After that, columns of certain type codes that are larger than the
 * configured string or binary limits get a size of int.MaxValue. Converters are created only
 * inside GetMetadata, so values are converted only after metadata has been requested.
 */
using EvdeFen.Sql;
using System.Collections.Generic;

namespace SqlNormalization
{
    // Class to decorate or wrap the IResultSet to apply column metadata updates.
    // Key factors: Mainly metadata swaps, column type forcing or data type conversions.
    // Also widens large varchars/binaries.
    internal class MetadataAdjustingResultSet : IResultSet
    {
        // Create a wrapper around the existing IResultSet to allow definition updates
        // and data type conversions.
        private ColumnCollection tableColumns;
        /// <summary>
        /// Searched in order by FindColumnDefinition; the first entry whose name matches a column
        /// wins.
        /// </summary>
        private SqlCollection<SqlColumnDefinition> columnDefinitions;
        /// <summary>
        /// Cached output metadata; null until the first GetMetadata call, after which it is always
        /// returned as is.
        /// </summary>
        private ColumnInfo[] metadata;
        private IResultSet inner;
        /// <summary>
        /// Holds one converter per column index and data type; it is created only when a definition
        /// changes some column's type, and while null every GetValue call reads the inner set
        /// directly.
        /// </summary>
        private TypeSlotMatrix converters;
        private bool clearKeys;
        private LoadOptions options;
        /// <summary>
        /// Created on first use by GetValueConverter and handed to every converter that
        /// ValueConverterFactory builds here.
        /// </summary>
        private ValueConverter2 valueConverter;

        // Constructor that wraps a result set and applies column definitions, known table columns
        // and length limits to its metadata.
        public MetadataAdjustingResultSet(IResultSet r_, ColumnCollection strc_, SqlCollection<SqlColumnDefinition> defn_, LoadOptions opts_, bool deft_)
        {
            this.inner = r_;                        // Set up the input result set.
            this.tableColumns = strc_;              // Known columns of the table.
            this.columnDefinitions = defn_;         // Definition (preset changes).
            this.metadata = null;                   // Any edited column info.
            this.options = opts_;                   // For handling max lengths.
            this.clearKeys = deft_;                 // Rebuilds every column and clears its key flag.
        }

        // IResultSet

        // Tell if there are previous rows (or not).
        public bool Previous()
        {
            return this.inner.Previous();
        }

        // Tell if there are more rows.
        public bool Next()
        {
            return this.inner.Next();
        }

        // Move to an absolute position.
        public bool Absolute(int position_)
        {
            return this.inner.Absolute(position_);
        }

        // Release resources.
        public void Close()
        {
            this.inner.Close();
        }

        // Get a list of output fields. If none have been provided, use the ones from
        // the input result set. Otherwise edit the columns based on the definitions.
        public ColumnInfo[] GetMetadata()
        {
            if (this.metadata == null)
            {
                // With neither known columns nor definitions the pass-thru branch runs, so
                // clearKeys has no effect and inner key flags are kept.
                if (this.tableColumns != null || this.columnDefinitions != null)
                {
                    ItemCollection<ColumnInfo> columns = new ItemCollection<ColumnInfo>();
                    ColumnInfo[] innerMetadata = this.inner.GetMetadata();
                    for (int i = 0; i < innerMetadata.Length; i++)
                    {
                        ColumnInfo columnInfo = innerMetadata[i];
                        SqlColumnDefinition definition = this.FindColumnDefinition(columnInfo.GetColumnName());
                        ColumnInfo knownColumn = null;
                        if (this.tableColumns != null)
                        {
                            // A missing name leaves knownColumn null, so such a column can only be
                            // rebuilt by a definition or by clearKeys.
                            knownColumn = ((this.tableColumns.ContainsName(columnInfo.GetColumnName())) ? this.tableColumns.GetItemByKey(columnInfo.GetColumnName()) : null);
                        }
                        // Example: the inner column is not a key but the known table column is; no
                        // definition exists, yet the column is rebuilt so that it takes the key
                        // flag from the table column.
                        if (definition != null || (knownColumn != null && columnInfo.GetIsKey() != knownColumn.GetIsKey()) || this.clearKeys)
                        {
                            // Rebuild the column info from the definition.
                            bool isKey = columnInfo.GetIsKey();
                            // Key flag precedence is definition, then known column, then the inner
                            // column, and clearKeys overrides all three.
                            if (definition != null)
                            {
                                isKey = definition.IsKey;
                            }
                            else if (knownColumn != null)
                            {
                                isKey = knownColumn.GetIsKey();
                            }
                            if (this.clearKeys)
                            {
                                isKey = false;
                            }
                            // The list the rebuilt column carries; the type-change marker pair
                            // below is appended to it.
                            IList<string> extraInfo = InfoUtilities.CloneExtraInfo(columnInfo);
                            int dataType = columnInfo.GetDataType();
                            if (definition != null && !StringHelper.IsNullOrEmpty(definition.DataType))
                            {
                                // Apply the defined data type.
                                if (dataType != ColumnFactory.ParseDataType(definition.DataType))
                                {
                                    dataType = ColumnFactory.ParseDataType(definition.DataType);
                                    if (this.converters == null)
                                    {
                                        this.converters = new TypeSlotMatrix((innerMetadata.Length));
                                    }
                                    // Converts from the inner column's type to the defined type
                                    // and is stored under index i and the new type, which is the
                                    // type GetValue later reads from the rebuilt metadata.
                                    this.converters.Set(i, dataType, ValueConverterFactory.Create(columnInfo.GetDataType(), dataType, this.GetValueConverter()));
                                    // Added as a name entry followed by its value entry.
                                    extraInfo.Add("IsSpecifiedColumnDataType");
                                    extraInfo.Add("true");
                                }
                            }
                            int columnSize;
                            int precision;
                            int scale;
                            // For date-time types size and precision are fixed at 255, and a
                            // defined ColumnSize sets the scale instead; for example "3" gives
                            // scale 3, and text that is not a number gives 0.
                            if (RealDbDataAccess.IsDateTimeType(dataType))
                            {
                                columnSize = 255;
                                precision = 255;
                                if (definition != null && !StringHelper.IsNullOrEmpty(definition.ColumnSize))
                                {
                                    scale = StringHelper.ToInt(definition.ColumnSize, 0);
                                }
                                else
                                {
                                    scale = columnInfo.GetScale();
                                }
                            }
                            else
                            {
                                // Apply the defined size, precision and scale, if available.
                                if (definition != null && !StringHelper.IsNullOrEmpty(definition.ColumnSize))
                                {
                                    // ColumnSize sets both size and precision; "50" gives 50 for
                                    // both, and text that is not a number falls back to 255 for
                                    // both.
                                    columnSize = StringHelper.ToInt(definition.ColumnSize, 255);
                                    precision = StringHelper.ToInt(definition.ColumnSize, 255);
                                }
                                else
                                {
                                    columnSize = columnInfo.GetColumnSize();
                                    precision = columnInfo.GetPrecision();
                                }
                                if (definition != null && !StringHelper.IsNullOrEmpty(definition.Scale))
                                {
                                    // A defined Scale that is not a number gives 0.
                                    scale = StringHelper.ToInt(definition.Scale, 0);
                                }
                                else
                                {
                                    scale = columnInfo.GetScale();
                                }
                            }
                            // Every attribute other than type, size, precision, scale, key flag
                            // and extra info is taken from the inner column unchanged, including
                            // its ordinal.
                            columns.Add(new MetaInfo(columnInfo.GetOrdinal(), columnInfo.GetCatalogName(), columnInfo.GetSchemaName(),
                                columnInfo.GetTableName(), columnInfo.GetTableAlias(), columnInfo.GetColumnName(), columnInfo.GetColumnAlias(),
                                dataType, columnInfo.GetBinaryDataType(),
                                columnSize, precision, scale, columnInfo.GetIsDbGenerated(), columnInfo.GetIsOwnedByDB(), columnInfo.GetIsHidden(),
                                columnInfo.GetIsNullable(), columnInfo.GetIsReadonly(), isKey, columnInfo.GetIsAutoIncrement(),
                                columnInfo.GetDescription(), columnInfo.GetReference(), extraInfo));
                        }
                        else
                        {
                            // Columns with no trigger keep the inner ColumnInfo object itself.
                            columns.Add(columnInfo);
                        }
                    }
                    this.metadata = columns.ToArray();
                }
                else
                {
                    // Pass-thru.
                    this.metadata = this.inner.GetMetadata();
                }

                // Supply large column definitions.
                if (this.options.MaxStringLength > 0)
                {
                    // Runs on the result of either branch above, so pass-thru metadata is widened
                    // too; a limit of zero or below skips this pass.
                    ItemCollection<ColumnInfo> wideColumns = new ItemCollection<ColumnInfo>();
                    ColumnInfo[] current = this.metadata;
                    for (int j = 0; j < current.Length; j++)
                    {
                        ColumnInfo columnInfo2 = current[j];
                        // Key columns are never widened and the size must be strictly larger than
                        // the limit; with a limit of 4000 a column of size 8000 becomes
                        // int.MaxValue while one of 4000 keeps its size.
                        if ((columnInfo2.GetDataType() == 16 || columnInfo2.GetDataType() == 23 || columnInfo2.GetDataType() == 16) && !columnInfo2.GetIsKey() && columnInfo2.GetColumnSize() > this.options.MaxStringLength)
                        {
                            wideColumns.Add(new MetaInfo(columnInfo2.GetOrdinal(), columnInfo2.GetCatalogName(), columnInfo2.GetSchemaName(),
                            columnInfo2.GetTableName(), columnInfo2.GetTableAlias(), columnInfo2.GetColumnName(), columnInfo2.GetColumnAlias(),
                            columnInfo2.GetDataType(), columnInfo2.GetBinaryDataType(),
                            int.MaxValue, columnInfo2.GetPrecision(), columnInfo2.GetScale(), columnInfo2.GetIsDbGenerated(), columnInfo2.GetIsOwnedByDB(), columnInfo2.GetIsHidden(),
                            columnInfo2.GetIsNullable(), columnInfo2.GetIsReadonly(), columnInfo2.GetIsKey(), columnInfo2.GetIsAutoIncrement(),
                            columnInfo2.GetDescription(), columnInfo2.GetReference(), InfoUtilities.CloneExtraInfo(columnInfo2)));
                        }
                        else
                        {
                            wideColumns.Add(columnInfo2);
                        }
                    }
                    // The cache is replaced before the binary pass so that pass works on the
                    // already widened list.
                    this.metadata = wideColumns.ToArray();
                }
                // Supply large binary definitions.
                if (this.options.MaxBinaryLength > 0)
                {
                    ItemCollection<ColumnInfo> binaryColumns = new ItemCollection<ColumnInfo>();
                    ColumnInfo[] current = this.metadata;
                    for (int k = 0; k < current.Length; k++)
                    {
                        ColumnInfo columnInfo3 = current[k];
                        // Same rule as the string pass, for type code 1 and MaxBinaryLength.
                        if ((columnInfo3.GetDataType() == 1 || columnInfo3.GetDataType() == 1) && !columnInfo3.GetIsKey() && columnInfo3.GetColumnSize() > this.options.MaxBinaryLength)
                        {
                            binaryColumns.Add(new MetaInfo(columnInfo3.GetOrdinal(), columnInfo3.GetCatalogName(), columnInfo3.GetSchemaName(),
                            columnInfo3.GetTableName(), columnInfo3.GetTableAlias(), columnInfo3.GetColumnName(), columnInfo3.GetColumnAlias(),
                            columnInfo3.GetDataType(), columnInfo3.GetBinaryDataType(),
                            int.MaxValue, columnInfo3.GetPrecision(), columnInfo3.GetScale(), columnInfo3.GetIsDbGenerated(), columnInfo3.GetIsOwnedByDB(), columnInfo3.GetIsHidden(),
                            columnInfo3.GetIsNullable(), columnInfo3.GetIsReadonly(), columnInfo3.GetIsKey(), columnInfo3.GetIsAutoIncrement(),
                            columnInfo3.GetDescription(), columnInfo3.GetReference(), InfoUtilities.CloneExtraInfo(columnInfo3)));
                        }
                        else
                        {
                            binaryColumns.Add(columnInfo3);
                        }
                    }
                    this.metadata = binaryColumns.ToArray();
                }
            }
            return this.metadata;
        }

        // Get a value by column index.
        public object GetValue(int index_)
        {
            object result;
            if (this.converters != null)
            {
                // Looks up the converter with the output metadata's type, which for a changed
                // column is the defined type used as the key when the converter was stored.
                ColumnInfo[] columns = this.GetMetadata();
                ValueConverter converter = this.converters.Get(index_, columns[index_].GetDataType());
                if (converter != null)
                {
                    // For the identity converter the inner set is asked for the value as the
                    // output type instead of converting the raw value.
                    if (ValueConverterFactory.identityConverter.Equals(converter))
                    {
                        result = this.inner.GetValue(index_, columns[index_].GetDataType());
                    }
                    else
                    {
                        // The raw inner value is converted with the load options.
                        result = converter.Convert(this.inner.GetValue(index_), this.options);
                    }
                }
                else
                {
                    // No converter for this index and type means the column's type was not
                    // changed.
                    result = this.inner.GetValue(index_);
                }
            }
            else
            {
                result = this.inner.GetValue(index_);
            }
            return result;
        }

        // Get a value by column index, as the given data type.
        public object GetValue(int ordinal_, int dataType_)
        {
            object result;
            if (this.converters != null)
            {
                // Keyed by the caller's type, so a converter is found only when dataType_ equals
                // the type a definition set for that column.
                ValueConverter converter = this.converters.Get(ordinal_, dataType_);
                if (converter != null && !ValueConverterFactory.identityConverter.Equals(converter))
                {
                    result = converter.Convert(this.inner.GetValue(ordinal_), this.options);
                }
                else
                {
                    // Both a missing converter and the identity converter fall through to the
                    // inner typed read.
                    result = this.inner.GetValue(ordinal_, dataType_);
                }
            }
            else
            {
                result = this.inner.GetValue(ordinal_, dataType_);
            }
            return result;
        }

        // Get the number of columns in the output result.
        public int GetColumnCount()
        {
            // Adjustments replace columns one for one, so the inner count still holds.
            return this.inner.GetColumnCount();
        }

        // Get the number of rows affected.
        public int GetRowsAffected()
        {
            return this.inner.GetRowsAffected();
        }

        // Set up the next page watcher.
        public void AddNextPageWatcher(INextPageWatcher npw_)
        {
            this.inner.AddNextPageWatcher(npw_);
        }

        // Other methods

        // Given a column name, look for the corresponding column definition.
        private SqlColumnDefinition FindColumnDefinition(string j_)
        {
            // With no definitions every lookup returns null.
            if (this.columnDefinitions != null)
            {
                using (SqlCollectionEnum<SqlColumnDefinition> enumerator = this.columnDefinitions.GetEnumerator())
                {
                    SqlColumnDefinition current;
                    while (enumerator.MoveNext())
                    {
                        current = enumerator.Current;
                        // Matching is done by StringHelper.IsKeyMatch; later definitions with a
                        // matching name are never reached.
                        if (StringHelper.IsKeyMatch(j_, current.ColumnName))
                        {
                            return current;
                        }
                    }
                }
            }
            return null;
        }

        // Lazily create the value converter.
        private ValueConverter2 GetValueConverter()
        {
            if (this.valueConverter == null)
            {
                // Created at most once per wrapper and reused for every converter built
                // afterwards.
                this.valueConverter = ValueConverter2.Default.Create();
            }
            return this.valueConverter;
        }
    }
}
